''' <summary>
''' Turns the scroll window messages that a user control receives into a Scroll event naming the
''' orientation. WndProc lets the base handle each message first and discards any exception it
''' throws. It then compares the message id with the two scroll constants, so handlers run after
''' base processing. The nested ScrollEventArgs holds only that orientation.
''' </summary>
Public Class ScrollObservingUserControl

    Private Const WM_VSCROLL As Integer = &H115
    Private Const WM_HSCROLL As Integer = &H114

    Public Const ScrollIsDetected As Boolean = True

    Public Sub New()
        MyBase.New()
    End Sub

    Public Event Scroll(ByVal sender As Object, ByVal e As ScrollEventArgs)

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Try
            MyBase.WndProc(m)
        Catch ex As Exception
        End Try

        If m.Msg = WM_HSCROLL Then
            RaiseEvent Scroll(Me, _
                              New ScrollEventArgs(ScrollEventArgs.ScrollOrientation.HorizontalScroll))
        ElseIf m.Msg = WM_VSCROLL Then
            RaiseEvent Scroll(Me, _
                              New ScrollEventArgs(ScrollEventArgs.ScrollOrientation.VerticalScroll))
        End If
    End Sub

    Public Class ScrollEventArgs
        Inherits EventArgs

        Enum ScrollOrientation
            HorizontalScroll
            VerticalScroll
        End Enum
        Public Sub New(ByVal orientation As ScrollOrientation)
            Me.Orientation = orientation
        End Sub
        Public Property Orientation() As ScrollOrientation
    End Class
End Class
