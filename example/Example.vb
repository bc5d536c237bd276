' A caller of FiscalPrint.fiscalprint: sends one printer command, prints the event's number and the
' reply, and ends. Arguments: the printer's host (such as 127.0.0.1:8765) and, optionally, the
' printer command; without it the library sends its status query.
Module Example
	Private WithEvents printer As New FiscalPrint.fiscalprint()

	Sub Main(ByVal args As String())
		printer.setHost(args(0))
		printer.setDevId("local_printer")
		printer.setTimeout(10000)
		printer.setDataToSend(If(args.Length > 1, args(1), Nothing))
		printer.setDOM(New MSXML2.DOMDocument60())
		printer.Send()
		' fiscalprint's timer ticks only inside a message loop.
		Application.Run()
	End Sub

	Private Sub printer_anEvent(ByVal evNum As Integer) Handles printer.anEvent
		Console.WriteLine("event " & evNum)
		Console.WriteLine(printer.getDOM(Nothing).xml)
		Application.Exit()
	End Sub
End Module
