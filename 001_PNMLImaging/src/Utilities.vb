Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Collections.Specialized

''' <summary>
''' Maps file extensions and format names to the GDI+ image encoders installed on the machine. The
''' tables are filled lazily on first use.
''' </summary>
Public Module Utilities

#Region "Embedded variables for this module"
    Private _extension2encoder As HybridDictionary    ' like ".png" to PngEncoder
    Private _name2extensions As HybridDictionary      ' like "PNG Files" to ".png"
    Private _name2imageformat As HybridDictionary     ' like "PNG Files" to the corresponding ImageFormat object
#End Region

#Region "Initialize embedded variables"
    'Makes it easier to save the images, especially when we have to
    'deal with the places where the file extension is not guaranteed 
    'to be given.
    Private Sub initialize()
        ' Each call replaces all three tables with fresh ones.
        _extension2encoder = New HybridDictionary()
        _name2extensions = New HybridDictionary()
        _name2imageformat = New HybridDictionary()

        Dim enc As ImageCodecInfo
        Dim _ext As String
        For Each enc In ImageCodecInfo.GetImageEncoders()

            'Enumerate the encoder extension names (e.g., "*.bmp;*.dib;*.rle")
            Dim _extlist As String() = enc.FilenameExtension.ToLower().Split(New Char() {";"c})
            ' Extensions are stored lowercased and without the leading "*.", so "*.JPG" is stored
            ' as "jpg".
            For Each _ext In _extlist
                If _ext.StartsWith("*.") Then
                    _ext = _ext.Substring(2)
                End If
                ' When several encoders claim the same extension, the first one enumerated is
                ' kept.
                If Not _extension2encoder.Contains(_ext) Then
                    _extension2encoder.Add(_ext, enc)
                End If

                ' Map display image format name to extension.
                ' (e.g., "TIFF" maps to "*.tif;*.tiff" string)
                If Not _name2extensions.Contains(enc.FormatDescription) Then
                    ' The original FilenameExtension string is stored here without lowercasing.
                    ' The Contains check adds each description only once.
                    _name2extensions.Add(enc.FormatDescription, enc.FilenameExtension)
                    _name2imageformat.Add(enc.FormatDescription, New ImageFormat(enc.FormatID))
                End If
            Next
        Next
    End Sub
#End Region

#Region "Funcionality provided publically"
    'Returns the encoder for the given extension, e.g., extension ".png"
    'If multiple encodes are available for this extension, returns the
    'first one that was found.
    Private Function encoderFor(ByVal fileExt As String) As ImageCodecInfo
        'Check if we have been initialized yet
        If _extension2encoder Is Nothing Then
            ' Lazy initialisation. The first lookup builds the tables.
            initialize()
        End If

        'Save ourselves some time lookups if the file extension was blank
        If fileExt = "" Then
            Return Nothing
        End If

        'Strip the "." if fileExt was given that way
        If fileExt.StartsWith(".") Then
            ' Both ".png" and "png" find the "png" key.
            fileExt = fileExt.Substring(1)
        End If

        'If the extension is recognized, return the encoder. Otherwise
        'return null
        If _extension2encoder.Contains(fileExt) Then
            Return CType(_extension2encoder(fileExt), ImageCodecInfo)
        Else
            Return Nothing
        End If
    End Function

    'Returns the ImageFormat for the given extension, e.g., extension ".png"
    'If multiple encodes are available for this extension, returns the
    'first one that was found.
    Public Function ImageFormat(ByVal fileExt As String) As Imaging.ImageFormat
        Dim fe As String
        fe = LCase(fileExt)
        ' These two extensions are matched in any case, including the dot, before the encoder lookup.
        ' Any other unrecognised or empty extension yields Nothing.
        Select Case fe
            Case ".eps"
                Return Utilities.Eps
            Case ".emf"
                Return System.Drawing.Imaging.ImageFormat.Emf
        End Select
        Return _imageFormat(encoderFor(fe))
    End Function

    'Returns a String suitable for SaveFileDialog's Filter property listing
    'all the possible (supported) file types.
    Public Function OutputFormatFilter() As String
        'Check if we have been initialized yet
        If _extension2encoder Is Nothing Then
            initialize()
        End If

        Dim retStr As String = ""

        Dim fmtName, fmtExts As String
        ' Entries follow the enumeration order of the dictionary keys.
        For Each fmtName In _name2extensions.Keys


            'Windows requires that the file types be in lowercase or no files
            'will be shown
            fmtExts = CStr(_name2extensions(fmtName)).ToLower()

            'e.g., "PNG Files (*.png)|*.png|"
            retStr = retStr & fmtName & " (" & fmtExts & ")|" & fmtExts & "|"
        Next

        'Append a catch-all entry
        Return retStr & "All Files|*.*"
    End Function

    'Returns the ImageFormat for the given codec
    Private Function _imageFormat(ByVal enc As ImageCodecInfo) As ImageFormat
        ' Nothing passes straight through, so an unknown extension in ImageFormat returns Nothing.
        If enc Is Nothing Then
            Return Nothing
        End If
        If _extension2encoder Is Nothing Then
            initialize()
        End If

        If _name2imageformat.Contains(enc.FormatDescription) Then
            Return CType(_name2imageformat(enc.FormatDescription), ImageFormat)
        Else
            Return Nothing
        End If
    End Function
#End Region

    Public Eps As Imaging.ImageFormat
    Private epsFormatGuid As Guid
End Module
