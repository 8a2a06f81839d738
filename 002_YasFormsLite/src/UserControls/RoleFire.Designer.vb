Namespace UserControls
Partial Class RoleFire
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Private WithEvents gbRole As System.Windows.Forms.GroupBox
    Private WithEvents lbTasks As System.Windows.Forms.ListBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lbTasks = New System.Windows.Forms.ListBox
        Me.gbRole = New System.Windows.Forms.GroupBox
        Me.gbRole.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbRole
        '
        Me.gbRole.Controls.Add(lbTasks)
        Me.gbRole.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gbRole.Location = New System.Drawing.Point(0, 0)
        Me.gbRole.Name = "gbRole"
        Me.gbRole.Size = New System.Drawing.Size(128, 128)
        Me.gbRole.TabIndex = 0
        Me.gbRole.TabStop = False
        Me.gbRole.Text = "a role"
        '
        'lbTasks
        '
        Me.lbTasks.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbTasks.Location = New System.Drawing.Point(3, 16)
        Me.lbTasks.Name = "lbTasks"
        Me.lbTasks.Size = New System.Drawing.Size(122, 108)
        Me.lbTasks.TabIndex = 0
        '
        'RoleFire
        '
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Controls.Add(gbRole)
        Me.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Name = "RoleFire"
        Me.Size = New System.Drawing.Size(128, 128)
        Me.gbRole.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
