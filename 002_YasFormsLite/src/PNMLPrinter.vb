Imports PNML
Imports PNMLImaging
Imports PNMLTokenGame
Imports PNML.Collections

'''<summary>
'''  A component to help a forms app preview/page-setup/print the net and/or selection.
''' </summary>
Public Class PNMLPrinter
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

  Private WithEvents prDoc As System.Drawing.Printing.PrintDocument
  Private WithEvents prPreviewDialog As System.Windows.Forms.PrintPreviewDialog
  Private WithEvents psDialog As System.Windows.Forms.PageSetupDialog
  Private WithEvents prDialog As System.Windows.Forms.PrintDialog

  '''<summary>
  '''  Required method for Designer support - do not modify 
  '''  the contents of this method with the code editor.
  ''' </summary>
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(PNMLPrinter))
    prDialog = New System.Windows.Forms.PrintDialog()
    prPreviewDialog = New System.Windows.Forms.PrintPreviewDialog()
    psDialog = New System.Windows.Forms.PageSetupDialog()
    prDoc = New System.Drawing.Printing.PrintDocument()
    '
    'prDialog
    '
    Me.prDialog.AllowSelection = True
    Me.prDialog.AllowSomePages = True
    Me.prDialog.Document = Me.prDoc
    '
    'prPreviewDialog
    '
    Me.prPreviewDialog.AutoScrollMargin = New System.Drawing.Size(0, 0)
    Me.prPreviewDialog.AutoScrollMinSize = New System.Drawing.Size(0, 0)
    Me.prPreviewDialog.ClientSize = New System.Drawing.Size(400, 300)
    Me.prPreviewDialog.Document = Me.prDoc
    Me.prPreviewDialog.Enabled = True
    Me.prPreviewDialog.Icon = CType(resources.GetObject("prPreviewDialog.Icon"), System.Drawing.Icon)
    Me.prPreviewDialog.Location = New System.Drawing.Point(109, 17)
    Me.prPreviewDialog.MinimumSize = New System.Drawing.Size(375, 250)
    Me.prPreviewDialog.Name = "prPreviewDialog"
    Me.prPreviewDialog.TransparencyKey = System.Drawing.Color.Empty
    Me.prPreviewDialog.Visible = False
    '
    'psDialog
    '
    Me.psDialog.Document = Me.prDoc

  End Sub

#End Region


  Public Property AsUmlActivityDiagram() As Boolean = False
  Public Property FitPaperToDiagram() As Boolean = False
  ''' <summary>
  ''' One canvas is shared by every instance and by both painters. printNet points its Graphics at
  ''' the current page before each draw.
  ''' </summary>
  Private Shared canvas As New GdiPlusCanvas()
  Private ReadOnly Property petrinetPainter() As visitEPNMLAndDrawPetrinet
    Get
      ' Static locals: each painter is created once per instance on first use and then reused,
      ' bound to the shared canvas.
      Static result As New visitEPNMLAndDrawPetrinet(canvas)
      Return result
    End Get
  End Property
  Private ReadOnly Property umlAdPainter() As visitEPNMLAndDrawUMLActivityDiagram
    Get
      Static result As New visitEPNMLAndDrawUMLActivityDiagram(canvas)
      Return result
    End Get
  End Property

  Private ReadOnly Property printerSettingsFoundValid() As Boolean
    Get
      ' Evaluated on the first read and then kept for this instance's lifetime.
      Static result As Boolean = prDoc.PrinterSettings.IsValid
      Return result
    End Get
  End Property

  ''' <summary>
  ''' False for an empty document or when no valid printer was found.
  ''' </summary>
  Public Function CanPrint(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
    Dim doc As PNML.PNMLDocument = sel.Net.Document
    If (doc.IsEmpty OrElse Not printerSettingsFoundValid) Then Return False
    Return True
  End Function

  ''' <summary>
  ''' Starts as an empty document so the print events have a selection before any public call sets
  ''' one.
  ''' </summary>
  Private selection As PNML.IPNMLSelectionRO = New PNMLSelection(New PNMLDocument())
  Private prNetsToPrintEnumerator As PNML.Collections.IPNMLNetEnumerator = Nothing
  Private prPageNumber As Integer = 0

  ''' <summary>
  ''' Page n is the n-th net of the document, so three nets give pages 1 to 3. The fresh
  ''' enumerator sits before the first net; MoveNext must run before Current is read.
  ''' </summary>
  Private Sub determinePagesToPrint()
    Dim nc As IPNMLNetsCountableRO = selection.Net.Document.AllNets()
    prNetsToPrintEnumerator = selection.Net.Document.AllNets().GetEnumerator()
    prDoc.PrinterSettings.MinimumPage = 1
    prDoc.PrinterSettings.MaximumPage = nc.Count
    prDoc.PrinterSettings.FromPage = prDoc.PrinterSettings.MinimumPage
    prDoc.PrinterSettings.ToPage = prDoc.PrinterSettings.MaximumPage
  End Sub

  Public Sub Preview(ByVal sel As PNML.IPNMLSelectionRO)
    selection = sel
    determinePagesToPrint()
    If Not Me.printerSettingsFoundValid Then
      MessageBox.Show("No printer is set ... cannot continue.")
      Return
    End If
    Try
      prPreviewDialog.ShowDialog()
    Catch ex As Exception
      MessageBox.Show(ex.Message, "Print preview failed")
    End Try
  End Sub

  Public Sub Print(ByVal sel As PNML.IPNMLSelectionRO)
    selection = sel
    ' Computed before the dialog so its page range offers 1 to the number of nets.
    determinePagesToPrint()
    If (prDialog.ShowDialog() <> DialogResult.OK) Then Return
    While True
      Try
        prDialog.Document.Print()
        Exit While
      Catch ex As Exception
        If MessageBox.Show("Error .", "Warning", MessageBoxButtons.RetryCancel) = DialogResult.Cancel Then Exit While
      End Try
    End While
  End Sub

  Private Sub prDoc_QueryPageSettings(ByVal sender As Object, ByVal e As System.Drawing.Printing.QueryPageSettingsEventArgs) Handles prDoc.QueryPageSettings
    ' The paper matches the current net's bounding box, or the selection's when the selection
    ' prints, at least 1x1 so an empty box still gives a valid size.
    If Not Me.FitPaperToDiagram Then Return
    Dim currentNet As PNML.PNMLNet = If(prDoc.PrinterSettings.PrintRange = System.Drawing.Printing.PrintRange.Selection, selection.AsDocument(), Me.prNetsToPrintEnumerator.Current)
    Dim sizeNet As System.Drawing.Size = currentNet.ContentAsSelection.BoundingBox.Size
    sizeNet = New System.Drawing.Size(Math.Max(sizeNet.Width, 1), Math.Max(sizeNet.Height, 1))
    ' A 640x480 box gives a paper named "640x480 pixels". PaperSize takes hundredths of an inch,
    ' so this is 6.4 by 4.8 inches.
    e.PageSettings.PaperSize = New System.Drawing.Printing.PaperSize(sizeNet.Width & "x" & sizeNet.Height & " pixels", sizeNet.Width, sizeNet.Height)
    ' Paper fitted to the diagram takes no margins.
    e.PageSettings.Margins = New System.Drawing.Printing.Margins(0, 0, 0, 0)
  End Sub

  Private Sub prDoc_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles prDoc.PrintPage
    ' A selection prints as a single page. HasMorePages stays False, so printing stops after it.
    If (prDoc.PrinterSettings.PrintRange = System.Drawing.Printing.PrintRange.Selection) Then
      printNet(selection.AsDocument(), e)
      Return
    ElseIf prNetsToPrintEnumerator Is Nothing Then
      Return
    Else
      prPageNumber += 1
      ' Pages are 1-based, one per net; BeginPrint has moved on to net FromPage.
      printNet(prNetsToPrintEnumerator.Current, e)
    End If
    ' More pages follow while the page is below ToPage (0 or less: no upper bound) and another
    ' net remains.
    e.HasMorePages = (prDoc.PrinterSettings.ToPage <= 0 OrElse prPageNumber < prDoc.PrinterSettings.ToPage) AndAlso prNetsToPrintEnumerator.MoveNext()
  End Sub

  ''' <summary>
  ''' Draws the net in the margin box. The last transform added acts first: the box's top-left
  ''' moves to the origin, is scaled, then is shifted to the margin corner.
  ''' </summary>
  Private Sub printNet(ByVal net As PNML.PNMLNet, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
    If (net.IsEmpty) Then Return
    e.Graphics.TranslateTransform(e.MarginBounds.Left, e.MarginBounds.Top)
    Dim bbox As System.Drawing.Rectangle = net.ContentAsSelection.BoundingBox
    Dim d As System.Drawing.Size = New System.Drawing.Size(Math.Max(bbox.Width, 1), Math.Max(bbox.Height, 1))
    Dim painter As PNMLImaging.visitEPNMLAndDraw
    ' Margin 650x900 and box 1300x600 give Min(0.5, 1.5) = 0.5. The 1-pixel floor avoids
    ' dividing by zero for a flat box.
    Dim scaleFactor As Single = Math.Min(e.MarginBounds.Width / d.Width, e.MarginBounds.Height / d.Height)
    ' Only shrinks; a small net is printed at full size, never enlarged.
    If scaleFactor < 1 Then e.Graphics.ScaleTransform(scaleFactor, scaleFactor)
    e.Graphics.TranslateTransform(-bbox.Left, -bbox.Top)
    If Me.AsUmlActivityDiagram Then
      painter = Me.umlAdPainter
    Else
      painter = Me.petrinetPainter
    End If
    ' Must come before visitNet because the shared canvas may still hold a previous page's
    ' Graphics.
    canvas.Graphics = e.Graphics
    painter.visitNet(net)
  End Sub

  Private Sub prDoc_BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles prDoc.BeginPrint
    ' A fresh enumerator for every job, so preview and print each start again from the first net;
    ' the page range stays as the dialog left it.
    prNetsToPrintEnumerator = selection.Net.Document.AllNets().GetEnumerator()
    If (prDoc.PrinterSettings.PrintRange = System.Drawing.Printing.PrintRange.Selection) Then
      prDoc.DocumentName = "selection"
    Else
      prDoc.DocumentName = selection.Net.Document.Name
      If prDoc.DocumentName = "" Then
        prDoc.DocumentName = "document"
      End If
      ' Moves to the first net so PrintPage and QueryPageSettings can read Current.
      If Not prNetsToPrintEnumerator.MoveNext() Then Return
    End If
    prPageNumber = 0
    ' Then on to net FromPage; prPageNumber counts the nets passed. A selection reads no net.
    While prPageNumber + 1 < prDoc.PrinterSettings.FromPage AndAlso prNetsToPrintEnumerator.MoveNext()
      prPageNumber += 1
    End While
  End Sub

  Private Sub prDoc_EndPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles prDoc.EndPrint
    ' With the enumerator cleared, PrintPage returns at once if raised outside a job.
    prNetsToPrintEnumerator = Nothing
    prPageNumber = 0
  End Sub

  Public Sub PageSetup(ByVal es As PNML.IPNMLSelectionRO)
    selection = es
    If Not Me.printerSettingsFoundValid Then
      MessageBox.Show("No printer is set ... cannot continue.")
      Return
    End If
    psDialog.ShowDialog()
  End Sub

End Class
