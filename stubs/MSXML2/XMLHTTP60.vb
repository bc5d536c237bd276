' Stand-in for MSXML's COM class XMLHTTP60, which can't be had here: it does the request with
' .NET's own HttpWebRequest and, when opened asynchronously, runs it on a background thread.
Namespace MSXML2
Public Class XMLHTTP60
	Implements IXMLHTTPRequest
	Private request As HttpWebRequest
	Private asynchronous As Boolean
	Private state As Integer
	Private text As String = ""

	Public Sub open(ByVal bstrMethod As String, ByVal bstrUrl As String, Optional ByVal varAsync As Object = Nothing, Optional ByVal bstrUser As Object = Nothing, Optional ByVal bstrPassword As Object = Nothing) Implements IXMLHTTPRequest.open
		request = CType(WebRequest.Create(bstrUrl), HttpWebRequest)
		request.Method = bstrMethod
		asynchronous = varAsync Is Nothing OrElse CBool(varAsync)
		text = ""
		state = 1
	End Sub

	' HttpWebRequest takes these two headers only through its own properties.
	Public Sub setRequestHeader(ByVal bstrHeader As String, ByVal bstrValue As String) Implements IXMLHTTPRequest.setRequestHeader
		Select Case bstrHeader.ToLowerInvariant()
			Case "content-type"
				request.ContentType = bstrValue
			Case "if-modified-since"
				request.IfModifiedSince = Date.Parse(bstrValue)
			Case Else
				request.Headers(bstrHeader) = bstrValue
		End Select
	End Sub

	Public Sub send(Optional ByVal varBody As Object = Nothing) Implements IXMLHTTPRequest.send
		Dim body As Byte() = Encoding.UTF8.GetBytes(CStr(If(varBody, "")))
		If asynchronous Then
			Call New Threading.Thread(Sub() Transfer(body)) With {.IsBackground = True}.Start()
		Else
			Transfer(body)
		End If
	End Sub

	' A failed request ends in state 4 too, with the body of the error reply if there is one.
	Private Sub Transfer(ByVal body As Byte())
		Dim response As WebResponse = Nothing
		Try
			If body.Length > 0 Then
				Using stream As Stream = request.GetRequestStream()
					stream.Write(body, 0, body.Length)
				End Using
			End If
			response = request.GetResponse()
		Catch ex As WebException
			response = ex.Response
		End Try
		If response IsNot Nothing Then
			Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
				text = reader.ReadToEnd()
			End Using
			response.Close()
		End If
		state = 4
	End Sub

	Public Sub abort() Implements IXMLHTTPRequest.abort
		request.Abort()
	End Sub

	Public ReadOnly Property responseText() As String Implements IXMLHTTPRequest.responseText
		Get
			Return text
		End Get
	End Property

	Public ReadOnly Property readyState() As Integer Implements IXMLHTTPRequest.readyState
		Get
			Return state
		End Get
	End Property
End Class
End Namespace
