' Implements the canvas drawing primitives on a System.Drawing Graphics object that the caller
' assigns through the Graphics property. Each shape call turns a ConnectorStyle into a temporary
' Pen, or a Color into a temporary SolidBrush, passes it to the matching Graphics method and
' disposes it. Lines also get connector caps: drawCap swaps the Graphics transform for one that is
' translated to the line end, rotated along the line and rescaled, calls ConnectorCaps.Draw, then
' restores the old transform. The default connector style is one shared instance that change
' events keep in step with the inherited default line color and width.
Option Strict On
Option Explicit On 

Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Drawing.Drawing2D
Imports PNMLUtilities
Imports System.Convert
Imports System.Math

Public Class GdiPlusCanvas
    Inherits GenericCanvas

    ''' <summary>
    ''' Target surface for every drawing, measuring, transform and container member; it must be set
    ''' before any of them is called, since they all dereference it without a check.
    ''' </summary>
    Private _graphics As Graphics
    Public Property Graphics() As Graphics
        Get
            Return _graphics
        End Get
        Set(ByVal Value As Graphics)
            _graphics = Value
        End Set
    End Property

    ''' <summary>
    ''' Subscribes to the inherited change events so that the shared default connector style follows
    ''' later changes to the default line color and width.
    ''' </summary>
    Public Sub New()
        AddHandler DefaultLineColorChanged, AddressOf setDefaultConnectorStyle
        AddHandler DefaultLineWidthChanged, AddressOf setDefaultConnectorStyle
    End Sub

    ''' <summary>
    ''' Created once from the defaults; the same instance is returned every time, so callers holding
    ''' it see the updates made by setDefaultConnectorStyle.
    ''' </summary>
    Private _defaultConnectorStyle As New ConnectorStyle(DefaultLineColor, DefaultLineWidth, LineStyleType.Solid)
    Public ReadOnly Property DefaultConnectorStyle() As ConnectorStyle
        Get
            Return _defaultConnectorStyle
        End Get
    End Property

    ''' <summary>
    ''' Updates the existing style in place rather than replacing it, which keeps references already
    ''' handed out through DefaultConnectorStyle current; the line style is left as it was.
    ''' </summary>
    Private Sub setDefaultConnectorStyle()
        _defaultConnectorStyle.Color = DefaultLineColor
        _defaultConnectorStyle.LineWidth = DefaultLineWidth
    End Sub

    ''' <summary>
    ''' Returns a new Pen that the caller owns and must dispose, as every method here does after
    ''' drawing. GDI+ measures dash pattern entries in multiples of the pen width, so dividing by
    ''' the width keeps dashes and gaps 5 units long at any width: width 2 gives {2.5, 2.5}, which
    ''' is 5-unit dashes. Solid, and any style not listed, keeps the continuous default pen.
    ''' </summary>
    Protected Shared Function CreatePen(ByVal cs As ConnectorStyle) As Pen
        Dim pen As New Pen(cs.Color, cs.LineWidth)
        Select Case cs.LineStyle
            Case LineStyleType.Solid
                'do nothing!
            Case LineStyleType.Dashed
                pen.DashStyle = Drawing2D.DashStyle.Dash
                pen.DashPattern = New Single() {5 / pen.Width, 5 / pen.Width}
        End Select
        Return pen
    End Function

#Region "Draw Filled Rectangle"
    ''' <summary>
    ''' Each fill overload creates a one-off SolidBrush of the given color and disposes it right
    ''' after the fill; the overloads differ only in how the area is passed.
    ''' </summary>
    Public Sub DrawFilledRectangle(ByVal myColor As Color, ByVal rect As Rectangle)
        Dim brush As New SolidBrush(myColor)
        Graphics.FillRectangle(brush, rect)
        brush.Dispose()
    End Sub

    Public Sub DrawFilledRectangle(ByVal myColor As Color, ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single)
        Dim brush As New SolidBrush(myColor)
        Graphics.FillRectangle(brush, x, y, width, height)
        brush.Dispose()
    End Sub

    Public Sub DrawFilledRectangle(ByVal myColor As Color, ByVal rect As RectangleF)
        Dim brush As New SolidBrush(myColor)
        Graphics.FillRectangle(brush, rect)
        brush.Dispose()
    End Sub

    Public Sub DrawFilledRectangle(ByVal myColor As Color, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer)
        Dim brush As New SolidBrush(myColor)
        Graphics.FillRectangle(brush, x, y, width, height)
        brush.Dispose()
    End Sub
#End Region

#Region "Draw Rectangle"
    ''' <summary>
    ''' Outline overloads build their pen through CreatePen; unlike DrawLine, they draw no connector
    ''' caps even when the style sets them.
    ''' </summary>
    Public Sub DrawRectangle(ByVal cs As ConnectorStyle, ByVal rect As Rectangle)
        Dim pen As Pen = GdiPlusCanvas.CreatePen(cs)
        Graphics.DrawRectangle(pen, rect)
        pen.Dispose()
    End Sub

    Public Sub DrawRectangle(ByVal cs As ConnectorStyle, ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single)
        Dim pen As Pen = GdiPlusCanvas.CreatePen(cs)
        Graphics.DrawRectangle(pen, x, y, width, height)
        pen.Dispose()
    End Sub

    Public Sub DrawRectangle(ByVal cs As ConnectorStyle, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer)
        Dim pen As Pen = GdiPlusCanvas.CreatePen(cs)
        Graphics.DrawRectangle(pen, x, y, width, height)
        pen.Dispose()
    End Sub
#End Region

    ''' <summary>
    ''' The MeasureString overloads forward unchanged to the assigned Graphics object, so their
    ''' results use that object's own settings, such as its page unit.
    ''' </summary>
    Public Function MeasureString(ByVal text As String, ByVal font As Font, ByVal layoutarea As SizeF, ByVal stringformat As StringFormat, ByRef charactersFitted As Integer, ByRef linesFilled As Integer) As SizeF
        Return Graphics.MeasureString(text, font, layoutarea, stringformat, charactersFitted, linesFilled)
    End Function

    Public Function MeasureString(ByVal text As String, ByVal font As Font, ByVal origin As PointF, ByVal stringFormat As StringFormat) As SizeF
        Return Graphics.MeasureString(text, font, origin, stringFormat)
    End Function

    Public Function MeasureString(ByVal text As String, ByVal font As Font, ByVal layoutArea As SizeF) As SizeF
        Return Graphics.MeasureString(text, font, layoutArea)
    End Function

    Public Function MeasureString(ByVal text As String, ByVal font As Font, ByVal layoutarea As SizeF, ByVal stringformat As StringFormat) As SizeF
        Return Graphics.MeasureString(text, font, layoutarea, stringformat)
    End Function

    Public Function MeasureString(ByVal text As String, ByVal font As Font) As SizeF
        Return Graphics.MeasureString(text, font)
    End Function

    Public Function MeasureString(ByVal text As String, ByVal font As Font, ByVal width As Integer) As SizeF
        Return Graphics.MeasureString(text, font, width)
    End Function

    Public Function MeasureString(ByVal text As String, ByVal font As Font, ByVal width As Integer, ByVal format As StringFormat) As SizeF
        Return Graphics.MeasureString(text, font, width, format)
    End Function

    ''' <summary>
    ''' Getting returns the Graphics matrix as a copy, so changes to the returned matrix have no
    ''' effect until it is assigned back; drawCap relies on this.
    ''' </summary>
    Public Property Transform() As Matrix
        Get
            Return Graphics.Transform
        End Get
        Set(ByVal Value As Matrix)
            Graphics.Transform = Value
        End Set
    End Property

#Region "Draw Filled Circle"
    Public Sub DrawFilledCircle(ByVal rect As RectangleF, ByVal myColor As Color)
        Dim brush As New SolidBrush(myColor)
        Graphics.FillEllipse(brush, rect)
        brush.Dispose()
    End Sub

    Public Sub DrawFilledCircle(ByVal rect As Rectangle, ByVal myColor As Color)
        Dim brush As New SolidBrush(myColor)
        Graphics.FillEllipse(brush, rect)
        brush.Dispose()
    End Sub
#End Region

#Region "Draw Filled Diamond"
    ''' <summary>
    ''' Builds a closed four-point path through the midpoints of the rectangle's sides. For a
    ''' rectangle at (0, 0) of size 10 by 20, the center is (5, 10) and the corners are (5, 0), (10,
    ''' 10), (5, 20) and (0, 10).
    ''' </summary>
    Private Shared Function diamondPath(ByVal rectF As RectangleF) As GraphicsPath
        Dim pt As New PointF(Drawing.MathByC.Avg(rectF.Left, rectF.Right), Drawing.MathByC.Avg(rectF.Top, rectF.Bottom))
        Dim path As New GraphicsPath
        path.StartFigure()
        path.AddLines(New PointF() {New PointF(pt.X, rectF.Top), _
                                    New PointF(rectF.Right, pt.Y), _
                                    New PointF(pt.X, rectF.Bottom), _
                                    New PointF(rectF.Left, pt.Y)})
        path.CloseFigure()
        Return path
    End Function
    ''' <summary>
    ''' The given color fills the whole diamond interior; no outline is drawn here, which is what
    ''' DrawDiamond does with the same path.
    ''' </summary>
    Public Sub DrawFilledDiamond(ByVal borderColor As Color, ByVal rect As Rectangle)
        Dim gp As GraphicsPath
        Dim brush As New SolidBrush(borderColor)
        gp = diamondPath(Drawing.MathByC.ToF(rect))
        Graphics.FillPath(brush, gp)
        gp.Dispose()
        brush.Dispose()
    End Sub

    Public Sub DrawDiamond(ByVal cs As ConnectorStyle, ByVal rect As Rectangle)
        Dim gp As GraphicsPath = diamondPath(Drawing.MathByC.ToF(rect))
        Dim pen As Pen = GdiPlusCanvas.CreatePen(cs)
        Graphics.DrawPath(pen, gp)
        gp.Dispose()
        pen.Dispose()
    End Sub
#End Region

#Region "Draw String"
    Public Sub DrawString(ByVal font As Font, _
                            ByVal beginX As Integer, _
                            ByVal beginY As Integer, _
                            ByVal text As String, _
                            ByVal myColor As Color, _
                            ByVal strAlignment As StringFormat)
        Dim br As New SolidBrush(myColor)
        Graphics.DrawString(text, font, br, beginX, beginY, strAlignment)
        br.Dispose()
    End Sub

    Public Sub DrawStringWithRectangle(ByVal font As Font, ByVal rect As RectangleF, _
                                ByVal text As String, ByVal myColor As Color, _
                                ByVal format As StringFormat)
        Dim br As New SolidBrush(myColor)
        Graphics.DrawString(text, font, br, rect, format)
        br.Dispose()
    End Sub
#End Region

#Region "Round Rectangle draw"
    ''' <summary>
    ''' Builds a rounded-rectangle path clockwise from the top edge. Negative sizes are clamped to
    ''' zero, and the radius is capped at half the smaller side: for a 10 by 6 rectangle, a
    ''' requested radius of 8 becomes min(8, 5) = 5 and then min(5, 3) = 3. Each corner arc lies
    ''' inside a square whose side equals radius.
    ''' </summary>
    Private Shared Function roundedRect(ByVal rect As Rectangle, _
                          ByVal radius As Integer) As GraphicsPath
        ' Upper left corner
        Dim y As Integer = rect.Y
        Dim x As Integer = rect.X
        Dim h As Integer
        Dim w As Integer

        w = rect.Width
        h = rect.Height
        '
        If (w < 0) Then
            w = 0
        End If
        If (h < 0) Then
            h = 0
        End If

        'RADIUS CANNOT BE GREATER THAN THE SMALLER OF THE HEIGHT AND WIDTH, AND MUST PROBABLY BE AT LEAST TWICE AS LARGE
        radius = System.Math.Min(radius, CInt(System.Math.Floor(w / 2)))
        radius = System.Math.Min(radius, CInt(System.Math.Floor(h / 2)))

        Dim path As New GraphicsPath

        ' Top side
        path.AddLine(x + radius, y, x + w - radius, y)
        ' Upper right corner
        path.AddArc(x + w - radius, y, radius, radius, 270, 90)
        ' Right side
        path.AddLine(x + w, y + radius, x + w, y + h - radius)
        ' Lower right corner
        path.AddArc(x + w - radius, y + h - radius, radius, radius, 0, 90)
        ' Bottom side
        path.AddLine(x + w - radius, y + h, x + radius, y + h)
        ' Lower left corner
        path.AddArc(x, y + h - radius, radius, radius, 90, 90)
        ' Left side
        path.AddLine(x, y + h - radius, x, y + radius)
        ' Upper left corner
        path.AddArc(x, y, radius, radius, 180, 90)

        path.CloseFigure()
        Return path
    End Function
    ''' <summary>
    ''' Intersecting the path with a region of the plain rectangle keeps the fill inside rect; the
    ''' brush, path and region are all disposed afterwards.
    ''' </summary>
    Public Sub DrawFilledRoundRect(ByVal myColor As Color, _
                            ByVal rect As Rectangle, _
                            ByVal radius As Integer)
        Dim path As GraphicsPath = roundedRect(rect, radius)
        Dim brush As New SolidBrush(myColor)
        Dim r As New Region(rect)
        r.Intersect(path)
        Graphics.FillRegion(brush, r)
        r.Dispose()
        path.Dispose()
        brush.Dispose()
    End Sub

    ''' <summary>
    ''' Strokes the same path that the fill uses, with a pen from CreatePen and no connector caps.
    ''' </summary>
    Public Sub DrawRoundRect(ByVal cs As ConnectorStyle, ByVal rect As Rectangle, ByVal radius As Integer)
        Dim gp As GraphicsPath = roundedRect(rect, radius)
        Dim pen As Pen = GdiPlusCanvas.CreatePen(cs)
        Graphics.DrawPath(pen, gp)
        gp.Dispose()
        pen.Dispose()
    End Sub
#End Region

#Region "Draw Filled Ellipse"
    Public Sub DrawFilledEllipse(ByVal myColor As Color, ByVal rect As RectangleF)
        Dim brush As New SolidBrush(myColor)
        Graphics.FillEllipse(brush, rect)
        brush.Dispose()
    End Sub

    Public Sub DrawFilledEllipse(ByVal myColor As Color, ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single)
        Dim brush As New SolidBrush(myColor)
        Graphics.FillEllipse(brush, x, y, width, height)
        brush.Dispose()
    End Sub

    Public Sub DrawFilledEllipse(ByVal myColor As Color, ByVal rect As Rectangle)
        Dim brush As New SolidBrush(myColor)
        Graphics.FillEllipse(brush, rect)
        brush.Dispose()
    End Sub

    Public Sub DrawFilledEllipse(ByVal myColor As Color, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer)
        Dim brush As New SolidBrush(myColor)
        Graphics.FillEllipse(brush, x, y, width, height)
        brush.Dispose()
    End Sub
#End Region

#Region "Draw Ellipse"
    Public Sub DrawEllipse(ByVal cs As ConnectorStyle, ByVal rect As RectangleF)
        Dim pen As Pen = GdiPlusCanvas.CreatePen(cs)
        Graphics.DrawEllipse(pen, rect)
        pen.Dispose()
    End Sub

    Public Sub DrawEllipse(ByVal cs As ConnectorStyle, ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single)
        Dim pen As Pen = GdiPlusCanvas.CreatePen(cs)
        Graphics.DrawEllipse(pen, x, y, width, height)
        pen.Dispose()
    End Sub

    Public Sub DrawEllipse(ByVal cs As ConnectorStyle, ByVal rect As Rectangle)
        Dim pen As Pen = GdiPlusCanvas.CreatePen(cs)
        Graphics.DrawEllipse(pen, rect)
        pen.Dispose()
    End Sub

    Public Sub DrawEllipse(ByVal cs As ConnectorStyle, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer)
        Dim pen As Pen = GdiPlusCanvas.CreatePen(cs)
        Graphics.DrawEllipse(pen, x, y, width, height)
        pen.Dispose()
    End Sub
#End Region

    ''' <summary>
    ''' Derives one linear scale factor from the 2x2 part of the matrix: the absolute determinant is
    ''' the area factor, and its square root is the length factor. A uniform zoom of 4 has
    ''' determinant 16 and yields 4; translation and rotation leave the result unchanged.
    ''' </summary>
    Private Shared Function scale(ByVal m As Matrix) As Single
        ' Scale(m) = sqrt(abs(det(m)))
        Return CSng(Math.Sqrt(Math.Abs(m.Elements(0) * m.Elements(3) - m.Elements(1) * m.Elements(2))))
    End Function

    ''' <summary>
    ''' Draws one connector cap at startP, pointing along the direction from startP toward endP, by
    ''' drawing in a local coordinate system whose origin is startP and whose x axis points at endP.
    ''' </summary>
    Protected Sub drawCap(ByVal cap As ConnectorCapType, ByVal cs As ConnectorStyle, ByVal startP As PointF, ByVal endP As PointF)

        ' Works on a clone so the caller's style is not changed; the clone passed to
        ' ConnectorCaps.Draw has no caps and a line width of 1.
        cs = cs.Clone
        cs.BeginCap = ConnectorCapType.NoCap
        cs.EndCap = ConnectorCapType.NoCap
        cs.LineWidth = 1

        ' Rotation
        Dim rotation As Single
        ' Transform returns a copy, so the translation, rotation and scaling below build a new
        ' matrix without yet touching the Graphics object. Atan2 gives the line angle in radians,
        ' which is converted to the degrees Rotate expects: from (0, 0) to (0, 10) the angle is
        ' 90.
        Dim myMatrix As System.Drawing.Drawing2D.Matrix = Transform
        myMatrix.Translate(startP.X, startP.Y)
        rotation = CSng(System.Math.Atan2(endP.Y - startP.Y, endP.X - startP.X) * 180.0 / System.Math.PI)
        myMatrix.Rotate(rotation)

        ' Rotation and translation keep the scale, so scale(myMatrix) is the zoom already in
        ' effect, and multiplying by 1 over its square root makes the cap grow only with the
        ' square root of the zoom. At zoom 4, zf is 0.5 and the cap appears at size 2.
        Dim zf As Single = CSng(1.0 / Math.Sqrt(scale(myMatrix)))
        myMatrix.Scale(zf, zf)

        ' The old matrix must be put back after drawing, or every later call would draw in the
        ' cap's local coordinates; both temporary matrices are disposed once they have been
        ' applied.
        Dim oldTransform As System.Drawing.Drawing2D.Matrix = Me.Transform
        Me.Transform = myMatrix
        ConnectorCaps.Draw(cap, Me, cs)
        Me.Transform = oldTransform
        myMatrix.Dispose()
        oldTransform.Dispose()

    End Sub

#Region "Draw Line"
    ''' <summary>
    ''' Draws the straight segment first, then the begin cap at the first point, oriented toward the
    ''' second, and the end cap at the second point, oriented back toward the first. The other
    ''' DrawLine overloads do the same after converting their coordinates to PointF.
    ''' </summary>
    Public Sub DrawLine(ByVal cs As ConnectorStyle, ByVal x1 As Single, ByVal y1 As Single, ByVal x2 As Single, ByVal y2 As Single)
        Dim pen As Pen = GdiPlusCanvas.CreatePen(cs)
        Graphics.DrawLine(pen, x1, y1, x2, y2)
        drawCap(cs.BeginCap, cs, New PointF(x1, y1), New PointF(x2, y2))
        drawCap(cs.EndCap, cs, New PointF(x2, y2), New PointF(x1, y1))
        pen.Dispose()
    End Sub

    Public Sub DrawLine(ByVal cs As ConnectorStyle, ByVal pt1 As PointF, ByVal pt2 As PointF)
        Dim pen As Pen = GdiPlusCanvas.CreatePen(cs)
        Graphics.DrawLine(pen, pt1, pt2)
        drawCap(cs.BeginCap, cs, pt1, pt2)
        drawCap(cs.EndCap, cs, pt2, pt1)
        pen.Dispose()
    End Sub

    Public Sub DrawLine(ByVal cs As ConnectorStyle, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer)
        Dim pen As Pen = GdiPlusCanvas.CreatePen(cs)
        Graphics.DrawLine(pen, x1, y1, x2, y2)
        drawCap(cs.BeginCap, cs, New PointF(x1, y1), New PointF(x2, y2))
        drawCap(cs.EndCap, cs, New PointF(x2, y2), New PointF(x1, y1))
        pen.Dispose()
    End Sub

    Public Sub DrawLine(ByVal cs As ConnectorStyle, ByVal pt1 As Point, ByVal pt2 As Point)
        Dim pen As Pen = GdiPlusCanvas.CreatePen(cs)
        Graphics.DrawLine(pen, pt1, pt2)
        drawCap(cs.BeginCap, cs, New PointF(pt1.X, pt1.Y), New PointF(pt2.X, pt2.Y))
        drawCap(cs.EndCap, cs, New PointF(pt2.X, pt2.Y), New PointF(pt1.X, pt1.Y))
        pen.Dispose()
    End Sub

    ''' <summary>
    ''' Draws a polyline as separate segments so that caps appear only at its ends: the first
    ''' segment keeps only the begin cap, the last only the end cap, and inner segments none. With 4
    ''' points, segment 0 uses csBegin, segment 1 csMiddle and segment 2 csEnd; with 3 points there
    ''' is no middle segment. Two points draw one capped line, and fewer draw nothing.
    ''' </summary>
    Public Sub DrawLines(ByVal cs As ConnectorStyle, ByVal points() As PointF)
        If points.Length > 2 Then
            Dim csBegin As ConnectorStyle = cs.Clone
            Dim csEnd As ConnectorStyle = cs.Clone
            Dim csMiddle As ConnectorStyle = cs.Clone
            csBegin.EndCap = ConnectorCapType.NoCap
            csEnd.BeginCap = ConnectorCapType.NoCap
            csMiddle.EndCap = ConnectorCapType.NoCap
            csMiddle.BeginCap = ConnectorCapType.NoCap
            For i As Integer = 0 To points.Length - 2
                If i = 0 Then
                    DrawLine(csBegin, points(i), points(i + 1))
                ElseIf i = points.Length - 2 Then
                    DrawLine(csEnd, points(i), points(i + 1))
                Else
                    DrawLine(csMiddle, points(i), points(i + 1))
                End If
            Next
        ElseIf points.Length = 2 Then
            DrawLine(cs, points(0), points(1))
        End If
    End Sub

#End Region

#Region "Draw Filled Polygon"
    Public Sub DrawFilledPolygon(ByVal myColor As Color, ByVal points() As PointF)
        Dim br As New SolidBrush(myColor)
        Graphics.FillPolygon(br, points)
        br.Dispose()
    End Sub

    Public Sub DrawFilledPolygon(ByVal myColor As Color, ByVal points() As Point)
        Dim br As New SolidBrush(myColor)
        Graphics.FillPolygon(br, points)
        br.Dispose()
    End Sub
#End Region

#Region "Draw Polygon"
    ''' <summary>
    ''' Polygon outlines, like the pie outlines below, follow the same create, draw and dispose
    ''' pattern and draw no connector caps.
    ''' </summary>
    Public Sub DrawPolygon(ByVal mycs As ConnectorStyle, ByVal points() As PointF)
        Dim pen As Pen = GdiPlusCanvas.CreatePen(mycs)
        Graphics.DrawPolygon(pen, points)
        pen.Dispose()
    End Sub

    Public Sub DrawPolygon(ByVal mycs As ConnectorStyle, ByVal points() As Point)
        Dim pen As Pen = GdiPlusCanvas.CreatePen(mycs)
        Graphics.DrawPolygon(pen, points)
        pen.Dispose()
    End Sub
#End Region

    ''' <summary>
    ''' Draws the label centered horizontally in rect using the inherited default fill color; text
    ''' that does not fit is trimmed at a word boundary.
    ''' </summary>
    Public Sub DrawName(ByVal name As String, ByVal rect As RectangleF, ByVal font As Font)
        Dim strAlignment As New StringFormat
        strAlignment.Trimming = StringTrimming.Word
        strAlignment.Alignment = StringAlignment.Center
        DrawStringWithRectangle(font, rect, name, DefaultFillColor, strAlignment)
    End Sub

#Region "Draw Filled Pie"
    ''' <summary>
    ''' Angles are in degrees and run clockwise from the x axis, as GDI+ defines them; a sweep of
    ''' 360 fills the whole ellipse.
    ''' </summary>
    Public Sub DrawFilledPie(ByVal myColor As Color, ByVal rect As Rectangle, ByVal startangle As Single, ByVal sweepangle As Single)
        Dim brush As New SolidBrush(myColor)
        Graphics.FillPie(brush, rect, startangle, sweepangle)
        brush.Dispose()
    End Sub

    Public Sub DrawFilledPie(ByVal myColor As Color, ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single, ByVal startangle As Single, ByVal sweepangle As Single)
        Dim brush As New SolidBrush(myColor)
        Graphics.FillPie(brush, x, y, width, height, startangle, sweepangle)
        brush.Dispose()
    End Sub

    Public Sub DrawFilledPie(ByVal myColor As Color, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal startangle As Single, ByVal sweepangle As Single)
        Dim brush As New SolidBrush(myColor)
        Graphics.FillPie(brush, x, y, width, height, startangle, sweepangle)
        brush.Dispose()
    End Sub
#End Region

#Region "Draw Pie"
    Public Sub DrawPie(ByVal cs As ConnectorStyle, ByVal rect As RectangleF, ByVal startangle As Single, ByVal sweepangle As Single)
        Dim pen As Pen = GdiPlusCanvas.CreatePen(cs)
        Graphics.DrawPie(pen, rect, startangle, sweepangle)
        pen.Dispose()
    End Sub

    Public Sub DrawPie(ByVal cs As ConnectorStyle, ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single, ByVal startangle As Single, ByVal sweepangle As Single)
        Dim pen As Pen = GdiPlusCanvas.CreatePen(cs)
        Graphics.DrawPie(pen, x, y, width, height, startangle, sweepangle)
        pen.Dispose()
    End Sub

    Public Sub DrawPie(ByVal cs As ConnectorStyle, ByVal rect As Rectangle, ByVal startangle As Single, ByVal sweepangle As Single)
        Dim pen As Pen = GdiPlusCanvas.CreatePen(cs)
        Graphics.DrawPie(pen, rect, startangle, sweepangle)
        pen.Dispose()
    End Sub

    Public Sub DrawPie(ByVal cs As ConnectorStyle, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal startangle As Single, ByVal sweepangle As Single)
        Dim pen As Pen = GdiPlusCanvas.CreatePen(cs)
        Graphics.DrawPie(pen, x, y, width, height, startangle, sweepangle)
        pen.Dispose()
    End Sub
#End Region

#Region "Draw String"
    ''' <summary>
    ''' These overloads mirror the Graphics.DrawString signatures except that they take a color,
    ''' from which a brush is built for this one call.
    ''' </summary>
    Public Sub DrawString(ByVal text As String, ByVal font As Font, ByVal myColor As Color, ByVal x As Single, ByVal y As Single)
        Dim brush As New SolidBrush(myColor)
        Graphics.DrawString(text, font, brush, x, y)
        brush.Dispose()
    End Sub

    Public Sub DrawString(ByVal text As String, ByVal f As Font, ByVal myColor As Color, ByVal point As PointF)
        Dim brush As New SolidBrush(myColor)
        Graphics.DrawString(text, f, brush, point)
        brush.Dispose()
    End Sub

    Public Sub DrawString(ByVal text As String, ByVal f As Font, ByVal myColor As Color, ByVal x As Single, ByVal y As Single, ByVal format As StringFormat)
        Dim brush As New SolidBrush(myColor)
        Graphics.DrawString(text, f, brush, x, y, format)
        brush.Dispose()
    End Sub

    Public Sub DrawString(ByVal text As String, ByVal f As Font, ByVal myColor As Color, ByVal point As PointF, ByVal format As StringFormat)
        Dim brush As New SolidBrush(myColor)
        Graphics.DrawString(text, f, brush, point, format)
        brush.Dispose()
    End Sub

    Public Sub DrawString(ByVal text As String, ByVal f As Font, ByVal myColor As Color, ByVal layoutRectangle As RectangleF)
        Dim brush As New SolidBrush(myColor)
        Graphics.DrawString(text, f, brush, layoutRectangle)
        brush.Dispose()
    End Sub

    Public Sub DrawString(ByVal text As String, ByVal f As Font, ByVal myColor As Color, ByVal layoutRectangle As RectangleF, ByVal format As StringFormat)
        Dim brush As New SolidBrush(myColor)
        Graphics.DrawString(text, f, brush, layoutRectangle, format)
        brush.Dispose()
    End Sub
#End Region

    ''' <summary>
    ''' Fills a region that the caller still owns; only the brush created here is disposed.
    ''' </summary>
    Public Sub FillRegion(ByVal myColor As Color, ByVal reg As Region)
        Dim br As New SolidBrush(myColor)
        Graphics.FillRegion(br, reg)
        br.Dispose()
    End Sub

    ''' <summary>
    ''' Each BeginContainer returns a token that must later be passed to EndContainer, which
    ''' restores the transform, clip and other Graphics state saved when that container began; the
    ''' rectangle overloads also map srcrect onto dstrect in the given unit for drawing inside the
    ''' container.
    ''' </summary>
    Public Function BeginContainer(ByVal dstrect As RectangleF, ByVal srcrect As RectangleF, ByVal unit As System.Drawing.GraphicsUnit) As System.Drawing.Drawing2D.GraphicsContainer
        Return Graphics.BeginContainer(dstrect, srcrect, unit)
    End Function

    Public Function BeginContainer(ByVal dstrect As Rectangle, ByVal srcrect As Rectangle, ByVal unit As System.Drawing.GraphicsUnit) As System.Drawing.Drawing2D.GraphicsContainer
        Return Graphics.BeginContainer(dstrect, srcrect, unit)
    End Function

    Public Function BeginContainer() As System.Drawing.Drawing2D.GraphicsContainer
        Return Graphics.BeginContainer()
    End Function

    Public Sub EndContainer(ByVal container As System.Drawing.Drawing2D.GraphicsContainer)
        Graphics.EndContainer(container)
    End Sub


End Class
