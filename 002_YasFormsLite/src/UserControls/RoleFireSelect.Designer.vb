Namespace UserControls
Partial Class RoleFireSelect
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

    Private WithEvents pnDummy As System.Windows.Forms.Panel

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnDummy = New System.Windows.Forms.Panel
        Me.SuspendLayout()
        '
        'pnDummy
        '
        Me.pnDummy.AutoScroll = True
        Me.pnDummy.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnDummy.Location = New System.Drawing.Point(0, 0)
        Me.pnDummy.Name = "pnDummy"
        Me.pnDummy.Size = New System.Drawing.Size(768, 136)
        Me.pnDummy.TabIndex = 0
        '
        'RoleFireSelect
        '
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Controls.Add(Me.pnDummy)
        Me.Name = "RoleFireSelect"
        Me.Size = New System.Drawing.Size(768, 136)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
