' Hosts a manual token-game player and connects it to the panel's role selector once the player
' has loaded.
Option Strict On
Namespace UserControls
Public Class DiagramManualGamePanel
    Public Sub New()
        InitializeComponent()
    End Sub
    Public ReadOnly Property DiagramViewer() As DiagramManualPlayer
        Get
            Return ucDiagramManualPlayer
        End Get
    End Property
    Private Sub ucDiagramManualPlayer_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles ucDiagramManualPlayer.Load
        ' A non-null picker is immediately reset and stays subscribed to net and marking changes.
        ucDiagramManualPlayer.SetRolePicker(ucRoleFireSelect)
    End Sub
End Class
End Namespace
