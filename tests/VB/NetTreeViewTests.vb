Imports System.Linq
Imports PNML

''' <summary>The VB page tree of 003 (YasFormsPlus.UserControls.NetTreeView).</summary>
Public Class NetTreeViewTests

    Private Shared Function Shape(ByVal n As TreeNode) As String
        If n.Nodes.Count = 0 Then Return n.Text
        Return n.Text & "(" & String.Join(",", n.Nodes.Cast(Of TreeNode)().Select(AddressOf Shape)) & ")"
    End Function

    Private Shared Function Flatten(ByVal nodes As TreeNodeCollection) As IEnumerable(Of TreeNode)
        Return nodes.Cast(Of TreeNode)().SelectMany(Function(n) {n}.Concat(Flatten(n.Nodes)))
    End Function

    ''' <summary>Types a label into the node's open label editor and ends the edit with it, as a user does.</summary>
    Private Shared Sub TypeLabel(ByVal node As TreeNode, ByVal label As String)
        Assert.True(node.IsEditing)
        node.TreeView.Controls.OfType(Of TextBox)().Single().Text = label
        node.EndEdit(False)
    End Sub

    <Fact>
    Public Sub ShowsTheHierarchyMarksTheNetAndRenames()
        Dim doc As PNMLDocument = PNMLIO.PNMLIO.ImportFile(DataFile("plus-net.pnml"))
        Using form As New Form()
            Dim view As New YasFormsPlus.UserControls.NetTreeView()
            form.Controls.Add(view)
            form.Show()
            Dim named As New List(Of String)
            view.SetNetNameProvider(Sub(id, name) named.Add(id & "=" & name))
            view.SetNet(doc.NetByID("B"))
            Dim tv As TreeView = view.Controls(0).Controls.OfType(Of TreeView)().Single()
            Assert.Equal("Top(Alpha(Beta),Gamma)", Shape(tv.Nodes(0)))
            Assert.Equal({"Beta"}, Flatten(tv.Nodes).Where(Function(n) n.ForeColor = Color.Red).Select(Function(n) n.Text))

            ' Selecting a page reports its net and opens its label; the typed name renames the net.
            Dim alpha As TreeNode = Flatten(tv.Nodes).Single(Function(n) n.Text = "Alpha")
            tv.SelectedNode = alpha
            Assert.Equal({"A=Alpha"}, named)
            Assert.Equal({"Alpha"}, Flatten(tv.Nodes).Where(Function(n) n.ForeColor = Color.Red).Select(Function(n) n.Text))
            TypeLabel(alpha, "Renamed")
            Assert.Equal("Renamed", doc.NetByID("A").Name)
            Assert.Equal("A=Renamed", named.Last())

            ' The placeholder of unnamed nets is refused as a name.
            Dim gamma As TreeNode = Flatten(tv.Nodes).Single(Function(n) n.Text = "Gamma")
            tv.SelectedNode = gamma
            TypeLabel(gamma, "(unnamed)")
            Assert.Equal("Gamma", doc.NetByID("C").Name)
            Assert.Equal("C=Gamma", named.Last())
        End Using
    End Sub

End Class
