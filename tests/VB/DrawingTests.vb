Imports System.Drawing.Imaging
Imports PNML
Imports PNMLImaging

' 001_PNMLImaging draws nets read from PNML files and hit-tests them.
Public Class DrawingTests

    Private Shared Function Load(name As String) As PNMLDocument
        Return PNMLIO.PNMLIO.ImportFile(DataFile(name))
    End Function

    Private Shared Function Node(net As PNMLNet, id As String) As PNMLNode
        Return net.Nodes.First(Function(n) n.Id = id)
    End Function

    Private Shared Function Arc(net As PNMLNet, id As String) As PNMLArc
        Return net.NodesThenArcsWithVirtual.OfType(Of PNMLArc)().First(Function(a) a.Id = id)
    End Function

    ''' <summary>The colour of the bitmap pixel that shows diagram point (x, y).</summary>
    Private Shared Function At(bmp As Bitmap, box As Rectangle, scale As Single, x As Single, y As Single) As Color
        Return bmp.GetPixel(CInt((x - box.Left) * scale), CInt((y - box.Top) * scale))
    End Function

    Private Shared Function IsDark(c As Color) As Boolean
        Return c.R < 128 AndAlso c.G < 128 AndAlso c.B < 128
    End Function

    ''' <summary>Whether a pixel within one pixel of the one that shows (x, y) is dark.</summary>
    Private Shared Function NearDark(bmp As Bitmap, box As Rectangle, scale As Single, x As Single, y As Single) As Boolean
        Dim px = CInt((x - box.Left) * scale), py = CInt((y - box.Top) * scale)
        For dx = -1 To 1
            For dy = -1 To 1
                Dim c = bmp.GetPixel(px + dx, py + dy)
                If CInt(c.R) + c.G + c.B < 3 * 128 Then Return True
            Next
        Next
        Return False
    End Function

    Private Shared Sub AssertRgb(expected As Color, actual As Color)
        Assert.Equal(expected.ToArgb(), actual.ToArgb())
    End Sub

    <Fact>
    Public Sub PetriBitmapShowsNodesTokensAndArrowsWhereTheNetPutsThem()
        Dim net = Load("draw-petri.pnml")
        Dim box = net.ContentAsSelection.BoundingBoxMargined()
        Dim bmp = Imager.BitmapWithNet(net, False, 2)
        Assert.Equal(New Size(box.Width * 2, box.Height * 2), bmp.Size)

        AssertRgb(Color.Yellow, At(bmp, box, 2, 260, 80))                  ' case-sensitive place p2
        AssertRgb(Color.FromArgb(153, 204, 0), At(bmp, box, 2, 160, 80))   ' transition t1
        AssertRgb(Color.FromArgb(246, 125, 0), At(bmp, box, 2, 360, 80))   ' XOR transition tx
        AssertRgb(Color.FromArgb(237, 232, 203), At(bmp, box, 2, 160, 180)) ' store s
        ' p1's token sits at its centre, inside a white place
        Assert.True(IsDark(At(bmp, box, 2, 60, 80)))
        AssertRgb(Color.White, At(bmp, box, 2, 68, 80))
        ' a1 runs from p1 (right edge 75) to t1 (left edge 140): its arrow is at t1's end only
        Assert.True(IsDark(At(bmp, box, 2, 107, 80)))
        Assert.True(IsDark(At(bmp, box, 2, 136, 81.5F)))
        AssertRgb(Color.White, At(bmp, box, 2, 79, 81.5F))
        ' a3 bends at its support point (310, 130)
        Assert.True(IsDark(At(bmp, box, 2, 310, 130)))
        ' the margin stays blank
        AssertRgb(Color.White, bmp.GetPixel(2, 2))
    End Sub

    <Fact>
    Public Sub UmlBitmapDrawsBarsBlocksAndDecisionsAndMetafileIsMade()
        Dim net = Load("draw-uml.pnml")
        Dim box = net.ContentAsSelection.BoundingBoxMargined()
        Dim uml = Imager.BitmapWithNet(net, True, 1)
        Dim petri = Imager.BitmapWithNet(net, False, 1)
        Assert.Equal(petri.Size, uml.Size)
        Assert.True(IsDark(At(uml, box, 1, 140, 120)))                      ' fork bar
        ' the bars stand across the flow, 30 long: the fork's outgoing arcs leave its right side at
        ' y = 120 -+ 7.5 towards pa (220, 60) and pb (220, 180), the join's incoming arcs reach its
        ' left side in the same order, so that no arcs cross
        Assert.True(NearDark(uml, box, 1, 150.25F, 107.25F))
        Assert.True(NearDark(uml, box, 1, 150.25F, 132.75F))
        Assert.True(NearDark(uml, box, 1, 489.75F, 107.25F))
        Assert.True(NearDark(uml, box, 1, 489.75F, 132.75F))
        AssertRgb(Color.FromArgb(246, 125, 0), At(uml, box, 1, 300, 182))   ' decision diamond
        AssertRgb(Color.FromArgb(153, 204, 0), At(uml, box, 1, 290, 60))    ' block
        Dim differs = False
        For x = 0 To uml.Width - 1 Step 3
            For y = 0 To uml.Height - 1 Step 3
                If uml.GetPixel(x, y) <> petri.GetPixel(x, y) Then differs = True
            Next
        Next
        Assert.True(differs)
        ' after a net with a taller block, the same net draws the same: (320, 42) lies above block tA
        Dim tall = Load("draw-uml.pnml")
        Node(tall, "tA").Name = "Check the order, the customer and the stock before it ships"
        Imager.BitmapWithNet(tall, True, 1)
        AssertRgb(Color.White, At(Imager.BitmapWithNet(net, True, 1), box, 1, 320, 42))

        Dim mf = Imager.MetaFileWithNet(net, False, 1)
        Assert.NotNull(mf)
        Assert.IsType(Of Metafile)(mf)
        ' an empty net gives neither picture
        Dim empty = PNMLIO.PNMLIO.Import(Xml.XmlReader.Create(New IO.StringReader("<pnml><net id=""e""/></pnml>")), Nothing)
        Assert.Null(Imager.BitmapWithNet(empty, True, 1))
        Assert.Null(Imager.MetaFileWithNet(empty, False, 1))
    End Sub

    <Fact>
    Public Sub HitTestsFindNodesArcsAndSupportPointsNearby()
        Dim net = Load("draw-petri.pnml")
        ' as in an editor, the painter has drawn the net before it is asked, in the editor's line colour
        Dim canvas As New GdiPlusCanvas()
        canvas.DefaultLineColor = Color.Blue
        Dim painter As New visitEPNMLAndDrawPetrinet(canvas)
        Dim bmp As New Bitmap(600, 300)
        canvas.Graphics = Graphics.FromImage(bmp)
        painter.visitNet(net)
        AssertRgb(Color.Blue, bmp.GetPixel(107, 80))                         ' arc a1
        Dim sel = net.ContentAsSelection
        Dim t1 = Node(net, "t1"), p3 = Node(net, "p3")
        Dim a3 = Arc(net, "a3")

        Assert.Equal({t1}, painter.VisibleElements(sel, New Point(160, 80)).ToArray())
        Assert.Empty(painter.VisibleElements(sel, New Point(560, 260)))
        Dim inRect = painter.VisibleElements(sel, New Rectangle(145, 70, 30, 20)).ToList()
        Assert.Contains(t1, inRect)
        Assert.DoesNotContain(p3, inRect)

        ' a3: p2 (260, 80) -> (310, 130) -> tx (360, 80); (340, 110) is 7 units off segment 1
        Assert.Equal(1, painter.VisibleSegment(a3, New Point(340, 110)))
        Assert.Equal(0, painter.VisibleSegment(a3, New Point(280, 107)))
        Assert.Equal(-1, painter.VisibleSegment(a3, New Point(335, 200)))
        Assert.Equal(1, painter.VisibleSupportPoint(a3, New Point(312, 126)))
        Assert.Equal(0, painter.VisibleSupportPoint(a3, New Point(335, 200)))
    End Sub

    <Fact>
    Public Sub FeatureSwitchesChangeWhatIsDrawnAndNamed()
        Dim net = Load("draw-petri.pnml")
        Dim box = net.ContentAsSelection.BoundingBoxMargined()
        Dim p1 = Node(net, "p1")
        Try
            Features.DrawStores.Value = False
            AssertRgb(Color.White, At(Imager.BitmapWithNet(net, False, 1), box, 1, 160, 180))
            Dim painter As New visitEPNMLAndDrawPetrinet(New GdiPlusCanvas())
            Assert.Empty(painter.VisibleElements(net.ContentAsSelection, New Point(160, 180)))
            ' with splines, a3's segments are those between its support points, and an arc that
            ' bends twice (a6 of game-timed) draws
            Features.DrawArcsAsSplines.Value = True
            Assert.Equal(1, painter.VisibleSegment(Arc(net, "a3"), New Point(340, 110)))
            Imager.BitmapWithNet(Load("game-timed.pnml"), False, 1)

            Assert.Equal("Start", p1.NameToDisplay())
            Features.DrawIdentifiers.Value = True
            Assert.Equal("Start (p1)", p1.NameToDisplay())
            Features.DrawAssignedNames.Value = False
            Assert.Equal("(p1)", Features.NameToDisplay(p1))
        Finally
            Features.DrawStores.Value = True
            Features.DrawArcsAsSplines.Value = False
            Features.DrawIdentifiers.Value = False
            Features.DrawAssignedNames.Value = True
        End Try
        Assert.Equal(ImageFormat.Png, Utilities.ImageFormat(".png"))
        Assert.Contains("*.png", Utilities.OutputFormatFilter())
    End Sub

End Class
