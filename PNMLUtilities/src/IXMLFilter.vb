Imports System.Xml

''' <summary>
''' For optional rendering expressions instead of xml
''' </summary>
Public Interface IXMLFilter
    ''' <summary>
    ''' Returns a reader over the filtered XML instead of the input.
    ''' </summary>
    Function Translate(ByVal rdr As XmlReader) As XmlReader
End Interface
