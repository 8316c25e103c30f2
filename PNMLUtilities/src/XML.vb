' Namespace helpers: RootNamespaceManager builds a manager from the namespaces declared on a
' document's root, and TextReaderFromReader detaches the current element into a standalone reader.
Imports System.Xml
Imports System.IO
Public Module XML

	Public Class FixedNamespaceManager

		Inherits XmlNamespaceManager

		Public Sub New()
			MyBase.New(New NameTable)
		End Sub

		Public Overrides Function HasNamespace(ByVal pfx As String) As Boolean

			' Answers only for prefixes the manager yields when enumerated and consults the base
			' lookup just for those.
			For Each p As String In Me
				If p = pfx Then Return MyBase.HasNamespace(p)
			Next
			Return False

		End Function


		Public Overrides Function LookupNamespace(ByVal pfx As String) As String

			For Each p As String In Me
				If p = pfx Then Return MyBase.LookupNamespace(p)
			Next
			Return Nothing

		End Function


		Public Overrides Function LookupPrefix(ByVal ns As String) As String

			For Each p As String In Me
				If MyBase.LookupNamespace(p) = ns Then Return p
			Next
			Return Nothing

		End Function

	End Class

	Public Function TextReaderFromReader(ByVal rdr As XmlReader) As XmlTextReader


		rdr.MoveToContent()
		' Buffers the element's markup as a string, so the source reader can be closed at once.
		TextReaderFromReader = New XmlTextReader(New StringReader(rdr.ReadOuterXml))
		rdr.Close()

	End Function


	Public Function RootNamespaceManager(ByVal xdoc As XmlDocument) As XmlNamespaceManager

		Static sep() As Char = {":"c}
		Dim myRoot As XmlNode = xdoc.DocumentElement
		RootNamespaceManager = New FixedNamespaceManager

		Dim defaultNS As String = myRoot.NamespaceURI

		' Registers the root's own namespace under whatever prefix it carries there, which covers
		' an unprefixed default namespace.
		RootNamespaceManager.AddNamespace(myRoot.GetPrefixOfNamespace(defaultNS), defaultNS)

		For Each xa As XmlAttribute In myRoot.Attributes
			Dim components() As String = xa.Name.Split(sep)
			' Only prefixed declarations split into two parts, e.g. "xmlns:pn" gives xmlns and pn.
			If components.Length = 2 AndAlso components(0) = "xmlns" Then
				RootNamespaceManager.AddNamespace(components(1), xa.Value)
			End If
		Next

	End Function

End Module
