' Runs fiscalprint's jobs against the printer stand-in, or a silent listener, on 127.0.0.1.
Public Class FiscalPrintTests
	Private Shared ReadOnly Port As Integer = StartPrinter()

	Private Shared Function FreePort() As Integer
		Dim probe As New TcpListener(IPAddress.Loopback, 0)
		probe.Start()
		' Binding port 0 lets the system pick an unused port; the probe is stopped at once so
		' Printer.Listen can bind that number.
		FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
		probe.Stop()
	End Function

	Private Shared Function StartPrinter() As Integer
		Dim free As Integer = FreePort()
		Dim listener As HttpListener = Printer.Listen(free)
		' Serve loops forever, so it runs on a background thread that won't keep the test process
		' alive.
		Call New Threading.Thread(Sub() Printer.Serve(listener)) With {.IsBackground = True}.Start()
		Return free
	End Function

	Private Shared Function NewPrinter(ByVal port As Integer, ByVal command As String) As FiscalPrint.fiscalprint
		Dim fp As New FiscalPrint.fiscalprint()
		fp.setHost("127.0.0.1:" & port)
		fp.setDevId("dev7")
		fp.setTimeout(3000)
		fp.setDataToSend(command)
		Return fp
	End Function

	' Sends and pumps messages until anEvent, closing each message box that the library opens.
	Private Shared Function Raised(ByVal fp As FiscalPrint.fiscalprint) As Integer
		' -1 means no event yet, since the tests expect event numbers 0 to 3.
		Dim evNum As Integer = -1
		AddHandler fp.anEvent, Sub(n) evNum = n
		Dim closer As New Timer With {.Interval = 200}
		AddHandler closer.Tick, Sub() If Application.OpenForms.Count > 0 Then Application.OpenForms(0).Close()
		closer.Start()
		fp.Send()
		Dim deadline As Date = Date.Now.AddSeconds(30)
		' The message pump keeps fiscalprint's timer ticking; the 30-second deadline turns a
		' missing event into -1 and a failed assert instead of a hang.
		Do While evNum = -1 AndAlso Date.Now < deadline
			Application.DoEvents()
			Threading.Thread.Sleep(1)
		Loop
		closer.Stop()
		Return evNum
	End Function

	Private Shared Function Reply(ByVal fp As FiscalPrint.fiscalprint) As String
		fp.setDOM(New MSXML2.DOMDocument60())
		Assert.Equal(1, Raised(fp))
		Return fp.getDOM(Nothing).xml
	End Function

	<Fact>
	Public Sub ReplyLoadsTheAnswerToTheCommandIntoTheDom()
		Assert.Contains("<response devid=""dev7""><printerCommand><printNormal /></printerCommand></response>",
			Reply(NewPrinter(Port, "<printerCommand><printNormal /></printerCommand>")))
	End Sub

	<Fact>
	Public Sub NothingCommandSendsTheStatusQuery()
		Dim fp As FiscalPrint.fiscalprint = NewPrinter(Port, "<other />")
		Dim command As String = Nothing
		' The test expects setDataToSend to fill a Nothing argument with the status query, so the
		' argument must be passed by reference.
		fp.setDataToSend(command)
		Assert.Equal("<printerCommand><Printer Num=""1"" /><queryPrinterStatus /></printerCommand>", command)
		Assert.Contains("<response devid=""dev7"">" & command & "</response>", Reply(fp))
	End Sub

	' The silent listener also shows where the request went.
	<Fact>
	Public Sub NoAnswerTimesOutAfterTimeoutTicks()
		' This listener accepts connections but never reads or answers, so only the timeout can
		' end the job.
		Dim silent As New TcpListener(IPAddress.Loopback, 0)
		silent.Start()
		Dim fp As FiscalPrint.fiscalprint = NewPrinter(CType(silent.LocalEndpoint, IPEndPoint).Port, Nothing)
		fp.setTimeout(300)
		fp.setDOM(New MSXML2.DOMDocument60())
		Dim started As Date = Date.Now
		Assert.Equal(0, Raised(fp))
		Assert.True(Date.Now - started >= TimeSpan.FromMilliseconds(300))
		Using client As TcpClient = silent.AcceptTcpClient(), reader As New StreamReader(client.GetStream())
			' The request line shows that devid and the timeout value travel in the query string.
			Assert.Equal("POST /cgi-bin/fpmate.cgi?devid=dev7&timeout=300 HTTP/1.1", reader.ReadLine())
		End Using
		silent.Stop()
	End Sub

	<Fact>
	Public Sub NoDomRaisesTwo()
		' No setDOM call here, and the library is expected to raise 2.
		Assert.Equal(2, Raised(NewPrinter(Port, Nothing)))
	End Sub

	<Fact>
	Public Sub ReplyThatIsNotXmlRaisesThree()
		' The first test shows the command is sent inside the SOAP Body, so here the body isn't
		' well formed, Answer replies with empty text, and loadXML rejects it.
		Dim fp As FiscalPrint.fiscalprint = NewPrinter(Port, "<unclosed>")
		fp.setDOM(New MSXML2.DOMDocument60())
		Assert.Equal(3, Raised(fp))
	End Sub
End Class
