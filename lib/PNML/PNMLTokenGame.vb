' Namespace PNMLTokenGame: the token game (simulation) of a document - game, jobs, half firings,
' firing sequences, timed task processing, game state and the reporters that monitor a game.
' The state (tokens with their case and arrival time, running jobs, cases, clock) is restorable for
' undo; a game plays it in two halves per firing: consumption starts a job, production ends it.
Imports PNML
Imports PNML.Collections
Imports PNMLUtilities

Namespace PNMLTokenGame

#Region "Game state"

    ''' <summary>A token: the case it belongs to and the time it arrived in its place.</summary>
    Friend Class PNMLToken
        Friend ReadOnly TokenCase As PNMLCase
        Friend ReadOnly Arrival As Double
        Friend Sub New(ByVal tokenCase As PNMLCase, ByVal arrival As Double)
            Me.TokenCase = tokenCase
            Me.Arrival = arrival
        End Sub
    End Class

    ''' <summary>Tokens: those of a place, or those moved by a half firing.</summary>
    Friend Class PNMLTokens
        Implements IPNMLPlaceMarkingRO

        ''' <summary>The tokens, oldest first.</summary>
        Friend ReadOnly List As New List(Of PNMLToken)
        ''' <summary>The game action that moved them (half firings of one action share it); 0 for a place.</summary>
        Friend Action As Integer
        ''' <summary>The output place an XOR production chose; Nothing when its output was no choice.</summary>
        Friend Chosen As PNMLRefOrPlace

        Public ReadOnly Property Count As Integer Implements IPNMLPlaceMarkingRO.Count
            Get
                Return List.Count
            End Get
        End Property
    End Class

    ''' <summary>Tokens currently held by transitions (running jobs).</summary>
    Public Class PNMLTransitionMarking
        ''' <summary>The running jobs, in the order they started.</summary>
        Friend ReadOnly Jobs As New List(Of PNMLJob)

        ''' <summary>Number of tokens held by trans.</summary>
        Public Function Count(ByVal trans As PNMLTransition) As Integer
            Return Jobs.Where(Function(j) j.Transition Is trans).Count()
        End Function
    End Class

    ''' <summary>Token-game state of a document; snapshotted by the manual-game undo manager.</summary>
    Public Class PNMLGameState
        Implements IRestorable

        Private ReadOnly _doc As PNMLDocument
        ''' <summary>Tokens per place id; a place not yet listed holds its initial marking.</summary>
        Private _places As New Dictionary(Of String, PNMLTokens)
        Private ReadOnly _transitionMarking As New PNMLTransitionMarking
        ''' <summary>The cases, numbered 1, 2, ... in this order.</summary>
        Friend ReadOnly Cases As New List(Of PNMLCase)
        ''' <summary>The clock.</summary>
        Friend Now As Double

        ''' <summary>From the initial markings, clock 0; all initial tokens belong to case 1.</summary>
        Friend Sub New(ByVal doc As PNMLDocument)
            _doc = doc
            Cases.Add(New PNMLCase(1, Nothing, 0))
        End Sub

        Friend ReadOnly Property Document As PNMLDocument
            Get
                Return _doc
            End Get
        End Property

        ''' <summary>The tokens of place now (the live list).</summary>
        Friend Function Tokens(ByVal place As PNMLPlace) As PNMLTokens
            Dim result As PNMLTokens = Nothing
            If Not _places.TryGetValue(place.Id, result) Then
                result = New PNMLTokens
                For i As Integer = 1 To place.InitialMarking
                    result.List.Add(New PNMLToken(Cases(0), 0))
                Next
                _places(place.Id) = result
            End If
            Return result
        End Function

        ''' <summary>The marking of place; Count = tokens now.</summary>
        Friend Function MarkingOf(ByVal place As PNMLPlace) As IPNMLPlaceMarkingRO
            Return Tokens(place)
        End Function

        Public ReadOnly Property TransitionMarking As PNMLTransitionMarking
            Get
                Return _transitionMarking
            End Get
        End Property
        ''' <summary>The model has emitters/collectors, so cases can complete.</summary>
        Public ReadOnly Property MayBeAbleToCompleteCases As Boolean
            Get
                Return _doc.AllTransitions.Any(Function(t) t.IsCollector)
            End Get
        End Property
        ''' <summary>The model uses roles (resources).</summary>
        Public ReadOnly Property EmploysRoles As Boolean
            Get
                Return _doc.Roles.Count > 0
            End Get
        End Property

        ''' <summary>The same state, for a cloned document (ids are equal in the copy).</summary>
        Friend Function CopyFor(ByVal doc As PNMLDocument) As PNMLGameState
            Dim copy As New PNMLGameState(doc)
            copy.Cases.Clear()
            Dim caseMap As New Dictionary(Of PNMLCase, PNMLCase)
            For Each c As PNMLCase In Cases
                Dim cc As New PNMLCase(c.Number, CType(inDoc(doc, c.Emitter), PNMLTransition), c.StartTime)
                cc.Complete(CType(inDoc(doc, c.Collector), PNMLTransition), c.EndTime)
                copy.Cases.Add(cc)
                caseMap(c) = cc
            Next
            copy.Now = Now
            For Each kv As KeyValuePair(Of String, PNMLTokens) In _places
                Dim ts As New PNMLTokens
                For Each t As PNMLToken In kv.Value.List
                    ts.List.Add(New PNMLToken(caseMap(t.TokenCase), t.Arrival))
                Next
                copy._places(kv.Key) = ts
            Next
            For Each j As PNMLJob In _transitionMarking.Jobs
                Dim role As PNMLRole = CType(inDoc(doc, j.Role), PNMLRole)
                Dim actor As PNMLActor = Nothing
                If role IsNot Nothing Then actor = New PNMLActor(role, CType(j.Actor, PNMLActor).Index)
                copy._transitionMarking.Jobs.Add(New PNMLJob(CType(inDoc(doc, j.Transition), PNMLTransition), caseMap(j.TokenCase), j.StartTime, j.EndTime, actor))
            Next
            Return copy
        End Function
        Private Shared Function inDoc(ByVal doc As PNMLDocument, ByVal obj As PNMLObject) As PNMLObject
            If obj Is Nothing Then Return Nothing
            Return doc.FindById(obj.Id)
        End Function

        ''' <summary>A snapshot: tokens and jobs are shared (never changed), lists and case ends copied.</summary>
        Private Class StateSnapshot
            Friend Now As Double
            Friend Places As New Dictionary(Of String, List(Of PNMLToken))
            Friend Jobs As List(Of PNMLJob)
            Friend Cases As List(Of PNMLCase)
            Friend Collectors As New List(Of PNMLTransition)
            Friend EndTimes As New List(Of Double)
        End Class

        Public Function TakeSnapshot() As Object Implements IRestorable.TakeSnapshot
            Dim s As New StateSnapshot With {.Now = Now, .Jobs = New List(Of PNMLJob)(_transitionMarking.Jobs), .Cases = New List(Of PNMLCase)(Cases)}
            For Each kv As KeyValuePair(Of String, PNMLTokens) In _places
                s.Places(kv.Key) = New List(Of PNMLToken)(kv.Value.List)
            Next
            For Each c As PNMLCase In Cases
                s.Collectors.Add(c.Collector)
                s.EndTimes.Add(c.EndTime)
            Next
            Return s
        End Function

        Public Sub Restore(ByVal snapshot As Object) Implements IRestorable.Restore
            Dim s As StateSnapshot = CType(snapshot, StateSnapshot)
            Now = s.Now
            _places = New Dictionary(Of String, PNMLTokens)
            For Each kv As KeyValuePair(Of String, List(Of PNMLToken)) In s.Places
                Dim ts As New PNMLTokens
                ts.List.AddRange(kv.Value)
                _places(kv.Key) = ts
            Next
            _transitionMarking.Jobs.Clear()
            _transitionMarking.Jobs.AddRange(s.Jobs)
            Cases.Clear()
            Cases.AddRange(s.Cases)
            For i As Integer = 0 To Cases.Count - 1
                Cases(i).Complete(s.Collectors(i), s.EndTimes(i))
            Next
        End Sub
    End Class

#End Region

#Region "Game"

    ''' <summary>A started occurrence of a transition.</summary>
    Public Class PNMLJob
        Private ReadOnly _trans As PNMLTransition
        Private ReadOnly _case As PNMLCase
        Private ReadOnly _start As Double
        Private ReadOnly _end As Double
        Private ReadOnly _actor As PNMLActor

        Friend Sub New(ByVal trans As PNMLTransition, ByVal tokenCase As PNMLCase, ByVal startTime As Double, ByVal endTime As Double, ByVal actor As PNMLActor)
            _trans = trans
            _case = tokenCase
            _start = startTime
            _end = endTime
            _actor = actor
        End Sub

        Friend ReadOnly Property Transition As PNMLTransition
            Get
                Return _trans
            End Get
        End Property
        Friend ReadOnly Property TokenCase As PNMLCase
            Get
                Return _case
            End Get
        End Property
        Friend ReadOnly Property StartTime As Double
            Get
                Return _start
            End Get
        End Property
        ''' <summary>Start + duration.</summary>
        Friend ReadOnly Property EndTime As Double
            Get
                Return _end
            End Get
        End Property
        ''' <summary>The role of the actor; Nothing when role-less.</summary>
        Friend ReadOnly Property Role As PNMLRole
            Get
                If _actor Is Nothing Then Return Nothing
                Return _actor.Role
            End Get
        End Property
        Friend ReadOnly Property Actor As IPNMLActor
            Get
                Return _actor
            End Get
        End Property
    End Class

    ''' <summary>An actor (resource) able to perform transitions.</summary>
    Public Interface IPNMLActor
    End Interface

    ''' <summary>Actor number Index (0-based) of a role.</summary>
    Friend Class PNMLActor
        Implements IPNMLActor
        Friend ReadOnly Role As PNMLRole
        Friend ReadOnly Index As Integer
        Friend Sub New(ByVal role As PNMLRole, ByVal index As Integer)
            Me.Role = role
            Me.Index = index
        End Sub
        Friend Function IsSame(ByVal other As IPNMLActor) As Boolean
            Dim a As PNMLActor = TryCast(other, PNMLActor)
            Return a IsNot Nothing AndAlso a.Role Is Role AndAlso a.Index = Index
        End Function
    End Class

    ''' <summary>Processes timed tasks during the game: tells when the next running job ends.</summary>
    Public Interface IPNMLTimedTaskProcessor
        ''' <summary>The earliest end time of the running jobs; PositiveInfinity when none runs.</summary>
        Function EarliestEndTime() As Double
    End Interface

    ''' <summary>Default timed task processor: a job ends at its start time plus the duration.</summary>
    Public Class PNMLTimedTaskProcessor
        Implements IPNMLTimedTaskProcessor

        Private ReadOnly _marking As PNMLTransitionMarking

        Public Sub New(ByVal transitionMarking As PNMLTransitionMarking)
            _marking = transitionMarking
        End Sub

        Public Function EarliestEndTime() As Double Implements IPNMLTimedTaskProcessor.EarliestEndTime
            Dim result As Double = Double.PositiveInfinity
            For Each j As PNMLJob In _marking.Jobs
                result = Math.Min(result, j.EndTime)
            Next
            Return result
        End Function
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

        Private ReadOnly _doc As PNMLDocument
        Private ReadOnly _processor As IPNMLTimedTaskProcessor
        Private _fifo As Boolean
        ''' <summary>Number of the current action; the half firings of one action share it.</summary>
        Private _action As Integer

        ''' <summary>New game on the document, timed tasks handled by processor.</summary>
        Public Sub New(ByVal doc As PNMLDocument, ByVal processor As IPNMLTimedTaskProcessor)
            _doc = doc
            _processor = processor
            If _processor Is Nothing Then _processor = New PNMLTimedTaskProcessor(doc.GameState.TransitionMarking)
        End Sub

        Friend ReadOnly Property Document As PNMLDocument
            Get
                Return _doc
            End Get
        End Property
        Friend ReadOnly Property State As PNMLGameState
            Get
                Return _doc.GameState
            End Get
        End Property
        ''' <summary>The clock.</summary>
        Friend ReadOnly Property Now As Double
            Get
                Return State.Now
            End Get
        End Property
        Private ReadOnly Property jobs As List(Of PNMLJob)
            Get
                Return State.TransitionMarking.Jobs
            End Get
        End Property

        ''' <summary>Tokens are consumed first-in-first-out.</summary>
        Public Property ConsumptionIsFifo As Boolean
            Get
                Return _fifo
            End Get
            Set(ByVal value As Boolean)
                _fifo = value
            End Set
        End Property

#Region "Arcs"
        ''' <summary>An arc of a transition as the game sees it.</summary>
        Private Class ArcInfo
            Friend Place As PNMLPlace       ' the place whose marking the arc acts on
            Friend Node As PNMLRefOrPlace   ' the arc's end (a place or a reference place)
            Friend Type As String
            Friend Consumed As Integer
            Friend Produced As Integer
            ''' <summary>An inflow, outflow or biflow arc: one of the alternatives of an XOR.</summary>
            Friend ReadOnly Property IsChannel As Boolean
                Get
                    Return PNMLTransPlaceArc.IsDirectedChannelType(Type)
                End Get
            End Property
        End Class

        Private Shared Function arcsOf(ByVal trans As PNMLTransition) As List(Of ArcInfo)
            Dim result As New List(Of ArcInfo)
            For Each a As PNMLArc In trans.StoredArcs()
                Dim pa As PNMLTransPlaceArc = TryCast(a, PNMLTransPlaceArc)
                If pa Is Nothing OrElse pa.placeNode Is Nothing Then Continue For
                result.Add(New ArcInfo With {.Place = pa.placeNode.MyPlace, .Node = pa.placeNode, .Type = pa.FullType,
                                             .Consumed = pa.NrTokensConsumed, .Produced = pa.NrTokensProduced})
            Next
            Return result
        End Function

        ''' <summary>The output arcs an XOR chooses among (of arcs, the arcs of trans); empty when its output is no choice.</summary>
        Private Shared Function outputChoice(ByVal trans As PNMLTransition, ByVal arcs As List(Of ArcInfo)) As List(Of ArcInfo)
            If Not trans.IsXor Then Return New List(Of ArcInfo)
            Dim outs As List(Of ArcInfo) = arcs.Where(Function(a) a.IsChannel AndAlso a.Produced > 0).ToList()
            If outs.Count < 2 Then Return New List(Of ArcInfo)
            Return outs
        End Function
        Private Shared Function outputChoice(ByVal trans As PNMLTransition) As List(Of ArcInfo)
            Return outputChoice(trans, arcsOf(trans))
        End Function
#End Region

#Region "Consumption"
        ''' <summary>Tokens of place that tokenCase may take (any case unless the place is case-sensitive), in taking order.</summary>
        Private Function takeable(ByVal place As PNMLPlace, ByVal tokenCase As PNMLCase) As List(Of PNMLToken)
            Dim ts As List(Of PNMLToken) = State.Tokens(place).List
            Dim result As List(Of PNMLToken)
            If place.IsCaseSensitive Then
                result = ts.Where(Function(t) t.TokenCase Is tokenCase).ToList()
            Else
                result = New List(Of PNMLToken)(ts)
            End If
            If Not _fifo Then result.Reverse()
            Return result
        End Function

        ''' <summary>A free actor of trans for role (Nothing: any of its roles); Nothing when none or role-less.</summary>
        Private Function freeActor(ByVal trans As PNMLTransition, ByVal role As PNMLRole) As PNMLActor
            For Each r As PNMLRole In trans.PossibleRoles
                If role IsNot Nothing AndAlso r IsNot role Then Continue For
                For i As Integer = 0 To r.Actors - 1
                    Dim a As New PNMLActor(r, i)
                    If Not jobs.Any(Function(j) a.IsSame(j.Actor)) Then Return a
                Next
            Next
            Return Nothing
        End Function

        ''' <summary>A planned consumption: which tokens leave which places.</summary>
        Private Class Plan
            Friend Taken As New List(Of KeyValuePair(Of PNMLPlace, PNMLToken))
            Friend Emptied As New List(Of PNMLPlace)
        End Class

        ''' <summary>The consumption of trans for tokenCase (Nothing: a new case for an emitter); Nothing when impossible.</summary>
        Private Function planFor(ByVal trans As PNMLTransition, ByVal tokenCase As PNMLCase) As Plan
            Dim arcs As List(Of ArcInfo) = arcsOf(trans)
            Dim p As New Plan
            For Each a As ArcInfo In arcs
                If a.Type = "inhibitor" AndAlso State.Tokens(a.Place).Count > 0 Then Return Nothing
                If a.Type = "reset" Then p.Emptied.Add(a.Place)
            Next
            Dim xorDone As Boolean = False
            For Each a As ArcInfo In arcs
                If a.Consumed <= 0 Then Continue For
                If trans.IsXor AndAlso a.IsChannel Then
                    If xorDone Then Continue For
                    Dim ts As List(Of PNMLToken) = available(p, a.Place, tokenCase)
                    If ts.Count < a.Consumed Then Continue For ' this input cannot serve: try the next
                    xorDone = True
                    For i As Integer = 0 To a.Consumed - 1
                        p.Taken.Add(New KeyValuePair(Of PNMLPlace, PNMLToken)(a.Place, ts(i)))
                    Next
                Else
                    Dim ts As List(Of PNMLToken) = available(p, a.Place, tokenCase)
                    If ts.Count < a.Consumed Then Return Nothing
                    For i As Integer = 0 To a.Consumed - 1
                        p.Taken.Add(New KeyValuePair(Of PNMLPlace, PNMLToken)(a.Place, ts(i)))
                    Next
                End If
            Next
            If trans.IsXor AndAlso Not xorDone AndAlso arcs.Any(Function(a) a.IsChannel AndAlso a.Consumed > 0) Then Return Nothing
            Return p
        End Function
        Private Function available(ByVal p As Plan, ByVal place As PNMLPlace, ByVal tokenCase As PNMLCase) As List(Of PNMLToken)
            Return takeable(place, tokenCase).Where(Function(t) Not p.Taken.Any(Function(kv) kv.Value Is t)).ToList()
        End Function

        ''' <summary>The cases trans can start a job for now, in order (Nothing for an emitter's new case).</summary>
        Private Function startableCases(ByVal trans As PNMLTransition) As List(Of PNMLCase)
            Dim result As New List(Of PNMLCase)
            If trans.IsEmitter Then
                If planFor(trans, Nothing) IsNot Nothing Then result.Add(Nothing)
                Return result
            End If
            For Each c As PNMLCase In candidateCases(trans)
                If planFor(trans, c) IsNot Nothing Then result.Add(c)
            Next
            Return result
        End Function
        ''' <summary>The cases with a token in a case-sensitive input, in case order; without such inputs, the case of the token taken first.</summary>
        Private Function candidateCases(ByVal trans As PNMLTransition) As List(Of PNMLCase)
            Dim inputs As List(Of ArcInfo) = arcsOf(trans).Where(Function(a) a.Consumed > 0).ToList()
            Dim sensitive As List(Of ArcInfo) = inputs.Where(Function(a) a.Place.IsCaseSensitive).ToList()
            If sensitive.Count > 0 Then
                Return State.Cases.Where(Function(c) sensitive.Any(Function(a) State.Tokens(a.Place).List.Any(Function(t) t.TokenCase Is c))).ToList()
            End If
            For Each a As ArcInfo In inputs
                Dim ts As List(Of PNMLToken) = takeable(a.Place, Nothing)
                If ts.Count > 0 Then Return New List(Of PNMLCase) From {ts(0).TokenCase}
            Next
            Return New List(Of PNMLCase)
        End Function

        ''' <summary>Starts a job of trans for tokenCase with actor; Nothing when it cannot start.</summary>
        Private Function consume(ByVal trans As PNMLTransition, ByVal tokenCase As PNMLCase, ByVal actor As PNMLActor) As PNMLJob
            If trans.PossibleRoles.Any() AndAlso actor Is Nothing Then Return Nothing
            If trans.IsEmitter Then tokenCase = Nothing
            Dim p As Plan = planFor(trans, tokenCase)
            If p Is Nothing Then Return Nothing
            Dim moved As New PNMLTokens With {.Action = _action}
            For Each place As PNMLPlace In p.Emptied
                State.Tokens(place).List.Clear()
            Next
            For Each kv As KeyValuePair(Of PNMLPlace, PNMLToken) In p.Taken
                State.Tokens(kv.Key).List.Remove(kv.Value)
                moved.List.Add(kv.Value)
            Next
            If tokenCase Is Nothing Then
                If trans.IsEmitter Then
                    tokenCase = New PNMLCase(State.Cases.Count + 1, trans, Now)
                    State.Cases.Add(tokenCase)
                ElseIf moved.Count > 0 Then
                    tokenCase = moved.List(0).TokenCase
                Else
                    tokenCase = State.Cases(0)
                End If
            End If
            Dim job As New PNMLJob(trans, tokenCase, Now, Now + trans.Duration, actor)
            jobs.Add(job)
            RaiseEvent Consumed(job, trans, moved)
            Return job
        End Function
#End Region

#Region "Production"
        Private Function isReady(ByVal job As PNMLJob) As Boolean
            Return job.EndTime <= Now
        End Function

        ''' <summary>Ends job: tokens of its case go to the output places; an XOR with a choice produces only into choice (the first of its outputs when choice is Nothing).</summary>
        Private Sub produce(ByVal job As PNMLJob, ByVal choice As PNMLRefOrPlace)
            Dim moved As New PNMLTokens With {.Action = _action}
            Dim arcs As List(Of ArcInfo) = arcsOf(job.Transition)
            Dim choices As List(Of ArcInfo) = outputChoice(job.Transition, arcs)
            For Each a As ArcInfo In arcs
                If a.Produced > 0 AndAlso Not choices.Contains(a) Then add(a, job, moved)
            Next
            If choices.Count > 0 Then
                Dim chosen As ArcInfo = choices.FirstOrDefault(Function(c) c.Node Is choice)
                If chosen Is Nothing Then chosen = choices(0)
                add(chosen, job, moved)
                moved.Chosen = chosen.Node
            End If
            jobs.Remove(job)
            If job.Transition.IsCollector Then job.TokenCase.Complete(job.Transition, Now)
            RaiseEvent Produced(job, job.Transition, moved)
        End Sub
        Private Sub add(ByVal a As ArcInfo, ByVal job As PNMLJob, ByVal moved As PNMLTokens)
            For i As Integer = 1 To a.Produced
                Dim t As New PNMLToken(job.TokenCase, Now)
                State.Tokens(a.Place).List.Add(t)
                moved.List.Add(t)
            Next
        End Sub

        ''' <summary>A ready job of trans that needs no choice of output place.</summary>
        Private Function readyJobOf(ByVal trans As PNMLTransition) As PNMLJob
            If outputChoice(trans).Count > 0 Then Return Nothing
            Return jobs.FirstOrDefault(Function(j) j.Transition Is trans AndAlso isReady(j))
        End Function

        ''' <summary>After consuming: an untimed job whose output is no choice produces at once.</summary>
        Private Sub produceIfImmediate(ByVal job As PNMLJob)
            If job.Transition.IsTimed OrElse outputChoice(job.Transition).Count > 0 Then Return
            produce(job, Nothing)
        End Sub
#End Region

#Region "Clock"
        ''' <summary>When nothing can start or end, the clock moves on to the earliest end time of a job.</summary>
        Private Sub advanceIfStuck()
            If jobs.Count = 0 OrElse jobs.Any(AddressOf isReady) Then Return
            ' An emitter can always start a new case: it does not hold the clock.
            If _doc.AllTransitions.Any(Function(t) Not t.IsEmitter AndAlso CanConsume(t)) Then Return
            advanceTo(_processor.EarliestEndTime())
        End Sub
        Private Sub advanceTo(ByVal time As Double)
            If Double.IsInfinity(time) OrElse time <= Now Then Return
            State.Now = time
            RaiseEvent TimeAdvanced(time)
        End Sub
        ''' <summary>Ends an action: the clock moves on when nothing else can happen.</summary>
        Private Function done(ByVal job As PNMLJob) As PNMLJob
            advanceIfStuck()
            Return job
        End Function
#End Region

        ''' <summary>Tasks the role can fire now (Nothing: tasks without a role).</summary>
        Public Function Consumptions(ByVal role As PNMLRole) As IPNMLTasksCountableRO
            Dim result As New PNMLTasks
            For Each t As PNMLTransition In _doc.AllTransitions
                If role Is Nothing Then
                    If t.PossibleRoles.Any() Then Continue For
                Else
                    If Not t.PossibleRoles.Contains(role) OrElse freeActor(t, role) Is Nothing Then Continue For
                End If
                For Each c As PNMLCase In startableCases(t)
                    result.Add(New PNMLTask(t, c))
                Next
            Next
            Return result
        End Function
        ''' <summary>Starts the chosen task; False if nothing happened.</summary>
        Public Function ActivateTaskFromRole(ByVal trans As PNMLTransition, ByVal tokenCase As PNMLCase, ByVal role As PNMLRole) As Boolean
            _action += 1
            Dim job As PNMLJob = consume(trans, tokenCase, freeActor(trans, role))
            If job Is Nothing Then Return False
            produceIfImmediate(job)
            done(job)
            Return True
        End Function
        ''' <summary>Advances to the next roled consumption after an external update.</summary>
        Public Sub TryToAdvanceToNextRoledConsumption()
            If jobs.Any(AddressOf isReady) Then Return
            advanceTo(_processor.EarliestEndTime())
        End Sub
        ''' <summary>Finishes all started jobs.</summary>
        Public Sub ForceAllPendingJobs()
            _action += 1
            For Each j As PNMLJob In jobs.ToArray()
                produce(j, Nothing)
            Next
        End Sub
        ''' <summary>Places of net where the game waits for the user to choose, with the waiting job.</summary>
        Public Function DisambiguatingPlaces(ByVal net As PNMLNet) As PNMLMap(Of PNMLRefOrPlace, PNMLJob)
            Dim result As New PNMLMap(Of PNMLRefOrPlace, PNMLJob)
            For Each j As PNMLJob In jobs
                If Not isReady(j) Then Continue For
                For Each a As ArcInfo In outputChoice(j.Transition)
                    If a.Node.Container Is net AndAlso result.Of(a.Node) Is Nothing Then result.Put(a.Node, j)
                Next
            Next
            Return result
        End Function
        ''' <summary>Some actor able to perform trans; may be Nothing.</summary>
        Public Function AnyAvailableActorFor(ByVal trans As PNMLTransition) As IPNMLActor
            Return freeActor(trans, Nothing)
        End Function
        ''' <summary>Manual firing of a clicked transition; True if something happened.</summary>
        Public Function ActivateInManualGameMode(ByVal trans As PNMLTransition, ByVal actor As IPNMLActor) As Boolean
            _action += 1
            Dim job As PNMLJob = readyJobOf(trans)
            If job IsNot Nothing Then
                produce(job, Nothing)
                done(job)
                Return True
            End If
            Dim cases As List(Of PNMLCase) = startableCases(trans)
            If cases.Count = 0 Then Return False
            job = consume(trans, cases(0), TryCast(actor, PNMLActor))
            If job Is Nothing Then Return False
            produceIfImmediate(job)
            done(job)
            Return True
        End Function
        ''' <summary>Clicked place: consumes a marking for an actor pended into an arc; True if something happened.</summary>
        Public Function ActivateInManualGameModePickingAnActorP(ByVal place As PNMLRefOrPlace) As Boolean
            _action += 1
            Dim job As PNMLJob = DisambiguatingPlaces(CType(place.Container, PNMLNet)).Of(place)
            If job Is Nothing Then Return False
            produce(job, place)
            done(job)
            Return True
        End Function
        ''' <summary>Replays a half firing; Nothing when it cannot be applied.</summary>
        Public Function Apply(ByVal hf As PNMLHalfFiring) As PNMLJob
            _action += 1
            Dim trans As PNMLTransition = TryCast(_doc.FindById(hf.TransitionId), PNMLTransition)
            If trans Is Nothing Then Return Nothing
            If hf.IsConsumption Then
                Dim tokenCase As PNMLCase = Nothing
                If Not trans.IsEmitter Then
                    If hf.CaseNumber < 1 OrElse hf.CaseNumber > State.Cases.Count Then Return Nothing
                    tokenCase = State.Cases(hf.CaseNumber - 1)
                    If planFor(trans, tokenCase) Is Nothing Then Return Nothing
                End If
                Return done(consume(trans, tokenCase, freeActor(trans, Nothing)))
            End If
            Dim job As PNMLJob = jobs.FirstOrDefault(Function(j) j.Transition Is trans AndAlso j.TokenCase.Number = hf.CaseNumber)
            If job Is Nothing Then Return Nothing
            Dim choice As PNMLRefOrPlace = Nothing
            If hf.PlaceId <> "" Then choice = TryCast(_doc.FindById(hf.PlaceId), PNMLRefOrPlace)
            If outputChoice(trans).Count > 0 AndAlso choice Is Nothing Then Return Nothing
            produce(job, choice)
            Return done(job)
        End Function
        ''' <summary>Some production (completion) is possible.</summary>
        Public ReadOnly Property CanProduceAnywhere As Boolean
            Get
                Return jobs.Any(AddressOf isReady)
            End Get
        End Property
        ''' <summary>trans can produce (AND semantics).</summary>
        Public Function CanProduceAsAnd(ByVal trans As PNMLTransition) As Boolean
            Return readyJobOf(trans) IsNot Nothing
        End Function
        ''' <summary>A page's subnet can produce.</summary>
        Public Function CanProduce(ByVal net As PNMLNet) As Boolean
            Return net.AllNetList().Any(Function(n) n.trans.Any(Function(t) CanProduceAsAnd(t)) OrElse
                                                                       DisambiguatingPlaces(n).domain.Any())
        End Function
        ''' <summary>trans is enabled.</summary>
        Public Function CanConsume(ByVal trans As PNMLTransition) As Boolean
            If trans.PossibleRoles.Any() AndAlso freeActor(trans, Nothing) Is Nothing Then Return False
            Return startableCases(trans).Count > 0
        End Function
        ''' <summary>A page's subnet has something enabled.</summary>
        Public Function CanConsume(ByVal net As PNMLNet) As Boolean
            Return net.AllNetList().Any(Function(n) n.trans.Any(Function(t) CanConsume(t)))
        End Function
    End Class

    ''' <summary>The tasks a role can fire now.</summary>
    Friend Class PNMLTasks
        Inherits List(Of PNMLTask)
        Implements IPNMLTasksCountableRO
    End Class

#End Region

#Region "Half firings and firing sequences"

    ''' <summary>One half (consumption or production) of a transition firing.</summary>
    Public Class PNMLHalfFiring
        Friend ReadOnly IsConsumption As Boolean
        Friend ReadOnly TransitionId As String
        Friend ReadOnly CaseNumber As Integer
        ''' <summary>The place an XOR produced into when its output was a choice; "" otherwise.</summary>
        Friend ReadOnly PlaceId As String = ""
        ''' <summary>The game action it belongs to (0 when read from a file).</summary>
        Friend ReadOnly Action As Integer

        ''' <summary>isConsumption: True for the consumption half, False for the production half.</summary>
        Public Sub New(ByVal isConsumption As Boolean, ByVal job As PNMLJob, ByVal trans As PNMLTransition, ByVal tokens As IPNMLPlaceMarkingRO)
            Me.IsConsumption = isConsumption
            TransitionId = trans.Id
            CaseNumber = job.TokenCase.Number
            Dim moved As PNMLTokens = TryCast(tokens, PNMLTokens)
            If moved Is Nothing Then Return
            Action = moved.Action
            If moved.Chosen IsNot Nothing Then PlaceId = moved.Chosen.Id
        End Sub

        ''' <summary>A half firing read from a line of a firing sequence file.</summary>
        Friend Sub New(ByVal isConsumption As Boolean, ByVal transitionId As String, ByVal caseNumber As Integer, ByVal placeId As String)
            Me.IsConsumption = isConsumption
            Me.TransitionId = transitionId
            Me.CaseNumber = caseNumber
            Me.PlaceId = placeId
        End Sub

        ''' <summary>The line of a firing sequence file: consume|produce transition-id case-number [place-id].</summary>
        Public Overrides Function ToString() As String
            Dim line As String = If(IsConsumption, "consume", "produce") & " " & TransitionId & " " & CaseNumber
            If PlaceId <> "" Then line &= " " & PlaceId
            Return line
        End Function
    End Class

    ''' <summary>Applies a half firing to the game; True on success.</summary>
    Public Delegate Function HalfFiringApplier(ByVal hf As PNMLHalfFiring) As Boolean

    ''' <summary>Records the firing sequence; follows undo/redo; exports/imports it (picking the file itself).</summary>
    Public Class FiringSequenceHandler
        Private ReadOnly _undoer As IUndoManager
        Private ReadOnly _applier As HalfFiringApplier
        ''' <summary>The half firings played, in order.</summary>
        Private ReadOnly _done As New List(Of PNMLHalfFiring)
        ''' <summary>The undone actions (each the half firings of one action), last undone on top.</summary>
        Private ReadOnly _undone As New Stack(Of List(Of PNMLHalfFiring))
        Private _importing As Boolean

        ''' <summary>A handler that records and exports, but cannot import.</summary>
        Public Sub New()
        End Sub
        ''' <summary>A handler that also imports: each imported half firing is applied by applier as one undo step of undoer (may be Nothing).</summary>
        Public Sub New(ByVal undoer As IUndoManager, ByVal applier As HalfFiringApplier)
            _undoer = undoer
            _applier = applier
        End Sub

        Public Sub Push(ByVal hf As PNMLHalfFiring)
            _done.Add(hf)
            _undone.Clear()
        End Sub
        ''' <summary>Something recorded.</summary>
        Public ReadOnly Property CanExport As Boolean
            Get
                Return _done.Count > 0
            End Get
        End Property
        ''' <summary>An applier is set.</summary>
        Public ReadOnly Property CanImport As Boolean
            Get
                Return _applier IsNot Nothing
            End Get
        End Property
        ''' <summary>Drops the half firings of the last action.</summary>
        Public Sub ReflectUndo()
            If _done.Count = 0 Then Return
            Dim action As Integer = _done(_done.Count - 1).Action
            Dim n As Integer = 1
            While n < _done.Count AndAlso _done(_done.Count - 1 - n).Action = action AndAlso action <> 0
                n += 1
            End While
            _undone.Push(_done.GetRange(_done.Count - n, n))
            _done.RemoveRange(_done.Count - n, n)
        End Sub
        Public Sub ReflectUndoAll()
            While _done.Count > 0
                ReflectUndo()
            End While
        End Sub
        ''' <summary>Restores the half firings of the last undone action.</summary>
        Public Sub ReflectRedo()
            If _undone.Count = 0 Then Return
            _done.AddRange(_undone.Pop())
        End Sub
        Public Sub ReflectRedoAll()
            While _undone.Count > 0
                ReflectRedo()
            End While
        End Sub
        ''' <summary>Asks for a file and writes one line per half firing.</summary>
        Public Sub Export()
            Using dlg As New System.Windows.Forms.SaveFileDialog
                dlg.Filter = "Firing sequences (*.fsq)|*.fsq|All files (*.*)|*.*"
                dlg.DefaultExt = "fsq"
                If dlg.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return
                System.IO.File.WriteAllLines(dlg.FileName, _done.Select(Function(hf) hf.ToString()).ToArray())
            End Using
        End Sub
        ''' <summary>Asks for a file and replays its lines one by one through the applier; stops at the first that fails.</summary>
        Public Sub Import()
            Dim lines As String()
            Using dlg As New System.Windows.Forms.OpenFileDialog
                dlg.Filter = "Firing sequences (*.fsq)|*.fsq|All files (*.*)|*.*"
                If dlg.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return
                lines = System.IO.File.ReadAllLines(dlg.FileName)
            End Using
            For Each line As String In lines
                Dim parts As String() = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                If parts.Length = 0 Then Continue For
                ' A malformed line stops the import as a line that does not apply does.
                Dim caseNumber As Integer
                If parts.Length < 3 OrElse (parts(0) <> "consume" AndAlso parts(0) <> "produce") OrElse Not Integer.TryParse(parts(2), caseNumber) Then Return
                Dim hf As New PNMLHalfFiring(parts(0) = "consume", parts(1), caseNumber, If(parts.Length > 3, parts(3), ""))
                If _undoer IsNot Nothing Then _undoer.ToUndo()
                If Not _applier(hf) Then
                    If _undoer IsNot Nothing Then _undoer.UntoUndo()
                    Return
                End If
            Next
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
        Private ReadOnly _number As Integer
        Private ReadOnly _emitter As PNMLTransition
        Private ReadOnly _start As Double
        Private _collector As PNMLTransition
        Private _end As Double

        Friend Sub New(ByVal number As Integer, ByVal emitter As PNMLTransition, ByVal startTime As Double)
            _number = number
            _emitter = emitter
            _start = startTime
        End Sub

        ''' <summary>Sets (or, with Nothing, clears) the completion.</summary>
        Friend Sub Complete(ByVal collector As PNMLTransition, ByVal endTime As Double)
            _collector = collector
            _end = endTime
        End Sub

        ''' <summary>1, 2, ...</summary>
        Friend ReadOnly Property Number As Integer
            Get
                Return _number
            End Get
        End Property
        ''' <summary>The transition that started the case; Nothing for case 1.</summary>
        Friend ReadOnly Property Emitter As PNMLTransition
            Get
                Return _emitter
            End Get
        End Property
        ''' <summary>The transition that completed the case; Nothing while open.</summary>
        Friend ReadOnly Property Collector As PNMLTransition
            Get
                Return _collector
            End Get
        End Property
        Friend ReadOnly Property StartTime As Double
            Get
                Return _start
            End Get
        End Property
        Friend ReadOnly Property EndTime As Double
            Get
                Return _end
            End Get
        End Property
        Friend ReadOnly Property IsCompleted As Boolean
            Get
                Return _collector IsNot Nothing
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return _number.ToString()
        End Function
    End Class

    ''' <summary>A (transition, case) pair that a role can fire now; ToString gives its list label.</summary>
    Public Class PNMLTask
        Private ReadOnly _trans As PNMLTransition
        Private ReadOnly _case As PNMLCase

        ''' <summary>tokenCase Nothing: the new case an emitter starts.</summary>
        Friend Sub New(ByVal trans As PNMLTransition, ByVal tokenCase As PNMLCase)
            _trans = trans
            _case = tokenCase
        End Sub

        Public ReadOnly Property Transition As PNMLTransition
            Get
                Return _trans
            End Get
        End Property
        Public ReadOnly Property TokenCase As PNMLCase
            Get
                Return _case
            End Get
        End Property

        ''' <summary>"name (case n)"; an emitter's task: "name (new case)".</summary>
        Public Overrides Function ToString() As String
            Return _trans.Name & If(_case Is Nothing, " (new case)", " (case " & _case.ToString() & ")")
        End Function
    End Class

End Namespace
