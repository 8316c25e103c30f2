' Maps file extensions and format descriptions to the GDI+ image encoders installed on the system.
' The three lookups are filled together by initialize. Each entry point that reads them first
' calls initialize if _extension2encoder is still Nothing. ImageFormat turns an extension into an
' encoder and then into that encoder's ImageFormat. OutputFormatFilter turns the
' description-to-pattern lookup into a file-dialog filter string.
Imports System.Drawing.Imaging

Public Module Utilities

    Private _extension2encoder As Specialized.HybridDictionary   'from extension: encoder_class
    Private _name2extensions As Specialized.HybridDictionary     'from name: file_extensions
    Private _name2imageformat As Specialized.HybridDictionary    'from name: ImageFormat

    Private Sub initialize()
        _extension2encoder = New Specialized.HybridDictionary
        _name2extensions = New Specialized.HybridDictionary
        _name2imageformat = New Specialized.HybridDictionary
        Dim enc As ImageCodecInfo
        Dim ext As String
        For Each enc In ImageCodecInfo.GetImageEncoders
            ' A pattern such as "*.JPG;*.JPEG" is lower-cased and split, and each "*." prefix is
            ' removed, leaving keys such as "jpg" and "jpeg".
            For Each ext In enc.FilenameExtension.ToLower.Split(";"c)
                If ext.StartsWith("*.") Then
                    ext = ext.Substring(2)
                End If
                ' When two encoders claim the same extension, the first one enumerated keeps it.
                If Not _extension2encoder.Contains(ext) Then
                    _extension2encoder.Add(ext, enc)
                End If
                ' Entries are keyed by description, so an encoder repeating an earlier description
                ' adds nothing to either name lookup.
                If Not _name2extensions.Contains(enc.FormatDescription) Then
                    _name2extensions.Add(enc.FormatDescription, enc.FilenameExtension)
                    _name2imageformat.Add(enc.FormatDescription, New ImageFormat(enc.FormatID))
                End If
            Next ext
        Next enc
    End Sub

    Private Function encoderFor(ByVal fileExt As String) As ImageCodecInfo
        If _extension2encoder Is Nothing Then
            initialize()
        End If
        ' An empty extension gives Nothing. The leading dot is optional and the keys are lower case,
        ' so ".PNG" and "png" look up the same key.
        If fileExt = "" Then
            Return Nothing
        End If
        If fileExt.StartsWith(".") Then
            fileExt = fileExt.Substring(1)
        End If
        If _extension2encoder.Contains(fileExt.ToLower) Then
            Return DirectCast(_extension2encoder(fileExt.ToLower), ImageCodecInfo)
        End If
        Return Nothing
    End Function

    Private epsFormatGuid As Guid
    Public Eps As ImageFormat
    Public Function ImageFormat(ByVal fileExt As String) As ImageFormat
        ' Only the exact text ".eps" is matched here; "eps" or ".EPS" go through the encoder
        ' lookup like any other extension.
        If fileExt = ".eps" Then
            Return Utilities.Eps
        Else
            ' This gives Nothing when no encoder claims the extension or its description has no
            ' stored format.
            Return _imageFormat(encoderFor(fileExt))
        End If
    End Function

    Public Function OutputFormatFilter() As String
        If _extension2encoder Is Nothing Then
            initialize()
        End If
        Dim filter As String = ""
        Dim ext As String
        Dim name As String
        For Each name In _name2extensions.Keys
            ext = DirectCast(_name2extensions(name), String).ToLower
            ' A PNG encoder with pattern "*.PNG" adds "PNG (*.png)|*.png|". Entries come in the
            ' dictionary's enumeration order.
            filter &= name & " (" & ext & ")|" & ext & "|"
        Next name
        ' "All Files|*.*" always comes last, so the string never ends with a bar.
        filter &= "All Files|*.*"
        Return filter
    End Function

    Private Function _imageFormat(ByVal enc As ImageCodecInfo) As ImageFormat
        If enc Is Nothing Then Return Nothing
        If _extension2encoder Is Nothing Then
            initialize()
        End If
        If _name2imageformat.Contains(enc.FormatDescription) Then
            Return DirectCast(_name2imageformat(enc.FormatDescription), ImageFormat)
        End If
        Return Nothing
    End Function
End Module
