Imports System.Xml
Imports PNML
Imports PNMLIO
Imports PNMLUtilities
Imports System.IO

''' <summary>Provides the means to execute pnml2pnml command-line tool</summary>
''' <include file='Doc.xml' path='doc/pnml2pnml/*' />
Public Module Main
    ''' <summary>Entry point of the command-line tool</summary>
    <STAThread()> _
    Sub Main()
        Try
            ' The arguments as the runtime parsed them, past the program itself, so a quoted name
            ' holding a space stays whole. With no arguments standard input is read.
            Dim args As String() = Environment.GetCommandLineArgs().Skip(1).ToArray()
            If args.Length = 0 Then
                ' Read PNML from standard input
                convertPnmlFromStdInput()
            Else
                ' Read files in the argument list
                Dim file As String
                For Each file In args
                    ' Redirecting Console.In lets each file reuse the same routine; a file that
                    ' cannot be opened is reported like an unreadable one, and the next file follows.
                    Try
                        Console.SetIn(New StreamReader(file))
                    Catch ex As Exception
                        Console.Error.WriteLine("Problems reading the input: " + ex.Message)
                        Continue For
                    End Try
                    convertPnmlFromStdInput()
                Next
            End If
        Catch ex As Exception
            Console.Error.WriteLine("Fatal error: " + ex.Message)
        End Try
    End Sub

    ''' <summary>Load PNML from standard input and convert it <br />
    ''' into standard Xml which it prints in the standard output.
    ''' </summary>
    ''' <include file='Doc.xml' path='doc/convertPnmlFromStdInput/*' />
    Sub convertPnmlFromStdInput()
        Dim pnmlDoc As PNML.PNMLDocument
        Try
            pnmlDoc = PNMLIO.PNMLIO.Import(New XmlTextReader(Console.In), Nothing)
        Catch ex As Exception
            ' A read failure skips only this document, so later files still convert.
            Console.Error.WriteLine("Problems reading the input: " + ex.Message)
            Exit Sub
        End Try

        If Not pnmlDoc Is Nothing Then
            Dim writer As New XmlTextWriter(Console.OpenStandardOutput, System.Text.Encoding.UTF8)
            writer.Formatting = Formatting.Indented

            PNMLIO.PNMLIO.Export(pnmlDoc, writer, Nothing)
            ' Close flushes the buffered markup to the output.
            writer.Close()
        End If
    End Sub
End Module
