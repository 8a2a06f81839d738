' Wraps one text box and forwards its text, font, multiline and read-only settings, selection and
' edit commands, so a form can treat the whole control as that box. Ctrl+A selects all. The box's
' TextChanged is raised again with this control as the sender.
Namespace UserControls
Public Class TextControl

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property Multiline() As Boolean
        Get
            Return tbText.Multiline
        End Get
        Set(ByVal Value As Boolean)
            tbText.Multiline = value
        End Set
    End Property

    Public Property TextFont() As Font
        Get
            Return tbText.Font
        End Get
        Set(ByVal Value As Font)
            tbText.font = value
        End Set
    End Property


    Public Overrides Property Text() As String
        Get
            Return tbText.Text
        End Get
        Set(ByVal Value As String)
            ' The base Text is written too, but the getter reads only the box, so typed edits
            ' appear in the getter and not in MyBase.Text.
            MyBase.Text = Value

            Me.tbText.Text = Value
        End Set
    End Property

    Public Property SelectedText() As String
        Get
            Return tbText.SelectedText
        End Get
        Set(ByVal Value As String)
            tbText.SelectedText = Value
        End Set
    End Property

    Public Property [ReadOnly]() As Boolean
        Get
            Return tbText.ReadOnly
        End Get
        Set(ByVal Value As Boolean)
            tbText.ReadOnly = Value
        End Set
    End Property

    Public Sub Clear()
        tbText.Clear()
    End Sub

    Public Sub ClearUndo()
        tbText.ClearUndo()
    End Sub

    Public Sub Copy()
        tbText.Copy()
    End Sub

    Public Sub Cut()
        tbText.Cut()
    End Sub

    Public Sub Paste()
        tbText.Paste()
    End Sub

    Public Sub SelectAll()
        tbText.SelectAll()
    End Sub

    Public Sub Undo()
        tbText.Undo()
    End Sub

    Public ReadOnly Property CanUndo() As Boolean
        Get
            Return tbText.CanUndo
        End Get
    End Property

    Private Sub tbText_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tbText.KeyDown
        ' Modifiers must equal exactly Control, so Ctrl+Shift+A does not select all.
        If e.Modifiers = System.Windows.Forms.Keys.Control AndAlso e.KeyCode = System.Windows.Forms.Keys.A Then
            Me.SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' Has the same name as the inherited TextChanged, so it hides that event for callers of this
    ''' class.
    ''' </summary>
    Public Event TextChanged(ByVal sender As Object, ByVal e As EventArgs)
    Private Sub tbText_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbText.TextChanged
        RaiseEvent TextChanged(Me, e)
    End Sub
End Class
End Namespace
