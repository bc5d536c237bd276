' Sends a SOAP-wrapped printer command to the printer's CGI endpoint as an asynchronous HTTP POST,
' then polls the request from a Windows Forms timer until it completes or a tick limit is reached.
' The caller sets host, device id, timeout and body, must hand over a DOM with setDOM before the
' reply arrives, and then calls Send. The result comes back through anEvent: 0 for timeout, 1 for
' reply loaded, 2 for no DOM set and 3 for empty reply.
Imports MSXML2
Imports System.Runtime.InteropServices
Imports System.Threading

Namespace FiscalPrint
Public Class fiscalprint
	Private WithEvents Timer1 As System.Windows.Forms.Timer
	Dim XMLHttpRequest As XMLHTTP60
	Private WithEvents XMLDom As DOMDocument60
	Dim Host As String = "192.168.0.2"
	Dim DevId As String = "local_printer"
	''' <summary>
	''' Used in two ways: it is sent as the timeout query parameter, and Timer1_Tick uses it as the
	''' number of unfinished polls allowed before it aborts.
	''' </summary>
	Dim Timeout As Integer = 500
	Dim cnt_timeout As Integer = 0
	Dim DataToSend As String = "<?xml version=""1.0"" encoding=""utf-8""?><s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Body><printerCommand><Printer Num=""1"" /><queryPrinterStatus /></printerCommand></s:Body></s:Envelope>"
	Dim outDOM As DOMDocument60 = Nothing
	Public Event anEvent(ByVal evNum As Integer)
	Sub New()
	End Sub
    Sub setHost(ByVal l_host As String)
        If l_host Is Nothing Then
            l_host = "10.0.2.2"
        End If
        Host = l_host
    End Sub
	Sub setDevId(ByVal l_devid As String)
		If l_devid Is Nothing Then
			l_devid = "local_printer"
		End If
		DevId = l_devid
	End Sub
	Sub setTimeout(ByVal l_tout As Integer)
		' For an Integer, comparing with Nothing tests for zero, so passing 0 gives 10000.
		If l_tout = Nothing Then
			l_tout = 10000
		End If
		Timeout = l_tout
	End Sub
	''' <summary>
	''' Because data is ByRef, a Nothing argument is also replaced by the default command in the
	''' caller's variable.
	''' </summary>
	Sub setDataToSend(ByRef data As String)
		If data Is Nothing Then
			data = "<printerCommand><Printer Num=""1"" /><queryPrinterStatus /></printerCommand>"
		End If
		DataToSend = "<?xml version=""1.0"" encoding=""utf-8""?><s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Body>" & data & "</s:Body></s:Envelope>"
	End Sub
	Function getDOM(ByRef data As String) As Object
		If outDOM Is Nothing Then
			MsgBox("getDOM must be called in event handler on success")
			Return Nothing
		End If
		Return outDOM
	End Function
	Sub setDOM(ByRef mydom As DOMDocument60)
		If mydom Is Nothing Then
			MsgBox("dom must not be Nothing")
		Else
			outDOM = mydom
		End If
	End Sub
	Sub Send()
		If XMLHttpRequest IsNot Nothing Then
			XMLHttpRequest = Nothing
		End If
		If Timer1 IsNot Nothing Then
			Timer1.Dispose()
		End If
		Timer1 = New System.Windows.Forms.Timer()
		Timer1.Interval = 1
		cnt_timeout = 0
		Timer1.Start()
		XMLHttpRequest = New XMLHTTP60
		Dim surl As String = "http://" & Host & "/cgi-bin/fpmate.cgi?devid=" & DevId & "&timeout=" & Timeout
		' True opens the request asynchronously, so send returns at once and the timer does the
		' waiting.
		XMLHttpRequest.open("POST", surl, True)
		XMLHttpRequest.setRequestHeader("Content-Type", "text/xml; charset=UTF-8")
		XMLHttpRequest.setRequestHeader("If-Modified-Since", "Thu, 01 Jan 1970 00:00:00 GMT")
		XMLHttpRequest.setRequestHeader("SOAPAction", """")
		XMLHttpRequest.send(DataToSend)
	End Sub
	Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
		Debug.Print(XMLHttpRequest.readyState)
		If XMLHttpRequest.readyState = 4 Then
			Timer1.Stop()
			If outDOM Is Nothing Then
				MsgBox("dom must be set")
				RaiseEvent anEvent(2)
			Else
				outDOM.loadXML(XMLHttpRequest.responseText)
				' A document that serializes to an empty string counts as no reply and raises 3
				' instead of 1.
				If outDOM.xml = "" Then
					MsgBox("empty response")
					RaiseEvent anEvent(3)
					Exit Sub
				End If
				RaiseEvent anEvent(1)
			End If
		Else
			cnt_timeout += 1
			' Counts ticks, not milliseconds: each tick that finds the request unfinished adds
			' one, so with Timeout 500 the request is aborted on the 500th such tick.
			If cnt_timeout = Timeout Then
				Timer1.Stop()
				XMLHttpRequest.abort()
				RaiseEvent anEvent(0)
			End If
		End If
	End Sub
End Class
End Namespace
