''' <summary>
''' Base of every object handed to the host.
''' </summary>
Public Class NetDef
  Implements INetDef

  Public ReadOnly Property RuntimeVersion As String Implements INetDef.RuntimeVersion
    Get
      Return Environment.Version.ToString()
    End Get
  End Property
End Class
