' Namespace PNMLTokenGame, the reporters: they monitor a game through its events (Consumed,
' Produced) and report on it - case counts, a per-case report with filters and aggregations, role
' utilisation, firings per transition and a simple log.
Imports System.Collections.Generic
Imports System.Data
Imports PNML
Imports PNML.Collections
Imports PNMLUtilities

Namespace PNMLTokenGame

#Region "Reporting"

    ''' <summary>A report control driven by a game (implemented by the report tabs of 003).</summary>
    Public Interface IReporter
        ''' <summary>Tab title.</summary>
        ReadOnly Property ReportName As String
        ''' <summary>Attach to a game.</summary>
        Sub StartMonitoring(ByVal game As PNMLGame)
        ''' <summary>Detach; must cope with never having started.</summary>
        Sub StopMonitoring()
        ''' <summary>Refresh the display from the collected data.</summary>
        Sub UpdateReport()
        ''' <summary>Clear the display before the next run.</summary>
        Sub Reset()
    End Interface

    ''' <summary>Counts the cases completed in the current run.</summary>
    Public Class PNMLNrCompletedCasesReporter
        Private ReadOnly _onChange As ObserverDelegate
        Private ReadOnly _completed As New HashSet(Of PNMLCase)

        ''' <summary>Attaches to game; calls onChange whenever Count changes.</summary>
        Public Sub New(ByVal game As PNMLGame, ByVal onChange As ObserverDelegate)
            _onChange = onChange
            AddHandler game.Produced, AddressOf reflectProduction
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _completed.Count
            End Get
        End Property

        ''' <summary>A collector's production completes the job's case.</summary>
        Private Sub reflectProduction(ByVal job As PNMLJob, ByVal trans As PNMLTransition, ByVal tokens As IPNMLPlaceMarkingRO)
            If job.TokenCase.IsCompleted AndAlso _completed.Add(job.TokenCase) Then _onChange()
        End Sub
    End Class

    ''' <summary>Counts the cases generated (emitted) in the current run.</summary>
    Public Class PNMLNrGeneratedCasesReporter
        Private ReadOnly _onChange As ObserverDelegate
        Private _count As Integer

        ''' <summary>Attaches to game; calls onChange whenever Count changes.</summary>
        Public Sub New(ByVal game As PNMLGame, ByVal onChange As ObserverDelegate)
            _onChange = onChange
            AddHandler game.Consumed, AddressOf reflectConsumption
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _count
            End Get
        End Property

        ''' <summary>An emitter's consumption starts a new case.</summary>
        Private Sub reflectConsumption(ByVal job As PNMLJob, ByVal trans As PNMLTransition, ByVal tokens As IPNMLPlaceMarkingRO)
            If trans.IsEmitter Then
                _count += 1
                _onChange()
            End If
        End Sub
    End Class

    ''' <summary>One row of a game report: a case, or an (emitter, collector) pair when aggregated.</summary>
    Friend Class PNMLGameReportRow
        Friend CaseNumber As Integer
        Friend Emitter As PNMLTransition
        Friend Collector As PNMLTransition
        Friend StartTime As Double
        ''' <summary>NaN while the case is open.</summary>
        Friend EndTime As Double = Double.NaN
        ''' <summary>NaN while the case is open.</summary>
        Friend ThroughputTime As Double = Double.NaN
        Friend NrCases As Integer = 1
        Friend NrTasks As Double
        Friend WorkTime As Double

        Friend Function Copy() As PNMLGameReportRow
            Return CType(MemberwiseClone(), PNMLGameReportRow)
        End Function
    End Class

    ''' <summary>Per-case report of a run, with filters and aggregations.</summary>
    Public Class PNMLGameReport
        Private _rows As New List(Of PNMLGameReportRow)
        Private _roles As DataTable
        Private _aggregated As Boolean

        ''' <summary>A derived report holding the given rows and the role table of its origin.</summary>
        Friend Shared Function Made(ByVal rows As List(Of PNMLGameReportRow), ByVal roles As DataTable, ByVal aggregated As Boolean) As PNMLGameReport
            Dim report As New PNMLGameReport()
            report._rows = rows
            report._roles = roles
            report._aggregated = aggregated
            Return report
        End Function

        ''' <summary>The rows now (the reporter computes them from the monitored game).</summary>
        Friend Overridable Function Rows() As List(Of PNMLGameReportRow)
            Return _rows
        End Function

        Friend ReadOnly Property IsAggregated As Boolean
            Get
                Return _aggregated
            End Get
        End Property

        ''' <summary>Table with column "case" (aggregated: "from", "to"); experimental adds columns.</summary>
        Public Function ToTable(ByVal experimental As Boolean) As DataTable
            Dim table As New DataTable(If(IsAggregated, "pairs", "cases"))
            If Not IsAggregated Then table.Columns.Add("case", GetType(Integer))
            table.Columns.Add("from", GetType(String))
            table.Columns.Add("to", GetType(String))
            If IsAggregated Then
                table.Columns.Add("# cases", GetType(Integer))
            Else
                table.Columns.Add("start", GetType(Double))
                table.Columns.Add("end", GetType(Double))
            End If
            table.Columns.Add("throughput time", GetType(Double))
            If experimental Then
                table.Columns.Add("# tasks", GetType(Double))
                table.Columns.Add("work time", GetType(Double))
            End If
            For Each r As PNMLGameReportRow In Rows()
                Dim row As DataRow = table.NewRow()
                If Not IsAggregated Then row("case") = r.CaseNumber
                row("from") = If(r.Emitter Is Nothing, "", r.Emitter.Name)
                row("to") = If(r.Collector Is Nothing, "", r.Collector.Name)
                If IsAggregated Then
                    row("# cases") = r.NrCases
                Else
                    row("start") = r.StartTime
                    row("end") = valueOrNull(r.EndTime)
                End If
                row("throughput time") = valueOrNull(r.ThroughputTime)
                If experimental Then
                    row("# tasks") = r.NrTasks
                    row("work time") = r.WorkTime
                End If
                table.Rows.Add(row)
            Next
            Return table
        End Function

        Private Shared Function valueOrNull(ByVal value As Double) As Object
            If Double.IsNaN(value) Then Return DBNull.Value
            Return value
        End Function

        ''' <summary>Only cases that completed.</summary>
        Public Function OnlyComplete() As PNMLGameReport
            Return Made(Rows().FindAll(Function(r) r.Collector IsNot Nothing), RolesToTable(), IsAggregated)
        End Function
        ''' <summary>Only cases from an emitter to a collector.</summary>
        Public Function OnlyFromEmitterToCollector() As PNMLGameReport
            Return Made(Rows().FindAll(Function(r) r.Emitter IsNot Nothing AndAlso r.Collector IsNot Nothing), RolesToTable(), IsAggregated)
        End Function
        ''' <summary>One row per (emitter, collector) pair, in order of first appearance, with summed
        ''' case counts and times (open cases add no throughput time; none at all leaves it empty).</summary>
        Public Function AggregatedBySourceAndSink() As PNMLGameReport
            Dim pairs As New List(Of PNMLGameReportRow)
            For Each r As PNMLGameReportRow In Rows()
                Dim pair As PNMLGameReportRow = pairs.Find(Function(p) p.Emitter Is r.Emitter AndAlso p.Collector Is r.Collector)
                If pair Is Nothing Then
                    pair = New PNMLGameReportRow()
                    pair.Emitter = r.Emitter
                    pair.Collector = r.Collector
                    pair.NrCases = 0
                    pairs.Add(pair)
                End If
                pair.NrCases += r.NrCases
                If Double.IsNaN(pair.ThroughputTime) Then
                    pair.ThroughputTime = r.ThroughputTime
                ElseIf Not Double.IsNaN(r.ThroughputTime) Then
                    pair.ThroughputTime += r.ThroughputTime
                End If
                pair.NrTasks += r.NrTasks
                pair.WorkTime += r.WorkTime
            Next
            Return Made(pairs, RolesToTable(), True)
        End Function
        ''' <summary>Totals divided per case.</summary>
        Public Function WithTotalsAveraged() As PNMLGameReport
            Dim averaged As New List(Of PNMLGameReportRow)
            For Each r As PNMLGameReportRow In Rows()
                Dim a As PNMLGameReportRow = r.Copy()
                a.ThroughputTime /= r.NrCases
                a.NrTasks /= r.NrCases
                a.WorkTime /= r.NrCases
                averaged.Add(a)
            Next
            Return Made(averaged, RolesToTable(), IsAggregated)
        End Function
        ''' <summary>Role utilisation table: "role", "# actors", "busy time", "% busy".</summary>
        Public Function RolesToTable() As DataTable
            Return RoleTable()
        End Function

        Friend Overridable Function RoleTable() As DataTable
            Return _roles
        End Function
    End Class

    ''' <summary>Collects a PNMLGameReport from a monitored game.</summary>
    Public Class PNMLGameReporter
        Inherits PNMLGameReport

        Private _game As PNMLGame
        Private _usage As RoleUsage
        ''' <summary>The cases seen in the game, in order of appearance.</summary>
        Private ReadOnly _cases As New List(Of PNMLCase)
        Private ReadOnly _nrTasks As New Dictionary(Of PNMLCase, Integer)
        Private ReadOnly _workTime As New Dictionary(Of PNMLCase, Double)

        Public Sub New()
        End Sub
        ''' <summary>Starts collecting from game; Nothing detaches.</summary>
        Public Sub Monitor(ByVal game As PNMLGame)
            If _game IsNot Nothing Then
                RemoveHandler _game.Consumed, AddressOf reflectConsumption
                RemoveHandler _game.Produced, AddressOf reflectProduction
                _usage.Detach()
            End If
            _game = game
            _usage = Nothing
            _cases.Clear()
            _nrTasks.Clear()
            _workTime.Clear()
            If game Is Nothing Then Return
            _usage = New RoleUsage(game)
            AddHandler game.Consumed, AddressOf reflectConsumption
            AddHandler game.Produced, AddressOf reflectProduction
        End Sub
        ''' <summary>State of the monitored game; Nothing when nothing is monitored.</summary>
        Public ReadOnly Property GameStateBeingMonitored As PNMLGameState
            Get
                If _game Is Nothing Then Return Nothing
                Return _game.State
            End Get
        End Property

        Private Sub note(ByVal c As PNMLCase)
            If _nrTasks.ContainsKey(c) Then Return
            _cases.Add(c)
            _nrTasks(c) = 0
            _workTime(c) = 0
        End Sub

        Private Sub reflectConsumption(ByVal job As PNMLJob, ByVal trans As PNMLTransition, ByVal tokens As IPNMLPlaceMarkingRO)
            note(job.TokenCase)
            _nrTasks(job.TokenCase) += 1
            _workTime(job.TokenCase) += job.EndTime - job.StartTime
        End Sub

        Private Sub reflectProduction(ByVal job As PNMLJob, ByVal trans As PNMLTransition, ByVal tokens As IPNMLPlaceMarkingRO)
            note(job.TokenCase)
        End Sub

        ''' <summary>One row per case seen so far.</summary>
        Friend Overrides Function Rows() As List(Of PNMLGameReportRow)
            Dim result As New List(Of PNMLGameReportRow)
            For Each c As PNMLCase In _cases
                Dim r As New PNMLGameReportRow()
                r.CaseNumber = c.Number
                r.Emitter = c.Emitter
                r.StartTime = c.StartTime
                If c.IsCompleted Then
                    r.Collector = c.Collector
                    r.EndTime = c.EndTime
                    r.ThroughputTime = c.EndTime - c.StartTime
                End If
                r.NrTasks = _nrTasks(c)
                r.WorkTime = _workTime(c)
                result.Add(r)
            Next
            Return result
        End Function

        ''' <summary>Role utilisation from the start of monitoring until now.</summary>
        Friend Overrides Function RoleTable() As DataTable
            If _usage Is Nothing Then Return RoleUsage.EmptyTable()
            Return _usage.ToTable(_game.Now)
        End Function
    End Class

    ''' <summary>Busy time of the roles of a game's document: an actor is busy from a job's
    ''' consumption to its production.</summary>
    Friend Class RoleUsage
        Private ReadOnly _game As PNMLGame
        Private ReadOnly _startTime As Double
        Private ReadOnly _busy As New Dictionary(Of PNMLRole, Double)
        ''' <summary>Jobs with a role that have consumed and not yet produced, with their start.</summary>
        Private ReadOnly _running As New Dictionary(Of PNMLJob, Double)

        Friend Sub New(ByVal game As PNMLGame)
            _game = game
            _startTime = game.Now
            AddHandler game.Consumed, AddressOf reflectConsumption
            AddHandler game.Produced, AddressOf reflectProduction
        End Sub

        Friend Sub Detach()
            RemoveHandler _game.Consumed, AddressOf reflectConsumption
            RemoveHandler _game.Produced, AddressOf reflectProduction
        End Sub

        Private Sub reflectConsumption(ByVal job As PNMLJob, ByVal trans As PNMLTransition, ByVal tokens As IPNMLPlaceMarkingRO)
            If job.Role IsNot Nothing Then _running(job) = _game.Now
        End Sub

        Private Sub reflectProduction(ByVal job As PNMLJob, ByVal trans As PNMLTransition, ByVal tokens As IPNMLPlaceMarkingRO)
            If Not _running.ContainsKey(job) Then Return
            addBusy(job.Role, _game.Now - _running(job))
            _running.Remove(job)
        End Sub

        Private Sub addBusy(ByVal role As PNMLRole, ByVal time As Double)
            Dim sum As Double = 0
            _busy.TryGetValue(role, sum)
            _busy(role) = sum + time
        End Sub

        Friend Shared Function EmptyTable() As DataTable
            Dim table As New DataTable("roles")
            table.Columns.Add("role", GetType(String))
            table.Columns.Add("# actors", GetType(Integer))
            table.Columns.Add("busy time", GetType(Double))
            table.Columns.Add("% busy", GetType(Double))
            Return table
        End Function

        ''' <summary>One row per role of the document; jobs still running count as busy until now;
        ''' "% busy" = 100 x busy time / (elapsed time x actors).</summary>
        Friend Function ToTable(ByVal now As Double) As DataTable
            Dim table As DataTable = EmptyTable()
            Dim elapsed As Double = now - _startTime
            For Each role As PNMLRole In _game.Document.Roles
                Dim busy As Double = 0
                _busy.TryGetValue(role, busy)
                For Each running As KeyValuePair(Of PNMLJob, Double) In _running
                    If running.Key.Role Is role Then busy += now - running.Value
                Next
                Dim capacity As Double = elapsed * role.Actors
                table.Rows.Add(role.Name, role.Actors, busy, If(capacity > 0, 100 * busy / capacity, 0.0))
            Next
            Return table
        End Function
    End Class

    ''' <summary>How often each transition fired.</summary>
    Public Class TransitionsFiredReporter
        Private _game As PNMLGame
        Private ReadOnly _fired As New Dictionary(Of PNMLTransition, Integer)
        Private _transitions As List(Of PNMLTransition)

        Public Sub New()
        End Sub
        ''' <summary>Starts counting afresh.</summary>
        Public Sub StartMonitoring(ByVal game As PNMLGame)
            StopMonitoring()
            _game = game
            _fired.Clear()
            _transitions = New List(Of PNMLTransition)(game.Document.AllTransitions)
            AddHandler game.Produced, AddressOf reflectProduction
        End Sub
        ''' <summary>Stops; counts are kept until monitoring starts again.</summary>
        Public Sub StopMonitoring()
            If _game Is Nothing Then Return
            RemoveHandler _game.Produced, AddressOf reflectProduction
            _game = Nothing
        End Sub
        ''' <summary>One row per transition of the document ("transition", "fired": completed
        ''' firings); Nothing before any monitoring.</summary>
        Public ReadOnly Property ResultTable As DataTable
            Get
                If _transitions Is Nothing Then Return Nothing
                Dim table As New DataTable("transitions")
                table.Columns.Add("transition", GetType(String))
                table.Columns.Add("fired", GetType(Integer))
                For Each trans As PNMLTransition In _transitions
                    Dim fired As Integer = 0
                    _fired.TryGetValue(trans, fired)
                    table.Rows.Add(trans.Name, fired)
                Next
                Return table
            End Get
        End Property

        Private Sub reflectProduction(ByVal job As PNMLJob, ByVal trans As PNMLTransition, ByVal tokens As IPNMLPlaceMarkingRO)
            Dim fired As Integer = 0
            _fired.TryGetValue(trans, fired)
            _fired(trans) = fired + 1
        End Sub
    End Class

    ''' <summary>Resource (role) utilisation.</summary>
    Public Class ResourceReporter
        Private _game As PNMLGame
        Private _usage As RoleUsage
        Private _stopTime As Double

        Public Sub New()
        End Sub
        ''' <summary>Starts measuring afresh.</summary>
        Public Sub StartMonitoring(ByVal game As PNMLGame)
            StopMonitoring()
            _game = game
            _usage = New RoleUsage(game)
        End Sub
        ''' <summary>Stops; the figures are kept as at this moment.</summary>
        Public Sub StopMonitoring()
            If _game Is Nothing Then Return
            _usage.Detach()
            _stopTime = _game.Now
            _game = Nothing
        End Sub
        ''' <summary>Table with columns "role", "# actors", "busy time", "% busy"; Nothing before
        ''' any monitoring.</summary>
        Public ReadOnly Property ResultTable As DataTable
            Get
                If _usage Is Nothing Then Return Nothing
                Return _usage.ToTable(If(_game Is Nothing, _stopTime, _game.Now))
            End Get
        End Property
    End Class

    ''' <summary>Simple tabular log of a run: one row per half firing.</summary>
    Public Class SimpleTableLogger
        Private _game As PNMLGame
        Private _table As DataTable

        Public Sub New()
        End Sub
        ''' <summary>Starts logging; the rows of earlier runs stay in the log.</summary>
        Public Sub StartMonitoring(ByVal game As PNMLGame)
            StopMonitoring()
            If _table Is Nothing Then
                _table = New DataTable("log")
                _table.Columns.Add("time", GetType(Double))
                _table.Columns.Add("event", GetType(String))
                _table.Columns.Add("transition", GetType(String))
                _table.Columns.Add("case", GetType(Integer))
            End If
            _game = game
            AddHandler game.Consumed, AddressOf reflectConsumption
            AddHandler game.Produced, AddressOf reflectProduction
        End Sub
        Public Sub StopMonitoring()
            If _game Is Nothing Then Return
            RemoveHandler _game.Consumed, AddressOf reflectConsumption
            RemoveHandler _game.Produced, AddressOf reflectProduction
            _game = Nothing
        End Sub
        ''' <summary>Columns "time", "event" (consume/produce), "transition", "case"; Nothing before
        ''' any monitoring.</summary>
        Public ReadOnly Property ResultTable As DataTable
            Get
                Return _table
            End Get
        End Property

        Private Sub reflectConsumption(ByVal job As PNMLJob, ByVal trans As PNMLTransition, ByVal tokens As IPNMLPlaceMarkingRO)
            _table.Rows.Add(_game.Now, "consume", trans.Name, job.TokenCase.Number)
        End Sub

        Private Sub reflectProduction(ByVal job As PNMLJob, ByVal trans As PNMLTransition, ByVal tokens As IPNMLPlaceMarkingRO)
            _table.Rows.Add(_game.Now, "produce", trans.Name, job.TokenCase.Number)
        End Sub
    End Class

#End Region

End Namespace
