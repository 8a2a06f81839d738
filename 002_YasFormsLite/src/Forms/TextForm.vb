' Lets callers set and read the text shown in the designer-built ucText control, and its read-only
' state, through Content and ReadOnly.
Namespace Forms
Public Class TextForm

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Public Property Content() As String
        Get
            Return Me.ucText.Text
        End Get
        Set(ByVal Value As String)
            Me.ucText.Text = Value
        End Set
    End Property

    ''' <summary>
    ''' The brackets are needed because ReadOnly is a Visual Basic keyword.
    ''' </summary>
    Public Property [ReadOnly]() As Boolean
        Get
            Return Me.ucText.ReadOnly
        End Get
        Set(ByVal Value As Boolean)
            Me.ucText.ReadOnly = Value
        End Set
    End Property
End Class
End Namespace
