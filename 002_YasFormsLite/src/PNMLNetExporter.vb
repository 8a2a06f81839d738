'''<summary>
'''  A component to help a forms app save a net in a non-Petri
'''  net format.
''' </summary>
Public Class PNMLNetExporter
  Inherits System.ComponentModel.Component

  'Required by the Component Designer
  Private components As System.ComponentModel.IContainer

  Private WithEvents sfdExport As System.Windows.Forms.SaveFileDialog
  Private _scale As Single = 1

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
    sfdExport = New System.Windows.Forms.SaveFileDialog()
    sfdExport.Filter = "CPN Tools (*.cpn)|*.cpn|LoLA (*.lola)|*.lola"
    sfdExport.Title = "Export to non-Yasper Petri net format ..."
  End Sub

#End Region

  Public Property Scale() As Single
    Get
      Return _scale
    End Get
    Set(ByVal Value As Single)
      _scale = Value
    End Set
  End Property

  ''' <summary>
  ''' Returns False when the dialog is cancelled. Only a ".lola" extension is exported; any other
  ''' choice, including the CPN Tools filter, only shows a message.
  ''' </summary>
  Public Function Save(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
    ' Only the base name is used, so a document at "nets\a.pnml" opens the dialog with "a", and
    ' the dialog's filter supplies the extension.
    sfdExport.FileName = System.IO.Path.GetFileNameWithoutExtension(sel.Net.Document.FilePath)
    If (sfdExport.ShowDialog() <> DialogResult.OK) Then Return False
    Dim filepath As String = sfdExport.FileName
    Dim ext As String = System.IO.Path.GetExtension(filepath)
    If (ext = ".lola") Then
      Try
        PNML2Lola.IO.ExportToLola(sel.Net.Document, New System.IO.StreamWriter(New System.IO.FileStream(filepath, System.IO.FileMode.Create)))
        Return True
      Catch ex As Exception
        ' Errors from creating the file or writing LoLA text are shown to the user, not
        ' rethrown.
        MessageBox.Show(ex.Message, "Failed to export to LoLA format:")
      End Try
    Else
      MessageBox.Show("Don't know which file format to export to.", "Error:")
    End If
  End Function

End Class
