Namespace UserControls
Partial Class TextControl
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

    Private WithEvents tbText As AutoScrollingTextBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tbText = New AutoScrollingTextBox
        Me.SuspendLayout()
        '
        'tbText
        '
        Me.tbText.AcceptsReturn = True
        Me.tbText.AcceptsTab = True
        Me.tbText.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbText.AutoSize = False
        Me.tbText.Location = New System.Drawing.Point(0, 0)
        Me.tbText.Multiline = True
        Me.tbText.Name = "tbText"
        Me.tbText.Size = New System.Drawing.Size(392, 296)
        Me.tbText.TabIndex = 1
        Me.tbText.Text = ""
        Me.tbText.WordWrap = False
        '
        'TextControl
        '
        Me.AutoScroll = True
        Me.Controls.Add(Me.tbText)
        Me.Name = "TextControl"
        Me.Size = New System.Drawing.Size(392, 296)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
