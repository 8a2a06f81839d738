Imports PNML
Imports PNML.Collections
Imports PNMLUtilities
Imports PNMLImaging
Imports PNMLTokenGame

Namespace UserControls
''' <summary>
''' Extends the DiagramViewer for handling the markings
''' </summary>
Partial Public Class DiagramManualPlayer
    Inherits DiagramViewer

    Public Sub New()
        InitializeComponent()
        SelectionColor = Color.Red
    End Sub

    ''' <summary>
    ''' Defines the event notifying that the marking changed
    ''' </summary>
    ''' <remarks></remarks>
    Public Event MarkingChanged()

#Region "Game"

    'Always game-handled by the game
    Public Property ConsumptionIsFifo() As Boolean
        Get
            ' Reads False whenever no game exists yet.
            If (Me.Game Is Nothing) Then Return False
            Return Game.ConsumptionIsFifo
        End Get
        Set(ByVal value As Boolean)
            ' Without a game the value is dropped, not stored, so a value set before the game
            ' exists is lost.
            If (Me.Game Is Nothing) Then Return
            Game.ConsumptionIsFifo = value
        End Set
    End Property

    Private _game As PNMLTokenGame.PNMLGame
    Private ReadOnly Property Game() As PNMLTokenGame.PNMLGame
        Get
            Return _game
        End Get
    End Property

    Private _rolePicker As IPNMLRolePicker
    'Used by a roleFire picker control
    Public Sub SetRolePicker(ByVal picker As IPNMLRolePicker)
        ' Handlers are added on every call and never removed, so each extra call adds one more
        ' picker reset per change.
        _rolePicker = picker
        If (_rolePicker Is Nothing) Then Return
        AddHandler EditState.netChanged, AddressOf reflectNetChangeForRolePicker
        AddHandler MarkingChanged, AddressOf resetRolePicker
        resetRolePicker()
    End Sub
    Private Sub reflectNetChangeForRolePicker(ByVal oldNet As PNMLNet, ByVal newNet As PNMLNet)
        If (_rolePicker Is Nothing) Then Return
        resetRolePicker()
    End Sub
    Private Sub resetRolePicker()
        ' The picker calls back into consume and consumptions, which both need a game to exist.
        _rolePicker.StartPickingRolesFor(EditState.Net, AddressOf consume, AddressOf consumptions)
    End Sub
    Private Function consumptions(ByVal role As PNMLRole) As IPNMLTasksCountableRO
        Return Game.Consumptions(role)
    End Function
    Private Sub consume(ByVal trans As PNMLTransition, ByVal tokenCase As PNMLCase, ByVal role As PNMLRole)
        ' Snapshot first; if the activation adds nothing, UntoUndo drops the snapshot so no empty
        ' undo step is left.
        handgameUndoer.ToUndo()
        If (Game.ActivateTaskFromRole(trans, tokenCase, role)) Then
        Else
            handgameUndoer.UntoUndo() 'Nothing was added
        End If
    End Sub

    Private Function defaultTaskProcessorSelector(ByVal doc As PNMLDocument) As IPNMLTimedTaskProcessor
        Return New PNMLTimedTaskProcessor(doc.GameState.TransitionMarking)
    End Function
    Private _taskProcessorSelector As TaskProcessorProvider = AddressOf defaultTaskProcessorSelector
    Public Sub SetTaskProcessorSelector(ByVal tps As TaskProcessorProvider)
        ' Nothing keeps the current selector; any accepted selector rebuilds the game.
        If (tps Is Nothing) Then Return
        _taskProcessorSelector = tps
        resetGame()
    End Sub

    Private Sub reflectConsumption(ByVal job As PNMLJob, ByVal trans As PNMLTransition, ByVal tokens As IPNMLPlaceMarkingRO)
        reflectPossibleMarkingChange(trans)
        ' True marks the consumption half, False the production half, so the sequence can be
        ' replayed or exported.
        fsqHandler.Push(New PNMLHalfFiring(True, job, trans, tokens))
    End Sub

    Private Sub reflectProduction(ByVal job As PNMLJob, ByVal trans As PNMLTransition, ByVal tokens As IPNMLPlaceMarkingRO)
        reflectPossibleMarkingChange(trans)
        fsqHandler.Push(New PNMLHalfFiring(False, job, trans, tokens))
    End Sub

    'Pass the container of the active transition as the observed net (so we can somehow track progress).
    'the encompassing page as the active page. These are not really changed, but we assure the content is visible.
    Private Sub reflectPossibleMarkingChange(ByVal activeTrans As PNMLTransition)
        ' Nothing, as sent by undo events, keeps the shown net and only repaints.
        If (activeTrans IsNot Nothing) Then EditState.Net = CType(activeTrans.Container, PNMLNet)
        RaiseEvent MarkingChanged()
        Invalidate() 'Won't be reflected if we don´t repaint.
    End Sub

    'All undo observation points here the same.
    Private Sub onUndoManagerEvent()
        reflectPossibleMarkingChange(Nothing)
    End Sub

    'Provides the gameState for the manual game undo manager
    Private Function gameStateProvider() As IRestorable
        ' Undo snapshots cover the game state of the document of the net shown at that moment.
        Return EditState.Net.Document.GameState
    End Function

    Private ReadOnly Property handgameUndoer() As IUndoManager
        Get
            ' A static local here is per instance and built on first use; both observation points
            ' repaint and raise MarkingChanged.
            Static undoer As ObservantUndoManager = New ObservantUndoManager( _
                New UndoManager(AddressOf gameStateProvider), AddressOf onUndoManagerEvent, AddressOf onUndoManagerEvent)
            Return undoer
        End Get
    End Property

    ''' <summary> Reflects updating after WE</summary>
    ''' <remarks></remarks>
    Public Sub UpdateForWE()
        Game.TryToAdvanceToNextRoledConsumption()
        Invalidate()
    End Sub
    ''' <summary>
    ''' Releases any pending jobs
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ReleaseAllJobs()
        If (Game Is Nothing) Then Return
        ' With an empty undo history no manual firing is pending, so no jobs are forced.
        If Not (handgameUndoer.CanUndo) Then Return 'nothing was done
        Game.ForceAllPendingJobs()
    End Sub

    ''' <summary>
    ''' Does the token game-mode conception of mouseDown
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mouseDownAndGameMode(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' A double click's second press has Clicks = 2 and is ignored.
        If Not (e.Button = Windows.Forms.MouseButtons.Left And e.Clicks = 1) Then Return

        Dim pt As Point = Point.Round(meToPnml(New PointF(e.X, e.Y)))
        Dim element As PNMLNetElement
        ' Only the first element under the point is handled.
        For Each element In VisibleElements(pt)
            elementSelectedAndGameMode(element)
            Exit For
        Next
    End Sub
    Private Sub elementSelectedAndGameMode(ByVal obj As PNMLNetElement)
        If (obj Is Nothing) Then Return

        'Activate a page => go into the page
        If TypeOf (obj) Is PNMLPage Then
            EditState.Net = CType(CType(obj, PNMLPage).net, PNMLNet) 'hack to access the page net

            'Activate a referencePlace => select the container page
        ElseIf (TypeOf (obj) Is PNMLReferencePlace) AndAlso Game.DisambiguatingPlaces(CType(obj, PNMLReferencePlace).Container).Of(obj) Is Nothing Then
            ' Reached only when the game holds no pending choice for this reference place; the
            ' view moves to the net holding its arc.
            EditState.Net = CType(CType(obj, PNMLReferencePlace).Arc.Container, PNMLNet)

            'Try to activate manually a transition
        ElseIf (TypeOf (obj) Is PNMLTransition) Then
            Dim trans As PNMLTransition = CType(obj, PNMLTransition)
            Dim anyActor As IPNMLActor = Game.AnyAvailableActorFor(trans)
            ' Same snapshot rule as in consume: a failed activation leaves no undo step.
            handgameUndoer.ToUndo()
            If (Game.ActivateInManualGameMode(trans, anyActor)) Then
                Return
            Else
                handgameUndoer.UntoUndo()
            End If

            'We coul click a place. See if we can consume a marking for an actor pended into an arc
        ElseIf (TypeOf (obj) Is PNMLRefOrPlace) Then
            handgameUndoer.ToUndo()
            If (Game.ActivateInManualGameModePickingAnActorP(CType(obj, PNMLRefOrPlace))) Then
                Return
            Else
                handgameUndoer.UntoUndo()
            End If
        End If
    End Sub

#End Region

#Region "Firing Sequences"
    'for the forward simulation with retro tracking
    Private _fsqHandler As FiringSequenceHandler = New FiringSequenceHandler
    Private ReadOnly Property fsqHandler() As FiringSequenceHandler
        Get
            Return _fsqHandler
        End Get
    End Property

    Private Function applyHalfFiring(ByVal hf As PNMLHalfFiring) As Boolean
        ' The game returns Nothing when the half firing cannot be applied.
        Return (Not Game.Apply(hf) Is Nothing)
    End Function

    Public Sub SetFsqHandler(ByVal fsqHP As FsqHandlerProvider)
        If (fsqHP Is Nothing) Then Return
        Dim fsq As FiringSequenceHandler = fsqHP.Invoke(EditState, handgameUndoer, AddressOf applyHalfFiring)
        ' A provider returning Nothing keeps the current handler.
        If fsq Is Nothing Then Return
        _fsqHandler = fsq
    End Sub
#End Region

#Region "Cmds"
    ''' <summary>
    ''' Determines if this command responds
    ''' </summary>
    ''' <param name="cmdName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Applies(ByVal cmdName As String) As Boolean
        ' Command availability mirrors the undo history and the handler's export and import state.
        If cmdName = "undo" OrElse cmdName = "undo all" Then Return handgameUndoer.CanUndo
        If cmdName = "redo" OrElse cmdName = "redo all" Then Return handgameUndoer.CanRedo
        If cmdName = "export fsq" Then Return fsqHandler.CanExport
        If cmdName = "import fsq" Then Return fsqHandler.CanImport
        Return False
    End Function

    ''' <summary>
    ''' Executes the command.
    ''' </summary>
    ''' <param name="cmdName"></param>
    ''' <remarks></remarks>
    Public Overrides Sub Apply(ByVal cmdName As String)
        ' Apply acts only on commands Applies enables.
        If Not Applies(cmdName) Then Return
        If cmdName = "undo" Then
            ' The game state is restored before the sequence is trimmed to match it.
            handgameUndoer.Undo()
            fsqHandler.ReflectUndo()
        ElseIf cmdName = "undo all" Then
            handgameUndoer.UndoAll()
            fsqHandler.ReflectUndoAll()
        ElseIf cmdName = "redo" Then
            handgameUndoer.Redo()
            fsqHandler.ReflectRedo()
        ElseIf cmdName = "redo all" Then
            handgameUndoer.RedoAll()
            fsqHandler.ReflectRedoAll()
        ElseIf cmdName = "export fsq" Then
            fsqHandler.Export()
            ' Export leaves the marking unchanged, so no repaint.
            Return 'Nothing was done to the marking (although this could be an edit action)
        ElseIf cmdName = "import fsq" Then
            fsqHandler.Import()
        End If
        Invalidate()
    End Sub

#End Region

#Region "diagramViewer"

    Protected Sub setSelection()
        If (Me.DesignMode) Then Return
        ' Highlights are rebuilt from the game on every paint: pending place choices first, then
        ' what can fire.
        SelectedObjects.Clear()
        Dim pendantPlace As PNMLRefOrPlace
        For Each pendantPlace In Game.DisambiguatingPlaces(SelectedObjects.Net).domain
            SelectedObjects.Add(pendantPlace)
        Next
        ' While production is possible anywhere, producible transitions and pages are shown;
        ' otherwise consumable ones.
        If Game.CanProduceAnywhere Then
            Dim trans As PNMLTransition
            'Same scenario as in manual or WV modes
            For Each trans In EditState.net.trans
                If Game.CanProduceAsAnd(trans) Then
                    SelectedObjects.Add(trans)
                End If
            Next
            Dim page As PNMLPage
            For Each page In EditState.net.page
                If Game.CanProduce(CType(page.net, PNMLNet)) Then
                    SelectedObjects.Add(page)
                End If
            Next
        Else
            Dim trans As PNMLTransition
            For Each trans In EditState.net.trans
                If Game.CanConsume(trans) Then
                    SelectedObjects.Add(trans)
                End If
            Next
            Dim page As PNMLPage
            For Each page In EditState.net.page
                If Game.CanConsume(CType(page.net, PNMLNet)) Then
                    SelectedObjects.Add(page)
                End If
            Next
        End If
    End Sub
    Protected Overrides Sub reflectNetChanged(ByVal oldNet As PNMLNet, ByVal newNet As PNMLNet)
        ' Only a change of document rebuilds the game; moving between pages of one document keeps
        ' its state.
        If oldNet.Document IsNot newNet.Document Then
            resetGame()
        End If
        MyBase.reflectNetChanged(oldNet, newNet)
    End Sub
    Protected Overrides Sub DrawContents(ByVal g As System.Drawing.Graphics)
        ' Recomputed on each draw so highlights follow the current marking.
        setSelection()
        MyBase.DrawContents(g)
    End Sub

#End Region

#Region "Mouse"


    Private Sub DiagramManualPlayer_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Design mode has no game.
        If (Me.DesignMode) Then Return
        ' A MissingMethodException from resetting is caught, so the control still loads.
        Try

            'We need to renumerate the places before creation of a new game
            resetGame()

        Catch ex As MissingMethodException
        End Try
    End Sub

    Private Sub DiagramViewer_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        mouseDownAndGameMode(e)
    End Sub
#End Region

End Class
End Namespace
