' Displays an editable Petri net, or the same net as a UML activity diagram, in a scrollable,
' zoomable WinForms control. A per-instance PNMLEditState holds the current net and selection.
' Each paint first resizes the scroll area around the net's bounding box, then scales by
' DiagramScale and translates by LeftTopAsPnml so drawing code works in net coordinates.
' Scrolling, wheel zoom and resizing update LeftTopAsPnml and DiagramScale, and the meToPnml and
' pnmlToMe pairs convert between pixels and net coordinates with that same mapping. The Load
' handler must run before scroll syncing and net-change notification take effect.
Option Strict On
Option Explicit On

Imports PNML
Imports PNML.Collections

Namespace UserControls
Partial Public Class DiagramViewer
    Inherits ScrollObservingUserControl

    ''' <summary>
    ''' Shared by every viewer instance; drawPetrinet points it at the current Graphics before each
    ''' use, so it only holds the Graphics of the paint in progress.
    ''' </summary>
    Private Shared canvas As New  PNMLImaging.GdiPlusCanvas()

    Public Property InUmlAdMode() As Boolean
        Get
            Return _inUmlAdMode
        End Get
        Set(ByVal Value As Boolean)
            If _inUmlAdMode = Value Then
                Return
            End If
            _inUmlAdMode = Value
            Me.Invalidate()
        End Set
    End Property
    Private _inUmlAdMode As Boolean

    Dim _gridVisible As Boolean
    Dim _gridLineWidth As Integer

    ''' <summary>
    ''' A Static local in an instance method is per instance, so each viewer lazily gets its own
    ''' grid, with all sizes empty until they are set.
    ''' </summary>
    Protected Function Grid() As Drawing.Grid
        Static aGrid As Drawing.Grid
        If aGrid Is Nothing Then
            aGrid = New Drawing.Grid(Size.Empty, Size.Empty, Size.Empty)
        End If
        Return aGrid
    End Function
    Public Property GridSize() As Size
        Get
            Return Grid.Size
        End Get
        Set(ByVal value As Size)
            If Grid.Size.Equals(value) Then
                Return
            End If
            Grid.Size = value
            ' Snapping uses the same step as the drawn lines.
            Grid.SnapDistance = value
            Invalidate()
        End Set
    End Property
    Public Property GridOffset() As Size
        Get
            Return Grid.Offset
        End Get
        Set(ByVal value As Size)
            If Grid.Offset.Equals(value) Then
                Return
            End If
            Grid.Offset = value
            Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Setting this or GridLineWidth does not repaint; the change shows at the next paint.
    ''' </summary>
    Public Property GridVisible() As Boolean
        Get
            Return _gridVisible
        End Get
        Set(ByVal value As Boolean)
            _gridVisible = value
        End Set
    End Property
    Public Property GridLineWidth() As Integer
        Get
            Return _gridLineWidth
        End Get
        Set(ByVal value As Integer)
            _gridLineWidth = value
        End Set
    End Property

    Public Event DiagramScaleChanged()
    Private _scale As New PointF(1, 1)
    Const minScale As Single = 1 / 256
    Const maxScale As Single = 256
    ''' <summary>
    ''' Each axis is clamped to [1/256, 256]. The view center is read under the old scale and
    ''' written back under the new one, so the net point in the middle of the control stays put.
    ''' Example: 200x100 control, LeftTop (0,0), scale 1 to 2: the center (100,50) would become
    ''' (50,25), so LeftTop moves by (50,25), and (100/2+50, 50/2+25) is again (100,50).
    ''' </summary>
    Public Property DiagramScale() As PointF
        Get
            Return _scale
        End Get
        Set(ByVal Value As PointF)
            Dim newV As PointF
            newV.X = Math.Max(Math.Min(Value.X, maxScale), minScale)
            newV.Y = Math.Max(Math.Min(Value.Y, maxScale), minScale)
            If _scale.Equals(newV) Then
                Return
            End If
            Dim c As PointF = pnmlViewCenter
            _scale = newV
            pnmlViewCenter = c
            Invalidate()
            RaiseEvent DiagramScaleChanged()
        End Set
    End Property

    Private Sub myInitialize()
        Me.SetStyle(System.Windows.Forms.ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(System.Windows.Forms.ControlStyles.DoubleBuffer, True)
        Me.SetStyle(System.Windows.Forms.ControlStyles.UserPaint, True)
        ' Resizes are repainted by the SizeChanged handler, and only when the size really differs.
        Me.SetStyle(System.Windows.Forms.ControlStyles.ResizeRedraw, False)
    End Sub

    ''' <summary>
    ''' Returning True routes every key, including arrows and Tab, to this control instead of dialog
    ''' navigation.
    ''' </summary>
    Protected Overrides Function IsInputKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Return True
    End Function

    Public Event NetChanged()

    ''' <summary>
    ''' Always returns the same per-instance object. Load subscribes to its NetChanged once, so the
    ''' object must never be replaced.
    ''' </summary>
    Protected Function EditState() As PNMLEditState
        Static aState As New PNMLEditState()
        Return aState
    End Function

    Protected Function SelectedObjects() As IPNMLSelection
        Return EditState.Selection

    End Function

    ''' <summary>
    ''' ShallowlyBecome updates the one EditState object in place rather than swapping it, which
    ''' keeps the Load subscription alive. A Nothing selection resets to a fresh empty state.
    ''' </summary>
    Public Overridable Sub Initialize(ByVal sel As IPNMLSelection)
        If sel Is Nothing Then
            EditState.ShallowlyBecome(New PNMLEditState())
        Else
            Dim st As New PNMLEditState()
            st.Net = sel.Net
            st.Selection = sel
            EditState.ShallowlyBecome(st.Clone())
        End If

    End Sub

    Public Function SelectionCopy() As IPNMLSelection
        Return EditState.Clone().Selection
    End Function

    ''' <summary>
    ''' Looks the id up in the document of the current net, so EditState.Net must already be set. An
    ''' unknown id leaves the net unchanged.
    ''' </summary>
    Public Sub TryFocus(ByVal id As String)
        Dim n As PNMLNet = Me.EditState.Net.Document.NetByID(id)
        If Not n Is Nothing Then
            EditState.Net = n
        End If
    End Sub

    ''' <summary>
    ''' Subscribed to EditState.NetChanged in the Load handler; repaints and forwards the change to
    ''' listeners of this control.
    ''' </summary>
    Protected Overridable Sub reflectNetChanged(ByVal oldNet As PNMLNet, ByVal newNet As PNMLNet)
        Me.Invalidate()
        RaiseEvent NetChanged()
    End Sub


    Protected Function VisibleElements(ByVal pt As Point) As IPNMLNetElementEnumerable
        Return petriNetPainter.VisibleElements(SelectedObjects, pt)
    End Function
    Protected Function VisibleElements(ByVal rect As Rectangle) As IPNMLNetElementEnumerable
        Return petriNetPainter.VisibleElements(SelectedObjects, rect)
    End Function

    Protected Function VisibleSupportPoint(ByVal arc As PNMLArc, ByVal pt As Point) As Integer
        Return petriNetPainter.VisibleSupportPoint(arc, pt)
    End Function
    Protected Function VisibleSegment(ByVal arc As PNMLArc, ByVal pt As Point) As Integer
        Return petriNetPainter.VisibleSegment(arc, pt)
    End Function

    ''' <summary>
    ''' pnml = pixel / scale + LeftTop. Example: scale 2, LeftTop (10,20): pixel (40,60) maps to
    ''' (30,50), and pnmlToMe maps (30,50) back to ((30-10)*2, (50-20)*2) = (40,60).
    ''' </summary>
    Protected Function meToPnml(ByVal pt As PointF) As PointF
        Return New PointF(pt.X / DiagramScale.X + LeftTopAsPnml.X, pt.Y / DiagramScale.Y + LeftTopAsPnml.Y)
    End Function
    Protected Function pnmlToMe(ByVal pt As PointF) As PointF
        Return New PointF((pt.X - LeftTopAsPnml.X) * DiagramScale.X, (pt.Y - LeftTopAsPnml.Y) * DiagramScale.Y)
    End Function

    ''' <summary>
    ''' Sizes only scale; the LeftTop offset applies to positions alone.
    ''' </summary>
    Protected Function meToPnml(ByVal sz As SizeF) As SizeF
        Return New SizeF(sz.Width / DiagramScale.X, sz.Height / DiagramScale.Y)
    End Function
    Private Function pnmlToMe(ByVal sz As SizeF) As SizeF
        Return New SizeF(sz.Width * DiagramScale.X, sz.Height * DiagramScale.Y)
    End Function

    Private Function meToPnml(ByVal rect As RectangleF) As RectangleF
        Return New RectangleF(meToPnml(rect.Location), meToPnml(rect.Size))
    End Function
    Private Function pnmlToMe(ByVal rect As RectangleF) As RectangleF
        Return New RectangleF(pnmlToMe(rect.Location), pnmlToMe(rect.Size))
    End Function

    Protected Function pnmlMousePosition() As PointF
        Return meToPnml(Drawing.MathByC.ToF(PointToClient(MousePosition)))
    End Function

    Protected Property pnmlViewCenter() As PointF
        Get
            Return Me.meToPnml(New PointF(Drawing.MathByC.Half(Me.Width), Drawing.MathByC.Half(Me.Height)))
        End Get
        Set(ByVal value As PointF)
            Dim old = pnmlViewCenter
            LeftTopAsPnml = New PointF(LeftTopAsPnml.X + value.X - old.X, LeftTopAsPnml.Y + value.Y - old.Y)
        End Set
    End Property
    Protected Property AutoSyncScroll() As Boolean
        Get
            Return _autoSyncScroll
        End Get
        Set(ByVal value As Boolean)
            If _autoSyncScroll = value Then
                Return
            End If
            _autoSyncScroll = value
        End Set
    End Property
    Private _autoSyncScroll As Boolean

    Private _leftTopAsPnml As PointF
    ''' <summary>
    ''' The net coordinate drawn at the control's top-left pixel; doPaint translates by its negation
    ''' after scaling.
    ''' </summary>
    Public Property LeftTopAsPnml() As PointF
        Get
            Return _leftTopAsPnml
        End Get
        Set(ByVal value As PointF)
            If _leftTopAsPnml.Equals(value) Then
                Return
            End If
            _leftTopAsPnml = value
        End Set
    End Property
    ''' <summary>
    ''' Converts the pixel distance scrolled since the last call into net units. Example: at scale
    ''' 2, a 40-pixel scroll to the right adds 20 to LeftTop.X.
    ''' </summary>
    Private Sub updatePnmlOffset()
        Dim scrollOffset = autoScrollOffsetFromLeftTop
        Me.LeftTopAsPnml = New PointF(LeftTopAsPnml.X + (scrollOffset.Width - _prevScrollOffset.Width) / DiagramScale.X, LeftTopAsPnml.Y + (scrollOffset.Height - _prevScrollOffset.Height) / DiagramScale.Y)
        _prevScrollOffset = scrollOffset
    End Sub
    Private _prevScrollOffset As Size
    ''' <summary>
    ''' Runs at the start of every paint once Load has enabled AutoSyncScroll. The net's bounding
    ''' box is taken to pixels relative to the current view and grown by half the control size on
    ''' each side, so any edge of the net can scroll to the center. It is then joined with the
    ''' visible area so the view itself always lies inside the scroll extent.
    ''' </summary>
    Private Sub updateAutoScrollParameters()
        If Not AutoSyncScroll Then
            Return
        End If

        Dim bbox As Rectangle = EditState.Net.ContentAsSelection.BoundingBox
        ' With no content there is nothing to scroll, and the view returns to the net origin.
        If bbox.IsEmpty Then
            AutoScrollMinSize = Size.Empty
            _leftTopAsPnml = PointF.Empty
            Return
        End If
        Dim rect As RectangleF = pnmlToMe(Drawing.MathByC.ToF(bbox))
        ' Example: control 200x100 and content at pixels (-50,10) size 300x40 grow to (-150,-40)
        ' size 500x140; joining (0,0,200,100) keeps that. AutoScrollMinSize becomes 500x140 and
        ' the scroll offset (150,40).
        Dim win As RectangleF = RectangleF.Inflate(rect, Drawing.MathByC.Half(Me.Width), Drawing.MathByC.Half(Me.Height))

        Dim extent As RectangleF = RectangleF.Union(win, New RectangleF(PointF.Empty, Drawing.MathByC.ToF(Me.Size)))


        AutoScrollMinSize = Size.Round(extent.Size)
        Me.autoScrollOffsetFromLeftTop = Size.Round(New SizeF(-extent.X, -extent.Y))
    End Sub

    ''' <summary>
    ''' AutoScrollPosition reads as negative values but is set with positive ones; this property
    ''' exposes the positive offset for both.
    ''' </summary>
    Private Property autoScrollOffsetFromLeftTop() As Size
        Get
            Return New Size(0 - Me.AutoScrollPosition.X, 0 - Me.AutoScrollPosition.Y)
        End Get
        Set(ByVal Value As Size)
            If Value.Width = 0 - Me.AutoScrollPosition.X AndAlso _
                Value.Height = 0 - Me.AutoScrollPosition.Y Then
                Return
            End If
            ' The Scroll handler is detached during this move, so the move is not counted as a
            ' user scroll. _prevScrollOffset is set to the new value so the next user scroll is
            ' measured from here.
            RemoveHandler Me.Scroll, AddressOf Me.DiagramViewer_Scroll
            Me.AutoScrollPosition = New Point(Value.Width, Value.Height)

            _prevScrollOffset = Value

            AddHandler Me.Scroll, AddressOf Me.DiagramViewer_Scroll
        End Set
    End Property

    ''' <summary>
    ''' Runs inside doPaint's transform, so coordinates and GridLineWidth are in net units and the
    ''' lines scale with zoom.
    ''' </summary>
    Private Sub drawCanvas(ByVal g As System.Drawing.Graphics)

        If GridVisible Then
            Dim sz As Size = Grid.Size
            If sz.IsEmpty Then
                Return
            End If
            ' The visible area in net coordinates; grid lines start from its shifted top-left
            ' snapped to the grid.
            Dim rct As Rectangle = Rectangle.Round(New RectangleF(LeftTopAsPnml, meToPnml(Drawing.MathByC.ToF(Me.Size))))
            Dim pt As Point = rct.Location
            pt.Offset(Grid.Offset.Width, Grid.Offset.Height)
            pt = Grid.Snapped(pt)
            sz = Grid.Size
            Dim gridPen As New Pen(Me.ForeColor, GridLineWidth)
            ' A zero or negative step would make the For loop never end, so each direction is
            ' drawn only for a positive step.
            If sz.Height > 0 Then
                For y As Integer = pt.Y To rct.Bottom Step sz.Height
                    g.DrawLine(gridPen, rct.Left, y, rct.Right, y)
                Next
            End If
            If sz.Width > 0 Then
                For x As Integer = pt.X To rct.Right Step sz.Width
                    g.DrawLine(gridPen, x, rct.Top, x, rct.Bottom)
                Next
            End If
            gridPen.Dispose()
        End If
    End Sub

    Public Property SelectionColor() As Color
        Get
            Return _selectionColor
        End Get
        Set(ByVal value As Color)
            _selectionColor = value
        End Set
    End Property
    Private _selectionColor As Color

    ''' <summary>
    ''' Draws the whole net with the shared painter, then the selection over it in SelectionColor.
    ''' Any exception thrown while drawing ends this pass without reaching the caller.
    ''' </summary>
    Private Sub drawPetrinet(ByVal g As System.Drawing.Graphics)
        Try
            ' Experimental mode outlines the content bounding box and its grid-expanded form.
            If PNMLUtilities.Features.ExperimentalMode Then
                Dim r As Rectangle = EditState.Net.ContentAsSelection.BoundingBox

                g.DrawRectangle(Pens.Bisque, r)
                g.DrawRectangle(Pens.Beige, Grid.Expanded(r))
            End If

            canvas.Graphics = g


            petriNetPainter.visitNet(EditState.Net)
            If Not SelectedObjects.IsEmpty Then

                ' The selection has its own canvas and drawer, so its colours stay separate from
                ' those used for the net.
                Static selCanvas As New PNMLImaging.GdiPlusCanvas
                Static selDrawer As New PNMLImaging.visitEPNMLAndDrawPetrinet(selCanvas, SelectionColor)
                selCanvas.Graphics = g
                ' The drawer took the colour at its first use; a changed SelectionColor is set anew.
                selCanvas.DefaultLineColor = SelectionColor
                selCanvas.DefaultFillColor = SelectionColor
                selDrawer.visitSelection(SelectedObjects)
            End If
        Catch ie As InvalidOperationException
        Catch ex As Exception
        End Try
    End Sub
    Private Sub drawUMLAD(ByVal g As System.Drawing.Graphics)

        Static umlCanvas As New PNMLImaging.GdiPlusCanvas
        Static umlPainter As New PNMLImaging.visitEPNMLAndDrawUMLActivityDiagram(umlCanvas)
        umlCanvas.Graphics = g
        ' The painter is given the net reached through a clone of the current net, not the edited
        ' net itself.
        umlPainter.visitNet(EditState.Net.Clone.ContentAsSelection.Net)
    End Sub

    ''' <summary>
    ''' Command hooks for subclasses; the base viewer recognizes no command and does nothing.
    ''' </summary>
    Public Overridable Function Applies(ByVal cmdname As String) As Boolean
        Return False
    End Function

    Public Overridable Sub Apply(ByVal cmdName As String)

    End Sub

    ''' <summary>
    ''' Replaces the parameterless Invalidate for calls inside this class. Hidden controls are
    ''' skipped, and the busy flag stops a nested call from re-entering.
    ''' </summary>
    Protected Overridable Overloads Sub Invalidate()
        If Not Visible Then
            Return
        End If
        Static busy As Boolean
        If busy Then
            Return
        End If
        Try
            busy = True
            MyBase.Invalidate()
        Catch
        End Try
        busy = False
    End Sub

    Private ReadOnly Property petriNetPainter() As PNMLImaging.visitEPNMLAndDrawPetrinet
        Get
            ' Per instance, but it draws through the shared canvas.
            Static pnp As New PNMLImaging.visitEPNMLAndDrawPetrinet(canvas)
            Return pnp
        End Get
    End Property

    ''' <summary>
    ''' Step 2 plus the extra increment advances by three, so BackColor lines fall at 0, 3, 6 and so
    ''' on. Two of every three pixel rows and columns keep the drawing, which dims it.
    ''' </summary>
    Private Sub fog(ByVal g As Graphics)
        Dim p As New Pen(Me.BackColor)
        For x = 0 To Me.Width Step 2
            g.DrawLine(p, x, 0, x, Me.Height)
            x += 1
        Next
        For y = 0 To Me.Height Step 2
            g.DrawLine(p, 0, y, Me.Width, y)
            y += 1
        Next
        p.Dispose()

    End Sub

    Protected Overridable Sub DrawContents(ByVal g As Graphics)
        If (Me.InUmlAdMode) Then
            Me.drawUMLAD(g)
        Else
            Me.drawPetrinet(g)
        End If

    End Sub

    ''' <summary>
    ''' The inPaint flag makes a nested paint return at once. Any exception ends the paint, and
    ''' Finally clears the flag so later paints still run.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        Static inPaint As Boolean

        If inPaint Then
            Return
        End If
        inPaint = True

        Try
            doPaint(e.Graphics)
        Catch ex As Exception

        Finally
            inPaint = False
        End Try

    End Sub

    ''' <summary>
    ''' The scroll extent is updated before the transform is built, since updating it can reset
    ''' LeftTopAsPnml. Scale then translate gives pixel = (pnml - LeftTop) * scale, the same as
    ''' pnmlToMe.
    ''' </summary>
    Private Sub doPaint(ByVal g As System.Drawing.Graphics)
        Try
            updateAutoScrollParameters()
            Dim gc As System.Drawing.Drawing2D.GraphicsContainer = g.BeginContainer()

            g.ScaleTransform(DiagramScale.X, DiagramScale.Y)
            g.TranslateTransform(-LeftTopAsPnml.X, -LeftTopAsPnml.Y)
            drawCanvas(g)
            Try
                DrawContents(g)
            Catch ex As MissingMethodException
            End Try

            g.EndContainer(gc)
        Catch ex As Exception
        End Try

        ' Drawn after EndContainer, so the fog covers the control in plain pixel coordinates.
        If Not Enabled Then
            fog(g)
        End If
    End Sub

    Private Sub DiagramViewer_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        myInitialize()
        ' Must run before net changes can repaint this control or raise NetChanged.
        AddHandler EditState.NetChanged, AddressOf reflectNetChanged
        Me.AutoSyncScroll = True
    End Sub

    Private Sub DiagramViewer_Scroll(ByVal sender As System.Object, ByVal e As ScrollObservingUserControl.ScrollEventArgs)
        Me.updatePnmlOffset()
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal e As System.Windows.Forms.MouseEventArgs)
        If (Control.ModifierKeys And Keys.Control) = Keys.Control Then
            Dim scaleFactor = 0.9F
            ' The wheel reports 120 per notch. One notch away from the user gives 0.9^-1, about
            ' 1.11 (zoom in); one notch back gives 0.9. The return skips the scroll update because
            ' the DiagramScale setter already repaints.
            Dim zoomFactor As Single = Convert.ToSingle(scaleFactor ^ (-e.Delta / 120))
            Me.DiagramScale = New PointF(DiagramScale.X * zoomFactor, DiagramScale.Y * zoomFactor)
            Return
        Else
            ' Shift with a vertical bar: the bar is briefly switched off so the base wheel
            ' handling scrolls horizontally. Finally restores it even if that handling throws.
            If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
                If MyBase.VScroll Then
                    Try
                        MyBase.VScroll = False
                        MyBase.OnMouseWheel(e)
                    Finally
                        MyBase.VScroll = True
                    End Try
                Else
                    MyBase.OnMouseWheel(e)
                End If
            Else
                MyBase.OnMouseWheel(e)
            End If
        End If
        ' Wheel scrolling changes the scroll position, so LeftTop is re-synced before repainting.
        Me.updatePnmlOffset()
        Me.Invalidate()
    End Sub

    Private Sub DiagramViewer_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SizeChanged
        ' Skips size changes before the handle exists and repeats of the last handled size.
        If Not Created Then
            Return
        End If
        Static prevSize As Size
        If Size.Equals(prevSize) Then
            Return
        End If
        Me.Invalidate()
        prevSize = Size

    End Sub

    Private Sub DiagramViewer_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
        If Visible Then
            ' Taking focus on show lets the control receive keyboard and wheel input right away.
            Focus()
        End If
    End Sub

    Private Sub DiagramViewer_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.EnabledChanged
        ' Repaints so the fog for the disabled state is added or removed.
        Me.Invalidate()
    End Sub

End Class
End Namespace
