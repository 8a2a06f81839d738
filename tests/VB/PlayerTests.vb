Imports PNML
Imports YasFormsLite.UserControls

''' <summary>The token game played the way a host lets a user play it: DiagramManualPlayer and
''' DiagramManualGamePanel on a form, mouse presses at node centres, commands, file dialogs answered.</summary>
Public Class PlayerTests
    Implements IDisposable

    Private ReadOnly _form As New Form With {.ClientSize = New Size(720, 440)}

    Public Sub Dispose() Implements IDisposable.Dispose
        _form.Dispose()
    End Sub

    Private Function Player(ByVal doc As PNMLDocument) As DiagramManualPlayer
        Dim p As New DiagramManualPlayer With {.Dock = DockStyle.Fill}
        _form.Controls.Add(p)
        _form.Show()
        p.Initialize(doc.ContentAsSelection)
        Application.DoEvents()
        Return p
    End Function

    ''' <summary>A left press at the centre of the named node, as the mouse gives it (scale 1).</summary>
    Private Shared Sub Click(ByVal p As DiagramManualPlayer, ByVal doc As PNMLDocument, ByVal name As String)
        Dim c As Point = GameTests.Node(doc, name).Center
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, CInt((c.X - p.LeftTopAsPnml.X) * p.DiagramScale.X), CInt((c.Y - p.LeftTopAsPnml.Y) * p.DiagramScale.Y), 0)
        GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(p, {e})
    End Sub

    Private Shared Function Marking(ByVal doc As PNMLDocument, ParamArray names As String()) As Integer()
        Return names.Select(Function(n) GameTests.Tokens(doc, n)).ToArray()
    End Function
    Private Shared Function Held(ByVal doc As PNMLDocument, ByVal name As String) As Integer
        Return doc.GameState.TransitionMarking.Count(CType(GameTests.Node(doc, name), PNMLTransition))
    End Function

    ''' <summary>Answers the next file dialog (Mono's managed one) with path, as a user types it and presses the button.</summary>
    Private Shared Sub AnswerFileDialog(ByVal path As String)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   Dim dlg As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "DialogForm")
                                   If dlg Is Nothing Then Return
                                   timer.Dispose()
                                   dlg.Controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle <> ComboBoxStyle.DropDownList).Text = path
                                   dlg.Controls.OfType(Of Button)().First(Function(b) b.Text = "Save" OrElse b.Text = "Open").PerformClick()
                               End Sub
        timer.Start()
    End Sub

    <Fact>
    Public Sub HostCallsMoveTheClockOrEndTheRunningJobs()
        Dim doc As PNMLDocument = PNMLIO.PNMLIO.ImportFile(DataFile("game-timed.pnml"))
        Dim p As DiagramManualPlayer = Player(doc)
        Click(p, doc, "tt")
        p.UpdateForWE()      ' on request the clock moves to the job's end, though t could still fire
        Click(p, doc, "tt")
        Assert.Equal({0, 1}, {Held(doc, "tt"), Marking(doc, "q2")(0)})

        Dim other As PNMLDocument = PNMLIO.PNMLIO.ImportFile(DataFile("game-timed.pnml"))
        Dim q As DiagramManualPlayer = Player(other)
        q.ReleaseAllJobs()   ' nothing played yet: nothing to force
        Click(q, other, "tt")
        q.ReleaseAllJobs()
        Assert.Equal({0, 1}, {Held(other, "tt"), Marking(other, "q2")(0)})
    End Sub

    <Fact>
    Public Sub ClicksFireUndoAndRedoRestoreTheMarkings()
        Dim doc As PNMLDocument = PNMLIO.PNMLIO.ImportFile(DataFile("game-timed.pnml"))
        Dim p As DiagramManualPlayer = Player(doc)
        Dim changes As Integer = 0
        AddHandler p.MarkingChanged, Sub() changes += 1
        Click(p, doc, "dis") ' not enabled: nothing happens, no undo step
        Assert.Equal({0, 0}, {changes, Marking(doc, "d2")(0)})
        Assert.False(p.Applies("undo"))
        Click(p, doc, "t")   ' untimed: consumes and produces at once
        Assert.Equal({1, 1}, Marking(doc, "p1", "p2"))
        Click(p, doc, "tt")  ' timed (5): the job holds the token
        Assert.Equal({0, 0, 1}, Marking(doc, "q1", "q2").Concat({Held(doc, "tt")}).ToArray())
        Click(p, doc, "tt")  ' clock still 0 (t can fire): no ready job, nothing to consume
        Assert.Equal({0, 1}, {Marking(doc, "q2")(0), Held(doc, "tt")})
        Click(p, doc, "t")   ' now nothing can start: the clock moves to 5
        Click(p, doc, "tt")  ' the job ends
        Dim final As Integer() = {0, 2, 0, 1, 0}
        Assert.Equal(final, Marking(doc, "p1", "p2", "q1", "q2", "d2"))
        Assert.Equal(0, Held(doc, "tt"))
        Assert.True(changes >= 6)

        p.Apply("undo")
        Assert.Equal({0, 1}, {Marking(doc, "q2")(0), Held(doc, "tt")})
        p.Apply("undo all")
        Assert.Equal({2, 0, 1, 0, 0}, Marking(doc, "p1", "p2", "q1", "q2", "d2"))
        Assert.Equal({False, True}, {p.Applies("undo"), p.Applies("redo")})
        p.Apply("redo")
        Assert.Equal({1, 1}, Marking(doc, "p1", "p2"))
        p.Apply("redo all")
        Assert.Equal(final, Marking(doc, "p1", "p2", "q1", "q2", "d2"))
        Assert.False(p.Applies("redo"))
    End Sub

    <Fact>
    Public Sub ExportedFiringSequenceFollowsUndoAndReplaysInAFreshGame()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "game-" & Guid.NewGuid().ToString("N") & ".fsq")
        Dim doc As PNMLDocument = PNMLIO.PNMLIO.ImportFile(DataFile("game-timed.pnml"))
        Dim p As DiagramManualPlayer = Player(doc)
        Assert.False(p.Applies("export fsq"))
        For Each name As String In {"t", "tt", "t", "tt"}
            Click(p, doc, name)
        Next
        p.Apply("undo") ' drops "produce tt 1"
        p.Apply("undo") ' drops the two halves of the second firing of t
        AnswerFileDialog(path)
        p.Apply("export fsq")
        Assert.Equal({"consume t 1", "produce t 1", "consume tt 1"}, IO.File.ReadAllLines(path))

        _form.Controls.Clear()
        Dim fresh As PNMLDocument = PNMLIO.PNMLIO.ImportFile(DataFile("game-timed.pnml"))
        Dim q As DiagramManualPlayer = Player(fresh)
        Assert.True(q.Applies("import fsq"))
        AnswerFileDialog(path)
        q.Apply("import fsq")
        IO.File.Delete(path)
        Assert.Equal({1, 1, 0, 0, 1}, Marking(fresh, "p1", "p2", "q1", "q2").Concat({Held(fresh, "tt")}).ToArray())
        q.Apply("undo") ' each replayed half firing is one undo step
        Assert.Equal({1, 0}, {Marking(fresh, "q1")(0), Held(fresh, "tt")})
        ' a malformed line stops the import, as a line that does not apply does
        IO.File.WriteAllLines(path, {"consume tt 1", "consume t one", "consume t 1"})
        AnswerFileDialog(path)
        q.Apply("import fsq")
        IO.File.Delete(path)
        Assert.Equal({1, 1}, {Marking(fresh, "p1")(0), Held(fresh, "tt")})
    End Sub

    <Fact>
    Public Sub XorWaitsForTheClickedOutputPlace()
        Dim doc As PNMLDocument = PNMLIO.PNMLIO.ImportFile(DataFile("game-cases.pnml"))
        Dim p As DiagramManualPlayer = Player(doc)
        Click(p, doc, "t")   ' role clerk: its free actor takes the task
        Click(p, doc, "xr")  ' consumes, then waits for a choice among a and b
        Assert.Equal({0, 0, 0, 1}, Marking(doc, "d", "a", "b").Concat({Held(doc, "xr")}).ToArray())
        Click(p, doc, "xr")  ' a transition click does not choose
        Assert.Equal({0, 0, 1}, Marking(doc, "a", "b").Concat({Held(doc, "xr")}).ToArray())
        Click(p, doc, "b")
        Assert.Equal({0, 1, 0}, Marking(doc, "a", "b").Concat({Held(doc, "xr")}).ToArray())
    End Sub

    <Fact>
    Public Sub RolePanelListsTasksPerRoleAndFiresTheChosenOne()
        Dim doc As PNMLDocument = PNMLIO.PNMLIO.ImportFile(DataFile("game-cases.pnml"))
        Dim panel As New DiagramManualGamePanel With {.Dock = DockStyle.Fill}
        _form.Controls.Add(panel)
        _form.Show()
        panel.DiagramViewer.Initialize(doc.ContentAsSelection)
        Application.DoEvents()
        Assert.Equal({"clerk: t (case 1)", ": em (new case)"}, RoleBoxes(panel))
        Descendants(panel).OfType(Of ListBox)().First().SelectedIndex = 0 ' the user picks clerk's task
        Assert.Equal({0, 1}, Marking(doc, "c", "d"))
        Assert.Equal({": em (new case), xr (case 1)"}, RoleBoxes(panel)) ' the boxes follow the marking
        ' the next document on the panel needs one box, its clerk's, which has no task yet: no box of the first stays
        panel.DiagramViewer.Initialize(PNMLIO.PNMLIO.ImportFile(DataFile("report-clinic.pnml")).ContentAsSelection)
        Application.DoEvents()
        Assert.Empty(RoleBoxes(panel))
    End Sub

    ''' <summary>"role: task, task" for each role box shown.</summary>
    Private Shared Function RoleBoxes(ByVal panel As Control) As String()
        Return Descendants(panel).OfType(Of RoleFire)().Where(Function(b) b.Visible).
            Select(Function(b) Descendants(b).OfType(Of GroupBox)().First().Text & ": " &
                               String.Join(", ", Descendants(b).OfType(Of ListBox)().First().Items.Cast(Of Object)())).ToArray()
    End Function

    Private Shared Function Descendants(ByVal c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(ch) {ch}.Concat(Descendants(ch)))
    End Function
End Class
