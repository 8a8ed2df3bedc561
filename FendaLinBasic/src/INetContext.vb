' COM interface bound through IUnknown under a fixed GUID. Its methods exchange BSTR strings and
' interface pointers, and INetType methods take this context back as an argument.
Imports System.Runtime.InteropServices

<ComImport(), Guid("B20ABCFC-3858-1110-8F7F-0000861EF01D"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface INetContext
  Sub AddSystemAssemblies(<[In]> UseWpf As Boolean)
  Sub AttachParent(<[In]><MarshalAs(UnmanagedType.Interface)> ParentContext As INetContext)
  Function AddAssembly(<[In]> system As Boolean, <[In]> user As Int16, <[In]><MarshalAs(UnmanagedType.Interface)> AssemblyBox As INetBox) As Boolean
  Function AddImport(<[In]><MarshalAs(UnmanagedType.BStr)> Prefix As String) As Boolean
  Function NetNames(<[In]> Flags As Int32, <[In]><MarshalAs(UnmanagedType.BStr)> Prefix As String) As <MarshalAs(UnmanagedType.BStr)> String
  ''' <summary>
  ''' Matches is in/out, so the caller's value goes in and the implementation's value is copied
  ''' back.
  ''' </summary>
  Function ResolveNetType(<[In]><MarshalAs(UnmanagedType.BStr)> Name As String, <[In]><Out> ByRef Matches As Int32) As <MarshalAs(UnmanagedType.Interface)> INetType
  Sub ClearCaches()
  Function GAC() As <MarshalAs(UnmanagedType.BStr)> String
End Interface
