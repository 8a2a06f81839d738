Imports PNML
Imports PNML.Collections

''' <summary>The model (lib/PNML/PNML.vb): derived facts, virtual page-place arcs, selections, copies, origin
''' shifts and the edit state, on tests/data/model-net.pnml (top net: p1 -a1-> t1 -a2(w 2, bend 250,60)-> p2 -a5-> t5,
''' t0 -a0-> p3 -a3-> t1; page G holds r1 (p2) -> t2 -> r2 (p1), r3 (p3) biflow t2, and page H; then page K).</summary>
Public Class ModelTests

    Private Shared Function Load() As PNMLDocument
        Return PNMLIO.PNMLIO.ImportFile(DataFile("model-net.pnml"))
    End Function

    Private Shared Function Node(Of T As PNMLNode)(net As IPNMLNet, id As String) As T
        Return net.Nodes.OfType(Of T)().Single(Function(n) n.Id = id)
    End Function

    Private Shared Function Ids(items As IEnumerable(Of PNMLObject)) As String
        Return String.Join(",", items.Select(Function(o) o.Id))
    End Function

    <Fact>
    Public Sub DerivedFactsFollowFromArcsAndReferencePlaces()
        Dim doc = Load()
        Dim g = Node(Of PNMLPage)(doc, "G")
        Dim t0 = Node(Of PNMLTransition)(doc, "t0"), t1 = Node(Of PNMLTransition)(doc, "t1"), t5 = Node(Of PNMLTransition)(doc, "t5")
        Dim p1 = Node(Of PNMLPlace)(doc, "p1"), p2 = Node(Of PNMLPlace)(doc, "p2")
        Dim r1 = Node(Of PNMLReferencePlace)(g.net, "r1")

        Assert.Equal("top,G,H,K", Ids(doc.AllNets().Cast(Of PNMLObject)()))
        Dim nets = doc.AllNets()
        Dim e = nets.GetEnumerator()
        Assert.True(e.MoveNext())
        Assert.Same(doc, e.Current)
        Assert.Equal(4, nets.Count)
        Assert.Equal("Deep", doc.NetByID("H").Name)
        Assert.Null(doc.NetByID("nowhere"))
        g.Name = "Renamed"
        Assert.Equal("Renamed", doc.NetByID("G").Name)
        Assert.Same(doc, CType(g.net, PNMLNet).Document)
        Assert.Same(g.net, r1.Container)

        Assert.True(t0.IsEmitter) : Assert.False(t0.IsCollector)
        Assert.True(t5.IsCollector) : Assert.False(t5.IsEmitter)
        Assert.False(t1.IsEmitter) : Assert.False(t1.IsCollector)
        Assert.True(t1.IsMixedCase())       ' p1 is case-sensitive, p3 is not
        Assert.True(doc.IsCaseSensitive)
        Assert.Equal("t0,t1,t5,t2", Ids(doc.AllTransitions))
        Assert.Equal("t0,t1,t5", Ids(doc.trans))
        Assert.Equal("G,K", Ids(doc.page))

        ' Pre-/postsets and connecting arcs count the arcs at reference places in subnets.
        Assert.Equal("t1", Ids(p2.Preset))
        Assert.Equal("t5,t2", Ids(p2.Postset))
        Assert.Equal("t2", Ids(p1.Preset))
        Assert.Equal("a2,a5,b1", Ids(p2.ConnectingArcsInclRefs))
        Assert.Same(p2, r1.MyPlace)
        Assert.Same(p1, p1.MyPlace)
        Assert.Equal("inflow", r1.ArcType)
        Assert.Equal("biflow", Node(Of PNMLReferencePlace)(g.net, "r3").ArcType)

        ' Geometry from centre and default size.
        Assert.Equal(New Rectangle(180, 85, 40, 30), t1.Bounds)
        Assert.Equal(New Rectangle(275, 230, 50, 40), g.Bounds)
        Dim a2 = DirectCast(t1.ConnectingArcsWithVirtual.Single(Function(a) a.Id = "a2"), PNMLArc)
        Assert.Equal(New Point(250, 60), a2.SupportPoints(1))
        Assert.Equal(New Point(250, 60), a2.SourceAdjacentPoint)
        Assert.Equal(New Point(250, 60), a2.TargetAdjacentPoint)
        Dim a1 = t1.ConnectingArcsWithVirtual.Single(Function(a) a.Id = "a1")
        Assert.Equal(t1.Center, a1.SourceAdjacentPoint)
        Assert.Equal(p1.Center, a1.TargetAdjacentPoint)
        Assert.True(PNMLTransPlaceArc.IsDirectedChannelType("biflow"))
        Assert.False(PNMLTransPlaceArc.IsDirectedChannelType("read"))
        Assert.True(PNMLTransPlaceArc.IsStoreType("write"))
    End Sub

    <Fact>
    Public Sub VirtualArcsJoinPagesToThePlacesTheirReferencePlacesStandFor()
        Dim doc = Load()
        Dim g = Node(Of PNMLPage)(doc, "G")
        Dim virtuals = doc.NodesThenArcsWithVirtual.OfType(Of PNMLPagePlaceArc)().ToList()
        ' One per reference place, pointing by how the reference place is used inside the page.
        Assert.Equal({"p2>G:inflow:r1", "G>p1:outflow:r2", "p3>G:biflow:r3"},
                     virtuals.Select(Function(a) a.sourceNode.Id & ">" & a.targetNode.Id & ":" & a.FullType & ":" & a.Pin.Id))
        Assert.All(virtuals, Sub(a) Assert.Same(doc, a.Container))
        ' Nodes come first; the virtual arcs come last, after the stored ones.
        Dim all = doc.NodesThenArcsWithVirtual.ToList()
        Assert.Equal(doc.Nodes.Count(), all.TakeWhile(Function(x) TypeOf x Is PNMLNode).Count())
        Assert.Equal(virtuals, all.Skip(all.Count - 3))
        ' Only the WithVirtual collections hold them, and an arc keeps its identity between calls.
        Assert.Equal("r1,r3", Ids(g.InputArcsWithVirtual.Cast(Of PNMLPagePlaceArc)().Select(Function(a) a.Pin)))
        Assert.Equal("r2", Ids(g.OutputArcsWithVirtual.Cast(Of PNMLPagePlaceArc)().Select(Function(a) a.Pin)))
        Assert.Same(virtuals(0), Node(Of PNMLPlace)(doc, "p2").ConnectingArcsWithVirtual.OfType(Of PNMLPagePlaceArc)().Single())
        Assert.Empty(doc.ContentAsSelection.Arcs.OfType(Of PNMLPagePlaceArc)())
        ' A reference place is tied to its page's arc in the net holding the page (the player goes there).
        Assert.Same(virtuals(1), Node(Of PNMLReferencePlace)(g.net, "r2").Arc)
    End Sub

    <Fact>
    Public Sub SelectionsBoxCopyCloseAndSubtract()
        Dim doc = Load()
        Dim p1 = Node(Of PNMLPlace)(doc, "p1"), t1 = Node(Of PNMLTransition)(doc, "t1")
        Dim a2 = doc.ContentAsSelection.Arcs.Single(Function(a) a.Id = "a2")
        Dim sel As New PNMLSelection(doc)
        Assert.Equal(Rectangle.Empty, sel.BoundingBox)
        Assert.Equal(Rectangle.Empty, sel.BoundingBoxMargined())
        sel.Add(p1) : sel.Add(t1) : sel.Add(a2) : sel.Add(t1)
        ' Node bounds (85,85)-(220,115) and a2's bend point (250,60).
        Assert.Equal(Rectangle.FromLTRB(85, 60, 250, 115), sel.BoundingBox)
        Assert.Equal(Rectangle.FromLTRB(65, 40, 270, 135), sel.BoundingBoxMargined())
        Assert.Equal("p1,t1", Ids(sel.Nodes))

        ' A new document: copies of the nodes and of the arcs between them (a1, not a2 or a3).
        Dim copy = sel.AsDocument
        Assert.Equal("p1,t1", Ids(copy.Nodes))
        Assert.Equal("a1", Ids(copy.ContentAsSelection.Arcs))
        Assert.NotSame(p1, copy.Nodes.First())
        Assert.Same(copy, copy.Nodes.First().Document)
        Assert.Equal("Clerk", DirectCast(copy.trans.Single().PossibleRoles.Single(), PNMLObject).Name)

        ' Contour: the nodes plus every stored arc touching them.
        Dim contour = From(Of PNMLNode).Selection({t1}).Contour
        Assert.Same(doc, contour.Net)
        Assert.Equal("a1,a2,a3", Ids(contour.Arcs.OrderBy(Function(a) a.Id)))
        Dim rest = sel.Except(contour)
        Assert.Equal("p1", Ids(rest.Nodes))
        Assert.True(rest.Arcs.IsEmpty)

        ' NodesThenArcsWithVirtual adds the virtual arcs both of whose ends are selected.
        Dim pg As New PNMLSelection(doc)
        pg.Add(Node(Of PNMLPlace)(doc, "p3")) : pg.Add(Node(Of PNMLPage)(doc, "G"))
        Assert.Equal("p3,G,virtual-r3", Ids(pg.NodesThenArcsWithVirtual))
        pg.Clear()
        Assert.True(pg.IsEmpty)
    End Sub

    <Fact>
    Public Sub CloneIsDeepAndCarriesRolesAndGameState()
        Dim doc = Load()
        Dim copy = DirectCast(doc.Clone(), PNMLDocument)
        Assert.Equal(doc.FilePath, copy.FilePath)
        Assert.Equal("top,G,H,K", Ids(copy.AllNets().Cast(Of PNMLObject)()))
        Dim cg = Node(Of PNMLPage)(copy, "G")
        Dim cr1 = Node(Of PNMLReferencePlace)(cg.net, "r1")
        Assert.Same(Node(Of PNMLPlace)(copy, "p2"), cr1.MyPlace)
        Assert.Same(copy, cr1.Document)
        Assert.Equal(2, Node(Of PNMLPlace)(copy, "p1").Marking.Count)
        Dim role = DirectCast(Node(Of PNMLTransition)(copy, "t1").PossibleRoles.Single(), PNMLRole)
        Assert.NotSame(Node(Of PNMLTransition)(doc, "t1").PossibleRoles.Single(), role)
        ' Renaming in the copy leaves the original alone.
        cg.Name = "Copy"
        Assert.Equal("Sub", Node(Of PNMLPage)(doc, "G").Name)
        ' A subnet's copy is a plain net, with copied nodes.
        Dim subCopy = CType(Node(Of PNMLPage)(doc, "G").net, PNMLNet).Clone()
        Assert.IsNotType(Of PNMLDocument)(subCopy)
        Assert.Equal("r1,r2,r3,t2,H", Ids(subCopy.Nodes))
    End Sub

    <Fact>
    Public Sub CopyAndPasteShiftTheCopyNotTheOriginal()
        ' 002 CopyPaste: copy clones and shifts to the left-top, paste shifts around the centre.
        Dim doc = Load()
        Dim before = doc.ContentAsSelection.BoundingBox
        Dim pasted = YasFormsLite.CopyPaste.PNMLDocFromDataObject(YasFormsLite.CopyPaste.PNMLDataObject(doc))
        Assert.Equal(before, doc.ContentAsSelection.BoundingBox)
        Dim box = pasted.ContentAsSelection.BoundingBox
        Assert.Equal(before.Size, box.Size)
        Assert.Equal(New Point(0, 0), New Point(box.Left + box.Width \ 2, box.Top + box.Height \ 2))
    End Sub

    <Fact>
    Public Sub ShiftToLeftTopMovesEveryNetAndBendPoint()
        Dim doc = Load()
        Dim box = doc.ContentAsSelection.BoundingBox        ' (0,60)-(525,270): t0 .. K, a2's bend point
        Dim t2 = Node(Of PNMLTransition)(Node(Of PNMLPage)(doc, "G").net, "t2")
        doc.ShiftOriginsToLeftTop()
        Assert.Equal(New Rectangle(Point.Empty, box.Size), doc.ContentAsSelection.BoundingBox)
        Assert.Equal(New Point(150 - box.Left, 150 - box.Top), t2.Center)
        Dim a2 = doc.ContentAsSelection.Arcs.Single(Function(a) a.Id = "a2")
        Assert.Equal(New Point(250 - box.Left, 0), a2.SupportPoints(1))
    End Sub

    <Fact>
    Public Sub EditStateReportsNetChangesAndOwnsItsSelection()
        Dim doc = Load()
        Dim state As New PNMLEditState()
        Assert.IsType(Of PNMLDocument)(state.Net)
        Assert.True(state.Net.IsEmpty)
        Dim changes As New List(Of String)
        AddHandler state.NetChanged, Sub(o, n) changes.Add(If(o.Id = "", "new", o.Id) & ">" & n.Id)
        state.Net = doc
        state.Selection.Add(doc.Nodes.First())
        state.Net = doc
        Assert.False(state.Selection.IsEmpty)
        state.Net = doc.NetByID("G")
        Assert.True(state.Selection.IsEmpty)
        Assert.Same(state.Net, state.Selection.Net)
        state.Selection.Add(state.Net.Nodes.First())

        Dim copy = state.Clone()
        Assert.Same(state.Net, copy.Net)
        copy.Selection.Clear()
        Assert.False(state.Selection.IsEmpty)

        Dim other As New PNMLEditState()
        other.Net = doc
        state.ShallowlyBecome(other)
        Assert.Same(other.Selection, state.Selection)
        Assert.Equal({"new>top", "top>G", "G>top"}, changes)
    End Sub

End Class
