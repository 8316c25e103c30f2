' Base of every output converter: it reads one PNML net from standard input, optionally applies a
' named edit operation to the whole net, and hands the result to the subclass's ToStdout.
' Outputting maps an output type name to a converter instance.
Imports System.Xml
Imports PNML
Imports PNMLIO
Imports PNMLManagers

Public MustInherit Class PnmlConverter
   Private editOperations As New PNMLRecursiveNetManager(New PNMLEditor())

   ' c/f Pnml2Any singletons:
   Public Shared ReadOnly Property Outputting(ByVal ext As String) As PnmlConverter
      Get
         ' Each Static instance is created on first request and returned again afterwards; any
         ' name not listed falls through to the bitmap converter.
         Select Case ext
            Case "pnml"
               Static pc As New Pnml2PnmlConverter()
               Return pc
            Case "pim"
               Static pm As New Pnml2PimConverter()
               Return pm
            Case "cpn"
               Static cpnm As New Pnml2Cpn6Converter()
               Return cpnm
            Case "emf"
               Static mfc As New Pnml2MetafileConverter(MetafileType.EmfPlusDual)
               Return mfc
            Case "lola"
               Static lolac As New pnml2lolaConverter()
               Return lolac
         End Select
         Static bitMapc As New Pnml2BitmapConverter(ext)
         Return bitMapc
      End Get
   End Property

   Public Sub ConvertedStdinToStdout(Optional ByVal operation As String = Nothing)
      Dim doc As PNMLDocument

      Try
         doc = PNMLIO.PNMLIO.Import(New XmlTextReader(Console.In), Nothing)
      Catch ex As Exception
         ' Unreadable input ends this conversion with no output.
         Console.Error.WriteLine("Fatal: problems reading the input: " + ex.Message)
         Return
      End Try

      If operation IsNot Nothing Then
         Try
            editOperations.Apply(operation, doc.ContentAsSelection)
         Catch ex As Exception
            ' A failed operation only warns; the document is still written below.
            Console.Error.WriteLine("Warning: problems applying the operation '" + _
               operation + "': " + ex.Message)
         End Try
      End If

      If doc IsNot Nothing Then
         Me.ToStdout(doc)
      End If
   End Sub

   Protected MustOverride Sub ToStdout(ByVal doc As PNMLDocument)

   Public MustOverride ReadOnly Property MimeType() As String
End Class
