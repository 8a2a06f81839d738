Imports PNML
Imports PNMLTokenGame

''' <summary>The token game (lib/PNML/PNMLTokenGame.vb) played through its public API on nets read from files.</summary>
Public Class GameTests

    ''' <summary>
    ''' Node matches on Name, not Id, and uses First, so a name shared by two nodes gives the first
    ''' one in doc.Nodes and an unknown name throws.
    ''' </summary>
    Friend Shared Function Node(ByVal doc As PNMLDocument, ByVal name As String) As PNMLNode
        Return doc.Nodes.First(Function(n) n.Name = name)
    End Function
    ''' <summary>
    ''' Tokens casts to PNMLPlace, so passing a transition's name throws instead of returning a
    ''' count.
    ''' </summary>
    Friend Shared Function Tokens(ByVal doc As PNMLDocument, ByVal name As String) As Integer
        Return CType(Node(doc, name), PNMLPlace).Marking.Count
    End Function
    ''' <summary>
    ''' The timed-task processor is built on the document's own GameState transition marking, so
    ''' jobs held in the document (such as an XOR waiting for its choice) belong to this game.
    ''' </summary>
    Private Shared Function NewGame(ByVal doc As PNMLDocument) As PNMLGame
        Return New PNMLGame(doc, New PNMLTimedTaskProcessor(doc.GameState.TransitionMarking))
    End Function
    ''' <summary>
    ''' The transition's name is the assertion message, so a failed activation shows which click was
    ''' refused.
    ''' </summary>
    Private Shared Sub Click(ByVal game As PNMLGame, ByVal doc As PNMLDocument, ByVal name As String)
        Dim t As PNMLTransition = CType(Node(doc, name), PNMLTransition)
        Assert.True(game.ActivateInManualGameMode(t, game.AnyAvailableActorFor(t)), name)
    End Sub

    ''' <summary>
    ''' Tasks become their ToString texts, such as "em (new case)", so the tests compare plain
    ''' string arrays.
    ''' </summary>
    Private Shared Function Labels(ByVal tasks As PNML.Collections.IPNMLTasksCountableRO) As String()
        Return tasks.Select(Function(task) task.ToString()).ToArray()
    End Function

    <Fact>
    Public Sub FifoConsumptionTakesTheOldestTokenLifoTheNewest()
        ' Each consumption order runs on a freshly imported document, so tokens moved in one pass
        ' don't affect the other.
        For Each fifo As Boolean In {True, False}
            Dim doc As PNMLDocument = PNMLIO.PNMLIO.ImportFile(DataFile("game-cases.pnml"))
            Dim game As PNMLGame = NewGame(doc)
            game.ConsumptionIsFifo = fifo
            Click(game, doc, "em") ' c: the initial token (case 1), then the new case 2
            Click(game, doc, "t")  ' c is not case-sensitive: takes one token into the case-sensitive d
            Assert.Equal({"em (new case)", If(fifo, "xr (case 1)", "xr (case 2)")}, Labels(game.Consumptions(Nothing)))
        Next
    End Sub

    <Fact>
    Public Sub ClockMovesToTheEarliestEndOnlyWhenNothingElseCanStartOrOnRequest()
        ' Each way of moving the clock gets its own document and game; "force" checks that no
        ' TimeAdvanced event fired and that q2 holds one token, then skips the shared checks
        ' below.
        For Each how As String In {"stuck", "request", "force"}
            Dim doc As PNMLDocument = PNMLIO.PNMLIO.ImportFile(DataFile("game-timed.pnml"))
            Dim game As PNMLGame = NewGame(doc)
            Dim times As New List(Of Double)
            AddHandler game.TimeAdvanced, Sub(now) times.Add(now)
            Dim tt As PNMLTransition = CType(Node(doc, "tt"), PNMLTransition)
            Click(game, doc, "tt")
            Assert.Empty(times) ' t can still start
            ' After two more firings of t nothing else can start, so the clock must jump to the
            ' earliest end, 5.
            If how = "stuck" Then Click(game, doc, "t") : Click(game, doc, "t")
            If how = "request" Then game.TryToAdvanceToNextRoledConsumption()
            If how = "force" Then game.ForceAllPendingJobs() : Assert.Empty(times) : Assert.Equal(1, Tokens(doc, "q2")) : Continue For
            Assert.Equal({5.0}, times)
            Assert.True(game.CanProduceAsAnd(tt))
        Next
    End Sub

    <Fact>
    Public Sub EmitterStartsACaseCollectorCompletesItAndEventsFollowTheHalfFirings()
        Dim doc As PNMLDocument = PNMLIO.PNMLIO.ImportFile(DataFile("game-cases.pnml"))
        Dim game As PNMLGame = NewGame(doc)
        ' The reporters get callbacks that do nothing; only their Count is read at the end.
        Dim generated As New PNMLNrGeneratedCasesReporter(game, Sub() Return)
        Dim completed As New PNMLNrCompletedCasesReporter(game, Sub() Return)
        Dim log As New List(Of String)
        AddHandler game.Consumed, Sub(job, trans, tokens) log.Add("c " & trans.Name & " " & tokens.Count)
        AddHandler game.Produced, Sub(job, trans, tokens) log.Add("p " & trans.Name & " " & tokens.Count)
        game.ConsumptionIsFifo = False
        Click(game, doc, "em")
        Dim clerk As PNMLRole = CType(Node(doc, "t"), PNMLTransition).PossibleRoles.First()
        Assert.Equal({"t (case 2)"}, Labels(game.Consumptions(clerk)))
        Assert.Equal({"em (new case)"}, Labels(game.Consumptions(Nothing)))
        Click(game, doc, "t")
        Click(game, doc, "xr") ' an XOR with two outputs: consumes, then waits for the choice
        ' The clone is taken after xr consumed, so the copy's game can resolve the same waiting
        ' choice to b while the original resolves it to a.
        Dim copy As PNMLDocument = CType(doc.Clone(), PNMLDocument) ' the copy holds the waiting job too
        Assert.True(NewGame(copy).ActivateInManualGameModePickingAnActorP(CType(Node(copy, "b"), PNMLRefOrPlace)))
        Assert.True(game.ActivateInManualGameModePickingAnActorP(CType(Node(doc, "a"), PNMLRefOrPlace)))
        Assert.Equal({1, 0, 0, 1}, {Tokens(doc, "a"), Tokens(doc, "b"), Tokens(copy, "a"), Tokens(copy, "b")})
        Click(game, doc, "col")
        Assert.Equal({1, 1}, {generated.Count, completed.Count})
        ' Every transition logs its consumption before its production; em, the emitter, consumes 0
        ' tokens and col, the collector, produces 0.
        Assert.Equal({"c em 0", "p em 1", "c t 1", "p t 1", "c xr 1", "p xr 1", "c col 1", "p col 0"}, log.ToArray())
        Assert.Equal({1, 0, 0, 0}, {Tokens(doc, "c"), Tokens(doc, "d"), Tokens(doc, "a"), Tokens(doc, "b")})
    End Sub

End Class
