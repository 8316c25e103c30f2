Imports System.IO
Imports System.Xml

Namespace PNMLIO

    ''' <summary>
    ''' Reads and writes PNML documents for the programs, through XMLHandler.
    ''' </summary>
    Public Class PNMLIO

        ''' <summary>
        ''' Reads one document. Throws with the reasons XMLHandler logged when the input is not
        ''' PNML that it can read.
        ''' </summary>
        Public Shared Function Import(ByVal rdr As XmlTextReader, ByVal filter As PNMLUtilities.IXMLFilter) As PNML.PNMLDocument
            Dim log As New PNMLUtilities.ErrorLogger("reading PNML")
            Dim doc As PNML.PNMLDocument = New PNML.XMLHandler(log).ImportPNML(rdr, filter)
            If doc Is Nothing Then Throw New Exception(log.ToString())
            Return doc
        End Function

        Public Shared Sub Export(ByVal doc As PNML.PNMLDocument, ByVal writer As XmlTextWriter, ByVal errorHandler As PNMLUtilities.ErrorLogger)
            Dim handler As New PNML.XMLHandler(errorHandler)
            handler.ExportPNML(doc, writer)
        End Sub

    End Class

End Namespace
