' Namespace PNMLTokenGame, the reporters: they monitor a game through its events and report on it.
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
        ''' <summary>Attaches to game; calls onChange whenever Count changes.</summary>
        Public Sub New(ByVal game As PNMLGame, ByVal onChange As ObserverDelegate)
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    ''' <summary>Counts the cases generated (emitted) in the current run.</summary>
    Public Class PNMLNrGeneratedCasesReporter
        ''' <summary>Attaches to game; calls onChange whenever Count changes.</summary>
        Public Sub New(ByVal game As PNMLGame, ByVal onChange As ObserverDelegate)
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    ''' <summary>Per-case report of a run, with filters and aggregations.</summary>
    Public Class PNMLGameReport
        ''' <summary>Table with column "case" (aggregated: "from", "to"); experimental adds columns.</summary>
        Public Function ToTable(ByVal experimental As Boolean) As System.Data.DataTable
            Throw New NotImplementedException()
        End Function
        ''' <summary>Only cases that completed.</summary>
        Public Function OnlyComplete() As PNMLGameReport
            Throw New NotImplementedException()
        End Function
        ''' <summary>Only cases from an emitter to a collector.</summary>
        Public Function OnlyFromEmitterToCollector() As PNMLGameReport
            Throw New NotImplementedException()
        End Function
        ''' <summary>One row per (emitter, collector) pair.</summary>
        Public Function AggregatedBySourceAndSink() As PNMLGameReport
            Throw New NotImplementedException()
        End Function
        ''' <summary>Totals divided per case.</summary>
        Public Function WithTotalsAveraged() As PNMLGameReport
            Throw New NotImplementedException()
        End Function
        ''' <summary>Role utilisation table with column "% busy".</summary>
        Public Function RolesToTable() As System.Data.DataTable
            Throw New NotImplementedException()
        End Function
    End Class

    ''' <summary>Collects a PNMLGameReport from a monitored game.</summary>
    Public Class PNMLGameReporter
        Inherits PNMLGameReport

        Public Sub New()
            Throw New NotImplementedException()
        End Sub
        ''' <summary>Starts collecting from game; Nothing detaches.</summary>
        Public Sub Monitor(ByVal game As PNMLGame)
            Throw New NotImplementedException()
        End Sub
        ''' <summary>State of the monitored game; Nothing when nothing is monitored.</summary>
        Public ReadOnly Property GameStateBeingMonitored As PNMLGameState
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    ''' <summary>How often each transition fired.</summary>
    Public Class TransitionsFiredReporter
        Public Sub New()
            Throw New NotImplementedException()
        End Sub
        Public Sub StartMonitoring(ByVal game As PNMLGame)
            Throw New NotImplementedException()
        End Sub
        ''' <summary>Stops; counts are kept until monitoring starts again.</summary>
        Public Sub StopMonitoring()
            Throw New NotImplementedException()
        End Sub
        ''' <summary>One row per transition; Nothing when there is nothing to show.</summary>
        Public ReadOnly Property ResultTable As System.Data.DataTable
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    ''' <summary>Resource (role) utilisation.</summary>
    Public Class ResourceReporter
        Public Sub New()
            Throw New NotImplementedException()
        End Sub
        Public Sub StartMonitoring(ByVal game As PNMLGame)
            Throw New NotImplementedException()
        End Sub
        Public Sub StopMonitoring()
            Throw New NotImplementedException()
        End Sub
        ''' <summary>Table with column "% busy".</summary>
        Public ReadOnly Property ResultTable As System.Data.DataTable
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    ''' <summary>Simple tabular log of a run.</summary>
    Public Class SimpleTableLogger
        Public Sub New()
            Throw New NotImplementedException()
        End Sub
        Public Sub StartMonitoring(ByVal game As PNMLGame)
            Throw New NotImplementedException()
        End Sub
        Public Sub StopMonitoring()
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property ResultTable As System.Data.DataTable
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

#End Region

End Namespace
