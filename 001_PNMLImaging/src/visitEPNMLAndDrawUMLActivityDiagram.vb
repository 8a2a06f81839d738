#Region "Using directives"
Imports System.Drawing
Imports PNML
#End Region

Partial Public Class visitEPNMLAndDrawUMLActivityDiagram : Inherits visitEPNMLAndDraw

  Protected maxBlockSize As Size
  Protected Shared barColor As Color
  Protected Shared barSize, endPlaceSize, startPlaceSize As Size
  Protected Const blockCornerRadius = 15

#Region "Filter methods for defining visible PNMLNetElements"
  '
  ' Filter method: Returns true iff the specified PNMLNetElement should be
  ' drawn in the final image
  '
  Protected Overrides Function IsVisible(ByVal elem As PNMLNetElement) As Boolean

    If TypeOf elem Is PNMLRefOrPlace Then
      Dim node As PNMLRefOrPlace = DirectCast(elem, PNMLRefOrPlace)
      ' A place with exactly one incoming and one outgoing arc is hidden, whatever its kind.
      If node.InputArcsWithVirtual.IsSingleton _
      AndAlso node.OutputArcsWithVirtual.IsSingleton Then
        ' Start and end places of linear subprocesses are drawn by means of a line
        ' connecting the two connected nodes.
        Return False
      End If
      If node.MyPlace.IsStore Then
        ' "Store" places are invisible
        Return False
      End If
    ElseIf TypeOf elem Is PNMLProcessPlaceArc Then
      Dim arc As PNMLProcessPlaceArc = DirectCast(elem, PNMLProcessPlaceArc)
      ' Arcs touching store places are hidden here, whatever the base filter would decide.
      If arc.placeNode.MyPlace.IsStore Then
        ' "Input" or "output" arcs of "Store" places are drawn individually, even if
        ' they leave or enter a block or a markup bar
        Return False
      End If
    End If
    Return MyBase.IsVisible(elem)
  End Function
#End Region

#Region "Size methods"
  Protected Overrides Function NodeSize(ByVal node As PNMLNode) As System.Drawing.Size
    If TypeOf node Is PNMLProcess Then
      ' The processes are represented by decision diamonds, blocks (if they have both
      ' sufficiently few incoming and sufficiently few outgoing arcs), and "markup"
      ' bars. All decision diamonds, nodes represented by blocks(s) and "markup" bars
      ' have the same dimensions.
      Dim proc As PNMLProcess = DirectCast(node, PNMLProcess)
      ' Until visitNet has filled maxBlockSize, each diamond or block reports its own size
      ' instead of the shared maximum.
      If isXOR(proc) OrElse isBlock(proc) Then
        ' The first time that this method is called, then not all blocks or boxes
        ' have been visited, and maxBlockSize is empty
        If maxBlockSize.IsEmpty Then
          Return blockSize(proc)
        Else
          Return maxBlockSize
        End If
      Else
        Return barSize
      End If
    ElseIf TypeOf node Is PNMLRefOrPlace Then
      ' "Input" and "output" places are drawn as solid dots with a diameter which is
      ' somewhat larger than the line width of the connecting arcs.
      Dim place As PNMLRefOrPlace = DirectCast(node, PNMLRefOrPlace)
      If isEndPlace(place) Then
        Return endPlaceSize
      Else
        Return startPlaceSize
      End If
    End If
    Return MyBase.NodeSize(node)
  End Function

  ''' <summary>
  ''' A plain place is an end place when nothing follows it. A reference place is an end place
  ''' only when its ArcType is "outflow".
  ''' </summary>
  Private Shared Function isEndPlace(ByVal place As PNMLRefOrPlace) As Boolean
    If TypeOf place Is PNMLPlace Then
      Return DirectCast(place, PNMLPlace).Postset.IsEmpty
    End If
    Return place.ArcType = "outflow"
  End Function

  Private Shared Function isXOR(ByVal process As PNMLProcess) As Boolean
    Return TypeOf process Is PNMLTransition AndAlso DirectCast(process, PNMLTransition).IsXor
  End Function

  Private Shared Function isBlock(ByVal process As PNMLProcess) As Boolean
    ' A block is a non-decision process with exactly one incoming and one outgoing arc. Every
    ' other non-decision process is drawn as a bar.
    Return Not isXOR(process) AndAlso process.InputArcsWithVirtual.IsSingleton AndAlso process.OutputArcsWithVirtual.IsSingleton
  End Function
#End Region

#Region "Top level methods"
  ''' <summary>
  ''' Block sizes are gathered before any node is visited, because visitProcess draws every block
  ''' at maxBlockSize and NodeSize returns it once it is non-empty.
  ''' </summary>
  Public Overrides Sub visitNet(ByVal net As PNMLNet)
    ' Precompute size of largest Transition/Page node, of this net alone:
    maxBlockSize = Nothing
    Dim size As Size
    For Each trans As PNMLTransition In net.trans
      size = blockSize(trans)
      If size.Width > maxBlockSize.Width Then
        maxBlockSize.Width = size.Width
      End If
      If size.Height > maxBlockSize.Height Then
        maxBlockSize.Height = size.Height
      End If
    Next
    For Each page As PNMLPage In net.page
      size = blockSize(page)
      If size.Width > maxBlockSize.Width Then
        maxBlockSize.Width = size.Width
      End If
      If size.Height > maxBlockSize.Height Then
        maxBlockSize.Height = size.Height
      End If
    Next

    ' Draw all nodes -- transitions, processplaces, referenceplaces and netrefs
    For Each element In net.NodesThenArcsWithVirtual
      element.Accept(Me)
    Next
    For Each element In net.NodesThenArcsWithVirtual
      DrawName(element)
    Next
  End Sub

  ''' <summary>
  ''' Diamonds and blocks are sized from their wrapped name. For example, a measured name of 52x14
  ''' is padded to 62x22 and then raised to the 75-pixel minimum width, giving 75x22.
  ''' </summary>
  Private Function blockSize(ByVal process As PNMLProcess) As System.Drawing.Size
    Dim size As SizeF
    If isXOR(process) OrElse isBlock(process) Then
      ' If a process is shown as a block, then its dimension just depends upon the
      ' size of its name
      size = Canvas.MeasureString(Features.NameToDisplay(process), RegularFont, 60)
      size.Width = size.Width + 10
      size.Height = size.Height + 8
      If size.Width < 75 Then size.Width = 75
      If size.Height < 20 Then size.Height = 20
      ' SizeF.ToSize truncates the fractional part.
      Return size.ToSize()
    Else
      ' Make sure that markup bars have the same dimensions as blocks
      Dim defaultSize As New Size
      defaultSize.Width = 75
      defaultSize.Height = 20
      Return defaultSize
    End If
  End Function

  Public Overrides Sub visitPlace(ByVal place As PNMLPlace)
    visitRefOrPlace(place)
  End Sub

  Public Overrides Sub visitReferencePlace(ByVal refplace As PNMLReferencePlace)
    visitRefOrPlace(refplace)
  End Sub

  Friend Sub visitRefOrPlace(ByVal place As PNMLRefOrPlace)
    If Not IsVisible(place) Then Return
    ' Every visible place gets a filled dot of startPlaceSize, centred on the node.
    Canvas.DrawFilledEllipse(Color.Black, New Rectangle(New Point(place.cX - Convert.ToInt32(startPlaceSize.Width / 2), place.cY - Convert.ToInt32(startPlaceSize.Height / 2)), startPlaceSize))
    If isEndPlace(place) Then
      ' End places also get an outline ring of endPlaceSize around the same centre.
      Canvas.DrawEllipse(Canvas.DefaultConnectorStyle, New Rectangle(New Point(place.cX - Convert.ToInt32(endPlaceSize.Width / 2), place.cY - Convert.ToInt32(endPlaceSize.Height / 2)), endPlaceSize))
    End If
    rememberAttachmentPoints(place)
  End Sub

  Public Overrides Sub visitTransition(ByVal trans As PNMLTransition)
    visitProcess(trans)
  End Sub

  Public Overrides Sub visitPage(ByVal page As PNMLPage)
    visitProcess(page)
  End Sub

  Protected Overrides Sub DrawNodeName(ByVal node As PNMLNode)
    If TypeOf node Is PNMLProcess Then
      Dim proc = DirectCast(node, PNMLProcess)
      ' Names of diamonds and blocks go inside the shape. Bars use the base placement.
      If isXOR(proc) OrElse isBlock(proc) Then
        drawNodeNameInCenter(proc)
      Else
        MyBase.DrawNodeName(proc)
      End If
    Else
      MyBase.DrawNodeName(node)
    End If
  End Sub

  Private Sub drawNodeNameInCenter(ByVal node As PNMLNode)
    ' The name is wrapped at 60 pixels, as blockSize wraps it, and centred on the node.
    Dim size = Canvas.MeasureString(Features.NameToDisplay(node), RegularFont, 60)
    Dim format = New StringFormat()
    format.Alignment = StringAlignment.Near
    Canvas.DrawStringWithRectangle(RegularFont, New RectangleF(node.cX - size.Width / 2, node.cY - size.Height / 2, size.Width, size.Height), Features.NameToDisplay(node), Color.Black, format)
    format.Dispose()
  End Sub

  Friend Sub visitProcess(ByVal process As PNMLProcess)
    ' Draw a process either as a decision diamond, a block or as a "markup" bar
    Dim halfWidth As Single = NodeSize(process).Width / 2
    Dim halfHeight As Single = NodeSize(process).Height / 2

    If isXOR(process) Then
      ' The corners run top, right, bottom, left, spanning the node size.
      Dim p1 As New PointF(process.cX, process.cY - halfHeight)
      Dim p2 As New PointF(process.cX + halfWidth, process.cY)
      Dim p3 As New PointF(process.cX, process.cY + halfHeight)
      Dim p4 As New PointF(process.cX - halfWidth, process.cY)
      Dim path As New Drawing2D.GraphicsPath
      path.AddLine(p1, p2)
      path.AddLine(p2, p3)
      path.AddLine(p3, p4)
      path.AddLine(p4, p1)
      Dim region As New Region(New RectangleF(process.cX - halfWidth, process.cY - halfHeight, 2 * halfWidth, 2 * halfHeight))
      region.Intersect(path)
      Canvas.FillRegion(fillToUse(process), region)
      region.Dispose()
      path.Dispose()
      rememberAttachmentPoints(process)
    ElseIf isBlock(process) Then
      ' Draw block:
      ' Draw all blocks with the same size:
      Dim rect As Rectangle = New Rectangle(process.cX - Convert.ToInt32(maxBlockSize.Width / 2), process.cY - Convert.ToInt32(maxBlockSize.Height / 2), maxBlockSize.Width, maxBlockSize.Height)
      Canvas.DrawFilledRoundRect(fillToUse(process), rect, blockCornerRadius)
      Canvas.DrawRoundRect(Canvas.DefaultConnectorStyle, rect, blockCornerRadius)
      rememberAttachmentPoints(process)
    Else
      ' Draw "markup" bar:
      ' In order to draw a markup bar, compute first the direction of the arcs
      ' connected to this bar.
      Dim sumSourceAdjacentPoints As New Point
      Dim sumTargetAdjacentPoints As New Point
      Dim numberOfSources As Integer = 0
      Dim numberOfTargets As Integer = 0
      For Each arc As PNMLArc In process.ConnectingArcsWithVirtual
        If arc.sourceNode Is process Then
          Dim p As Point = arc.SourceAdjacentPoint
          sumSourceAdjacentPoints.Offset(p.X, p.Y)
          numberOfSources += 1
        Else
          Dim p As Point = arc.TargetAdjacentPoint
          sumTargetAdjacentPoints.Offset(p.X, p.Y)
          numberOfTargets += 1
        End If
      Next arc
      Dim averageSource As Point
      ' A side with no arcs falls back to the node centre. With no arcs at all the direction is
      ' (0,0), Atan2 gives 0, and the bar is drawn unrotated.
      If numberOfSources = 0 Then
        averageSource = New Point(process.cX, process.cY)
      Else
        averageSource = New Point(sumSourceAdjacentPoints.X / numberOfSources, sumSourceAdjacentPoints.Y / numberOfSources)
      End If
      Dim averageTarget As Point
      If numberOfTargets = 0 Then
        averageTarget = New Point(process.cX, process.cY)
      Else
        averageTarget = New Point(sumTargetAdjacentPoints.X / numberOfTargets, sumTargetAdjacentPoints.Y / numberOfTargets)
      End If

      Dim direction As New Point(averageTarget.X - averageSource.X, averageTarget.Y - averageSource.Y)
      ' The result is in degrees, in the range -180 to 180.
      Dim angle As Single = Math.Atan2(direction.Y, direction.X) * 180 / Math.PI
      ' Align markup bar almost vertically or horizontally:
      angle = Convert.ToInt32(angle / 45) * 45
      ' Draw "markup" bar and rotate it if necessary:
      Dim matrix = New Drawing2D.Matrix
      ' With the default prepend order, the bar is rotated about its own centre first and then
      ' moved to (cX, cY).
      matrix.Translate(process.cX, process.cY)
      matrix.Rotate(angle)
      ' The container limits the rotated transform to this bar, so later drawing is not rotated.
      Dim gContainer = Canvas.BeginContainer
      Dim canvasTransform = Canvas.Transform
      ' The bar matrix is applied before any transform the canvas already has.
      canvasTransform.Multiply(matrix)
      Canvas.Transform = canvasTransform
      canvasTransform.Dispose()
      Canvas.DrawFilledRectangle(barColor, -halfWidth, -halfHeight, 2 * halfWidth, 2 * halfHeight)
      Canvas.EndContainer(gContainer)
      rememberBarAttachmentPoints(process, matrix)
      matrix.Dispose()
    End If
  End Sub

  Private Class Transformed

    Private _transform As Drawing2D.Matrix

    Friend Sub New(ByVal transform As Drawing2D.Matrix)
      _transform = transform
    End Sub

    ''' <summary>
    ''' The result is the angle in degrees of the adjacent point after it is mapped through the
    ''' bar's matrix.
    ''' </summary>
    Friend Function RelativeAngleOfSourceAdjacentPoint(ByVal arc As PNMLArc) As Double
      Dim points = {arc.SourceAdjacentPoint}
      _transform.TransformPoints(points)
      Return Math.Atan2(points(0).Y, points(0).X) * 180 / Math.PI
    End Function

    Friend Function InvertedRelativeAngleOfSourceAdjacentPoint(ByVal arc As PNMLArc) As Double
      Dim angle = RelativeAngleOfSourceAdjacentPoint(arc)
      ' This turns the direction around by 180 degrees, for example 30 becomes -150, -30
      ' becomes 150 and 0 becomes 180.
      Return angle - 180 * If(angle > 0, 1, -1)
    End Function

    Friend Function RelativeAngleOfTargetAdjacentPoint(ByVal arc As PNMLArc) As Double
      Dim points = {arc.TargetAdjacentPoint}
      _transform.TransformPoints(points)
      Return Math.Atan2(points(0).Y, points(0).X) * 180 / Math.PI
    End Function

    Friend Function InvertedRelativeAngleOfTargetAdjacentPoint(ByVal arc As PNMLArc) As Double
      Dim angle = RelativeAngleOfTargetAdjacentPoint(arc)
      Return angle - 180 * If(angle > 0, 1, -1)
    End Function

  End Class

  Private Delegate Function PNMLArcMeasureDelegate(ByVal arc As PNMLArc) As Double

  Private Class MeasuredArc : Implements IComparable
    Private _arc As PNMLArc
    Private _measure As PNMLArcMeasureDelegate
    Friend ReadOnly Property Arc As PNMLArc
      Get
        Return _arc
      End Get
    End Property
    Friend Sub New(ByVal arc As PNMLArc, ByVal measure As PNMLArcMeasureDelegate)
      _arc = arc
      _measure = measure
    End Sub
    ''' <summary>
    ''' This returns the sign of the other arc's measure minus this one's, so sorting puts the arc
    ''' with the larger measure first. Objects that are not MeasuredArc compare as equal.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
      If TypeOf obj Is MeasuredArc Then
        Return Math.Sign(_measure(DirectCast(obj, MeasuredArc).Arc) - _measure(Arc))
      End If
      Return 0
    End Function
  End Class

#End Region

End Class

Public Enum LineStyleType
  Solid
  Dashed
End Enum

' Constants which describe how a connector should be adorned
' at its start and end.
Public Enum ConnectorCapType
  ''' <summary>
  ''' The values are fixed numbers, so ArrowCircleCap (3) equals ArrowCap (1) combined with
  ''' CircleCap (2).
  ''' </summary>
  NoCap = 0
  ArrowCap = 1
  CircleCap = 2
  ArrowCircleCap = 3
End Enum
