' Command-line entry point. Options choose an output format and an optional edit operation, and
' every other argument is taken as an input file. The format picks one converter. That converter
' then reads each existing input file in turn, by redirecting standard input to it, or reads
' standard input itself when no file was given.
Imports System.Reflection
Imports System.IO

Public Module Main
   <STAThread()> _
   Public Sub Main()
      Try
         ' The arguments as the runtime parsed them, past the program itself, so a quoted file path
         ' containing a space stays one argument. Empty arguments are skipped.
         Dim args As String() = Environment.GetCommandLineArgs().Skip(1).ToArray()
         Dim pnmlFilesProvided As ArrayList = New ArrayList()
         ' Without a type option the output format is PNML.
         Dim outputType As String = "pnml"
         Dim op As String = ""
         For Each s As String In args
            If s.Length <> 0 Then
               If s.StartsWith("/") OrElse s.StartsWith("-") Then
                  Dim opt As String = s.Substring(1)
                  ' The whole option is lowercased before its value is taken, so '-Type=PNG'
                  ' selects 'png'.
                  If opt.ToLower().StartsWith("type=") Then
                     outputType = opt.ToLower().Substring(5)
                  ElseIf opt.ToLower().StartsWith("operation=") Then
                     op = opt.ToLower().Substring(10)
                  Else
                     ' Any other option prints usage and ends the run before anything is
                     ' converted.
                     Console.WriteLine("Usage: {0} [type=<format>] [operation=<operation] [inputfile]", Assembly.GetEntryAssembly().GetName().Name)
                     Return
                  End If
               Else
                  ' File name(s) provided
                  pnmlFilesProvided.Add(s)
               End If
            End If
         Next
         ' Assign deprecated (?) operation synonym:
         Select Case op.ToLower()
            Case "make_caseless"
               op = "change to case insensitive"
         End Select
         Dim conv As PnmlConverter = PnmlConverter.Outputting(outputType)
         If conv Is Nothing Then
            Console.Error.WriteLine("Fatal error: no converter defined for the file type defined by extension " + outputType)
            Return
         End If
         If pnmlFilesProvided.Count = 0 Then
            conv.ConvertedStdinToStdout(op)
         Else
            For Each f As String In pnmlFilesProvided
               If Not File.Exists(f) Then
                  Console.Error.WriteLine("Warning: file '" + f + "' does not exist, ignored")
               Else
                  ' The converter always reads Console.In, so each file is made standard input
                  ' before its conversion.
                  Console.SetIn(New StreamReader(f))
                  conv.ConvertedStdinToStdout(op)
               End If
            Next
         End If
      Catch ex As Exception
         Console.Error.WriteLine("Fatal error: " + ex.Message)
      End Try
   End Sub

End Module
