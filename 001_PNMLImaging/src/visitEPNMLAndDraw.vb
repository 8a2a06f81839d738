Imports System.Drawing.Drawing2D
Imports System.Drawing

#Region "imports"

#End Region

''' <summary>
''' This class should handle most aspects of drawing a PNML net and its selections.
''' </summary>
''' <remarks></remarks>
Partial Public MustInherit Class visitEPNMLAndDraw
    Inherits PNML.visitEPNML


    Protected Enum Shape ' for the method AttachmentPoint
        none = 0
        circle = 1
        rectangle = 2
        diamond = 3
    End Enum

    ''' <summary>
    ''' This font is shared by all drawers and used both to draw and to measure every label.
    ''' </summary>
    Public Shared RegularFont As New Font("arial", 10, FontStyle.Regular)


    ''' <summary>
    ''' Whether or not text labels should be displayed at all.
    ''' </summary>
    Private _displayTextLabels As Boolean = True

    Protected ReadOnly Property DisplayTextLabels() As Boolean
        Get
            Return _displayTextLabels
        End Get
    End Property

    ''' <summary>
    ''' This is the radius in pixels of the support-point dots, and it is added to
    ''' HitSupportPoint's tolerance. It is 1 when drawing and 5 in the selection constructor.
    ''' </summary>
    Protected ArcSupportPointRadius As Integer = 1

    ' Curvature of curveds lines.
    Protected Const CurveTension As Single = 0.3
    Protected Const CurvePointDistance As Integer = 3
    ''' <summary>
    ''' This is the maximum distance in pixels from a point to an arc segment that still counts
    ''' as a hit.
    ''' </summary>
    Protected Const HitTolerance As Integer = 10

    Protected Const InPageCornerRadius As Integer = 15

    ''' <summary>
    ''' Style for drawing comments.
    ''' Default implementation.
    ''' </summary>
    Protected CommentStyle As New ConnectorStyle(Color.Transparent, 1, LineStyleType.Solid)

    ''' <summary>
    ''' Style for drawing in-pages.
    ''' Default implementation.
    ''' </summary>
    Protected InPageStyle As New ConnectorStyle(Color.DarkSlateGray, 3, LineStyleType.Solid)

    ''' <summary>
    ''' Style for drawing arcs not connected.
    ''' Default implementation.
    ''' </summary>
    Protected ArcNotConnectedStyle As New ConnectorStyle(Color.Red, 1, LineStyleType.Solid)

    Protected Shared Function fillToUse(ByVal elem As PNML.PNMLRefOrPlace) As Color
        ' Order decides precedence: a case-sensitive place is yellow even when it is also a
        ' store or a reference place.
        If elem.MyPlace.IsCaseSensitive Then
            Return Color.Yellow
        ElseIf elem.MyPlace.IsStore Then
            Return Color.FromArgb(237, 232, 203)
        ElseIf TypeOf (elem) Is PNML.PNMLReferencePlace Then
            Return Color.FromArgb(204, 191, 142)
        Else
            Return Color.White
        End If
    End Function
    Protected Shared Function fillToUse(ByVal elem As PNML.PNMLTransition) As Color
        ' Mixed-case XOR is tested before plain XOR, and emitters and collectors before XOR,
        ' so an XOR emitter is yellow.
        If elem.IsXor AndAlso elem.IsMixedCase() Then
            Return Color.Salmon
        ElseIf elem.IsEmitter OrElse elem.IsCollector Then
            Return Color.Yellow
        ElseIf elem.IsXor Then
            Return Color.FromArgb(246, 125, 0)
        Else ' normal or D transitions
            Return Color.FromArgb(153, 204, 0) ' color a little more greenish than above.
        End If
    End Function
    Protected Shared Function fillToUse(ByVal elem As PNML.PNMLPage) As Color
        If elem.IsPlaceXor Then
            Return Color.FromArgb(246, 125, 0)
        Else ' normal page
            Return Color.FromArgb(103, 170, 203)
        End If
    End Function
    Protected Shared Function fillToUse(ByVal elem As PNML.PNMLProcess) As Color
        ' Any PNMLProcess that is not a transition must be a page; anything else makes the
        ' CType throw InvalidCastException.
        If TypeOf (elem) Is PNML.PNMLTransition Then
            Return fillToUse(CType(elem, PNML.PNMLTransition))
        Else ' note that the net has no fill.
            Return fillToUse(CType(elem, PNML.PNMLPage))
        End If
    End Function
    Protected Shared Function fillToUse(ByVal elem As PNML.PNMLComment) As Color
        Return Color.Transparent
    End Function
    Protected Shared Function fillToUse(ByVal elem As PNML.PNMLInPage) As Color
        Return Color.Transparent
    End Function

    ''' <summary>
    ''' Comments and in-pages have their own styles; every other node uses the canvas default.
    ''' </summary>
    Friend Function StyleToUse(ByVal elem As PNML.PNMLNode) As ConnectorStyle

        If TypeOf (elem) Is PNML.PNMLComment Then
            Return CommentStyle
        ElseIf TypeOf (elem) Is PNML.PNMLInPage Then
            Return InPageStyle
        Else
            Return Canvas.DefaultConnectorStyle
        End If
    End Function
    Friend Function StyleToUse(ByVal arc As PNML.PNMLArc) As ConnectorStyle

        Dim style As ConnectorStyle
        ' A page-place arc whose pin has no connecting arcs, references included, is drawn in
        ' ArcNotConnectedStyle.
        If TypeOf arc Is PNML.PNMLPagePlaceArc AndAlso _
           CType(CType(arc, PNML.PNMLPagePlaceArc).Pin, PNML.PNMLRefOrPlace).ConnectingArcsInclRefs.IsEmpty Then
            style = ArcNotConnectedStyle
        Else
            style = Canvas.DefaultConnectorStyle
        End If
        ' The dash is set on the Clone result, never on the style instance that other arcs
        ' share.
        If arc.FullType = "reset" AndAlso Features.DrawResetArcsDashed.Value Then
            style = style.Clone()
            style.LineStyle = LineStyleType.Dashed
        End If
        Return style


    End Function

    ''' <summary>
    ''' A minimum aspect of <see cref="IsVisible"/>, visibility as a routing point.
    ''' Does not take into account a possible graphic representation, just the logic structure.
    ''' This is not a public method, but used all throughout this class.
    ''' </summary>
    Private Shared Function _isVisible(ByVal elem As PNML.PNMLPlace) As Boolean
        If elem Is Nothing Then Return False
        ' Order matters here. Stores are decided by DrawStores before any channel test. A
        ' place with an empty preset or postset counts as a begin or end channel, even with
        ' several transitions on its other side. Only a one-to-one place can count as a
        ' capacity channel.
        If elem.IsStore Then Return Features.DrawStores.Value

        Dim preset As PNML.Collections.IPNMLTransitionsRO = elem.Preset
        If preset.IsEmpty Then Return Features.DrawBeginAndEndChannels.Value
        Dim postset As PNML.Collections.IPNMLTransitionsRO = elem.Postset
        If postset.IsEmpty Then Return Features.DrawBeginAndEndChannels.Value
        If preset.IsSingleton AndAlso postset.IsSingleton Then
            If elem.CapacityFor IsNot Nothing Then Return Features.DrawCapacityChannels.Value
            Return Features.DrawOneToOneChannels.Value
        End If
        Return Features.DrawJoinAndSplitChannels.Value
    End Function
    ''' <summary>
    ''' A minimum aspect of <see cref="IsVisible"/>, visibility as a routing point.
    ''' Does not take into account a possible graphic representation, just the logic structure.
    ''' This is not a public method, but used all throughout this class.
    ''' </summary>
    Private Shared Function _isVisible(ByVal elem As PNML.PNMLRefOrPlace) As Boolean
        Return _isVisible(elem.MyPlace)
    End Function
    ''' <summary>
    ''' A minimum aspect of <see cref="IsVisible"/>, visibility as a routing point.
    ''' Does not take into account a possible graphic representation, just the logic structure.
    ''' This is not a public method, but used all throughout this class.
    ''' </summary>
    Private Shared Function _isVisible(ByVal elem As PNML.PNMLNode) As Boolean
        If TypeOf (elem) Is PNML.PNMLRefOrPlace Then
            Return _isVisible(CType(elem, PNML.PNMLRefOrPlace))
        ElseIf TypeOf (elem) Is PNML.PNMLProcess Then
            Return _isVisible(CType(elem, PNML.PNMLProcess))
        Else
            ' Nodes that are neither places nor processes, such as comments and in-pages, are
            ' always visible.
            Return True
        End If
    End Function
    ''' <summary>
    ''' The number of consumed tokens that should be displayed in an arc.
    ''' </summary>
    ''' <param name="arc">An arc</param>
    ''' <returns>Number of tokens</returns>
    Private Shared Function nrConsumedShown(ByVal arc As PNML.PNMLArc) As Integer
        ' On a directed channel trans-place arc with biflows hidden, 3 consumed and 2 produced
        ' show 1 consumed, because the 2 tokens moving through are left out. All other arcs
        ' show their full counts.
        Dim result As Integer = arc.NrTokensConsumed
        If TypeOf (arc) Is PNML.PNMLTransPlaceArc AndAlso Not Features.DrawBiflows.Value AndAlso _
           PNML.PNMLTransPlaceArc.IsDirectedChannelType(arc.FullType) Then
            ' in this case do not show tokens also moving through.
            result -= Math.Min(arc.NrTokensConsumed, arc.NrTokensProduced)
        End If
        Return result
    End Function
    ''' <summary>
    ''' The number of produced tokens that should be displayed in an arc.
    ''' </summary>
    ''' <param name="arc">An arc</param>
    ''' <returns>Number of tokens</returns>
    Private Shared Function nrProducedShown(ByVal arc As PNML.PNMLArc) As Integer
        ' This mirrors nrConsumedShown: with 3 consumed and 2 produced, 0 produced are shown.
        Dim result As Integer = arc.NrTokensProduced
        If TypeOf (arc) Is PNML.PNMLTransPlaceArc AndAlso Not Features.DrawBiflows.Value AndAlso _
           PNML.PNMLTransPlaceArc.IsDirectedChannelType(arc.FullType) Then
            ' in this case do not show tokens also moving through.
            result -= Math.Min(arc.NrTokensConsumed, arc.NrTokensProduced)
        End If
        Return result
    End Function

    ''' <summary>
    ''' A minimum aspect of <see cref="IsVisible"/>, visibility as a routing point.
    ''' Does not take into account a possible graphic representation, just the logic structure.
    ''' This is not a public method, but used all throughout this class.
    ''' </summary>
    Private Shared Function _isVisible(ByVal elem As PNML.PNMLArc) As Boolean
        Select Case elem.FullType
            Case "reset"
                ' Test immediately, do not incur testing visibility of links....
                If Not Features.DrawResetterArcs.Value Then Return False
            Case "inhibitor"
                If Not Features.DrawInhibitorArcs.Value Then Return False
            Case "biflow"
                ' A biflow whose shown counts are both zero is hidden, for example a directed
                ' channel arc with 2 consumed and 2 produced while DrawBiflows is off.
                If nrProducedShown(elem) = 0 AndAlso nrConsumedShown(elem) = 0 Then
                    Return False
                End If
        End Select
        ' Beyond the type-specific flags, an arc is visible only if both its end nodes are.
        If Not _isVisible(elem.sourceNode) Then Return False
        If Not _isVisible(elem.targetNode) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' A minimum aspect of <see cref="IsVisible"/>: test the transitions contribution.
    ''' </summary>
    ''' <param name="elem">The transition node to examine</param>
    ''' <returns>Whether visible in this respect</returns>
    Private Shared Function _isVisible(ByVal elem As PNML.PNMLProcess) As Boolean
        ' With timeless nets every process is visible. Otherwise, a process with exactly one
        ' input and one output arc (virtual arcs included) is shown only if
        ' DrawOneToOneTransitions is set, and all others are shown.
        If PNML.DefaultConfiguration.Features.NetsAppearTimeless.Value Then Return True
        ' Not if net processes time, simple check :
        Return Not (elem.InputArcsWithVirtual.IsSingleton AndAlso elem.OutputArcsWithVirtual.IsSingleton) OrElse _
            Features.DrawOneToOneTransitions.Value
    End Function
    ''' <summary>
    ''' Tests whether an elements might be displayed.
    ''' </summary>
    ''' <remarks>
    ''' In tools that do not allow hiding elements,
    ''' this should always be 'True', otherwise many null references will result.
    '''
    ''' Plus: this default compares whether tokens are displayed, or not.
    ''' </remarks>
    Protected Overridable Function IsVisible(ByVal elem As PNML.PNMLNetElement) As Boolean

        ' An element that is neither arc nor node reaches the end of the function and returns
        ' False, the Boolean default.
        If TypeOf (elem) Is PNML.PNMLArc Then Return _isVisible(CType(elem, PNML.PNMLArc))
        If TypeOf (elem) Is PNML.PNMLNode Then Return _isVisible(CType(elem, PNML.PNMLNode))
        ' Should not get here

    End Function

    ''' <summary>
    ''' Tests 'hitting' an element, including some tolerance (normal distance 10 to an arc).
    ''' Note that tests on nodes are precise!
    ''' </summary>
    ''' <param name="elem">The element to test</param>
    ''' <param name="pt">The point to test</param>
    ''' <returns>whether a hit exists</returns>
    Protected Function HitTest(ByVal elem As PNML.PNMLNetElement, ByVal pt As Point) As Boolean
        If TypeOf elem Is PNML.PNMLNode Then
            Return NodeHitTest(CType(elem, PNML.PNMLNode), pt)
        ElseIf TypeOf elem Is PNML.PNMLArc Then
            Return ArcHitTest(CType(elem, PNML.PNMLArc), pt)
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Tests 'hitting' a node.
    ''' </summary>
    ''' <param name="node">The node to test</param>
    ''' <param name="pt">The point to test</param>
    ''' <returns>whether a hit exists</returns>
    Protected Overridable Function NodeHitTest(ByVal node As PNML.PNMLNode, ByVal pt As Point) As Boolean
        Dim gPath As New System.Drawing.Drawing2D.GraphicsPath()
        Dim xForm As New System.Drawing.Drawing2D.Matrix()

        If TypeOf node Is PNML.PNMLTransition AndAlso DirectCast(node, PNML.PNMLTransition).IsXor Then
            ' XOR transitions are hit as a diamond. A rectangle of width/√2 by height/√2 hangs
            ' from the top centre and is rotated 45° clockwise (y grows downwards) about that
            ' point. For a 40 x 40 node at (0, 0), its corners become about (20, 0), (40, 20),
            ' (20, 40) and (0, 20), filling the node's bounds.
            xForm.RotateAt(45, New PointF(Convert.ToInt32(node.Left + node.Width / 2), node.Top), MatrixOrder.Append)
            gPath.AddRectangle(New Rectangle(Convert.ToInt32(node.Left + node.Width / 2), node.Top, Convert.ToInt32(node.Width / System.Math.Sqrt(2)), CInt(node.Height / System.Math.Sqrt(2))))
        Else
            gPath.AddRectangle(New Rectangle(node.Left, node.Top, node.Width, node.Height))
        End If
        gPath.Transform(xForm)
        xForm.Dispose()
        ' Hollow nodes are hit only near their outline. IsOutlineVisible with a 10-pixel pen
        ' accepts points within about 5 pixels of it, so a click in the middle does not hit
        ' the node.
        If node.IsHollow Then
            Dim thickFramePen As New Pen(Color.Black, 10)
            Dim tempRet = gPath.IsOutlineVisible(pt, thickFramePen)
            thickFramePen.Dispose()
            gPath.Dispose()
            Return tempRet
        Else
            Dim tempRet = gPath.IsVisible(pt)
            gPath.Dispose()
            Return tempRet
        End If
    End Function
    ''' <summary>
    ''' Tests 'hitting' a PNMLarc (exact hit).
    ''' </summary>
    ''' <param name="arc">The PNMLArc to test</param>
    ''' <param name="pt">The point to test</param>
    ''' <returns>whether a hit exists</returns>
    Protected Function ArcHitTest(ByVal arc As PNML.PNMLArc, ByVal pt As Point) As Boolean
        ' An arc is hit when any segment lies within HitTolerance.
        Return HitSegment(arc, pt) > -1
    End Function

    ''' <summary>
    ''' Tests whether an arc is contained in a rectangle.
    ''' </summary>
    ''' <param name="arc">Arc to test</param>
    ''' <param name="rect">rectangle to test</param>
    ''' <returns>Whether the arc is contained by the rectangle.</returns>
    Private Function arcIsContainedBy(ByVal arc As PNML.PNMLArc, ByVal rect As Rectangle) As Boolean
        ' Containment needs every support point and both end attachment points inside rect.
        For Each pt As Point In arc.SupportPoints
            If Not rect.Contains(pt) Then
                Return False
            End If
        Next
        Dim p As Point = AttachmentPoint(arc.sourceNode, AttachmentOrientation(arc.sourceNode, arc.SourceAdjacentPoint))
        If Not rect.Contains(p) Then
            Return False
        End If
        p = AttachmentPoint(arc.targetNode, AttachmentOrientation(arc.targetNode, arc.TargetAdjacentPoint))
        If Not rect.Contains(p) Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Tests whether an arc overlaps with a rectangle.
    ''' An arc overlaps a rectangle if there is an intersection.
    ''' </summary>
    ''' <param name="arc">Arc to test</param>
    ''' <param name="rect">rectangle to test</param>
    ''' <returns>Whether the arc overlaps with the rectangle</returns>
    Private Function arcOverlaps(ByVal arc As PNML.PNMLArc, ByVal rect As Rectangle) As Boolean
        Dim pts As PointF() = pointsToConnect(arc, Features.DrawArcsAsSplines.Value)

        ' modify the points to accomodate clipping for a nullifies 0,1 or 2,3 segment...
        ' In the case of more than two sequences, beware not to clip a point whose sequence number is typed!
        If pts(0).Equals(pts(pts.Length - 1)) Then
            pts(0).X = pts(0).X + 1
        End If

        ' Create a rectilinear representation of this arc (include endpoint operators?).
        Dim gp As New GraphicsPath
        ' With splines, the corners are cut by addPathWithBends, so overlap follows the cut
        ' corners rather than the sharp ones.
        If Features.DrawArcsAsSplines.Value Then
            addPathWithBends(gp, pts)
        Else
            gp.AddLines(pts)
        End If
        ' Widening with a 10-pixel pen turns the arc into a band about 5 pixels either side;
        ' the rectangle only needs to touch that band.
        Dim outline As New Pen(Color.Black, 10)
        gp.Widen(outline)
        outline.Dispose()

        Dim reg As Region = New Region(gp)
        gp.Dispose()
        Dim tempRet = reg.IsVisible(rect)
        reg.Dispose()
        Return tempRet
    End Function
    ''' <summary>
    ''' The nearest segment of an arc to a point within a certain tolerance.
    '''
    ''' Just to make sure: in the arc network:
    ''' points in the arc sequence, p0,p1,..,pcount-1
    ''' segments: 0-1,1-2,..,count-2,count-1.
    ''' </summary>
    ''' <param name="arc">A PNMLArc</param>
    ''' <param name="pt">A point that must be near the segment</param>
    ''' <returns>x if x-1 and x connect to a segment within 10 pixels of the given point,
    '''         else -1 if no segment of the arc is that near.</returns>
    Protected Function HitSegment(ByVal arc As PNML.PNMLArc, ByVal pt As Point) As Integer
        Dim pts As PointF() = pointsToConnect(arc, Features.DrawArcsAsSplines.Value) ' linear points
        Dim minDist As Double = Double.PositiveInfinity
        Dim minSegment As Integer = -1
        ' Segment i joins pts(i) and pts(i + 1). With fewer than two points the loop does not
        ' run and -1 is returned. On equal distances the earlier segment is kept.
        For segm As Integer = 0 To pts.Length - 2
            Dim d As Single = Drawing.MathByC.DistanceToIfOnLineSegment(Drawing.MathByC.ToF(pt), pts(segm), pts(segm + 1))
            If d <= HitTolerance AndAlso d < minDist Then
                ' Here one that is closer
                minSegment = segm
                minDist = d
            End If
        Next
        Return minSegment
    End Function
    ''' <summary>
    ''' Tests whether an elements overlaps a rectangle.
    ''' </summary>
    Protected Function Overlaps(ByVal elem As PNML.PNMLNetElement, ByVal rect As Rectangle) As Boolean
        If TypeOf (elem) Is PNML.PNMLNode Then
            Return nodeOverlaps(CType(elem, PNML.PNMLNode), rect)
        ElseIf TypeOf (elem) Is PNML.PNMLArc Then
            Return arcOverlaps(CType(elem, PNML.PNMLArc), rect)
        Else
            Return False ' will not happen
        End If
    End Function
    ''' <summary>
    ''' Tests whether an element is contained in a rectangle.
    ''' </summary>
    Protected Function IsContainedBy(ByVal elem As PNML.PNMLNetElement, ByVal rect As Rectangle) As Boolean
        If TypeOf (elem) Is PNML.PNMLNode Then
            Return nodeIsContainedBy(CType(elem, PNML.PNMLNode), rect)
        ElseIf TypeOf (elem) Is PNML.PNMLArc Then
            Return arcIsContainedBy(CType(elem, PNML.PNMLArc), rect)
        Else
            Return False ' will not happen
        End If
    End Function
    ''' <summary>
    ''' The boundaries of a node.
    ''' </summary>
    ''' <param name="node">A node</param>
    ''' <returns>The node's Bounds with how it's represented</returns>
    Private Shared Function gpRectangle(ByVal node As PNML.PNMLNode) As Rectangle
        Dim gPath As New System.Drawing.Drawing2D.GraphicsPath()
        Dim xForm As New System.Drawing.Drawing2D.Matrix()

        ' This must stay the same diamond construction as NodeHitTest. Only its axis-aligned
        ' bounds are returned, so containment and overlap treat a diamond as its bounding box.
        If TypeOf node Is PNML.PNMLTransition AndAlso DirectCast(node, PNML.PNMLTransition).IsXor Then
            xForm.RotateAt(45, New PointF(Convert.ToInt32(node.Left + node.Width / 2), node.Top), MatrixOrder.Append)
            gPath.AddRectangle(New Rectangle(Convert.ToInt32(node.Left + node.Width / 2), node.Top, Convert.ToInt32(node.Width / System.Math.Sqrt(2)), CInt(node.Height / System.Math.Sqrt(2))))
        Else
            gPath.AddRectangle(New Rectangle(node.Left, node.Top, node.Width, node.Height))
        End If
        gPath.Transform(xForm)
        xForm.Dispose()
        Dim tempRet = Rectangle.Round(gPath.GetBounds) ' is inappropriately floating point....
        gPath.Dispose()
        Return tempRet
    End Function
    ''' <summary>
    ''' Tests whether a node is contained in a rectangle.
    ''' </summary>
    ''' <param name="node">The node</param>
    ''' <param name="rect">The rectangle</param>
    ''' <returns>Whether the node is contained in the rectangle</returns>
    Private Shared Function nodeIsContainedBy(ByVal node As PNML.PNMLNode, ByVal rect As Rectangle) As Boolean
        Return rect.Contains(gpRectangle(node))
    End Function
    ''' <summary>
    ''' Tests whether a node overlaps with a rectangle.
    ''' If the node is filled, there is an intersection.
    ''' If the node is hollow, only if there an intersection, and the rectangle is not completely inside the node.
    ''' </summary>
    ''' <param name="node">The node</param>
    ''' <param name="rect">The rectangle</param>
    ''' <returns>Whether th enode overlaps with the rectangle</returns>
    Private Shared Function nodeOverlaps(ByVal node As PNML.PNMLNode, ByVal rect As Rectangle) As Boolean
        If node.IsHollow Then
            ' A selection rectangle lying wholly inside a hollow node does not select it,
            ' matching NodeHitTest where the interior of a hollow node is not hit.
            Return gpRectangle(node).IntersectsWith(rect) AndAlso Not gpRectangle(node).Contains(rect)
        Else
            Return gpRectangle(node).IntersectsWith(rect)
        End If
    End Function

    ''' <summary>
    ''' Tests whether an arc's support point is being 'hit'.
    ''' </summary>
    ''' <param name="arc">A PNMLArc</param>
    ''' <param name="pt">A point that must be near the segment</param>
    ''' <returns>x if x is a support point connecting to the arc within 10 pixels of the given point,
    '''         else 0.</returns>
    Protected Function HitSupportPoint(ByVal arc As PNML.PNMLArc, ByVal pt As Point) As Integer

        Dim tol As Integer = HitTolerance + ArcSupportPointRadius
        Dim fpt As PointF = Drawing.MathByC.ToF(pt)
        Dim ptI As Integer = 0
        Dim distance As Single = Single.PositiveInfinity

        ' Support points are indexed from 1 here, so 0 means none was within tolerance.
        ' Tolerance is 10 plus the radius, for example 11 pixels at radius 1 and 15 at radius
        ' 5. Ties keep the lower index.
        For i As Integer = 1 To arc.SupportPoints.Count
            Dim curPt As Point = arc.SupportPoints(i)
            Dim dist As Single = Drawing.MathByC.DistanceBetween(fpt, Drawing.MathByC.ToF(curPt))

            If dist <= tol AndAlso dist < distance Then
                ptI = i
                distance = dist
            End If
        Next

        Return ptI

    End Function

    ''' <summary>
    ''' This method fetches those elements in the network that are visible and "hit" at point pt.
    ''' This means that arcs get hit if they are within 3 pixels of the point,
    ''' while nodes are clicked if the point really lies within the node.
    ''' </summary>
    ''' <param name="sel">Selection that elements should be a part of</param>
    ''' <param name="pt">Point to test</param>
    ''' <returns>All visible elements at the point</returns>
    Public Function VisibleElements(ByVal sel As PNML.IPNMLSelectionRO, ByVal pt As Point) As PNML.Collections.IPNMLNetElementEnumerable

        Dim ret As New PNML.Collections.PNMLNetElements
        ' Selected elements are tested first, so they come first in the result, nodes before
        ' arcs.
        For Each elem As PNML.PNMLNetElement In sel.NodesThenArcsWithVirtual
            If IsVisible(elem) AndAlso HitTest(elem, pt) Then
                ret.Add(elem)
            End If
        Next
        ' Except(sel) keeps elements already tested above out of this loop, so nothing is
        ' added twice.
        For Each elem As PNML.PNMLNetElement In (sel.Net.ContentAsSelection).Except(sel).NodesThenArcsWithVirtual
            If IsVisible(elem) AndAlso HitTest(elem, pt) Then
                ret.Add(elem)
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' This method fetches those elements in the network that are visible and overlap a given rectangle.
    ''' This means that arcs overlap if one of its points or one of its segment intersects the rectangle,
    ''' while nodes overlap only if their bounds intersect the rectangle.
    ''' </summary>
    ''' <param name="sel">A selection consisting of elements of a PNMLNet</param>
    ''' <param name="rect">A rectangle</param>
    ''' <returns>All visible elements overlapping the rectangle</returns>
    Public Function VisibleElements(ByVal sel As PNML.IPNMLSelectionRO, ByVal rect As Rectangle) As PNML.Collections.IPNMLNetElementEnumerable
        Dim ret As New PNML.Collections.PNMLNetElements
        ' Same order and no-duplicate rule as the point overload.
        For Each elem As PNML.PNMLNetElement In sel.NodesThenArcsWithVirtual
            If IsVisible(elem) AndAlso Overlaps(elem, rect) Then
                ret.Add(elem)
            End If
        Next
        For Each elem As PNML.PNMLNetElement In (sel.Net.ContentAsSelection).Except(sel).NodesThenArcsWithVirtual
            If IsVisible(elem) AndAlso Overlaps(elem, rect) Then
                ret.Add(elem)
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Fetches the segment (as integer X for Xth and (X+1)th support points) hit by a point, or -1
    ''' </summary>
    ''' <param name="arc">The arc to be tested.</param>
    ''' <param name="pt">Point to test</param>
    ''' <returns>-1 if not 'hit' a visible connectingness-point,
    ''' non-negative i if the i-th and (i+1)th support points 'connect' to the point.</returns>
    Public Function VisibleSegment(ByVal arc As PNML.PNMLArc, ByVal pt As Point) As Integer
        ' Hidden arcs never report a segment hit.
        If Not IsVisible(arc) Then Return -1
        Return HitSegment(arc, pt)
    End Function

    ''' <summary>
    ''' Fetches the support point hit by a point, or -1
    ''' </summary>
    ''' <param name="arc">The arc to be tested.</param>
    ''' <param name="pt">Point to test</param>
    ''' <returns>-1 if not hitting in  visible point, otherwise x for Xth support point.</returns>
    Public Function VisibleSupportPoint(ByVal arc As PNML.PNMLArc, ByVal pt As Point) As Integer
        If Not IsVisible(arc) Then Return -1
        Return HitSupportPoint(arc, pt)
    End Function

    Protected ReadOnly Property Canvas() As GdiPlusCanvas
        Get
            Return _g
        End Get
    End Property

    Private _g As GdiPlusCanvas
    Private _sourceAttachmentPoint As PNML.IPNMLArc2Point = New PNML.PNMLArc2Point
    Private _targetAttachmentPoint As PNML.IPNMLArc2Point = New PNML.PNMLArc2Point
    ''' <summary>
    ''' These are the nodes whose attachment points are computed in the current pass;
    ''' visitSelection clears it.
    ''' </summary>
    Private _nodesWithAttachmentPointsCalculated As New Hashtable

    Protected Sub New(ByVal g As GdiPlusCanvas)
        _g = g
    End Sub


    ''' <summary>
    ''' This sets up selection drawing. The canvas defaults become the selection colour at width
    ''' 3, and comments, in-pages and unconnected arcs take the canvas default style instead of
    ''' their own colours. Support points get radius 5, so HitSupportPoint's tolerance grows
    ''' from 11 to 15.
    ''' </summary>
    Protected Sub New(ByVal g As GdiPlusCanvas, ByVal selectionColor As Color)
        _g = g
        g.DefaultLineColor = selectionColor
        g.DefaultLineWidth = 3
        g.DefaultFillColor = selectionColor
        CommentStyle = g.DefaultConnectorStyle
        InPageStyle = g.DefaultConnectorStyle
        ArcNotConnectedStyle = g.DefaultConnectorStyle

        ' Not drawing
        ArcSupportPointRadius = 5
        ' Labels are not drawn in selection drawing.
        _displayTextLabels = False
    End Sub



    Public Overrides Sub visitNet(ByVal currentNet As PNML.PNMLNet)
        visitSelection(currentNet.ContentAsSelection)
    End Sub
    Public Sub visitSelection(ByVal sel As PNML.IPNMLSelection)
        ' Fresh start to make layering more visible.
        ' Now not the case: Nodes are not below arcs
        _sourceAttachmentPoint = New PNML.PNMLArc2Point
        _targetAttachmentPoint = New PNML.PNMLArc2Point
        ' This is cleared together with both attachment maps, so each node's points are
        ' computed once for this pass and points from an earlier layout are not reused.
        _nodesWithAttachmentPointsCalculated.Clear()
        ' Every element is drawn before any name, so labels lie on top of all nodes and arcs.
        For Each elem As PNML.PNMLNetElement In sel.NodesThenArcsWithVirtual()
            elem.Accept(Me)
        Next
        For Each elem As PNML.PNMLNetElement In sel.NodesThenArcsWithVirtual()
            DrawName(elem) ' dispense by testing visibility in visit-methods.
        Next
    End Sub


    Public Overrides Sub visitRole(ByVal role As PNML.PNMLRole)
        ' Not implemented here.
    End Sub

    Public Overrides Sub visitComment(ByVal comment As PNML.PNMLComment)
        Dim style As ConnectorStyle = StyleToUse(comment)
        Dim fillColor As Color = fillToUse(comment)
        Canvas.DrawFilledRectangle(fillColor, comment.Bounds)
        Canvas.DrawRectangle(style, comment.Bounds)
        Dim nameRect As Drawing.RectangleByC = New Drawing.RectangleByC(comment.Bounds)
        ' As a Static local in an instance method, one StringFormat is kept per drawer
        ' instance and reused. MeasureTrailingSpaces makes trailing spaces count in the width.
        Static measurementFormat As New System.Drawing.StringFormat(StringFormatFlags.MeasureTrailingSpaces)
        ' A width of Integer.MaxValue means the text breaks only at its own line breaks.
        Dim sz As SizeF = Canvas.MeasureString(comment.Description, RegularFont, Integer.MaxValue, measurementFormat)
        nameRect.Radius = Size.Ceiling(New System.Drawing.SizeF(sz.Width / 2, sz.Height / 2))
        Canvas.DrawName(comment.Description, New RectangleF(nameRect.Left, nameRect.Top, nameRect.Dimension.Width, nameRect.Dimension.Height), RegularFont)
    End Sub
    Public Overrides Sub visitInPage(ByVal inPage As PNML.PNMLInPage)
        Dim rect As Rectangle = inPage.Bounds
        ' Fill and outline share InPageCornerRadius, so the outline follows the filled shape.
        Canvas.DrawFilledRoundRect(fillToUse(inPage), rect, InPageCornerRadius)
        Canvas.DrawRoundRect(StyleToUse(inPage), rect, InPageCornerRadius)
    End Sub

    Protected Function SourceAttachmentPoint(ByVal arc As PNML.PNMLArc) As Point
        Dim fromNode As PNML.PNMLNode = arc.sourceNode
        If fromNode Is Nothing Then Return Point.Empty
        If Not IsVisible(fromNode) Then Return fromNode.Center
        ' A null node gives Point.Empty. A hidden node, or one whose point is not yet
        ' computed, gives its centre; (0, 0) counts as not computed.
        If _sourceAttachmentPoint(arc).IsEmpty Then Return fromNode.Center
        Return _sourceAttachmentPoint(arc)
    End Function
    Protected Sub SetSourceAttachmentPoint(ByVal arc As PNML.PNMLArc, ByVal pt As Point)
        _sourceAttachmentPoint(arc) = pt
    End Sub
    Protected Function TargetAttachmentPoint(ByVal arc As PNML.PNMLArc) As Point
        Dim toNode As PNML.PNMLNode = arc.targetNode
        If toNode Is Nothing Then Return Point.Empty
        If Not IsVisible(toNode) Then Return toNode.Center
        ' Same fallback rules as SourceAttachmentPoint.
        If _targetAttachmentPoint(arc).IsEmpty Then Return toNode.Center
        Return _targetAttachmentPoint(arc)
    End Function
    Protected Sub SetTargetAttachmentPoint(ByVal arc As PNML.PNMLArc, ByVal pt As Point)
        _targetAttachmentPoint(arc) = pt
    End Sub

    Private Const bendRadius As Integer = 10

    Private Shared Function circleRectF(ByVal pPrev As PointF, ByVal pThis As PointF, ByVal pNext As PointF) As RectangleF
        Dim showRad As Single = Drawing.MathByC.LengthF(Drawing.MathByC.MinF(pPrev, pThis))
        Dim showLen As Single = Drawing.MathByC.LengthF(Drawing.MathByC.MinF(pNext, pThis))
        Dim pEnd1 As PointF = Drawing.MathByC.PlusF(pThis, Drawing.MathByC.TimesF(showRad / showLen, Drawing.MathByC.MinF(pNext, pThis)))
        Dim pEnd2 As PointF = Drawing.MathByC.Avg(pPrev, pEnd1)

        Dim arcRad As Single = Drawing.MathByC.LengthF(Drawing.MathByC.MinF(pPrev, pEnd2))
        Dim arcLen As Single = showRad / arcRad * bendRadius

        Dim diag As Single = Drawing.MathByC.LengthF(Drawing.MathByC.MinF(pEnd2, pThis))
        Dim circleCenter As PointF = Drawing.MathByC.PlusF(pThis, Drawing.MathByC.TimesF(arcLen / diag, Drawing.MathByC.MinF(pEnd2, pThis)))
        Return New RectangleF(circleCenter.X - bendRadius, circleCenter.Y - bendRadius,
            2 * bendRadius, 2 * bendRadius)
    End Function
    Private Shared Function addRoundedBend(ByVal pPrev As PointF, ByVal pThis As PointF, ByVal pNext As PointF, ByVal path As GraphicsPath, ByVal presentEnd As PointF) As PointF
        Dim toPrev As PointF = Drawing.MathByC.MinF(pPrev, pThis)
        Dim toNext As PointF = Drawing.MathByC.MinF(pNext, pThis)
        Dim angLine1 As Single = Drawing.MathByC.AngleF(toPrev)
        Dim angLine2 As Single = Drawing.MathByC.AngleF(toNext)
        Dim angleBetweenLines As Single = angLine2 - angLine1
        Dim angleAttachLine As Single = 0.5F * angleBetweenLines

        ' Each cut point lies bendRadius / tan(half the angle between the legs) from pThis,
        ' measured along the leg towards pPrev or pNext. The corner is replaced by a straight
        ' segment from first to last.
        Dim cutDistance As Single = CType(bendRadius / Math.Abs(Math.Tan(angleAttachLine)), Single)

        Dim first As PointF = Drawing.MathByC.PlusF(pThis, Drawing.MathByC.TimesF(cutDistance / Drawing.MathByC.LengthF(toPrev), toPrev))
        Dim last As PointF = Drawing.MathByC.PlusF(pThis, Drawing.MathByC.TimesF(cutDistance / Drawing.MathByC.LengthF(toNext), toNext))
        ' presentEnd is where the previous bend ended, so consecutive bends chain into one
        ' polyline, and last becomes the next presentEnd.
        path.AddLines(New PointF() {presentEnd, first, last})
        Return last
    End Function

    Private Shared Sub addPathWithBends(ByVal gp As GraphicsPath, ByVal pts As PointF())
        ' An empty array adds nothing; a single point adds a zero-length line.
        If pts.Length = 0 Then Return
        Dim presentEnd As PointF = pts(0)
        For ip1 As Integer = 1 To pts.Length - 2
            Dim pPrev As PointF = pts(ip1 - 1)
            Dim pThis As PointF = pts(ip1)
            Dim pNext As PointF = pts(ip1 + 1)
            ' Collinear middle points need no bend and are skipped.
            If Drawing.MathByC.AreCollinear(pPrev, pThis, pNext) Then Continue For
            presentEnd = addRoundedBend(pPrev, pThis, pNext, gp, presentEnd)
        Next
        ' This closes the path from the last bend to the final point.
        gp.AddLine(presentEnd, pts(pts.Length - 1))
    End Sub
    Private Function cappedStyle(ByVal arc As PNML.PNMLArc) As ConnectorStyle
        ' Caps are set on the Clone result, never on the instance StyleToUse returns, which
        ' may be shared by other elements.
        Dim ret As ConnectorStyle = StyleToUse(arc).Clone
        ' An end at a hidden node gets no cap, because the attachment point getters send such
        ' an end to the node centre.
        If IsVisible(arc.sourceNode) Then
            Select Case arc.FullType
                Case "inhibitor" ' apply
                    ret.BeginCap = ConnectorCapType.CircleCap
                Case "biflow"
                    ' A biflow gets a begin arrow only if consumed tokens remain after
                    ' nrConsumedShown, and an end arrow only if produced tokens remain. With
                    ' biflows hidden, a pass-through arc shows no arrow at that end.
                    If nrConsumedShown(arc) > 0 Then
                        ret.BeginCap = ConnectorCapType.ArrowCap
                    End If
            End Select
        End If
        If IsVisible(arc.targetNode) Then
            Select Case arc.FullType
                Case "reset"
                    ' Today resets are displayed with arrows....
                    If Features.DrawResetArcsDashed.Value Then ret.EndCap = ConnectorCapType.NoCap Else _
                      ret.EndCap = ConnectorCapType.ArrowCircleCap
                Case "inflow", "outflow"
                    ret.EndCap = ConnectorCapType.ArrowCap
                Case "biflow"
                    If nrProducedShown(arc) > 0 Then
                        ret.EndCap = ConnectorCapType.ArrowCap
                    End If
            End Select
        End If
        Return ret
    End Function

    Public Overrides Sub visitArc(ByVal arc As PNML.PNMLArc)
        If Not IsVisible(arc) Then Return

        ' Attachment points of both ends are computed before drawing, if not yet done in this
        ' pass.
        rememberAttachmentPoints(arc.sourceNode)
        rememberAttachmentPoints(arc.targetNode)

        Dim supportPointRadius As Integer = ArcSupportPointRadius
        Dim supportPointDiameter As Integer = 2 * supportPointRadius

        Dim fillColor As Color = Canvas.DefaultFillColor ' Sure, look at the document to check what color...
        Dim connector As ConnectorStyle = cappedStyle(arc)

        ' Draw support points.
        ' Will not look good for very small supportPointRadia (but who would know?) (Better draw polygon but hey)

        Dim curPt As Point
        ' Dots are drawn before the line, so the line lies on top of them.
        Dim ptEnum As PNML.Collections.IPointEnumerator = arc.SupportPoints.GetEnumerator()
        While ptEnum.MoveNext()
            curPt = ptEnum.Current
            Canvas.DrawFilledEllipse(fillColor, curPt.X - supportPointRadius, curPt.Y - supportPointRadius, supportPointDiameter, supportPointDiameter)
        End While

        ' Draw the arc itself through its support points.
        ' Better alternative: different implementations for Gdi and later backend
        ' (in the GDI case: not path, but drawn through linesegments). With relevant colorings of course.

        Canvas.DrawLines(connector, pointsToConnect(arc, False))

    End Sub

    Protected Sub DrawName(ByVal elem As PNML.PNMLNetElement)
        If DisplayTextLabels AndAlso IsVisible(elem) Then
            If TypeOf (elem) Is PNML.PNMLArc Then
                DrawArcName(CType(elem, PNML.PNMLArc))
            ElseIf TypeOf (elem) Is PNML.PNMLNode Then
                DrawNodeName(CType(elem, PNML.PNMLNode))
            End If
        End If
    End Sub

    Private Sub DrawArcName(ByVal arc As PNML.PNMLArc)
        Dim ang As Double
        Dim name As String = Features.NameToDisplay(arc)
        Dim middle As Integer
        Dim nrConsumed As Integer = arc.NrTokensConsumed
        Dim nrProduced As Integer = arc.NrTokensProduced
        ' biflows: if no bi-tokens are being produced (though there may be some through tokens) show nothing:
        If Not Features.DrawBiflows.Value Then
            Dim tmp As Integer = Math.Min(nrConsumed, nrProduced)
            nrConsumed -= tmp
            nrProduced -= tmp
        End If
        Try
            ' Counts appear only if one side exceeds 1. Consumed 2 with produced 0 gives
            ' "(2)", consumed 1 with produced 3 gives "(1,3)", and 1 with 1 adds nothing.
            If nrConsumed > 1 Then
                If nrProduced > 0 Then
                    name = name & Environment.NewLine & "(" & nrConsumed & "," & nrProduced & ")"
                Else
                    name = name & Environment.NewLine & "(" & nrConsumed & ")"
                End If
            ElseIf nrProduced > 1 Then
                If nrConsumed > 0 Then name = name & Environment.NewLine & "(" & nrConsumed & "," & nrProduced & ")" Else name = name & Environment.NewLine & "(" & nrProduced & ")"
            End If
            ' This removes the line break added before the counts when the name itself is
            ' empty.
            name = name.Trim(Environment.NewLine.ToCharArray)
        Catch ex As Exception
        End Try
        ' Store-type arcs add their FullType in brackets on a new line.
        If PNML.PNMLTransPlaceArc.IsStoreType(arc.FullType) Then
            If Not name = "" Then name = name + Environment.NewLine
            If Not arc.FullType = "" Then name = name + "(" + arc.FullType + ")"
        End If
        If name = "" Then Return
        Static measurementFormat As New System.Drawing.StringFormat(StringFormatFlags.MeasureTrailingSpaces)
        Dim nameSize As SizeF = Canvas.MeasureString(name, RegularFont, Integer.MaxValue, measurementFormat)
        Dim pts() As PointF = pointsToConnect(arc, Features.DrawArcsAsSplines.Value)
        ' With an even point count the label sits at the midpoint of the middle segment, in
        ' that segment's direction. With an odd count it sits on the middle point, using the
        ' average of the two adjacent segment directions. For example, 4 points use the
        ' segment between points 1 and 2, and 3 points use point 1. At least two points are
        ' needed, or middle - 1 becomes negative.
        middle = CType(Math.Floor(pts.Length / 2), Integer)
        Dim namePt As PointF
        If pts.Length = 2 * middle Then
            ' find (average of neighbours), angle (between neighbours)
            namePt = Drawing.MathByC.Avg(pts(middle - 1), pts(middle))
            ang = Math.Atan2(pts(middle).Y - pts(middle - 1).Y, pts(middle).X - pts(middle - 1).X)
        Else
            namePt = pts(middle)
            Dim ang1 As Double = Math.Atan2(pts(middle).Y - pts(middle - 1).Y, pts(middle).X - pts(middle - 1).X)
            Dim ang2 As Double = Math.Atan2(pts(middle + 1).Y - pts(middle).Y, pts(middle + 1).X - pts(middle).X)
            ang = ang2 / 2 + ang1 / 2
            ' Atan2 angles wrap at ±π. When the two directions differ by more than π, their
            ' plain average points the opposite way, so it is turned by π.
            If Math.Abs(ang2 - ang1) > Math.PI Then
                If ang > 0 Then
                    ang -= Math.PI
                Else
                    ang += Math.PI
                End If
            End If
            ' halfTurns is ang2 - ang1 in half turns, in (-2, 2). A turn in [-2π, -π) or [0, π), or
            ' exactly π, keeps ang; any other turn flips it by π. This decides on which side
            ' of the bend the label lands.
            Dim halfTurns As Double = (ang2 - ang1) / Math.PI
            Dim flooredHalfTurns As Double = Math.Floor(halfTurns)
            Dim flip As Boolean
            If flooredHalfTurns = -2 OrElse flooredHalfTurns = 0 Then
                flip = False
            ElseIf halfTurns = 1 Then
                flip = False
            Else
                flip = True
            End If
            If flip Then
                If ang > 0 Then
                    ang -= Math.PI
                Else
                    ang += Math.PI
                End If
            End If
        End If
        ' Since offsetAngle is 3π/2 - ang, the offset below equals (sin ang · w/2, -cos ang ·
        ' h/2), pushing the label sideways, perpendicular to the arc at namePt. For example,
        ' an arc heading right (ang 0) puts the label centre h/2 above namePt, and an arc
        ' heading down (ang π/2) puts it w/2 to the right.
        Dim invffAngle As Double = Math.PI - ang + Math.PI / 2

        Dim center As PointF = New PointF(namePt.X - CType(Math.Cos(invffAngle) * nameSize.Width / 2, Single),
            namePt.Y + CType(Math.Sin(invffAngle) * nameSize.Height / 2, Single))
        Dim nameRect As New RectangleF(center.X - nameSize.Width / 2, center.Y - nameSize.Height / 2, nameSize.Width, nameSize.Height)
        Canvas.DrawName(name, nameRect, RegularFont)
    End Sub

    ''' <summary>
    ''' Draws node names.
    ''' Tries four positions: centered under. centered over, left, right central.
    ''' Picks the position with least connecting arcs through.
    ''' </summary>
    ''' <param name="node">The node that requires its name</param>
    Protected Overridable Sub DrawNodeName(ByVal node As PNML.PNMLNode)
        If Not IsVisible(node) Then Return

        Dim nodeName As String = Features.NameToDisplay(node)

        If nodeName = "" Then Return

        Static measurementFormat As New System.Drawing.StringFormat(StringFormatFlags.MeasureTrailingSpaces)
        ' Text wraps at three times the node width.
        Dim sz As SizeF = Canvas.MeasureString(nodeName, RegularFont, 3 * node.Width, measurementFormat)
        Dim arrowLen As Integer = 3
        ' abovept and belowpt sit above and below the node; each keeps a
        ' 3-pixel gap (arrowLen).
        Dim abovept As PointF = New PointF(node.cX - sz.Width / 2, node.Top - sz.Height - arrowLen)
        Dim belowpt As PointF = New PointF(node.cX - sz.Width / 2, node.Bottom + arrowLen)
        Dim leftpt As PointF = New PointF(node.Left - sz.Width - arrowLen, node.cY - sz.Height / 2)
        Dim rightpt As PointF = New PointF(node.Right + arrowLen, node.cY - sz.Height / 2)

        Dim assocArcs As PNML.Collections.IPNMLArcsRO = node.ConnectingArcsWithVirtual
        Dim nameRect As RectangleF
        ' Candidates are tried below, above, left, then right. Strict < keeps the earlier
        ' candidate on ties, and the first always beats Integer.MaxValue. Only visible arcs
        ' connected to this node are counted, using the widened band of arcOverlaps. For
        ' example, loads 2, 0, 0, 1 pick the position above.
        Dim currentLoad As Integer = Integer.MaxValue


        ' Ordering is ok (more intuitive).
        For Each pt As PointF In New PointF() {belowpt, abovept, leftpt, rightpt}
            Dim pinLoad As Integer = 0
            Dim pinRect As New Rectangle(New Point(Convert.ToInt32(pt.X), Convert.ToInt32(pt.Y)), sz.ToSize())
            For Each arc As PNML.PNMLArc In assocArcs
                If IsVisible(arc) AndAlso Overlaps(arc, pinRect) Then
                    pinLoad += 1
                End If
            Next
            If pinLoad < currentLoad Then
                currentLoad = pinLoad
                nameRect = New RectangleF(pt, sz)
            End If
        Next
        Canvas.DrawName(nodeName, nameRect, RegularFont)
    End Sub

    Protected Overridable Function NodeShape(ByVal node As PNML.PNMLNode) As Shape
        If TypeOf node Is PNML.PNMLTransition AndAlso DirectCast(node, PNML.PNMLTransition).IsXor Then
            Return Shape.diamond
        ElseIf TypeOf node Is PNML.PNMLPage AndAlso DirectCast(node, PNML.PNMLPage).IsPlaceXor Then
            Return Shape.diamond
        ElseIf TypeOf node Is PNML.PNMLRefOrPlace Then
            Return Shape.circle
        Else
            Return Shape.rectangle
        End If
    End Function


    ''' <summary>
    ''' Default size of a node
    ''' </summary>
    ''' <param name="node">The node</param>
    ''' <returns>The node's size</returns>
    ''' <remarks>Overridden by some implementations.</remarks>
    Protected Overridable Function NodeSize(ByVal node As PNML.PNMLNode) As Size
        Return node.Dimension
    End Function

    ''' <summary>
    ''' The attachment point of an arc to a node in the direction from it.
    '''
    ''' </summary>
    ''' <param name="node">The node to attach to</param>
    ''' <param name="towards">The point the arc heads for</param>
    ''' <returns>The name of the orientation</returns>
    ''' <remarks>
    ''' General Abstraction: orientation instead of an explicit point.
    ''' </remarks>
    Protected Overridable Function AttachmentOrientation(ByVal node As PNML.PNMLNode, ByVal towards As Point) As String
        Dim attachmentShape As Shape = NodeShape(node)

        ' Rectangles use twelve sectors, so sides take 60° ranges and corners 30°. Diamonds
        ' and circles use eight equal 45° sectors.
        If attachmentShape = Shape.rectangle Then
            ' for now, all other actual shapes are based on eights (N, NE, ... )
            Return attachmentOrientationBy12(node, towards)
        Else
            Return attachmentOrientationBy8(node, towards)
        End If
    End Function

    Private Shared Function attachmentOrientationBy8(ByVal node As PNML.PNMLNode, ByVal towards As Point) As String
        ' If towards equals the node centre, Atan2(0, 0) is 0 and the result is "east".
        Dim slope As Double = Math.Atan2(towards.Y - node.Center.Y, towards.X - node.Center.X)
        Dim pie As Double = slope / Math.PI
        ' 4 * pie lies in (-4, 4], and Convert.ToInt32 rounds halves to even, giving eight 45°
        ' sectors centred on the compass points. For example, 22.5° below the horizontal gives
        ' 0.5, rounded to 0, "east". 67.5° gives 1.5, rounded to 2, "south". Both -4 and 4
        ' occur near ±180°, so they share the west case.
        Select Case Convert.ToInt32(4 * pie)
            Case 0
                Return "east"
            Case 1
                Return "southEast"
            Case 2
                Return "south"
            Case 3
                Return "southWest"
            Case -1
                Return "northEast"
            Case -2
                Return "north"
            Case -3
                Return "northWest"
            Case -4, 4
                Return "west"
            Case Else
                Return "east"
        End Select

    End Function

    Private Shared Function attachmentOrientationBy12(ByVal node As PNML.PNMLNode, ByVal towards As Point) As String
        ' If towards equals the node centre, Atan2(0, 0) is 0 and the result is "east".
        Dim slope As Double = Math.Atan2(towards.Y - node.Center.Y, towards.X - node.Center.X)
        Dim pie As Double = slope / Math.PI
        ' Atan2 gives (-π, π], and because y grows downwards, positive angles point south.
        ' Each case value covers 30°, so sides get two values (60°) and corners only one
        ' (30°). For example, straight down gives 3.5, which Convert.ToInt32 rounds to the
        ' even 4, "south". Straight up gives -2.5, which rounds to -2, "north".
        Select Case Convert.ToInt32(6 * pie + 0.5)
            Case 0, 1
                Return "east"
            Case 2
                Return "southEast"
            Case 3, 4
                Return "south"
            Case 5
                Return "southWest"
            Case -1
                Return "northEast"
            Case -2, -3
                Return "north"
            Case -4
                Return "northWest"
            Case -5, 6
                Return "west"
            Case Else
                Return "east"
        End Select
    End Function

    Protected Sub rememberAttachmentPoints(ByVal node As PNML.PNMLNode)
        ' Attachment points are keyed by node and computed once per visitSelection pass, for
        ' all of the node's connecting arcs at once.
        If _nodesWithAttachmentPointsCalculated.Contains(node) Then Return
        _nodesWithAttachmentPointsCalculated.Add(node, 1)
        For Each arc As PNML.PNMLArc In node.ConnectingArcsWithVirtual
            If arc.sourceNode Is node Then
                ' The adjacent point serves as the towards point: circles attach along that
                ' exact direction, and other shapes attach at the matching compass point.
                SetSourceAttachmentPoint(arc, AttachmentPoint(node, arc.SourceAdjacentPoint))
            Else
                SetTargetAttachmentPoint(arc, AttachmentPoint(node, arc.TargetAdjacentPoint))
            End If
        Next
    End Sub
    ''' <summary>
    ''' The attachment point of an arc to a node in the direction from it, knowing it is a circle.
    ''' Days of coding height-width ratio correctly are gone.
    ''' </summary>
    ''' <param name="node">the node</param>
    ''' <param name="towards">the point to which an arc must attach.</param>
    ''' <returns>the attachment point on the circle</returns>
    ''' <remarks>Assumes the node is a circle</remarks>
    Private Function AttachmentPointOnCircle(ByVal node As PNML.PNMLNode, ByVal towards As Point) As Point

        ' Width and height are scaled separately, so a non-square node gets a point on its
        ' ellipse. For example, a 40 x 40 node centred at (100, 100) attaches at (120, 100)
        ' towards (200, 100), and at (100, 120) towards (100, 200).
        Dim slope As Double = Math.Atan2(towards.Y - node.Center.Y, towards.X - node.Center.X)
        Dim attachPt As Point


        attachPt.X = node.cX + Convert.ToInt32(Math.Cos(slope) * NodeSize(node).Width / 2)
        attachPt.Y = node.cY + Convert.ToInt32(Math.Sin(slope) * NodeSize(node).Height / 2)
        Return attachPt
    End Function

    ''' <summary>
    ''' <para>The attachment point of an arc to a node,
    ''' in the orientation provided by the string attachmentDirection,
    ''' that is to be drawn as dictated by the shape parameter.</para>
    ''' 
    ''' Consults the bounds of the node.
    ''' </summary>
    ''' <param name="node">A PNMLNode for which the set of rectangles is known in this scope</param>
    ''' <param name="attachmentDirection">The orientation of attachment</param>
    ''' <returns>The point where an arc should link.</returns>
    ''' <remarks>
    ''' Reimplementations should call this method with both circles and diamonds of their style.
    ''' </remarks>
    Private Function AttachmentPoint(ByVal node As PNML.PNMLNode, ByVal attachmentDirection As String) As Point

        ' The rectangle is built from the node centre and NodeSize, not from Bounds, so an
        ' override of NodeSize moves the attachment points.
        Dim nodeDims As Size = NodeSize(node)
        Dim halfSize As New Size(Convert.ToInt32(nodeDims.Width / 2), Convert.ToInt32(nodeDims.Height / 2))
        Dim nodeRect As New Rectangle(node.cX - halfSize.Width,
            node.cY - halfSize.Height, nodeDims.Width, nodeDims.Height)

        Return attachmentPointR(nodeRect, NodeShape(node), attachmentDirection)

    End Function

    Protected Overridable Function AttachmentPoint(ByVal node As PNML.PNMLNode, ByVal towards As Point) As Point
        ' Circles attach along the exact direction to towards; other shapes snap to a compass
        ' point.
        Select Case NodeShape(node)
            Case Shape.circle
                Return AttachmentPointOnCircle(node, towards)
            Case Else
                Return AttachmentPoint(node, AttachmentOrientation(node, towards))
        End Select
    End Function
    ''' <summary>
    ''' The real attachment point.
    ''' </summary>
    ''' <param name="rect">The rectangle of the node, with upper left corner and size</param>
    ''' <param name="attachShape">The shape to which attaches.</param>
    ''' <param name="attachmentDirection">The direction of attachment.
    '''  ''' When the shape is not a Rectangle, the attachment direction is expected to be an 8-letter word.</param>
    ''' <returns>A point, on the boundary of the node, in the attachment direction.</returns>
    ''' <remarks>
    ''' CASE: numbers on situation: { _X , _W , _N , _Y , _H , ....
    '''   Integer arithmetic hour - just to keep in mind what you actually wanted it to look like.
    ''' </remarks>
    Private Shared Function attachmentPointR(ByVal rect As Rectangle, ByVal attachShape As Shape, ByVal attachmentDirection As String) As Point

        ' Convert.ToInt32 rounds halves to even, so width 41 gives hw 20 and width 43 gives
        ' 22; odd sizes can move the centre by a pixel either way.
        Dim hw As Integer = Convert.ToInt32(rect.Width / 2)
        Dim _X As Integer = rect.X + hw
        Dim hh As Integer = Convert.ToInt32(rect.Height / 2)
        Dim _Y As Integer = rect.Y + hh
        Dim diagonalX, diagonalY As Integer
        Select Case attachShape
            ' A quarter of width and height reaches the middle of a diamond edge. For example,
            ' a 40 x 40 diamond centred at (100, 100) has northEast at (110, 90), midway
            ' between the north vertex (100, 80) and the east vertex (120, 100).
            Case Shape.diamond
                diagonalX = Convert.ToInt32(rect.Width / 4)
                diagonalY = Convert.ToInt32(rect.Height / 4)
            ' √2/4 of the size equals the radius times cos 45°, so the diagonal points lie on
            ' the circle. For example, width 40 gives round(14.14) = 14, against an exact 20 ·
            ' 0.707 = 14.1.
            Case Shape.circle
                diagonalX = Convert.ToInt32(Math.Sqrt(2) * rect.Width / 4)
                diagonalY = Convert.ToInt32(Math.Sqrt(2) * rect.Height / 4)
            ' For a rectangle the diagonal directions land exactly on the corners.
            Case Shape.rectangle
                diagonalX = hw
                diagonalY = hh
            Case Else
                diagonalX = hw
                diagonalY = hh
        End Select

        Dim attachPt As New Point
        ' The strings must match those produced by attachmentOrientationBy8 and
        ' attachmentOrientationBy12. Any other direction leaves attachPt at (0, 0), which the
        ' attachment point getters treat as unset and replace by the node centre.
        Select Case attachmentDirection
            Case "north" : attachPt.X = _X : attachPt.Y = _Y - hh
            Case "northEast" : attachPt.X = _X + diagonalX : attachPt.Y = _Y - diagonalY
            Case "east" : attachPt.X = _X + hw : attachPt.Y = _Y
            Case "southEast" : attachPt.X = _X + diagonalX : attachPt.Y = _Y + diagonalY
            Case "south" : attachPt.X = _X : attachPt.Y = _Y + hh
            Case "southWest" : attachPt.X = _X - diagonalX : attachPt.Y = _Y + diagonalY
            Case "west" : attachPt.X = _X - hw : attachPt.Y = _Y
            Case "northWest" : attachPt.X = _X - diagonalX : attachPt.Y = _Y - diagonalY
        End Select
        Return attachPt
    End Function

End Class
