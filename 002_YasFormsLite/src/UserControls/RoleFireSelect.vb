' Keeps one RoleFire box per role in use, reusing existing boxes across rebuilds.
' StartPickingRolesFor stores the net, consumer and provider and then rebuilds. Loading and
' becoming visible rebuild again from those stored values, while resizing only redoes the layout.
' A rebuild fixes the box count, assigns roles, refreshes each box's tasks, then packs the boxes
' that have tasks from the left.
Namespace UserControls
''' <summary>
''' Shows RoleFire boxes side by side in pnDummy, one per role. It adds one role-less box when
''' the document is case sensitive and some transition has no possible roles.
''' </summary>
Public Class RoleFireSelect
    Implements IPNMLRolePicker

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub StartPickingRolesFor(ByVal net As PNML.PNMLNet, ByVal consumer As Consumer, ByVal prov As TasksProvider) Implements IPNMLRolePicker.StartPickingRolesFor
        _net = net
        _consumer = consumer
        _tasksProvider = prov
        updateRoleBoxes()
    End Sub

    Private Sub updateRoleBoxes()
        SuspendLayout()

        Dim mustAddRoleBox As Boolean = False
        Dim actualRoles As New PNML.Collections.PNMLRoles
        For Each t As PNML.PNMLTransition In _net.Document.AllTransitions
            If t.PossibleRoles.IsEmpty Then
                mustAddRoleBox = True
            Else
                For Each r As PNML.PNMLRole In t.PossibleRoles
                    If Not actualRoles.Contains(r) Then actualRoles.Add(r)
                Next r
            End If
        Next t
        ' Role-less transitions earn the extra box only in a case-sensitive document; in any other
        ' document they add nothing.
        If mustAddRoleBox Then mustAddRoleBox = _net.Document.IsCaseSensitive

        'actualRoles holds each role once, however many transitions share it.
        Dim nrNeededBoxes As Integer = actualRoles.Count

        ' Example: roles A and B plus one role-less transition in a case-sensitive document need 3
        ' boxes.
        If mustAddRoleBox Then nrNeededBoxes += 1

        ' Shrinks to the needed count. Each dropped box also removes its own control from the
        ' panel.
        While _roleBoxes.Count > nrNeededBoxes
            pnDummy.Controls.Remove(CType(_roleBoxes.Item(_roleBoxes.Count - 1), RoleFire))
            _roleBoxes.RemoveAt(_roleBoxes.Count - 1)
        End While

        ' With no roles and no case box, the whole selector hides and nothing below runs.
        If nrNeededBoxes = 0 Then
            Visible = False
            ResumeLayout()
            Return
        End If

        While _roleBoxes.Count < nrNeededBoxes
            Dim newBox As New RoleFire
            pnDummy.Controls.Add(newBox)
            If _roleBoxes.Count > 0 Then
                Dim previousBox As RoleFire = CType(_roleBoxes.Item(_roleBoxes.Count - 1), UserControls.RoleFire)
                ' New boxes start 2 pixels right of the last one; placeRoleBoxes later overrides
                ' Left for boxes that have tasks.
                newBox.Left = previousBox.Right + 2
            End If
            _roleBoxes.Add(newBox)
        End While

        Dim i As Integer = 0
        For Each r As PNML.PNMLRole In actualRoles
            Dim roleBox As RoleFire = CType(_roleBoxes.Item(i), RoleFire)
            roleBox.SetRole(r)
            roleBox.SetConsumer(_consumer)
            roleBox.SetTasksProvider(_tasksProvider)
            i = i + 1
        Next r

        If mustAddRoleBox Then
            ' i now equals actualRoles.Count, which is the index of the single extra box used for
            ' the case.
            Dim caseBox As RoleFire = CType(_roleBoxes.Item(i), RoleFire)
            caseBox.SetRole(Nothing)
            caseBox.SetConsumer(_consumer)
            caseBox.SetTasksProvider(_tasksProvider)
        End If

        updateContent()

        ResumeLayout()
        ' If the control was hidden, this raises VisibleChanged, whose handler rebuilds once more;
        ' that pass finds Visible already True, so it does not recurse.
        Visible = True

    End Sub

    Private Sub updateContent()
        For Each rf As RoleFire In _roleBoxes
            rf.UpdateContent()
        Next rf
        placeRoleBoxes()
    End Sub

    Private Sub placeRoleBoxes()
        Dim totalNeeded As Integer = 0
        For Each roleBox As RoleFire In _roleBoxes
            If roleBox.NrTasks > 0 Then
                ' Boxes without tasks keep their Left and were hidden by their own UpdateContent.
                ' Example: widths 100 and 120 give Left 0 and 102, and a total of 224.
                roleBox.Left = totalNeeded
                totalNeeded += roleBox.Width + 2
            End If
        Next roleBox

        Dim scrollbarHeight As Integer = 0

        ' The trailing 2-pixel gap is dropped before comparing. With a total of 224 and a width of
        ' 200, 222 exceeds 200, so 15 pixels are reserved at the bottom.
        If totalNeeded - 2 > Me.Width Then scrollbarHeight = 15

        For Each roleBox As RoleFire In _roleBoxes
            If roleBox.NrTasks > 0 Then
                roleBox.Height = Me.Height - roleBox.Top - scrollbarHeight
            End If
        Next roleBox
    End Sub

    Private _roleBoxes As New ArrayList
    Private _net As PNML.PNMLNet
    Private _consumer As Consumer
    Private _tasksProvider As TasksProvider

    Private Sub roleFireSelect_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        If Visible Then
            updateRoleBoxes()
        End If
    End Sub

    Private Sub roleFireSelect_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        updateRoleBoxes()
    End Sub

    Private Sub roleFireSelect_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
        ' Resizing re-packs the boxes without asking the provider for tasks again.
        placeRoleBoxes()
    End Sub
End Class
End Namespace
