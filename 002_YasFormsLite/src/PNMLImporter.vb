' Loads a Petri net document from disk and shows an open dialog when a file still has to be
' chosen. Open loops, through a label and GoTo, between choosing a file and reading it with
' openOnce. The loop ends when a document is read or the user cancels. openOnce picks the reader
' by file extension and turns every failure into Nothing.
Option Explicit On

Imports PNML
Imports PNMLIO
Imports System.Windows.Forms
Imports System.ComponentModel

Public Class PNMLImporter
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
    Private WithEvents ofdPnml As OpenFileDialog

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ofdPnml = New System.Windows.Forms.OpenFileDialog
        '
        'ofdPnml
        '
        Me.ofdPnml.Filter = "Ixdavel IP BPMN (*.bpmn)|*.bpmn|LoLA nets (*.lola)|*.lola|All files|*.*"
        Me.ofdPnml.FilterIndex = 1
    End Sub

    ''' <summary>
    ''' Returns Nothing when the dialog is cancelled, when Retry is declined, or when reading fails
    ''' and retryOnFailure is False.
    ''' </summary>
    Public Function Open(ByVal filename As String, ByVal alwaysAskFilename As Boolean, ByVal retryOnFailure As Boolean) As PNMLDocument
START:
        ' Without alwaysAskFilename, the dialog shows only when the given file does not exist.
        If alwaysAskFilename OrElse Not System.IO.File.Exists(filename) Then
            ' An empty name leaves the dialog's previous file name in place.
            If filename <> "" Then
                ofdPnml.FileName = filename
            End If
            If ofdPnml.ShowDialog <> DialogResult.OK Then
                Return Nothing
            End If
            filename = ofdPnml.FileName
        End If

        Dim doc = openOnce(filename)

        If doc Is Nothing And retryOnFailure Then
            Const msg As String = _
              "The document could not be read.  Perhaps it is not readable, has invalid contents, or is in an unsupported format."
            Dim dr = MessageBox.Show(msg, "Opening " & filename & "...", MessageBoxButtons.RetryCancel)
            If dr = DialogResult.Cancel Then
                Return Nothing
            End If
            ' Forcing the dialog on the retry lets the user pick a different file instead of
            ' rereading the one that failed.
            alwaysAskFilename = True
            GoTo START  ' circumventing TailCall problem
        End If
        Return doc

    End Function

    Private Function openOnce(ByVal filename As String) As PNMLDocument
        If filename = "" OrElse Not System.IO.File.Exists(filename) Then
            Return Nothing
        End If
        Try
            ' Lowercasing makes the check case-insensitive, e.g. "Net.PNML" gives ".pnml".
            Dim extn As String = System.IO.Path.GetExtension(filename).ToLower
            If extn = ".pnml" OrElse extn = ".epnml" Then
                Dim xr = PNMLIO.PNMLIO.XmlFileReader(filename, True)  'set IsNamespaceAware = True to open PNMLv21 properly, 20080829
                Dim doc = PNMLIO.PNMLIO.Import(xr, Nothing)
                ' Records where the document came from; the exporter later uses this path to
                ' pre-fill its file name.
                doc.FilePath = filename
                Return doc
            End If    ' else

            ' Any extension other than .pnml or .epnml, including .bpmn or none at all, is read as
            ' a LoLA net, and Using disposes the reader on return.
            Using tr As System.IO.TextReader = New System.IO.StreamReader(filename)
                Return PNML2Lola.IO.ImportLola(tr)
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

End Class
