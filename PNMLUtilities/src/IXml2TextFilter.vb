Imports System.IO
Imports System.Xml

''' <summary>
''' For optional rendering expressions instead of xml
''' </summary>
Public Interface IXml2TextFilter
    ''' <summary>
    ''' parse next portion of xml and translate it to binary array (string)
    ''' The array length returned must be zero when end of parameter rdr is reached. 
    ''' </summary>
    ''' <remarks>
    ''' The reader rdr is positionned just before xml that must be converted
    ''' and will be positionned to next portion of xml to parse on return
    ''' The return array is then concatenated in some way with the previous array 
    ''' </remarks>
    Function Xml2Any(ByVal rdr As XmlReader) As BinaryReader
End Interface
