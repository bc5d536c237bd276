' Stand-in for the fiscal printer, a device that can't be had here. It listens on 127.0.0.1 at the
' port given as its argument and answers each POST to /cgi-bin/fpmate.cgi with a SOAP envelope
' whose response element carries the request's devid and the commands of the request's SOAP Body.
' A body that is not XML gets an empty reply. It does no fiscal work.
Public Module Printer
	Sub Main(ByVal args As String())
		Serve(Listen(CInt(args(0))))
	End Sub

	Function Listen(ByVal port As Integer) As HttpListener
		Dim listener As New HttpListener()
		listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
		listener.Start()
		Return listener
	End Function

	Sub Serve(ByVal listener As HttpListener)
		Do
			Dim context As HttpListenerContext = listener.GetContext()
			Dim body As String
			Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
				body = reader.ReadToEnd()
			End Using
			Console.WriteLine(context.Request.HttpMethod & " " & context.Request.RawUrl & " " & body)
			Dim reply As String = ""
			If context.Request.Url.AbsolutePath = "/cgi-bin/fpmate.cgi" Then
				reply = Answer(context.Request.QueryString("devid"), body)
			Else
				context.Response.StatusCode = 404
			End If
			Dim data As Byte() = Encoding.UTF8.GetBytes(reply)
			context.Response.ContentType = "text/xml; charset=utf-8"
			context.Response.OutputStream.Write(data, 0, data.Length)
			context.Response.Close()
		Loop
	End Sub

	Function Answer(ByVal devid As String, ByVal body As String) As String
		Dim request As New XmlDocument()
		Try
			request.LoadXml(body)
		Catch ex As XmlException
			Return ""
		End Try
		Dim soap As New XmlNamespaceManager(request.NameTable)
		soap.AddNamespace("s", "http://schemas.xmlsoap.org/soap/envelope/")
		Dim commands As XmlNode = request.SelectSingleNode("/s:Envelope/s:Body", soap)
		Return "<?xml version=""1.0"" encoding=""utf-8""?><s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Body><response devid=""" &
			Security.SecurityElement.Escape(devid) & """>" & If(commands Is Nothing, "", commands.InnerXml) & "</response></s:Body></s:Envelope>"
	End Function
End Module
