' Declares for COM interop the part of the MSXML IXMLHTTPRequest interface that the printer class
' calls. The Guid and each DispId bind a member to the COM interface, so they must not change.
Imports System.Runtime.InteropServices
Namespace MSXML2
<ComImportAttribute(), TypeIdentifierAttribute(), GuidAttribute("ED8C108D-4349-11D2-91A4-00C04F7969E8")> _
Public Interface IXMLHTTPRequest
   ''' <summary>
   ''' The optional arguments are marshalled as VARIANTs, and fiscalprint passes True for varAsync.
   ''' </summary>
   <DispIdAttribute(1)> _
   Sub open(<InAttribute(),MarshalAsAttribute(UnmanagedType.BStr)> _
   ByVal bstrMethod As String, _
   <InAttribute(),MarshalAsAttribute(UnmanagedType.BStr)> _
   ByVal bstrUrl As String, _
   <InAttribute(),MarshalAsAttribute(UnmanagedType.Struct)> _
   Optional ByVal varAsync As Object = Nothing, _
   <InAttribute(),MarshalAsAttribute(UnmanagedType.Struct)> _
   Optional ByVal bstrUser As Object = Nothing, _
   <InAttribute(),MarshalAsAttribute(UnmanagedType.Struct)> _
   Optional ByVal bstrPassword As Object = Nothing)
   <DispIdAttribute(2)> _
   Sub setRequestHeader(<InAttribute(),MarshalAsAttribute(UnmanagedType.BStr)> _
   ByVal bstrHeader As String, _
   <InAttribute(),MarshalAsAttribute(UnmanagedType.BStr)> _
   ByVal bstrValue As String)
   <DispIdAttribute(5)> _
   Sub send(<InAttribute(),MarshalAsAttribute(UnmanagedType.Struct)> _
   Optional ByVal varBody As Object = Nothing)
   <DispIdAttribute(6)> _
   Sub abort()
   <DispIdAttribute(10)> _
   ReadOnly Property responseText() As <MarshalAsAttribute(UnmanagedType.BStr)> String
   ''' <summary>
   ''' The tick handler polls this value, and 4 means the request has completed.
   ''' </summary>
   <DispIdAttribute(13)> _
   ReadOnly Property readyState() As Integer
End Interface
End Namespace
