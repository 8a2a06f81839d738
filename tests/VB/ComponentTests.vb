Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports PNML
Imports YasFormsLite

''' <summary>
''' The file, clipboard and print components of 002, called as a host calls them, their
''' dialogs answered by a DialogDriver as a user would answer them.
''' </summary>
Public Class ComponentTests

    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "files-tests")

    Public Sub New()
        If Directory.Exists(dir) Then Directory.Delete(dir, True)
        Directory.CreateDirectory(dir)
        ' Mono's file dialog starts in the folder of its last file, else in ~/Desktop, and refuses
        ' to save while the folder it shows does not exist.
        Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Desktop"))
    End Sub

    Private Function openTwoNets() As PNMLDocument
        Dim copy As String = Path.Combine(dir, "two.pnml")
        File.Copy(DataFile("files-two.pnml"), copy)
        Return New PNMLOpener().Open(copy, False, False)
    End Function

    ''' <summary>The document as one PNML text: equal texts, equal content.</summary>
    Private Shared Function pnmlText(ByVal doc As PNMLDocument) As String
        Dim sb As New StringBuilder
        PNMLIO.PNMLIO.Export(doc, PNMLIO.PNMLIO.XmlStringWriter(sb), Nothing)
        Return sb.ToString()
    End Function

    ''' <summary>Places with their tokens, transitions and arcs with their counts of all nets, sorted.</summary>
    Private Shared Function flat(ByVal doc As PNMLDocument) As String
        Dim lines As New List(Of String)
        Dim nets = doc.AllNets().GetEnumerator()
        While nets.MoveNext()
            Dim content = nets.Current.ContentAsSelection
            For Each node As PNMLNode In content.Nodes
                If TypeOf node Is PNMLPlace Then lines.Add("place " & node.Id & " " & CType(node, PNMLPlace).Marking.Count)
                If TypeOf node Is PNMLTransition Then lines.Add("transition " & node.Id)
            Next
            For Each arc As PNMLArc In content.Arcs
                lines.Add("arc " & arc.sourceNode.Id & ">" & arc.targetNode.Id & " " & arc.NrTokensConsumed & "/" & arc.NrTokensProduced)
            Next
        End While
        lines.Sort()
        Return String.Join(" | ", lines)
    End Function

    <Fact>
    Public Sub OpenerReadsAnExistingFileWithoutDialog()
        Using driver As New DialogDriver()
            Dim doc = openTwoNets()
            Assert.Empty(driver.Titles)
            Assert.Equal(Path.Combine(dir, "two.pnml"), doc.FilePath)
            Assert.Equal(2, doc.AllNets().Count)
            Assert.Equal("arc p1>t1 2/0 | arc q1>u1 3/0 | arc t1>p2 0/1 | place p1 2 | place p2 0 | place q1 1 | transition t1 | transition u1", flat(doc))
        End Using
    End Sub

    <Fact>
    Public Sub OpenerAsksForAMissingFileAndGivesNothingForAnUnreadableOne()
        Dim bad As String = Path.Combine(dir, "bad.pnml")
        File.WriteAllText(bad, "not PNML")
        Dim opener As New PNMLOpener()
        ' A missing file brings up the dialog; the user picks the unreadable file; retry is off.
        Using driver As New DialogDriver(DialogDriver.FileName(bad))
            Assert.Null(opener.Open(Path.Combine(dir, "missing.pnml"), False, False))
            Assert.Equal({"Open"}, driver.Titles)
        End Using
        ' With retry on, the failure is reported; Cancel gives up.
        Using driver As New DialogDriver(AddressOf DialogDriver.Cancel)
            Assert.Null(opener.Open(bad, False, True))
            Assert.Equal({"Opening " & bad & "..."}, driver.Titles)
        End Using
    End Sub

    <Fact>
    Public Sub SaverWritesOneNetOrSeveralAndTheFileOpensUnchanged()
        Dim doc = openTwoNets()
        Dim original As String = pnmlText(doc)
        Dim saver As New PNMLSaver With {.AlwaysAskFilename = False, .AllowExportAsMultipleNets = False}
        Using driver As New DialogDriver()
            Assert.True(saver.Save(doc.ContentAsSelection))
            Assert.Empty(driver.Titles)
        End Using
        Assert.Equal(1, Regex.Matches(File.ReadAllText(doc.FilePath), "<net\b").Count)
        Assert.Equal(original, pnmlText(New PNMLOpener().Open(doc.FilePath, False, False)))

        Dim multi As String = Path.Combine(dir, "multi.pnml")
        saver = New PNMLSaver()
        Using driver As New DialogDriver(DialogDriver.FileName(multi))
            Assert.True(saver.Save(doc.ContentAsSelection))
            Assert.Equal({"Save As ..."}, driver.Titles)
        End Using
        Assert.Equal(multi, doc.FilePath)
        Assert.Equal(2, Regex.Matches(File.ReadAllText(multi), "<net\b").Count)
        Assert.Equal(original, pnmlText(New PNMLOpener().Open(multi, False, False)))
    End Sub

    <Fact>
    Public Sub LolaExportImportsBackWithTheSameNet()
        Dim doc = openTwoNets()
        Dim lola As String = Path.Combine(dir, "two.lola")
        Using driver As New DialogDriver(DialogDriver.FileName(lola, 2))
            Assert.True(New PNMLNetExporter().Save(doc.ContentAsSelection))
        End Using
        Dim back As PNMLDocument
        ' The importer reads an existing file without its dialog.
        Using driver As New DialogDriver(DialogDriver.FileName(lola))
            back = New YasFormsLite.PNMLImporter().Open(lola, False, False)
            Assert.Empty(driver.Titles)
        End Using
        Assert.Equal(flat(doc), flat(back))
        ' and has closed it again
        File.Open(lola, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()
    End Sub

    <Fact>
    Public Sub ImageExporterWritesPngAndEmf()
        Dim doc = openTwoNets()
        Dim expected As Size = PNMLImaging.Imager.BitmapWithNet(doc, False, 2).Size
        Dim exporter As New PNMLImageExporterLite With {.Scale = 2}
        Dim png As String = Path.Combine(dir, "net.png")
        Using driver As New DialogDriver(DialogDriver.FileName(png))
            Assert.True(exporter.Save(doc.ContentAsSelection, False))
        End Using
        Using img = Image.FromFile(png)
            Assert.Equal(Imaging.ImageFormat.Png, img.RawFormat)
            Assert.Equal(expected, img.Size)
        End Using

        ' a name typed without extension gets the EMF entry's
        Dim emf As String = Path.Combine(dir, "net.emf")
        Using driver As New DialogDriver(DialogDriver.FileName(Path.Combine(dir, "net"), 2))
            Assert.True(exporter.Save(doc.ContentAsSelection, False))
            Assert.Equal({"Export current view as image ..."}, driver.Titles)
        End Using
        Assert.True(File.Exists(emf))
        ' Mono's libgdiplus cannot record metafiles: under Mono the file stays empty.
        If Type.GetType("Mono.Runtime") Is Nothing Then
            Using img = Image.FromFile(emf)
                Assert.Equal(expected, img.Size)
            End Using
        End If
    End Sub

    ''' <summary>A host's exporter with extra file types, as the 003 exporter adds them.</summary>
    Private Class ProcessorExporter
        Inherits PNMLImageExporterLite
        Public ReadOnly Calls As New List(Of String)
        Public Sub New()
            AddProcessor("Encapsulated PostScript", AddressOf record, "eps")
            AddProcessor("Plain text", AddressOf record, "txt")
        End Sub
        Private Function record(ByVal fileTypeName As String, ByVal filePath As String) As Boolean
            Calls.Add(fileTypeName & " " & Path.GetFileName(filePath) & " " & Selection.Net.Id & " " & AsUmlAd)
            Return True
        End Function
    End Class

    <Fact>
    Public Sub ImageExporterHandsProcessorEntriesToTheirProcessor()
        Dim doc = openTwoNets()
        Dim exporter As New ProcessorExporter()
        ' Entry 4 is the second EPS entry; entry 11 is the appended one.
        Using driver As New DialogDriver(DialogDriver.FileName(Path.Combine(dir, "a.eps"), 4),
                                         DialogDriver.FileName(Path.Combine(dir, "b.txt"), 11),
                                         DialogDriver.FileName(Path.Combine(dir, "c.gif"), 5))
            Assert.True(exporter.Save(doc.ContentAsSelection, True))
            Assert.True(exporter.Save(doc.ContentAsSelection, False))
            Assert.True(exporter.Save(doc.ContentAsSelection, False))
        End Using
        Assert.Equal({"Encapsulated PostScript a.eps files True", "Plain text b.txt files False"}, exporter.Calls)
        Assert.False(File.Exists(Path.Combine(dir, "a.eps")))
        Using img = Image.FromFile(Path.Combine(dir, "c.gif"))
            Assert.Equal(Imaging.ImageFormat.Gif, img.RawFormat)
        End Using
    End Sub

    <Fact>
    Public Sub ClipboardCopyPastesTheSameNet()
        Dim doc = openTwoNets()
        Dim paster As New PNMLCopyPaster()
        paster.Copy(doc)
        Dim pasted As PNMLDocument = paster.Copied()
        Assert.Equal(flat(doc), flat(pasted))
        Dim offset = Function(d As PNMLDocument) d.ContentAsSelection.Nodes.Last().Center - New Size(d.ContentAsSelection.Nodes.First().Center)
        Assert.Equal(offset(doc), offset(pasted))
        ' A picture copy replaces the XML copy. (Mono's X11 clipboard does not hand pictures back.)
        paster.CopyAsImage(doc, False)
        Assert.Null(paster.Copied())
    End Sub

    ''' <summary>Prints doc, the print dialog answered by answer; per page of the PDF that the PDF printer writes, whether anything is drawn on it.</summary>
    Private Shared Function printedPages(ByVal doc As PNMLDocument, ByVal answer As Action(Of Form), Optional ByVal fitPaper As Boolean = False) As Boolean()
        Dim pdfDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        Dim before As New HashSet(Of String)(If(Directory.Exists(pdfDir), Directory.GetFiles(pdfDir), New String() {}))
        Dim printer As New PNMLPrinter() With {.FitPaperToDiagram = fitPaper}
        Assert.True(printer.CanPrint(doc.ContentAsSelection))
        Using driver As New DialogDriver(answer)
            printer.Print(doc.ContentAsSelection)
            Assert.Equal({"Print"}, driver.Titles)
        End Using
        ' CUPS hands the job to its PDF printer, which writes the file a little later.
        Dim pdf As String = Nothing
        Dim watch = Stopwatch.StartNew()
        While pdf Is Nothing AndAlso watch.Elapsed.TotalSeconds < 60
            Threading.Thread.Sleep(500)
            If Directory.Exists(pdfDir) Then pdf = Directory.GetFiles(pdfDir, "*.pdf").FirstOrDefault(Function(f) Not before.Contains(f) AndAlso File.ReadAllText(f).Contains("%%EOF"))
        End While
        Assert.NotNull(pdf)
        ' The pages' contents are the deflated streams that start with "q", in page order; a blank page only saves
        ' and restores the graphics state.
        Dim latin1 As Encoding = Encoding.GetEncoding("ISO-8859-1")
        Dim pages As New List(Of Boolean)
        For Each m As Match In Regex.Matches(File.ReadAllText(pdf, latin1), "/FlateDecode\s*>>\s*stream\r?\n(.*?)endstream", RegexOptions.Singleline)
            Using z As New Compression.DeflateStream(New MemoryStream(latin1.GetBytes(m.Groups(1).Value), 2, m.Groups(1).Length - 2), Compression.CompressionMode.Decompress),
                  reader As New StreamReader(z, latin1)
                Dim content As String = reader.ReadToEnd()
                If content.StartsWith("q") Then pages.Add(content.Contains(" m" & vbLf))
            End Using
        Next
        Return pages.ToArray()
    End Function

    <Fact>
    Public Sub PrinterPrintsOnePagePerNetToThePdfPrinter()
        Dim doc = openTwoNets()
        Assert.Equal({True, True}, printedPages(doc, AddressOf DialogDriver.Accept))
        ' a page range gives only its own pages
        Assert.Equal({True}, printedPages(doc, DialogDriver.Pages(2, 2)))
        Assert.Equal({True}, printedPages(doc, DialogDriver.Pages(1, 1)))
        ' a selection on paper fitted to it prints as one page
        Assert.Equal({True}, printedPages(doc, AddressOf DialogDriver.Selection, True))
    End Sub

    <Fact>
    Public Sub ComponentsWithResourcesConstruct()
        Using form As New Forms.TextForm, printer As New PNMLPrinter, panel As New UserControls.DiagramManualGamePanel
            Assert.Equal(New Size(16, 16), form.Icon.Size)
            Assert.Equal(New PointF(1, 1), panel.DiagramViewer.DiagramScale)
        End Using
    End Sub

End Class

''' <summary>
''' Answers the dialogs a component shows, as a user does: a WinForms timer, which ticks inside the
''' dialog's modal loop, finds each dialog window that shows and gives it the next answer (Cancel
''' when none is left). Titles lists the dialogs seen.
''' </summary>
Friend NotInheritable Class DialogDriver
    Implements IDisposable

    Private ReadOnly timer As New Timer With {.Interval = 100}
    Private ReadOnly answers As Queue(Of Action(Of Form))
    Private current As Form
    Private waited As Integer
    Public ReadOnly Titles As New List(Of String)

    Public Sub New(ByVal ParamArray answers() As Action(Of Form))
        Me.answers = New Queue(Of Action(Of Form))(answers)
        AddHandler timer.Tick, AddressOf tick
        timer.Start()
    End Sub

    Private Sub tick(ByVal sender As Object, ByVal e As EventArgs)
        Dim shown = Application.OpenForms.Cast(Of Form)().Where(Function(w) w.Visible AndAlso w.Modal).ToList()
        ' A box over a dialog is the dialog's own complaint (Mono's file dialog complains of a
        ' missing folder): the user clicks it away.
        If shown.Count > 1 Then Accept(shown.Last())
        If shown.Count <> 1 Then Return
        If shown(0) Is current Then
            ' A dialog that stays up long after its answer is stuck: give up on it.
            waited += 1
            If waited = 50 Then Titles.Add("stuck") : Cancel(current)
            Return
        End If
        current = shown(0)
        waited = 0
        ' A file dialog shows the same window each time: forget it once it hides.
        AddHandler current.VisibleChanged, AddressOf hidden
        Titles.Add(current.Text)
        Dim answer As Action(Of Form) = If(answers.Count > 0, answers.Dequeue(), AddressOf Cancel)
        Dim f As Form = current
        ' Answered after this tick, so that the timer ticks on while the answer runs.
        f.BeginInvoke(New MethodInvoker(Sub()
                                            Try
                                                answer(f)
                                            Catch ex As Exception
                                                Titles.Add(ex.Message)
                                                Cancel(f)
                                            End Try
                                        End Sub))
    End Sub

    Private Sub hidden(ByVal sender As Object, ByVal e As EventArgs)
        Dim f As Form = CType(sender, Form)
        If f.Visible Then Return
        RemoveHandler f.VisibleChanged, AddressOf hidden
        If f Is current Then current = Nothing
    End Sub

    Private Shared Function controls(ByVal c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(k) {k}.Concat(controls(k)))
    End Function

    ''' <summary>Types path into a file dialog, picks filter entry filterIndex (1-based; 0 leaves it) and accepts.</summary>
    Public Shared Function FileName(ByVal path As String, Optional ByVal filterIndex As Integer = 0) As Action(Of Form)
        Return Sub(f As Form)
                   Dim boxes = controls(f).Where(Function(c) c.GetType() Is GetType(ComboBox)).Cast(Of ComboBox)().ToList()
                   If filterIndex > 0 Then boxes.First(Function(b) b.DropDownStyle = ComboBoxStyle.DropDownList).SelectedIndex = filterIndex - 1
                   boxes.First(Function(b) b.DropDownStyle = ComboBoxStyle.DropDown).Text = path
                   Accept(f)
               End Sub
    End Function

    ''' <summary>Chooses the pages from first to last in a print dialog and accepts.</summary>
    Public Shared Function Pages(ByVal first As Integer, ByVal last As Integer) As Action(Of Form)
        Return Sub(f As Form)
                   Dim all = controls(f).ToList()
                   all.OfType(Of RadioButton)().First(Function(r) r.Text.Replace("&", "") = "Pages").Checked = True
                   Dim boxes = all.Where(Function(c) c.GetType() Is GetType(TextBox)).ToList()
                   boxes(0).Text = CStr(first)
                   boxes(1).Text = CStr(last)
                   Accept(f)
               End Sub
    End Function

    ''' <summary>Chooses the selection in a print dialog and accepts.</summary>
    Public Shared Sub Selection(ByVal f As Form)
        controls(f).OfType(Of RadioButton)().First(Function(r) r.Text.Replace("&", "") = "Selection").Checked = True
        Accept(f)
    End Sub

    Public Shared Sub Accept(ByVal f As Form)
        If f.AcceptButton IsNot Nothing Then CType(f.AcceptButton, Button).PerformClick() Else f.Close()
    End Sub

    Public Shared Sub Cancel(ByVal f As Form)
        If f.CancelButton IsNot Nothing Then CType(f.CancelButton, Button).PerformClick() Else f.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class
