Namespace UserControls
Partial Class XmlControl
    Inherits TextControl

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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        ' 
        'XMLControl
        ' 
        Me.AutoScroll = True
        Me.Name = "XmlControl"

        Me.SelectedText = ""

    End Sub

End Class
End Namespace
