''' <summary>
''' An ordered set of import prefixes. "" stands for the global namespace, so a name is looked up
''' as prefix &amp; "." &amp; name, or bare under "". The host reads and writes the set as text with
''' one prefix per line, separated by CRLF.
''' </summary>
Friend Class _ImportDefs
  Private ReadOnly imps_ As New List(Of String)

  ''' <summary>
  ''' Reads the CRLF-separated prefixes of text; an empty text adds none. With addDefaults the
  ''' defaults follow them.
  ''' </summary>
  Public Sub New(ByVal text As String, ByVal addDefaults As Boolean)
    If Not String.IsNullOrEmpty(text) Then
      For Each imp As String In Split(text, vbCrLf)
        Add(imp)
      Next
    End If
    If addDefaults Then
      AddDefault()
    End If
  End Sub

  ''' <summary>
  ''' Every import of other with prefix appended: "imp.prefix", or prefix alone for the global
  ''' namespace.
  ''' </summary>
  Public Sub New(ByVal other As _ImportDefs, ByVal prefix As String)
    For Each imp As String In other.imps_
      If String.IsNullOrEmpty(imp) Then
        Add(prefix)
      Else
        Add(imp & "." & prefix)
      End If
    Next
  End Sub

  Public ReadOnly Property Imps() As List(Of String)
    Get
      Return imps_
    End Get
  End Property

  ''' <summary>
  ''' A prefix already present (compared without case, as lookups are) is not added again.
  ''' </summary>
  Public Sub Add(ByVal prefix As String)
    For Each imp As String In imps_
      If StrComp(imp, prefix, CompareMethod.Text) = 0 Then Return
    Next
    imps_.Add(prefix)
  End Sub

  Public Sub Add(ByVal other As _ImportDefs)
    For Each imp As String In other.imps_
      Add(imp)
    Next
  End Sub

  ''' <summary>
  ''' The only default is the global namespace, so full names are always found.
  ''' </summary>
  Public Sub AddDefault()
    Add("")
  End Sub

  Public Sub Clear()
    imps_.Clear()
  End Sub

  ''' <summary>
  ''' The display form of a full VB-syntax type name: the longest import that, with its ".", starts
  ''' the part before "(Of" is cut off. For "System.Collections.Generic.List(Of Integer)" under
  ''' import "System.Collections.Generic" this gives "List(Of Integer)". The callback is not
  ''' needed here and may be Nothing.
  ''' </summary>
  Public Function UseAlias(ByVal callback As ICOMCallback, ByVal fullName As String) As String
    Dim head As String = fullName
    Dim i As Integer = InStr(head, "(Of")
    If i > 0 Then head = Left(head, i - 1)
    Dim cut As Integer = 0
    For Each imp As String In imps_
      Dim dotted As String = imp & "."
      If Len(dotted) > cut AndAlso StrComp(dotted, Left(head, Len(dotted)), CompareMethod.Text) = 0 Then
        cut = Len(dotted)
      End If
    Next
    Return Mid(fullName, cut + 1)
  End Function

  ''' <summary>
  ''' The prefixes joined by CRLF, the text the constructor reads.
  ''' </summary>
  Public Overrides Function ToString() As String
    Return String.Join(vbCrLf, imps_)
  End Function
End Class
