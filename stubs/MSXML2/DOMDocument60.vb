' Stand-in for MSXML's COM class DOMDocument60, which can't be had here: it holds the document
' in System.Xml.
Namespace MSXML2
Public Class DOMDocument60
	Private document As New XmlDocument()

	' Text that is empty or not well formed leaves an empty document and returns False.
	Public Function loadXML(ByVal bstrXML As String) As Boolean
		Try
			document.LoadXml(bstrXML)
			Return True
		Catch ex As XmlException
			document = New XmlDocument()
			Return False
		End Try
	End Function

	Public ReadOnly Property xml() As String
		Get
			Return document.OuterXml
		End Get
	End Property
End Class
End Namespace
