' Lists the tasks that a provider returns for one role, and passes a single picked task's
' transition and case, with the role, to the consumer. A parent sets the provider, consumer and
' role, then calls UpdateContent. UpdateContent refills the list and hides the control when it
' comes back empty.
Namespace UserControls
Public Class RoleFire


    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub SetTasksProvider(ByVal tp As TasksProvider)
        _tasksProvider = tp
    End Sub

    Public Sub SetConsumer(ByVal c As Consumer)
        _consumer = c
    End Sub

    Public Sub SetRole(ByVal newRole As PNML.PNMLRole)
        _role = newRole
        If newRole Is Nothing Then
            gbRole.Text = ""
        Else
            gbRole.Text = newRole.Name
        End If
    End Sub

    Private ReadOnly Property role() As PNML.PNMLRole
        Get
            Return _role
        End Get
    End Property

    Public Sub UpdateContent()
        lbTasks.BeginUpdate()
        lbTasks.Items.Clear()

        If Not _tasksProvider Is Nothing Then
            ' A Nothing role is passed to the provider as it is; this is how the role-less box
            ' gets its tasks.
            For Each t As PNML.PNMLTask In _tasksProvider(role)
                lbTasks.Items.Add(t)
            Next
        End If

        lbTasks.EndUpdate()

        ' NrTasks keeps this count for the parent's layout, which skips boxes with zero tasks.
        Visible = (lbTasks.Items.Count > 0)
        _nrTasks = lbTasks.Items.Count
    End Sub

    Friend ReadOnly Property NrTasks() As Integer
        Get
            Return _nrTasks
        End Get
    End Property

    Private Sub lbTasks_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbTasks.SelectedValueChanged
        ' Zero or several selected items produce no consumer call.
        If lbTasks.SelectedItems.Count <> 1 Then Return
        If _consumer Is Nothing Then Return

        With CType(lbTasks.SelectedItem, PNML.PNMLTask)
            _consumer(.Transition, .TokenCase, role)
        End With
    End Sub

    Private _tasksProvider As TasksProvider
    Private _consumer As Consumer
    Private _role As PNML.PNMLRole = Nothing
    Private _nrTasks As Integer = 0
End Class
End Namespace
