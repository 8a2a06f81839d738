Namespace UserControls
Partial Class DiagramManualGamePanel
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Protected WithEvents ucDiagramManualPlayer As DiagramManualPlayer
    Private WithEvents ucRoleFireSelect As RoleFireSelect

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(DiagramManualGamePanel))
        Me.ucDiagramManualPlayer = New YasFormsLite.UserControls.DiagramManualPlayer()
        Me.ucRoleFireSelect = New YasFormsLite.UserControls.RoleFireSelect()
        Me.SuspendLayout()
        '
        'ucDiagramManualPlayer
        '
        Me.ucDiagramManualPlayer.AllowDrop = True
        Me.ucDiagramManualPlayer.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.ucDiagramManualPlayer.ConsumptionIsFifo = False
        Me.ucDiagramManualPlayer.GridOffset = New System.Drawing.Size(0, 0)
        Me.ucDiagramManualPlayer.GridSize = New System.Drawing.Size(0, 0)
        Me.ucDiagramManualPlayer.DiagramScale = CType(resources.GetObject("ucDiagramManualPlayer.DiagramScale"), System.Drawing.PointF)
        Me.ucDiagramManualPlayer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ucDiagramManualPlayer.GridLineWidth = 0
        Me.ucDiagramManualPlayer.InUmlAdMode = False
        Me.ucDiagramManualPlayer.Location = New System.Drawing.Point(0, 0)
        Me.ucDiagramManualPlayer.Name = "ucDiagramManualPlayer"
        Me.ucDiagramManualPlayer.Size = New System.Drawing.Size(720, 300)
        Me.ucDiagramManualPlayer.TabIndex = 57
        '
        'ucRoleFireSelect
        '
        Me.ucRoleFireSelect.AutoScroll = True
        Me.ucRoleFireSelect.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ucRoleFireSelect.Location = New System.Drawing.Point(0, 300)
        Me.ucRoleFireSelect.Name = "ucRoleFireSelect"
        Me.ucRoleFireSelect.Size = New System.Drawing.Size(720, 140)
        Me.ucRoleFireSelect.TabIndex = 1
        '
        'DiagramManualGamePanel
        '
        Me.Controls.Add(Me.ucDiagramManualPlayer)
        Me.Controls.Add(Me.ucRoleFireSelect)
        Me.Name = "DiagramManualGamePanel"
        Me.Size = New System.Drawing.Size(720, 440)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
