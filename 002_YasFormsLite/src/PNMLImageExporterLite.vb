' Exports the net of a selection to an image file chosen in a save dialog. Save first hands the
' chosen filter entry to runProcessor. Otherwise it opens the file and passes the stream to
' saveCurrentNetAsImage, which renders the net at Scale either as an EMF metafile or as a bitmap
' in the format taken from the file extension. Failures are shown in message boxes and returned as
' False rather than thrown.
Option Explicit On

Imports System.Drawing.Imaging
Imports PNML
Imports PNMLImaging
Imports PNMLIO
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports PNMLUtilities
Imports System.ComponentModel

Public Class PNMLImageExporterLite
    Inherits Component

    Private components As IContainer

    Public Sub New(ByVal Container As IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        Container.Add(Me)
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Component overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private WithEvents sfdExport As System.Windows.Forms.SaveFileDialog
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.sfdExport = New System.Windows.Forms.SaveFileDialog()
        '
        'sfdExport
        '
        Me.sfdExport.Filter = "Windows bitmap (*.bmp)|*.bmp|Enhanced Metafile (*.emf)|*.emf|Encapsulated PostScr" + _
            "ipt (color) (*.eps)|*.eps|Encapsulated PostScript  (b/w) (*.eps)|*.eps|GIF image" + _
            " (*.gif)|*.gif|JPEG image (*.jpeg,*.jpg)|*.jpeg;*.jpg|PNG image (*.png)|*.png|TIF" + _
            "F image (*.tiff,*.tif)|*.tiff;*.tif|Visio 2002 document (*.vdx)|*.vdx|Visio 2003" + _
            " document (*.vdx)|*.vdx"
        Me.sfdExport.FilterIndex = 7
        Me.sfdExport.Title = "Export current view as image ..."

    End Sub

    Private _scale As Single = 1.0

    Public Property Scale() As Single
        Get
            Return _scale
        End Get
        Set(ByVal Value As Single)
            _scale = Value
        End Set
    End Property

    ''' <summary>
    ''' The dialog is pre-filled with the document's file name minus its extension. Filter entries
    ''' count from 1 in the order of the filter string, so index 4 is the black-and-white EPS entry
    ''' and the only one that passes useColor False.
    ''' </summary>
    Public Function Save(ByVal sel As IPNMLSelectionRO, ByVal asUmlAd As Boolean) As Boolean
        rememberCall(sel, asUmlAd)
        sfdExport.FileName = System.IO.Path.GetFileNameWithoutExtension(sel.Net.Document.FilePath)
        If sfdExport.ShowDialog() <> DialogResult.OK Then
            Return False
        End If

        Dim filename As String = sfdExport.FileName
        ' An entry with a processor (AddProcessor) is saved by it.
        Dim processed As Boolean? = runProcessor(sfdExport.FilterIndex, filename)
        ' A result from runProcessor is final; only when it has no value does the generic image
        ' path run.
        If processed.HasValue Then Return processed.Value
        Return saveCurrentViewAsImage(sel, filename, Not (sfdExport.FilterIndex = 4), asUmlAd)
    End Function

    Private Const visio2002TemplateRelPathName As String = "PNML2VDX\2002.vdx"
    Private Const visio2003TemplateRelPathName As String = "PNML2VDX\2003.vdx"

    ''' <summary>
    ''' Looks the template up relative to the installation first, then one directory above it when
    ''' the first lookup yields an empty path.
    ''' </summary>
    Private Shared Function visioTemplateFullPathName(ByVal use2003 As Boolean) As String
        Dim fullPath = Installation.FullPathToInstalledFile(If(use2003, visio2003TemplateRelPathName, visio2002TemplateRelPathName))
        If fullPath <> "" Then
            Return fullPath
        Else
            Return Installation.FullPathToInstalledFile("..\" & If(use2003, visio2003TemplateRelPathName, visio2002TemplateRelPathName))
        End If

    End Function

    ''' <summary>
    ''' Returns True only when the file opened, its extension mapped to a format and the image was
    ''' written; each failure shows a message box first.
    ''' </summary>
    Private Function saveCurrentViewAsImage(ByVal sel As IPNMLSelectionRO, ByVal filename As String, ByVal useColor As Boolean, ByVal asUmlAd As Boolean) As Boolean
        Try
            Dim fs As System.IO.Stream
            Try
                fs = New IO.FileStream(filename, IO.FileMode.Create)
            Catch ex As Exception
                MessageBox.Show("Cannot write to file " & filename, "Error saving image", MessageBoxButtons.OK)
                Return False
            End Try

            ' The format comes from the file's extension, not from the chosen filter index.
            Dim iFmt = PNMLImaging.Utilities.ImageFormat(IO.Path.GetExtension(filename))
            If iFmt Is Nothing Then
                ' The stream is closed here because saveCurrentNetAsImage, which otherwise closes
                ' it, is not reached.
                fs.Close()
                MessageBox.Show("Could not determine image format to use, not saving the image.", "Error saving image:")
                Return False
            End If
            If Not saveCurrentNetAsImage(sel, fs, iFmt, useColor, asUmlAd) Then Return False
        Catch ex As Exception
            MessageBox.Show("Cannot save image " & filename, "Error saving image", MessageBoxButtons.OK)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Re-records the source metafile into a new metafile backed by a memory stream, using a screen
    ''' device context as reference, then copies those bytes to output.
    ''' </summary>
    Private Shared Sub writeMetafile(ByVal mf As Metafile, ByVal output As IO.Stream)
        Dim mem As New IO.MemoryStream()
        Dim grIO As Graphics
        Dim hdc As IntPtr
        grIO = Nothing
        Try
            ' A Graphics for window handle zero supplies the screen device context that the new
            ' metafile is based on.
            grIO = Graphics.FromHwnd(IntPtr.Zero)
            hdc = grIO.GetHdc()

            Dim map As Metafile = Nothing
            Dim gr As Graphics = Nothing
            Try
                map = New Metafile(mem, hdc)
                gr = Graphics.FromImage(map)
                ' Playing mf into map's Graphics is what fills the memory stream.
                gr.DrawImage(mf, 0, 0)
            Finally
                If gr IsNot Nothing Then gr.Dispose()
                If map IsNot Nothing Then map.Dispose()
            End Try

        Finally
            grIO.ReleaseHdc(hdc)
            grIO.Dispose()
        End Try
        ' The recording is complete only after gr and map are disposed, so the rewind and copy
        ' come last.
        mem.Position = 0
        mem.WriteTo(output)
    End Sub

    Private Function saveCurrentNetAsImage(ByVal sel As IPNMLSelectionRO, ByVal output As IO.Stream, ByVal imgFmt As ImageFormat, ByVal useColor As Boolean, ByVal asUmlAd As Boolean) As Boolean
        ' The comparison is by reference to the shared Emf instance.
        If imgFmt Is Imaging.ImageFormat.Emf Then
            Try
                Dim mf = PNMLImaging.Imager.MetaFileWithNet(sel.Net, asUmlAd, Scale)
                writeMetafile(mf, output)
                mf.Dispose()
            Catch ex As Exception
                MessageBox.Show("export failed: " & ex.Message, "Exporting to EMF ...")
                Return False
            Finally
                ' This method closes the caller's stream, on failure too.
                output.Close()
            End Try
        Else
            Try
                Dim map = PNMLImaging.Imager.BitmapWithNet(sel.Net, asUmlAd, Scale)
                map.Save(output, imgFmt)
                map.Dispose()
            Catch ex As Exception
                MessageBox.Show("export failed: " & ex.Message, "Exporting to " & imgFmt.ToString)
                Return False
            Finally
                output.Close()
            End Try
        End If
        Return True
    End Function

End Class
