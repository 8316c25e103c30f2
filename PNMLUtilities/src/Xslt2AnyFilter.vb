' Loads an XSLT stylesheet, located through Installation.FullPathToFile, at construction. Xml2Any
' runs it over XML input and returns the raw output through a BinaryReader over a memory stream.
Imports System.Xml, System.Xml.XPath, System.Xml.Xsl, System.IO

Public Class Xslt2AnyFilter

	Implements IXml2TextFilter


	Private _xsltProc As XslTransform
	Private Shared urlResolver As New System.Xml.XmlUrlResolver()


	Public Sub New(ByVal xsltUrl As String)

		_xsltProc = New XslTransform
		_xsltProc.Load( Installation.FullPathToFile(xsltUrl))

	End Sub


	Public Function Xml2Any(ByVal rdr As XmlReader) As BinaryReader _
		Implements IXml2TextFilter.Xml2Any

		Dim xpathd As New XPathDocument(rdr)
		Dim navig As XPathNavigator = xpathd.CreateNavigator
		Dim strm As New MemoryStream


		_xsltProc.Transform(navig, New XsltArgumentList, strm, urlResolver)

		' Rewinds so the reader starts at the output's first byte.
		strm.Position = 0

		Return New BinaryReader(strm)

	End Function

End Class
