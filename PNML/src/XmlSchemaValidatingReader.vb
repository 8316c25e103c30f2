' Validates XML against a schema file while it is read and sends problems to an error logger
' instead of raising them. The base constructor picks the validation mode from the schema file's
' extension, loads the schema when the file exists, and wires the validation event to addIssue.
' The derived PNML reader supplies a schema path that is resolved once per process.
Imports System.Xml

Namespace PNML
    Public MustInherit Class XmlSchemaValidatingReader
        Inherits XmlValidatingReader

        ''' <summary>
        ''' Errors go to the main logger and warnings to its non-fatal channel; because a handler is
        ''' attached, the base reader reports validation problems here rather than throwing.
        ''' </summary>
        Private Sub addIssue(ByVal s As Object, ByVal a As Schema.ValidationEventArgs)
            Select Case a.Severity
                Case Schema.XmlSeverityType.Error
                    _errorHandler.Log(a.Message)
                Case Schema.XmlSeverityType.Warning
                    _errorHandler.NonFatal.Log(a.Message)
            End Select

        End Sub

        Protected Sub New(ByVal rdr As XmlReader, ByVal schemaUri As String, ByVal errorHandler As PNMLUtilities.ErrorLogger)
            MyBase.New(rdr)
            Dim s As String
            Dim xms As Schema.XmlSchemaCollection
            ' With no resolver, external resources referenced by the input are not fetched.
            XmlResolver = Nothing
            _errorHandler = errorHandler
            If _errorHandler Is Nothing Then _errorHandler = New PNMLUtilities.ErrorLogger("validating XML input against XML schema")
            ' An empty or absent schema path does not stop reading; it is logged as non-fatal and
            ' validation is switched off.
            If schemaUri = "" Then
                _errorHandler.NonFatal.Log("cannot verify XML syntax, missing XML schema")
                ValidationType = System.Xml.ValidationType.None
            ElseIf Not System.IO.File.Exists(schemaUri) Then
                _errorHandler.NonFatal.Log("cannot verify XML syntax, missing XML schema '" + schemaUri + "'")
                ValidationType = System.Xml.ValidationType.None
            Else
                ' The extension is lowercased, so '.XSD' selects schema validation just as '.xsd'
                ' does.
                s = System.IO.Path.GetExtension(schemaUri).ToLower
                If s = ".xsd" Then
                    ValidationType = System.Xml.ValidationType.Schema
                ElseIf s = ".xdr" Then
                    ValidationType = System.Xml.ValidationType.XDR
                Else
                    _errorHandler.NonFatal.Log("Cannot verify XML syntax, unrecognized extension for XML schema '" + schemaUri + "'")
                    ValidationType = System.Xml.ValidationType.None
                End If
                ' The schema is added to Schemas whenever the file exists, even when its extension
                ' left validation off.
                xms = New System.Xml.Schema.XmlSchemaCollection
                xms.Add("", schemaUri)
                Schemas.Add(xms)
            End If
            AddHandler ValidationEventHandler, AddressOf addIssue

        End Sub

        Private _errorHandler As PNMLUtilities.ErrorLogger

    End Class

    Public Class PnmlValidatingReader
        Inherits XmlSchemaValidatingReader
        Private Shared fullPathToSchema As String

        Shared Sub New()
            Try
                ' The schema is looked for under the installation first, then under a PNML
                ' subfolder; if the second lookup also fails, the exception escapes the shared
                ' constructor and the type cannot be used.
                fullPathToSchema = PNMLUtilities.Installation.FullPathToFile("XMLSchema\Yasper_EPNML_1_1_4.xsd")
            Catch ex As PNMLUtilities.InstallationException
                fullPathToSchema = PNMLUtilities.Installation.FullPathToFile("PNML\XMLSchema\Yasper_EPNML_1_1_4.xsd")
            End Try

        End Sub

        Public Sub New(ByVal rdr As XmlTextReader, ByVal errorHandler As PNMLUtilities.ErrorLogger)
            MyBase.New(rdr, fullPathToSchema, errorHandler)

        End Sub

    End Class

End Namespace
