Imports PNML
Imports System.Xml
Imports PNMLIO.PNMLIO
Imports System.IO

'''<summary>
'''  A component to help a forms app open a document, complete
'''  with search/open dialog and retry on failure facilities.
''' </summary>
Public Class PNMLOpener
  Inherits System.ComponentModel.Component

  'Required by the Component Designer
  Private components As System.ComponentModel.IContainer

#Region " Component Designer generated code "
  '''<summary>
  '''  Required method for Designer support - do not modify 
  '''  the contents of this method with the code editor.
  ''' </summary>
  Public Sub New(ByVal Container As System.ComponentModel.IContainer)
    MyClass.New()

    Container.Add(Me)
  End Sub

  '''<summary>
  '''  Required method for Designer support - do not modify 
  '''  the contents of this method with the code editor.
  ''' </summary>
  Public Sub New()
    MyBase.New()

    'This call is required by the Component Designer.
    InitializeComponent()

  End Sub

  'Component overrides dispose to clean up the component list.
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      If (Not (components) Is Nothing) Then
        components.Dispose()
      End If
    End If
    MyBase.Dispose(disposing)
  End Sub

  '''<summary>
  '''  Required method for Designer support - do not modify 
  '''  the contents of this method with the code editor.
  ''' </summary>
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    ofdPnml = New System.Windows.Forms.OpenFileDialog()
    ofdPnml.DefaultExt = "pnml"
    ofdPnml.Filter = "PNML files (*.pnml)|*.pnml|All files|*.*"
  End Sub

#End Region

  Private WithEvents ofdPnml As System.Windows.Forms.OpenFileDialog

  ''' <summary>The openingVisual function may be passed a filename;
  ''' in this way, the filename can be obtained from some other dialog.
  ''' Also, the parameters are organized such that not only can the caller
  ''' specify if a dialog should be shown before opening the file
  ''' irrespective of whether 'filename' is valid, but also that the above
  ''' is not just possible but also has a parameter that indicates what exactly should happen.
  ''' Note that filename can be invalid, in which case the dialog pops up anyway.</summary>
  ''' <param name="filename">is a file name of a file that possibly exists and possibly constains
  ''' a valid PNML file</param>
  ''' <param name="alwaysAskFilename">indicates if the dialog should always be shown irrespective
  ''' of the validity of filename.</param>
  ''' <param name="retryOnFailure">if true, the dialog will re-appear if the visual file
  ''' could not be opened for whatever reason; if false, the dialog shows up not and nothing is returned.</param>
  Public Function Open(ByVal filename As String, ByVal alwaysAskFilename As Boolean, ByVal retryOnFailure As Boolean) As PNML.PNMLDocument
    ' Loops until a document is read or the user cancels. After a failed read with retry on,
    ' alwaysAskFilename is forced True, so the next pass always shows the dialog.
    While True
      ' The dialog appears when asked, when no name is given, or when the named file is missing,
      ' so a missing file never reaches openOnce.
      If alwaysAskFilename OrElse filename = "" OrElse Not File.Exists(filename) Then
        If ofdPnml.ShowDialog() <> DialogResult.OK Then
          Return Nothing
        Else
          filename = ofdPnml.FileName
        End If
      End If
      Dim doc As PNML.PNMLDocument = Me.openOnce(filename)
      ' Without retry, a failed read returns Nothing and shows no message.
      If doc IsNot Nothing Or Not retryOnFailure Then Return doc
      ' The title carries the file name so the user sees which file failed.
      Dim dr As DialogResult = MessageBox.Show("The document could not be read.  Perhaps it is not readable or has invalid contents.", "Opening " + filename + "...", MessageBoxButtons.RetryCancel)
      ' Cancel gives Nothing; Retry falls through to another dialog.
      If dr = DialogResult.Cancel Then Return Nothing
      'else retry....
      alwaysAskFilename = True
    End While
  End Function

  ''' <summary>
  ''' Returns Nothing for an empty name, a missing file, or any exception while reading or
  ''' importing; callers cannot tell these cases apart.
  ''' </summary>
  Private Function openOnce(ByVal filename As String) As PNML.PNMLDocument
    If filename = "" Then Return Nothing
    If Not File.Exists(filename) Then
      Return Nothing
    Else
      Try
        Dim result As PNML.PNMLDocument
        Dim xr As System.Xml.XmlTextReader = XmlFileReader(filename, True)
        result = Import(xr, Nothing)
        ' FilePath is set only on success, so PNMLSaver later writes back to the file the
        ' document was read from.
        If result IsNot Nothing Then result.FilePath = filename
        Return result
      Catch ex As Exception
        'just fail silently
      End Try
    End If
    Return Nothing
  End Function

End Class
