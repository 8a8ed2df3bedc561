' Builds delegates of a caller-given handler type whose target is a MarshalByRefObject wrapper, so
' an event raised in one AppDomain can reach a handler in another through a remoting proxy.
' CreateGenericDelegate reads the handler method's parameters and picks an open generic wrapper
' class from the s_ts table. It closes that class over the parameter types, caches the closed type
' under a string key, wraps the supplied object in a new instance and binds the handler type to
' that instance's Invoke. Each Invoke packs its arguments into an Object array and passes it to
' _DelegateWrapper.Invoke; for ByRef parameters it copies array slots back into the caller's
' variables afterwards. The module constructor fills s_ts, and Visual Basic runs it before any
' member of the module is first used.
Imports System.Text
Imports System.Reflection

Module _DelegateRemoteTarget

#Region "Multi-AppDomain Delegate Links"

	''' <summary>
	''' Upper limit on handler parameters, and also the stride between the three families in s_ts.
	''' Slot n holds the by-value class with n type parameters, slot n + 16 the last-ByRef class and
	''' slot n + 32 the all-ByRef class.
	''' </summary>
	Private Const maxparamcount As Int32 = 16
	''' <summary>
	''' Open generic definitions, indexed as described for maxparamcount. There are 49 slots because
	''' slot 0 is the non-generic zero-argument class and each family has 16 arities. ReadOnly fixes
	''' only the array reference; the constructor still fills the elements.
	''' </summary>
	Private ReadOnly s_ts(48) As Type
	''' <summary>
	''' Closed wrapper types already built, keyed by the signature string made in
	''' CreateGenericDelegate, so MakeGenericType runs once per distinct key. Entries are added and
	''' never removed.
	''' </summary>
	Private ReadOnly s_tcache As New Dictionary(Of String, Type)()

	''' <summary>
	''' The slot numbers assigned here are exactly the ones CreateGenericDelegate computes.
	''' Reordering these lines would pair a signature with a class of the wrong arity or ByRef
	''' shape, and MakeGenericType or CreateDelegate would then fail.
	''' </summary>
	Sub New()
		' Slot 0 is the only non-generic entry. It serves handlers with no parameters and is used
		' directly, without MakeGenericType or a cache entry.
		s_ts(0) = GetType(_RemoteTargetV)
		s_ts(1) = GetType(_RemoteTargetV(Of ))
		s_ts(2) = GetType(_RemoteTargetV(Of ,))
		s_ts(3) = GetType(_RemoteTargetV(Of ,,))
		s_ts(4) = GetType(_RemoteTargetV(Of ,,,))
		s_ts(5) = GetType(_RemoteTargetV(Of ,,,,))
		s_ts(6) = GetType(_RemoteTargetV(Of ,,,,,))
		s_ts(7) = GetType(_RemoteTargetV(Of ,,,,,,))
		s_ts(8) = GetType(_RemoteTargetV(Of ,,,,,,,))
		s_ts(9) = GetType(_RemoteTargetV(Of ,,,,,,,,))
		s_ts(10) = GetType(_RemoteTargetV(Of ,,,,,,,,,))
		s_ts(11) = GetType(_RemoteTargetV(Of ,,,,,,,,,,))
		s_ts(12) = GetType(_RemoteTargetV(Of ,,,,,,,,,,,))
		s_ts(13) = GetType(_RemoteTargetV(Of ,,,,,,,,,,,,))
		s_ts(14) = GetType(_RemoteTargetV(Of ,,,,,,,,,,,,,))
		s_ts(15) = GetType(_RemoteTargetV(Of ,,,,,,,,,,,,,,))
		s_ts(16) = GetType(_RemoteTargetV(Of ,,,,,,,,,,,,,,,))
		' Slot 17 begins the last-ByRef family, placed at 16 + n for a class with n type
		' parameters; here n = 1.
		s_ts(17) = GetType(_RemoteTargetR(Of ))
		s_ts(18) = GetType(_RemoteTargetR(Of ,))
		s_ts(19) = GetType(_RemoteTargetR(Of ,,))
		s_ts(20) = GetType(_RemoteTargetR(Of ,,,))
		s_ts(21) = GetType(_RemoteTargetR(Of ,,,,))
		s_ts(22) = GetType(_RemoteTargetR(Of ,,,,,))
		s_ts(23) = GetType(_RemoteTargetR(Of ,,,,,,))
		s_ts(24) = GetType(_RemoteTargetR(Of ,,,,,,,))
		s_ts(25) = GetType(_RemoteTargetR(Of ,,,,,,,,))
		s_ts(26) = GetType(_RemoteTargetR(Of ,,,,,,,,,))
		s_ts(27) = GetType(_RemoteTargetR(Of ,,,,,,,,,,))
		s_ts(28) = GetType(_RemoteTargetR(Of ,,,,,,,,,,,))
		s_ts(29) = GetType(_RemoteTargetR(Of ,,,,,,,,,,,,))
		s_ts(30) = GetType(_RemoteTargetR(Of ,,,,,,,,,,,,,))
		s_ts(31) = GetType(_RemoteTargetR(Of ,,,,,,,,,,,,,,))
		s_ts(32) = GetType(_RemoteTargetR(Of ,,,,,,,,,,,,,,,))
		' Slot 33 begins the all-ByRef family at 32 + n. The final slot, 48, has 16 type
		' parameters, which matches the array bound declared for s_ts.
		s_ts(33) = GetType(_RemoteTargetAR(Of ))
		s_ts(34) = GetType(_RemoteTargetAR(Of ,))
		s_ts(35) = GetType(_RemoteTargetAR(Of ,,))
		s_ts(36) = GetType(_RemoteTargetAR(Of ,,,))
		s_ts(37) = GetType(_RemoteTargetAR(Of ,,,,))
		s_ts(38) = GetType(_RemoteTargetAR(Of ,,,,,))
		s_ts(39) = GetType(_RemoteTargetAR(Of ,,,,,,))
		s_ts(40) = GetType(_RemoteTargetAR(Of ,,,,,,,))
		s_ts(41) = GetType(_RemoteTargetAR(Of ,,,,,,,,))
		s_ts(42) = GetType(_RemoteTargetAR(Of ,,,,,,,,,))
		s_ts(43) = GetType(_RemoteTargetAR(Of ,,,,,,,,,,))
		s_ts(44) = GetType(_RemoteTargetAR(Of ,,,,,,,,,,,))
		s_ts(45) = GetType(_RemoteTargetAR(Of ,,,,,,,,,,,,))
		s_ts(46) = GetType(_RemoteTargetAR(Of ,,,,,,,,,,,,,))
		s_ts(47) = GetType(_RemoteTargetAR(Of ,,,,,,,,,,,,,,))
		s_ts(48) = GetType(_RemoteTargetAR(Of ,,,,,,,,,,,,,,,))
	End Sub

	''' <summary>
	''' Returns a delegate of handlertype bound to a new wrapper instance. target is passed to that
	''' wrapper's constructor, so it must be a _DelegateWrapper. Accepted signatures are Subs with
	''' at most 16 parameters where either no parameter before the last is ByRef or every one before
	''' the last is ByRef; everything else ends in a SerializationException.
	''' </summary>
	Public Function CreateGenericDelegate(ByVal target As Object, ByVal handlertype As Type, ByVal methodinfo As MethodInfo) As [Delegate]
		' A Sub's return parameter reports Void, so a Function signature never enters the branch
		' below and leaves targettype as Nothing.
		Dim rt As Type = methodinfo.ReturnParameter.ParameterType
		Dim pis() As ParameterInfo = methodinfo.GetParameters()
		Dim targettype As Type = Nothing

		If rt Is GetType(Void) Then
			Dim c As Int32 = pis.Length
			' Zero parameters need no generic arguments and no cache lookup.
			If c = 0 Then
				targettype = s_ts(0)
			ElseIf c <= maxparamcount Then
				' v stays True while no parameter before the last is ByRef; r stays True while all
				' of them are. The last parameter is left out of the loop so that its own ByRef
				' status can pick the family separately below.
				Dim v As Boolean = True
				Dim r As Boolean = True
				' With one parameter the loop body never runs and both flags stay True, so a
				' single parameter of either kind is accepted.
				For i As Int32 = 0 To c - 2
					If pis(i).ParameterType.IsByRef Then
						v = False
					Else
						r = False
					End If
				Next
				' A mix of ByRef and by-value parameters before the last clears both flags. That
				' case falls through with targettype still Nothing and reaches the exception.
				If v OrElse r Then
					' ts is sized to the true parameter count. That count stays the arity of the
					' class chosen later, even after c is raised into another family's slot range.
					Dim ts(c - 1) As Type
					' The key records every position. ByRef gives "&" plus the assembly-qualified
					' name, a value type gives the name alone, and a by-value reference type gives
					' nothing; each position ends with "|". For (Integer, ByRef String) the key is
					' the Int32 name, "|", "&", the String name, "|".
					Dim sb As New StringBuilder()
					Dim ct As Type
					For i As Int32 = 0 To c - 1
						ct = pis(i).ParameterType
						' A ByRef parameter keeps its exact element type because delegate binding
						' demands an exact match for ByRef parameters. The wrapper's Invoke
						' declares the ByRef itself, so the generic argument must be the element
						' type and not the ByRef type.
						If ct.IsByRef Then
							ct = ct.GetElementType()
							sb.Append("&")
							sb.Append(ct.AssemblyQualifiedName)
						ElseIf ct.IsValueType Then
							sb.Append(ct.AssemblyQualifiedName)
						Else
							' By-value reference types are widened to Object, which delegate
							' binding accepts for reference parameters. All such positions can
							' therefore share one closed type, which is why the key adds no name
							' for them.
							ct = GetType(Object)
						End If
						' ts ends up holding Object, a ByRef element type or a value type, in
						' parameter order; these become T1 through Tn of the chosen class.
						ts(i) = ct
						sb.Append("|")
					Next
					Dim s As String = sb.ToString()
					' On a hit the cached closed type is reused and the slot arithmetic below is
					' skipped. That is sound because the key already records which positions are
					' ByRef.
					If Not s_tcache.TryGetValue(s, targettype) Then
						' c still equals the parameter count here, and a ByRef last parameter
						' moves it into the 17 to 32 range. Traced: (Integer, ByRef String) has c
						' = 2 and r False, so c becomes 18 and s_ts(18) closes over {Int32,
						' String}.
						If c > 0 AndAlso pis(c - 1).ParameterType.IsByRef Then
							c += maxparamcount
						End If
						' ts was sized from the original count, and slot n + 16 or n + 32 always
						' has n type parameters, so raising c here keeps ts matching the chosen
						' slot. r moves on to the all-ByRef family only when the last parameter is
						' ByRef too, so a single by-value parameter stays at slot 1.
						If r AndAlso c > maxparamcount Then
							' Example: three ByRef parameters leave r True and give c = 3 + 16 +
							' 16 = 35, the three-parameter all-ByRef class. A single ByRef
							' parameter gives 1 + 16 + 16 = 33.
							c += maxparamcount
						End If
						' MakeGenericType needs ts to match the arity of the chosen definition
						' exactly. It does, because slot n, n + 16 and n + 32 all take n type
						' parameters.
						targettype = s_ts(c).MakeGenericType(ts)
						' Add comes only after a failed TryGetValue, so the key is new when it is
						' inserted.
						s_tcache.Add(s, targettype)
					End If
				End If
			End If
		End If

		' Nothing here means a Function signature, more than 16 parameters, or a mixed ByRef
		' pattern before the last parameter.
		If targettype Is Nothing Then
			Throw New Runtime.Serialization.SerializationException("Could not create a delegate to marshal the event between AppDomains.")
		End If

		' From here on, target refers to the wrapper instance. The object originally passed in has
		' gone to the wrapper's one-argument constructor, which stores it as the _DelegateWrapper
		' that Invoke forwards to.
		target = Activator.CreateInstance(targettype, New Object() {target})
		' Each wrapper class declares a single Invoke, so the lookup by name is unambiguous.
		Dim mi As MethodInfo = targettype.GetMethod("Invoke")
		' Binds the caller's handler type to the instance's Invoke. The handler's parameters must
		' match Invoke's after the Object widening above; if they do not, CreateDelegate throws.
		Return System.Delegate.CreateDelegate(handlertype, target, mi)
	End Function

#Region "Delegate Wrapper Classes"

	''' <summary>
	''' Common base for every wrapper. Deriving from MarshalByRefObject makes instances cross
	''' AppDomain boundaries as proxies rather than copies. A call through the delegate in another
	''' domain therefore runs Invoke in the domain where the wrapper was created.
	''' </summary>
	Friend Class _RemoteTarget
		Inherits MarshalByRefObject

		''' <summary>
		''' The forwarding target shared by all subclasses; every Invoke hands its packed argument
		''' array to it.
		''' </summary>
		Protected dw_ As _DelegateWrapper
		''' <summary>
		''' CreateGenericDelegate builds every wrapper through Activator.CreateInstance with one
		''' argument. Each subclass therefore repeats this one-parameter constructor shape and
		''' passes dw to it.
		''' </summary>
		Public Sub New(ByVal dw As _DelegateWrapper)
			dw_ = dw
		End Sub
	End Class

	' == V ==

	Friend Class _RemoteTargetV
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		''' <summary>
		''' Zero-argument form used from slot 0. args(-1) declares an empty array, so the wrapper
		''' still receives an array and not Nothing.
		''' </summary>
		Public Sub Invoke()
			Dim args(-1) As Object
			dw_.Invoke(args)
		End Sub
	End Class

	Friend Class _RemoteTargetV(Of T1)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		''' <summary>
		''' By-value family. Arguments are boxed into the array in declaration order and nothing is
		''' read back, so any changes the wrapper makes to args are dropped.
		''' </summary>
		Public Sub Invoke(ByVal Arg1 As T1)
			Dim args() As Object = {Arg1}
			dw_.Invoke(args)
		End Sub
	End Class

	Friend Class _RemoteTargetV(Of T1, T2)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		''' <summary>
		''' Slot 2. Reference-type positions arrive here as Object when the closed type was built
		''' with the widening in CreateGenericDelegate.
		''' </summary>
		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2)
			Dim args() As Object = {Arg1, Arg2}
			dw_.Invoke(args)
		End Sub
	End Class

	Friend Class _RemoteTargetV(Of T1, T2, T3)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByVal Arg3 As T3)
			Dim args() As Object = {Arg1, Arg2, Arg3}
			dw_.Invoke(args)
		End Sub
	End Class

	Friend Class _RemoteTargetV(Of T1, T2, T3, T4)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByVal Arg3 As T3, ByVal Arg4 As T4)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4}
			dw_.Invoke(args)
		End Sub
	End Class

	Friend Class _RemoteTargetV(Of T1, T2, T3, T4, T5)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByVal Arg3 As T3, ByVal Arg4 As T4, ByVal Arg5 As T5)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5}
			dw_.Invoke(args)
		End Sub
	End Class

	Friend Class _RemoteTargetV(Of T1, T2, T3, T4, T5, T6)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByVal Arg3 As T3, ByVal Arg4 As T4, ByVal Arg5 As T5, ByVal Arg6 As T6)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6}
			dw_.Invoke(args)
		End Sub
	End Class

	Friend Class _RemoteTargetV(Of T1, T2, T3, T4, T5, T6, T7)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByVal Arg3 As T3, ByVal Arg4 As T4, ByVal Arg5 As T5, ByVal Arg6 As T6,
						  ByVal Arg7 As T7)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7}
			dw_.Invoke(args)
		End Sub
	End Class

	Friend Class _RemoteTargetV(Of T1, T2, T3, T4, T5, T6, T7, T8)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByVal Arg3 As T3, ByVal Arg4 As T4, ByVal Arg5 As T5, ByVal Arg6 As T6,
						  ByVal Arg7 As T7, ByVal Arg8 As T8)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8}
			dw_.Invoke(args)
		End Sub
	End Class

	Friend Class _RemoteTargetV(Of T1, T2, T3, T4, T5, T6, T7, T8, T9)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByVal Arg3 As T3, ByVal Arg4 As T4, ByVal Arg5 As T5, ByVal Arg6 As T6,
						  ByVal Arg7 As T7, ByVal Arg8 As T8, ByVal Arg9 As T9)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9}
			dw_.Invoke(args)
		End Sub
	End Class

	Friend Class _RemoteTargetV(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, T10)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByVal Arg3 As T3, ByVal Arg4 As T4, ByVal Arg5 As T5, ByVal Arg6 As T6,
						  ByVal Arg7 As T7, ByVal Arg8 As T8, ByVal Arg9 As T9, ByVal Arg10 As T10)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10}
			dw_.Invoke(args)
		End Sub
	End Class

	Friend Class _RemoteTargetV(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByVal Arg3 As T3, ByVal Arg4 As T4, ByVal Arg5 As T5, ByVal Arg6 As T6,
						  ByVal Arg7 As T7, ByVal Arg8 As T8, ByVal Arg9 As T9, ByVal Arg10 As T10, ByVal Arg11 As T11)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11}
			dw_.Invoke(args)
		End Sub
	End Class

	Friend Class _RemoteTargetV(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, T12)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByVal Arg3 As T3, ByVal Arg4 As T4, ByVal Arg5 As T5, ByVal Arg6 As T6,
						  ByVal Arg7 As T7, ByVal Arg8 As T8, ByVal Arg9 As T9, ByVal Arg10 As T10, ByVal Arg11 As T11, ByVal Arg12 As T12)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, Arg12}
			dw_.Invoke(args)
		End Sub
	End Class

	Friend Class _RemoteTargetV(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, T12, T13)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByVal Arg3 As T3, ByVal Arg4 As T4, ByVal Arg5 As T5, ByVal Arg6 As T6,
						  ByVal Arg7 As T7, ByVal Arg8 As T8, ByVal Arg9 As T9, ByVal Arg10 As T10, ByVal Arg11 As T11, ByVal Arg12 As T12,
						  ByVal Arg13 As T13)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, Arg12, Arg13}
			dw_.Invoke(args)
		End Sub
	End Class

	Friend Class _RemoteTargetV(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, T12, T13, T14)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByVal Arg3 As T3, ByVal Arg4 As T4, ByVal Arg5 As T5, ByVal Arg6 As T6,
						  ByVal Arg7 As T7, ByVal Arg8 As T8, ByVal Arg9 As T9, ByVal Arg10 As T10, ByVal Arg11 As T11, ByVal Arg12 As T12,
						  ByVal Arg13 As T13, ByVal Arg14 As T14)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, Arg12, Arg13, Arg14}
			dw_.Invoke(args)
		End Sub
	End Class

	Friend Class _RemoteTargetV(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, T12, T13, T14, T15)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByVal Arg3 As T3, ByVal Arg4 As T4, ByVal Arg5 As T5, ByVal Arg6 As T6,
						  ByVal Arg7 As T7, ByVal Arg8 As T8, ByVal Arg9 As T9, ByVal Arg10 As T10, ByVal Arg11 As T11, ByVal Arg12 As T12,
						  ByVal Arg13 As T13, ByVal Arg14 As T14, ByVal Arg15 As T15)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, Arg12, Arg13, Arg14, Arg15}
			dw_.Invoke(args)
		End Sub
	End Class

	Friend Class _RemoteTargetV(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, T12, T13, T14, T15, T16)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		''' <summary>
		''' Widest by-value form, slot 16. Handlers with more parameters are rejected before any
		''' class is chosen.
		''' </summary>
		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByVal Arg3 As T3, ByVal Arg4 As T4, ByVal Arg5 As T5, ByVal Arg6 As T6,
						  ByVal Arg7 As T7, ByVal Arg8 As T8, ByVal Arg9 As T9, ByVal Arg10 As T10, ByVal Arg11 As T11, ByVal Arg12 As T12,
						  ByVal Arg13 As T13, ByVal Arg14 As T14, ByVal Arg15 As T15, ByVal Arg16 As T16)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, Arg12, Arg13, Arg14, Arg15, Arg16}
			dw_.Invoke(args)
		End Sub
	End Class

	' == R ==

	Friend Class _RemoteTargetR(Of T1)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		''' <summary>
		''' Last-ByRef family. Only the final argument's slot is read back after the call, so the
		''' value the wrapper leaves there reaches the caller's variable; changes to earlier slots
		''' are discarded.
		''' </summary>
		Public Sub Invoke(ByRef Arg1 As T1)
			' The ByRef value is boxed into the array before the call, so the wrapper sees the
			' caller's current value as its input.
			Dim args() As Object = {Arg1}
			dw_.Invoke(args)
			' CType converts the Object slot back to T1. It throws if the slot holds a value that
			' cannot convert, and by then dw_.Invoke has already returned.
			Arg1 = CType(args(0), T1)
		End Sub
	End Class

	Friend Class _RemoteTargetR(Of T1, T2)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		''' <summary>
		''' Slot 18, the class chosen for the (Integer, ByRef String) example traced in
		''' CreateGenericDelegate: one by-value argument followed by the ByRef one.
		''' </summary>
		Public Sub Invoke(ByVal Arg1 As T1, ByRef Arg2 As T2)
			Dim args() As Object = {Arg1, Arg2}
			dw_.Invoke(args)
			Arg2 = CType(args(1), T2)
		End Sub
	End Class

	Friend Class _RemoteTargetR(Of T1, T2, T3)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByRef Arg3 As T3)
			Dim args() As Object = {Arg1, Arg2, Arg3}
			dw_.Invoke(args)
			Arg3 = CType(args(2), T3)
		End Sub
	End Class

	Friend Class _RemoteTargetR(Of T1, T2, T3, T4)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByVal Arg3 As T3, ByRef Arg4 As T4)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4}
			dw_.Invoke(args)
			Arg4 = CType(args(3), T4)
		End Sub
	End Class

	Friend Class _RemoteTargetR(Of T1, T2, T3, T4, T5)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByVal Arg3 As T3, ByVal Arg4 As T4, ByRef Arg5 As T5)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5}
			dw_.Invoke(args)
			Arg5 = CType(args(4), T5)
		End Sub
	End Class

	Friend Class _RemoteTargetR(Of T1, T2, T3, T4, T5, T6)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByVal Arg3 As T3, ByVal Arg4 As T4, ByVal Arg5 As T5, ByRef Arg6 As T6)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6}
			dw_.Invoke(args)
			Arg6 = CType(args(5), T6)
		End Sub
	End Class

	Friend Class _RemoteTargetR(Of T1, T2, T3, T4, T5, T6, T7)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByVal Arg3 As T3, ByVal Arg4 As T4, ByVal Arg5 As T5, ByVal Arg6 As T6,
						  ByRef Arg7 As T7)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7}
			dw_.Invoke(args)
			Arg7 = CType(args(6), T7)
		End Sub
	End Class

	Friend Class _RemoteTargetR(Of T1, T2, T3, T4, T5, T6, T7, T8)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByVal Arg3 As T3, ByVal Arg4 As T4, ByVal Arg5 As T5, ByVal Arg6 As T6,
						  ByVal Arg7 As T7, ByRef Arg8 As T8)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8}
			dw_.Invoke(args)
			Arg8 = CType(args(7), T8)
		End Sub
	End Class

	Friend Class _RemoteTargetR(Of T1, T2, T3, T4, T5, T6, T7, T8, T9)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByVal Arg3 As T3, ByVal Arg4 As T4, ByVal Arg5 As T5, ByVal Arg6 As T6,
						  ByVal Arg7 As T7, ByVal Arg8 As T8, ByRef Arg9 As T9)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9}
			dw_.Invoke(args)
			Arg9 = CType(args(8), T9)
		End Sub
	End Class

	Friend Class _RemoteTargetR(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, T10)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByVal Arg3 As T3, ByVal Arg4 As T4, ByVal Arg5 As T5, ByVal Arg6 As T6,
						  ByVal Arg7 As T7, ByVal Arg8 As T8, ByVal Arg9 As T9, ByRef Arg10 As T10)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10}
			dw_.Invoke(args)
			Arg10 = CType(args(9), T10)
		End Sub
	End Class

	Friend Class _RemoteTargetR(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByVal Arg3 As T3, ByVal Arg4 As T4, ByVal Arg5 As T5, ByVal Arg6 As T6,
						  ByVal Arg7 As T7, ByVal Arg8 As T8, ByVal Arg9 As T9, ByVal Arg10 As T10, ByRef Arg11 As T11)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11}
			dw_.Invoke(args)
			Arg11 = CType(args(10), T11)
		End Sub
	End Class

	Friend Class _RemoteTargetR(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, T12)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByVal Arg3 As T3, ByVal Arg4 As T4, ByVal Arg5 As T5, ByVal Arg6 As T6,
						  ByVal Arg7 As T7, ByVal Arg8 As T8, ByVal Arg9 As T9, ByVal Arg10 As T10, ByVal Arg11 As T11, ByRef Arg12 As T12)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, Arg12}
			dw_.Invoke(args)
			Arg12 = CType(args(11), T12)
		End Sub
	End Class

	Friend Class _RemoteTargetR(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, T12, T13)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByVal Arg3 As T3, ByVal Arg4 As T4, ByVal Arg5 As T5, ByVal Arg6 As T6,
						  ByVal Arg7 As T7, ByVal Arg8 As T8, ByVal Arg9 As T9, ByVal Arg10 As T10, ByVal Arg11 As T11, ByVal Arg12 As T12,
						  ByRef Arg13 As T13)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, Arg12, Arg13}
			dw_.Invoke(args)
			Arg13 = CType(args(12), T13)
		End Sub
	End Class

	Friend Class _RemoteTargetR(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, T12, T13, T14)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByVal Arg3 As T3, ByVal Arg4 As T4, ByVal Arg5 As T5, ByVal Arg6 As T6,
						  ByVal Arg7 As T7, ByVal Arg8 As T8, ByVal Arg9 As T9, ByVal Arg10 As T10, ByVal Arg11 As T11, ByVal Arg12 As T12,
						  ByVal Arg13 As T13, ByRef Arg14 As T14)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, Arg12, Arg13, Arg14}
			dw_.Invoke(args)
			Arg14 = CType(args(13), T14)
		End Sub
	End Class

	Friend Class _RemoteTargetR(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, T12, T13, T14, T15)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByVal Arg3 As T3, ByVal Arg4 As T4, ByVal Arg5 As T5, ByVal Arg6 As T6,
						  ByVal Arg7 As T7, ByVal Arg8 As T8, ByVal Arg9 As T9, ByVal Arg10 As T10, ByVal Arg11 As T11, ByVal Arg12 As T12,
						  ByVal Arg13 As T13, ByVal Arg14 As T14, ByRef Arg15 As T15)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, Arg12, Arg13, Arg14, Arg15}
			dw_.Invoke(args)
			Arg15 = CType(args(14), T15)
		End Sub
	End Class

	Friend Class _RemoteTargetR(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, T10, T11, T12, T13, T14, T15,
								T16)
		Inherits _RemoteTarget

		Public Sub New(ByVal dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		''' <summary>
		''' Slot 32, the widest last-ByRef form; only index 15 is copied back.
		''' </summary>
		Public Sub Invoke(ByVal Arg1 As T1, ByVal Arg2 As T2, ByVal Arg3 As T3, ByVal Arg4 As T4, ByVal Arg5 As T5, ByVal Arg6 As T6,
						  ByVal Arg7 As T7, ByVal Arg8 As T8, ByVal Arg9 As T9, ByVal Arg10 As T10, ByVal Arg11 As T11, ByVal Arg12 As T12,
						  ByVal Arg13 As T13, ByVal Arg14 As T14, ByVal Arg15 As T15, ByRef Arg16 As T16)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, Arg12, Arg13, Arg14, Arg15, Arg16}
			dw_.Invoke(args)
			Arg16 = CType(args(15), T16)
		End Sub
	End Class

	' == AR ==

	Friend Class _RemoteTargetAR(Of T1)
		Inherits _RemoteTarget

		''' <summary>
		''' The ByRef on dw affects only how the argument is passed. The constructor stores it in
		''' dw_ exactly as the other families do.
		''' </summary>
		Public Sub New(ByRef dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		''' <summary>
		''' All-ByRef family. Every argument goes into the array, and every slot is copied back
		''' after the wrapper returns, so each caller variable ends with the wrapper's final value.
		''' </summary>
		Public Sub Invoke(ByRef Arg1 As T1)
			Dim args() As Object = {Arg1}
			dw_.Invoke(args)
			Arg1 = CType(args(0), T1)
		End Sub
	End Class

	Friend Class _RemoteTargetAR(Of T1, T2)
		Inherits _RemoteTarget

		Public Sub New(ByRef dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByRef Arg1 As T1, ByRef Arg2 As T2)
			Dim args() As Object = {Arg1, Arg2}
			dw_.Invoke(args)
			' Write-back runs from the first slot to the last. If one cast throws, that variable
			' and all later ones keep their old values, while earlier ones have already been
			' updated.
			Arg1 = CType(args(0), T1)
			Arg2 = CType(args(1), T2)
		End Sub
	End Class

	Friend Class _RemoteTargetAR(Of T1, T2, T3)
		Inherits _RemoteTarget

		Public Sub New(ByRef dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByRef Arg1 As T1, ByRef Arg2 As T2, ByRef Arg3 As T3)
			Dim args() As Object = {Arg1, Arg2, Arg3}
			dw_.Invoke(args)
			Arg1 = CType(args(0), T1)
			Arg2 = CType(args(1), T2)
			Arg3 = CType(args(2), T3)
		End Sub
	End Class

	Friend Class _RemoteTargetAR(Of T1, T2, T3, T4)
		Inherits _RemoteTarget

		Public Sub New(ByRef dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByRef Arg1 As T1, ByRef Arg2 As T2, ByRef Arg3 As T3, ByRef Arg4 As T4)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4}
			dw_.Invoke(args)
			Arg1 = CType(args(0), T1)
			Arg2 = CType(args(1), T2)
			Arg3 = CType(args(2), T3)
			Arg4 = CType(args(3), T4)
		End Sub
	End Class

	Friend Class _RemoteTargetAR(Of T1, T2, T3, T4, T5)
		Inherits _RemoteTarget

		Public Sub New(ByRef dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByRef Arg1 As T1, ByRef Arg2 As T2, ByRef Arg3 As T3, ByRef Arg4 As T4, ByRef Arg5 As T5)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5}
			dw_.Invoke(args)
			Arg1 = CType(args(0), T1)
			Arg2 = CType(args(1), T2)
			Arg3 = CType(args(2), T3)
			Arg4 = CType(args(3), T4)
			Arg5 = CType(args(4), T5)
		End Sub
	End Class

	Friend Class _RemoteTargetAR(Of T1, T2, T3, T4, T5, T6)
		Inherits _RemoteTarget

		Public Sub New(ByRef dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByRef Arg1 As T1, ByRef Arg2 As T2, ByRef Arg3 As T3, ByRef Arg4 As T4, ByRef Arg5 As T5, ByRef Arg6 As T6)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6}
			dw_.Invoke(args)
			Arg1 = CType(args(0), T1)
			Arg2 = CType(args(1), T2)
			Arg3 = CType(args(2), T3)
			Arg4 = CType(args(3), T4)
			Arg5 = CType(args(4), T5)
			Arg6 = CType(args(5), T6)
		End Sub
	End Class

	Friend Class _RemoteTargetAR(Of T1, T2, T3, T4, T5, T6, T7)
		Inherits _RemoteTarget

		Public Sub New(ByRef dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByRef Arg1 As T1, ByRef Arg2 As T2, ByRef Arg3 As T3, ByRef Arg4 As T4, ByRef Arg5 As T5, ByRef Arg6 As T6,
						  ByRef Arg7 As T7)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7}
			dw_.Invoke(args)
			Arg1 = CType(args(0), T1)
			Arg2 = CType(args(1), T2)
			Arg3 = CType(args(2), T3)
			Arg4 = CType(args(3), T4)
			Arg5 = CType(args(4), T5)
			Arg6 = CType(args(5), T6)
			Arg7 = CType(args(6), T7)
		End Sub
	End Class

	Friend Class _RemoteTargetAR(Of T1, T2, T3, T4, T5, T6, T7, T8)
		Inherits _RemoteTarget

		Public Sub New(ByRef dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByRef Arg1 As T1, ByRef Arg2 As T2, ByRef Arg3 As T3, ByRef Arg4 As T4, ByRef Arg5 As T5, ByRef Arg6 As T6,
						  ByRef Arg7 As T7, ByRef Arg8 As T8)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8}
			dw_.Invoke(args)
			Arg1 = CType(args(0), T1)
			Arg2 = CType(args(1), T2)
			Arg3 = CType(args(2), T3)
			Arg4 = CType(args(3), T4)
			Arg5 = CType(args(4), T5)
			Arg6 = CType(args(5), T6)
			Arg7 = CType(args(6), T7)
			Arg8 = CType(args(7), T8)
		End Sub
	End Class

	Friend Class _RemoteTargetAR(Of T1, T2, T3, T4, T5, T6, T7, T8, T9)
		Inherits _RemoteTarget

		Public Sub New(ByRef dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByRef Arg1 As T1, ByRef Arg2 As T2, ByRef Arg3 As T3, ByRef Arg4 As T4, ByRef Arg5 As T5, ByRef Arg6 As T6,
						  ByRef Arg7 As T7, ByRef Arg8 As T8, ByRef Arg9 As T9)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9}
			dw_.Invoke(args)
			Arg1 = CType(args(0), T1)
			Arg2 = CType(args(1), T2)
			Arg3 = CType(args(2), T3)
			Arg4 = CType(args(3), T4)
			Arg5 = CType(args(4), T5)
			Arg6 = CType(args(5), T6)
			Arg7 = CType(args(6), T7)
			Arg8 = CType(args(7), T8)
			Arg9 = CType(args(8), T9)
		End Sub
	End Class

	Friend Class _RemoteTargetAR(Of T1, T2, T3, T4, T5, T6, T7, T8, T9, T10)
		Inherits _RemoteTarget

		Public Sub New(ByRef dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByRef Arg1 As T1, ByRef Arg2 As T2, ByRef Arg3 As T3, ByRef Arg4 As T4, ByRef Arg5 As T5, ByRef Arg6 As T6,
						  ByRef Arg7 As T7, ByRef Arg8 As T8, ByRef Arg9 As T9, ByRef Arg10 As T10)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10}
			dw_.Invoke(args)
			Arg1 = CType(args(0), T1)
			Arg2 = CType(args(1), T2)
			Arg3 = CType(args(2), T3)
			Arg4 = CType(args(3), T4)
			Arg5 = CType(args(4), T5)
			Arg6 = CType(args(5), T6)
			Arg7 = CType(args(6), T7)
			Arg8 = CType(args(7), T8)
			Arg9 = CType(args(8), T9)
			Arg10 = CType(args(9), T10)
		End Sub
	End Class

	Friend Class _RemoteTargetAR(Of T1, T2, T3, T4, T5, T6, T7, T8, T9,
								 T10, T11)
		Inherits _RemoteTarget

		Public Sub New(ByRef dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByRef Arg1 As T1, ByRef Arg2 As T2, ByRef Arg3 As T3, ByRef Arg4 As T4, ByRef Arg5 As T5, ByRef Arg6 As T6,
						  ByRef Arg7 As T7, ByRef Arg8 As T8, ByRef Arg9 As T9, ByRef Arg10 As T10, ByRef Arg11 As T11)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11}
			dw_.Invoke(args)
			Arg1 = CType(args(0), T1)
			Arg2 = CType(args(1), T2)
			Arg3 = CType(args(2), T3)
			Arg4 = CType(args(3), T4)
			Arg5 = CType(args(4), T5)
			Arg6 = CType(args(5), T6)
			Arg7 = CType(args(6), T7)
			Arg8 = CType(args(7), T8)
			Arg9 = CType(args(8), T9)
			Arg10 = CType(args(9), T10)
			Arg11 = CType(args(10), T11)
		End Sub
	End Class

	Friend Class _RemoteTargetAR(Of T1, T2, T3, T4, T5, T6, T7, T8, T9,
								 T10, T11, T12)
		Inherits _RemoteTarget

		Public Sub New(ByRef dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByRef Arg1 As T1, ByRef Arg2 As T2, ByRef Arg3 As T3, ByRef Arg4 As T4, ByRef Arg5 As T5, ByRef Arg6 As T6,
						  ByRef Arg7 As T7, ByRef Arg8 As T8, ByRef Arg9 As T9, ByRef Arg10 As T10, ByRef Arg11 As T11,
						  ByRef Arg12 As T12)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, Arg12}
			dw_.Invoke(args)
			Arg1 = CType(args(0), T1)
			Arg2 = CType(args(1), T2)
			Arg3 = CType(args(2), T3)
			Arg4 = CType(args(3), T4)
			Arg5 = CType(args(4), T5)
			Arg6 = CType(args(5), T6)
			Arg7 = CType(args(6), T7)
			Arg8 = CType(args(7), T8)
			Arg9 = CType(args(8), T9)
			Arg10 = CType(args(9), T10)
			Arg11 = CType(args(10), T11)
			Arg12 = CType(args(11), T12)
		End Sub
	End Class

	Friend Class _RemoteTargetAR(Of T1, T2, T3, T4, T5, T6, T7, T8, T9,
								 T10, T11, T12, T13)
		Inherits _RemoteTarget

		Public Sub New(ByRef dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByRef Arg1 As T1, ByRef Arg2 As T2, ByRef Arg3 As T3, ByRef Arg4 As T4, ByRef Arg5 As T5, ByRef Arg6 As T6,
						  ByRef Arg7 As T7, ByRef Arg8 As T8, ByRef Arg9 As T9, ByRef Arg10 As T10, ByRef Arg11 As T11,
						  ByRef Arg12 As T12, ByRef Arg13 As T13)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, Arg12, Arg13}
			dw_.Invoke(args)
			Arg1 = CType(args(0), T1)
			Arg2 = CType(args(1), T2)
			Arg3 = CType(args(2), T3)
			Arg4 = CType(args(3), T4)
			Arg5 = CType(args(4), T5)
			Arg6 = CType(args(5), T6)
			Arg7 = CType(args(6), T7)
			Arg8 = CType(args(7), T8)
			Arg9 = CType(args(8), T9)
			Arg10 = CType(args(9), T10)
			Arg11 = CType(args(10), T11)
			Arg12 = CType(args(11), T12)
			Arg13 = CType(args(12), T13)
		End Sub
	End Class

	Friend Class _RemoteTargetAR(Of T1, T2, T3, T4, T5, T6, T7, T8, T9,
								 T10, T11, T12, T13, T14)
		Inherits _RemoteTarget

		Public Sub New(ByRef dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByRef Arg1 As T1, ByRef Arg2 As T2, ByRef Arg3 As T3, ByRef Arg4 As T4, ByRef Arg5 As T5, ByRef Arg6 As T6,
						  ByRef Arg7 As T7, ByRef Arg8 As T8, ByRef Arg9 As T9, ByRef Arg10 As T10, ByRef Arg11 As T11,
						  ByRef Arg12 As T12, ByRef Arg13 As T13, ByRef Arg14 As T14)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, Arg12, Arg13, Arg14}
			dw_.Invoke(args)
			Arg1 = CType(args(0), T1)
			Arg2 = CType(args(1), T2)
			Arg3 = CType(args(2), T3)
			Arg4 = CType(args(3), T4)
			Arg5 = CType(args(4), T5)
			Arg6 = CType(args(5), T6)
			Arg7 = CType(args(6), T7)
			Arg8 = CType(args(7), T8)
			Arg9 = CType(args(8), T9)
			Arg10 = CType(args(9), T10)
			Arg11 = CType(args(10), T11)
			Arg12 = CType(args(11), T12)
			Arg13 = CType(args(12), T13)
			Arg14 = CType(args(13), T14)
		End Sub
	End Class

	Friend Class _RemoteTargetAR(Of T1, T2, T3, T4, T5, T6, T7, T8, T9,
								 T10, T11, T12, T13, T14, T15)
		Inherits _RemoteTarget

		Public Sub New(ByRef dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		Public Sub Invoke(ByRef Arg1 As T1, ByRef Arg2 As T2, ByRef Arg3 As T3, ByRef Arg4 As T4, ByRef Arg5 As T5, ByRef Arg6 As T6,
						  ByRef Arg7 As T7, ByRef Arg8 As T8, ByRef Arg9 As T9, ByRef Arg10 As T10, ByRef Arg11 As T11,
						  ByRef Arg12 As T12, ByRef Arg13 As T13, ByRef Arg14 As T14, ByRef Arg15 As T15)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, Arg12, Arg13, Arg14, Arg15}
			dw_.Invoke(args)
			Arg1 = CType(args(0), T1)
			Arg2 = CType(args(1), T2)
			Arg3 = CType(args(2), T3)
			Arg4 = CType(args(3), T4)
			Arg5 = CType(args(4), T5)
			Arg6 = CType(args(5), T6)
			Arg7 = CType(args(6), T7)
			Arg8 = CType(args(7), T8)
			Arg9 = CType(args(8), T9)
			Arg10 = CType(args(9), T10)
			Arg11 = CType(args(10), T11)
			Arg12 = CType(args(11), T12)
			Arg13 = CType(args(12), T13)
			Arg14 = CType(args(13), T14)
			Arg15 = CType(args(14), T15)
		End Sub
	End Class

	Friend Class _RemoteTargetAR(Of T1, T2, T3, T4, T5, T6, T7, T8, T9,
								 T10, T11, T12, T13, T14, T15,
								 T16)
		Inherits _RemoteTarget

		Public Sub New(ByRef dw As _DelegateWrapper)
			MyBase.New(dw)
		End Sub

		''' <summary>
		''' Slot 48, the last table entry. All 16 slots are copied back in order after the call.
		''' </summary>
		Public Sub Invoke(ByRef Arg1 As T1, ByRef Arg2 As T2, ByRef Arg3 As T3, ByRef Arg4 As T4, ByRef Arg5 As T5, ByRef Arg6 As T6,
						  ByRef Arg7 As T7, ByRef Arg8 As T8, ByRef Arg9 As T9, ByRef Arg10 As T10, ByRef Arg11 As T11,
						  ByRef Arg12 As T12, ByRef Arg13 As T13, ByRef Arg14 As T14, ByRef Arg15 As T15, ByRef Arg16 As T16)
			Dim args() As Object = {Arg1, Arg2, Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, Arg12, Arg13, Arg14, Arg15, Arg16}
			dw_.Invoke(args)
			Arg1 = CType(args(0), T1)
			Arg2 = CType(args(1), T2)
			Arg3 = CType(args(2), T3)
			Arg4 = CType(args(3), T4)
			Arg5 = CType(args(4), T5)
			Arg6 = CType(args(5), T6)
			Arg7 = CType(args(6), T7)
			Arg8 = CType(args(7), T8)
			Arg9 = CType(args(8), T9)
			Arg10 = CType(args(9), T10)
			Arg11 = CType(args(10), T11)
			Arg12 = CType(args(11), T12)
			Arg13 = CType(args(12), T13)
			Arg14 = CType(args(13), T14)
			Arg15 = CType(args(14), T15)
			Arg16 = CType(args(15), T16)
		End Sub
	End Class

#End Region

#End Region

End Module
