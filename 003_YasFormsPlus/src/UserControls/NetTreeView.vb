' Shows a net's page hierarchy as a tree inside a group box and lets the user rename nets by
' editing node labels. SetNet rebuilds the tree from the document's root net, and each node's Tag
' holds its PNMLNet. The current or selected node is drawn red with an underlined font, and that
' font is disposed when the highlight is cleared. Selecting or renaming a node passes its net id
' and name to the provider set through SetNetNameProvider. Each invalidation re-reads the names
' from the Tags.
Imports PNMLImaging
Imports PNML
Namespace YasFormsPlus.UserControls
Public Class NetTreeView
    ''' <summary>
    ''' The node whose label editing this control started, or Nothing; it is cleared whenever
    ''' editing is stopped.
    ''' </summary>
    Private _nodeBeingEdited As TreeNode = Nothing
    Private _netNameProvider As PNML.IDNamer

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' The caption is stored on both the control and the group box, so the designer and the visible
    ''' title stay in step.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    Public Overrides Property Text() As String
        Get
            Return gbTreeview.Text
        End Get
        Set(ByVal Value As String)
            MyBase.Text = Value
            gbTreeview.Text = Value
        End Set
    End Property

    ''' <summary>
    ''' Clears the highlight recursively. The old underlined font belongs to the node, so it is
    ''' detached before it is disposed.
    ''' </summary>
    Private Sub makeAllTreeNodesBlack(ByVal treeNode As TreeNode)
        treeNode.ForeColor = Color.Black
        Dim underlined As Font = treeNode.NodeFont
        treeNode.NodeFont = Nothing
        If underlined IsNot Nothing Then underlined.Dispose()
        Dim tn As TreeNode
        For Each tn In treeNode.Nodes
            Me.makeAllTreeNodesBlack(tn)
        Next
    End Sub

    ''' <summary>
    ''' Maps directly to label editing on the tree, which turns renaming in AfterSelect on or off.
    ''' </summary>
    Property MayModifyNet() As Boolean
        Get
            Return tvNet.LabelEdit
        End Get
        Set(ByVal value As Boolean)
            tvNet.LabelEdit = value
        End Set
    End Property

    ''' <summary>
    ''' Builds one node per net and recurses into each page's net, so the tree's depth follows the
    ''' page nesting. Only the node whose net is currentNet gets the red underline.
    ''' </summary>
    Private Function recAddPages(ByVal net As PNMLNet, ByVal currentNet As PNMLNet) As TreeNode
        Dim currentNode As New TreeNode(PNMLImaging.Features.NameToDisplay(net))
        'necessary to handle legal diagrams
        If currentNode.Text = "" Then
            currentNode.Text = "(unnamed)"
        End If
        currentNode.Tag = net
        If net Is currentNet Then
            currentNode.ForeColor = Color.Red
            currentNode.NodeFont = New Font(Me.Font, FontStyle.Underline)
        End If
        For Each p As PNMLPage In net.page
            currentNode.Nodes.Add(Me.recAddPages(p.net, currentNet))
        Next
        Return currentNode
    End Function

    Private Sub stopEditingTreeNodeLabel()
        ' EndEdit(False) keeps the typed label, which then goes through AfterLabelEdit.
        If (Not _nodeBeingEdited Is Nothing) AndAlso _nodeBeingEdited.IsEditing Then
            _nodeBeingEdited.EndEdit(False)
        End If
        _nodeBeingEdited = Nothing
    End Sub

    Public Sub SetNet(ByVal net As PNML.PNMLNet)
        tvNet.Nodes.Clear()
        ' Starts from the document's root net, so the whole hierarchy is shown even when net is a
        ' nested page.
        tvNet.Nodes.Add(Me.recAddPages(net.Document, net))
        tvNet.ExpandAll()
    End Sub

    'IDnamer provider node name
    Public Sub SetNetNameProvider(ByVal prov As PNML.IDNamer)
        _netNameProvider = prov
    End Sub

    Private Sub redrawTreeview()
        Me.redrawSubtrees(tvNet.Nodes)
    End Sub

    'puts net names on a tree
    Private Shared Sub redrawSubtrees(ByVal nodes As TreeNodeCollection)
        For Each n As TreeNode In nodes
            Try
                ' If the Tag is not a net or the name lookup throws, the node keeps its old text
                ' and its children are not refreshed.
                n.Text = PNMLImaging.Features.NameToDisplay(CType(n.Tag, PNMLNet))
                redrawSubtrees(n.Nodes)
            Catch ex As Exception
            End Try
            'necessary to handle legal diagrams
            If n.Text = "" Then
                n.Text = "(unnamed)"
            End If
        Next
    End Sub

    Private Sub tvNet_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvNet.AfterSelect
        Me.stopEditingTreeNodeLabel()

        Dim tn As TreeNode
        Dim nt As PNMLNet
        ' Clears the red underline from every root subtree first, so only the newly selected node
        ' ends up highlighted.
        For Each tn In tvNet.Nodes
            Me.makeAllTreeNodesBlack(tn)
        Next
        e.Node.ForeColor = Color.Red
        e.Node.NodeFont = New Font(tvNet.Font, FontStyle.Underline)

        If Not _nodeBeingEdited Is Nothing AndAlso _nodeBeingEdited.IsEditing Then
            _nodeBeingEdited.EndEdit(False)
        End If
        If Not _nodeBeingEdited Is Nothing AndAlso (Not _nodeBeingEdited Is e.Node) Then
            If _nodeBeingEdited.IsEditing Then
                _nodeBeingEdited.EndEdit(True)
            End If
            _nodeBeingEdited = Nothing
        End If
        ' With editing allowed, selecting a node immediately opens its label for renaming.
        If tvNet.LabelEdit Then
            If Not e.Node.IsEditing Then
                _nodeBeingEdited = e.Node
                e.Node.BeginEdit()
            End If
        Else
            If e.Node.IsEditing Then
                e.Node.EndEdit(True)
                _nodeBeingEdited = Nothing
            End If
        End If
        ' Nodes without a net Tag are not reported to the name provider.
        If Not TypeOf e.Node.Tag Is PNMLNet Then
            Return
        End If
        If Not _netNameProvider Is Nothing Then
            nt = CType(e.Node.Tag, PNMLNet)
            _netNameProvider.Invoke(nt.Id, nt.Name)
        End If
    End Sub

    Private Sub tvNet_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles tvNet.AfterLabelEdit
        Dim nt As PNMLNet
        Select Case e.Label
            ' Empty labels and the placeholder are rejected, so "(unnamed)" can never become a
            ' stored name.
            Case Nothing, "", "(unnamed)"
                e.CancelEdit = True
            Case Else
                _nodeBeingEdited = Nothing
                e.Node.EndEdit(False)
                'necessary for named elements and Undo/Redo
                If Not _netNameProvider Is Nothing Then
                    nt = CType(e.Node.Tag, PNMLNet)
                    ' The name is written to the net before the provider is called, so the
                    ' provider sees the new name.
                    nt.Name = e.Label
                    _netNameProvider.Invoke(nt.Id, e.Label)
                End If
        End Select
    End Sub

    Private Sub tvNet_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles tvNet.Leave
        Me.stopEditingTreeNodeLabel()
    End Sub

    Protected Overrides Sub OnInvalidated(ByVal e As System.Windows.Forms.InvalidateEventArgs)
        ' Names are refreshed before the base handler runs, so renames made elsewhere appear when
        ' the control is invalidated.
        Me.redrawTreeview()
        MyBase.OnInvalidated(e)
    End Sub
End Class
End Namespace
