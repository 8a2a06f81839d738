' Namespace PNMLTokenGame: the token game (simulation) of a document - game, jobs, half firings,
' firing sequences, timed task processing, game state and the reporters that monitor a game.
' API sketch: signatures only; every body throws NotImplementedException.
Imports PNML
Imports PNML.Collections
Imports PNMLUtilities

Namespace PNMLTokenGame

#Region "Game state"

    ''' <summary>Tokens currently held by transitions (running jobs).</summary>
    Public Class PNMLTransitionMarking
        ''' <summary>Number of tokens held by trans.</summary>
        Public Function Count(ByVal trans As PNMLTransition) As Integer
            Throw New NotImplementedException()
        End Function
    End Class

    ''' <summary>Token-game state of a document; snapshotted by the manual-game undo manager.</summary>
    Public Class PNMLGameState
        Implements IRestorable

        Public ReadOnly Property TransitionMarking As PNMLTransitionMarking
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>The model has emitters/collectors, so cases can complete.</summary>
        Public ReadOnly Property MayBeAbleToCompleteCases As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>The model uses roles (resources).</summary>
        Public ReadOnly Property EmploysRoles As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

#End Region

#Region "Game"

    ''' <summary>A started occurrence of a transition.</summary>
    Public Class PNMLJob
    End Class

    ''' <summary>An actor (resource) able to perform transitions.</summary>
    Public Interface IPNMLActor
    End Interface

    ''' <summary>Processes timed tasks during the game.</summary>
    Public Interface IPNMLTimedTaskProcessor
    End Interface

    ''' <summary>Default timed task processor.</summary>
    Public Class PNMLTimedTaskProcessor
        Implements IPNMLTimedTaskProcessor

        Public Sub New(ByVal transitionMarking As PNMLTransitionMarking)
            Throw New NotImplementedException()
        End Sub
    End Class

    ''' <summary>Chooses the timed task processor for a document's game.</summary>
    Public Delegate Function TaskProcessorProvider(ByVal doc As PNMLDocument) As IPNMLTimedTaskProcessor

    ''' <summary>The token game of a document.</summary>
    Public Class PNMLGame

        ''' <summary>Handler of TimeAdvanced; now = simulated time.</summary>
        Public Delegate Sub TimeAdvancedEventHandler(ByVal now As Double)
        ''' <summary>Handler of Consumed / Produced.</summary>
        Public Delegate Sub HalfFiringEventHandler(ByVal job As PNMLJob, ByVal trans As PNMLTransition, ByVal tokens As IPNMLPlaceMarkingRO)

        ''' <summary>The simulated clock advanced.</summary>
        Public Event TimeAdvanced As TimeAdvancedEventHandler
        ''' <summary>A job consumed tokens (first half of a firing).</summary>
        Public Event Consumed As HalfFiringEventHandler
        ''' <summary>A job produced tokens (second half of a firing).</summary>
        Public Event Produced As HalfFiringEventHandler

        ''' <summary>New game on the document, timed tasks handled by processor.</summary>
        Public Sub New(ByVal doc As PNMLDocument, ByVal processor As IPNMLTimedTaskProcessor)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>Tokens are consumed first-in-first-out.</summary>
        Public Property ConsumptionIsFifo As Boolean
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As Boolean)
                Throw New NotImplementedException()
            End Set
        End Property
        ''' <summary>Tasks the role can fire now (Nothing: tasks without a role).</summary>
        Public Function Consumptions(ByVal role As PNMLRole) As IPNMLTasksCountableRO
            Throw New NotImplementedException()
        End Function
        ''' <summary>Starts the chosen task; False if nothing happened.</summary>
        Public Function ActivateTaskFromRole(ByVal trans As PNMLTransition, ByVal tokenCase As PNMLCase, ByVal role As PNMLRole) As Boolean
            Throw New NotImplementedException()
        End Function
        ''' <summary>Advances to the next roled consumption after an external update.</summary>
        Public Sub TryToAdvanceToNextRoledConsumption()
            Throw New NotImplementedException()
        End Sub
        ''' <summary>Finishes all started jobs.</summary>
        Public Sub ForceAllPendingJobs()
            Throw New NotImplementedException()
        End Sub
        ''' <summary>Places of net where the game waits for the user to choose, with the waiting job.</summary>
        Public Function DisambiguatingPlaces(ByVal net As PNMLNet) As PNMLMap(Of PNMLRefOrPlace, PNMLJob)
            Throw New NotImplementedException()
        End Function
        ''' <summary>Some actor able to perform trans; may be Nothing.</summary>
        Public Function AnyAvailableActorFor(ByVal trans As PNMLTransition) As IPNMLActor
            Throw New NotImplementedException()
        End Function
        ''' <summary>Manual firing of a clicked transition; True if something happened.</summary>
        Public Function ActivateInManualGameMode(ByVal trans As PNMLTransition, ByVal actor As IPNMLActor) As Boolean
            Throw New NotImplementedException()
        End Function
        ''' <summary>Clicked place: consumes a marking for an actor pended into an arc; True if something happened.</summary>
        Public Function ActivateInManualGameModePickingAnActorP(ByVal place As PNMLRefOrPlace) As Boolean
            Throw New NotImplementedException()
        End Function
        ''' <summary>Replays a half firing; Nothing when it cannot be applied.</summary>
        Public Function Apply(ByVal hf As PNMLHalfFiring) As PNMLJob
            Throw New NotImplementedException()
        End Function
        ''' <summary>Some production (completion) is possible.</summary>
        Public ReadOnly Property CanProduceAnywhere As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ''' <summary>trans can produce (AND semantics).</summary>
        Public Function CanProduceAsAnd(ByVal trans As PNMLTransition) As Boolean
            Throw New NotImplementedException()
        End Function
        ''' <summary>A page's subnet can produce.</summary>
        Public Function CanProduce(ByVal net As PNMLNet) As Boolean
            Throw New NotImplementedException()
        End Function
        ''' <summary>trans is enabled.</summary>
        Public Function CanConsume(ByVal trans As PNMLTransition) As Boolean
            Throw New NotImplementedException()
        End Function
        ''' <summary>A page's subnet has something enabled.</summary>
        Public Function CanConsume(ByVal net As PNMLNet) As Boolean
            Throw New NotImplementedException()
        End Function
    End Class

#End Region

#Region "Half firings and firing sequences"

    ''' <summary>One half (consumption or production) of a transition firing.</summary>
    Public Class PNMLHalfFiring
        ''' <summary>isConsumption: True for the consumption half, False for the production half.</summary>
        Public Sub New(ByVal isConsumption As Boolean, ByVal job As PNMLJob, ByVal trans As PNMLTransition, ByVal tokens As IPNMLPlaceMarkingRO)
            Throw New NotImplementedException()
        End Sub
    End Class

    ''' <summary>Applies a half firing to the game; True on success.</summary>
    Public Delegate Function HalfFiringApplier(ByVal hf As PNMLHalfFiring) As Boolean

    ''' <summary>Records the firing sequence; follows undo/redo; exports/imports it (picking the file itself).</summary>
    Public Class FiringSequenceHandler
        Public Sub New()
            Throw New NotImplementedException()
        End Sub
        Public Sub Push(ByVal hf As PNMLHalfFiring)
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property CanExport As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property CanImport As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub ReflectUndo()
            Throw New NotImplementedException()
        End Sub
        Public Sub ReflectUndoAll()
            Throw New NotImplementedException()
        End Sub
        Public Sub ReflectRedo()
            Throw New NotImplementedException()
        End Sub
        Public Sub ReflectRedoAll()
            Throw New NotImplementedException()
        End Sub
        Public Sub Export()
            Throw New NotImplementedException()
        End Sub
        Public Sub Import()
            Throw New NotImplementedException()
        End Sub
    End Class

    ''' <summary>Factory of a custom firing-sequence handler; Nothing keeps the current one.</summary>
    Public Delegate Function FsqHandlerProvider(ByVal editState As PNMLEditState, ByVal undoer As IUndoManager, ByVal applier As HalfFiringApplier) As FiringSequenceHandler

#End Region


End Namespace

' PNMLCase and PNMLTask belong to namespace PNML but are token-game objects, so they live here.
Namespace PNML

    ''' <summary>A case: a process instance, i.e. a token identity.</summary>
    Public Class PNMLCase
    End Class

    ''' <summary>A (transition, case) pair that a role can fire now; ToString gives its list label.</summary>
    Public Class PNMLTask
        Public ReadOnly Property Transition As PNMLTransition
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property TokenCase As PNMLCase
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

End Namespace
