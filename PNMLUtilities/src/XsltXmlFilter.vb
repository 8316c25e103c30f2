' Reuses the inherited transform and reparses its output stream as XML.
Imports System.Xml, System.Xml.XPath, System.Xml.Xsl

Public Class XsltXmlFilter

	Inherits Xslt2AnyFilter

	Implements IXMLFilter


	Public Sub New(ByVal xsltUrl As String)

		MyBase.New(xsltUrl)

	End Sub


	Public Function Translate(ByVal rdr As XmlReader) As XmlReader _
		Implements IXMLFilter.Translate

		Return New XmlTextReader(Xml2Any(rdr).BaseStream)

	End Function

End Class
