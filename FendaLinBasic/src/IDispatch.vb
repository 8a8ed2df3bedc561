Imports System.Runtime.InteropServices

''' <summary>
''' COM's IDispatch, of which only the first two slots are called.
''' </summary>
<ComImport(), Guid("00020400-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Friend Interface IDispatch
  <PreserveSig> Function GetTypeInfoCount(<Out> ByRef Count As UInteger) As Int32
  <PreserveSig> Function GetTypeInfo(<[In]> Index As UInteger, <[In]> Lcid As Int32, <Out> ByRef TypeInfo As IntPtr) As Int32
End Interface
