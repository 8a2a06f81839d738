Imports PNMLIO.PNMLIO
Imports System.IO

'''<summary>
'''  A component to help a forms app save a document in PNML format.
''' </summary>
Public Class PNMLSaver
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

  Private WithEvents sfdPnml As System.Windows.Forms.SaveFileDialog

  '''<summary>
  '''  Required method for Designer support - do not modify 
  '''  the contents of this method with the code editor.
  ''' </summary>
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    sfdPnml = New System.Windows.Forms.SaveFileDialog()
    sfdPnml.DefaultExt = "pnml"
    sfdPnml.Filter = "PNML files|*.pnml|All files|*.*"
    sfdPnml.Title = "Save As ..."
  End Sub

#End Region


  Public Property AllowExportAsMultipleNets() As Boolean = True
  Public Property AlwaysAskFilename() As Boolean = True

  ''' <summary>
  ''' Writes to the document's current FilePath, so callers must set it first. Failures show a
  ''' message and return False instead of throwing.
  ''' </summary>
  Private Function saveAsPNML(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
    Dim doc As PNML.PNMLDocument = sel.Net.Document
    Try
      ' The flag chooses between the two PNMLIO writers; both target the same path.
      If AllowExportAsMultipleNets Then
        ExportAsPossiblyMultiple(sel.Net.Document, PNMLIO.PNMLIO.XmlFileWriter(doc.FilePath), Nothing)
      Else
        Export(doc, PNMLIO.PNMLIO.XmlFileWriter(doc.FilePath), Nothing)
      End If
    Catch ex As Exception
      MessageBox.Show("Failed to write PNML document: " + ex.Message)
      Return False
    End Try
    Return True
  End Function

  Public Function Save(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
    ' Saves without a dialog only when asking is off and the path names an existing file. A new
    ' document with an empty path always gets the dialog.
    If Not AlwaysAskFilename AndAlso sel.Net.Document.FilePath <> "" AndAlso File.Exists(sel.Net.Document.FilePath) Then
      Return saveAsPNML(sel)
    Else
      sfdPnml.FileName = sel.Net.Document.FilePath
      If (sfdPnml.ShowDialog() <> DialogResult.OK) Then Return False
      Dim oldFilePath As String = sel.Net.Document.FilePath
      ' Set before writing because saveAsPNML reads FilePath. On failure the old path is
      ' restored, so the document keeps pointing at its previous file.
      sel.Net.Document.FilePath = sfdPnml.FileName
      Try
        If (saveAsPNML(sel)) Then
          Return True
        Else
          sel.Net.Document.FilePath = oldFilePath
          Return False
        End If
      Catch ex As Exception
        ' The same restore applies when an exception escapes, before it is passed on.
        sel.Net.Document.FilePath = oldFilePath
        Throw ex
      End Try
    End If
  End Function

End Class
