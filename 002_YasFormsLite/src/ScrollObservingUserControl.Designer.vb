Partial Class ScrollObservingUserControl
    Inherits System.Windows.Forms.UserControl

    Private Sub InitializeComponent()
        Me.Name = "ScrollObservingUserControl"
    End Sub

End Class
