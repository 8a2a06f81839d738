' Renders Petri net elements onto a GdiPlusCanvas as a visitor over a PNML document. Each visit
' method returns early when IsVisible is false, takes its outline style from StyleToUse and its
' fill from fillToUse, and paints a light-gray shadow shifted by shadowOffset before the filled
' shape and its outline. Places, reference places and transitions then pass a token count to
' drawTokens, which lays out one to nine dots around the node centre or prints the count as text.
' Transitions and pages also get centred letters or thin symbols drawn with a clone of the node
' style.
Imports PNML
Imports PNMLUtilities
Imports System.Drawing

Public Class visitEPNMLAndDrawPetrinet
	Inherits visitEPNMLAndDraw

	''' <summary>
	''' Used as both width and height of the Size that drawTokenAt passes with each token centre.
	''' </summary>
	Protected Shared tokenRadius As Integer = 2
	Protected Shared minAngle As Double = 25
	Protected Shared maxAngle As Double = 65
	''' <summary>
	''' Shadows sit 3 px right of and 3 px below the shape they belong to.
	''' </summary>
	Protected Shared ReadOnly Property shadowOffset() As Size
		Get
			Return New Size(3, 3)
		End Get
	End Property
	Protected Shared ReadOnly Property shadowFill() As Color
		Get
			Return Color.LightGray
		End Get
	End Property

	Public Sub New(ByVal g As GdiPlusCanvas)
		MyBase.New(g)
	End Sub
	Public Sub New(ByVal g As GdiPlusCanvas, ByVal selectionColor As Color)
		MyBase.New(g, selectionColor)
	End Sub

	' Petrinet visitor - specific methods
	Public Overrides Sub visitPlace(ByVal place As PNML.PNMLPlace)
		If Not IsVisible(place) Then Return

		Dim r As Rectangle
		r = New Rectangle(place.Left, place.Top, place.Width, place.Height)

		Dim cs As ConnectorStyle = StyleToUse(place)
		Dim filler As Color = fillToUse(place)
		' Store places are drawn as a cylinder whose end ellipses are 2h tall, with h a sixth of
		' the width; a width of 60 gives h = 10, so ellipses 20 px high and a body from r.Y + 10
		' to r.Y + r.Height - 10.
		If place.IsStore Then
			Dim h As Integer = Convert.ToInt32(r.Width / 6.0)

			' shadow
			Canvas.DrawFilledPie(shadowFill, r.X + shadowOffset.Width, ((r.Y - 1) + r.Height - (2 * h)) + shadowOffset.Height, r.Width, 2 * h, 0F, 180F)
			Canvas.DrawFilledRectangle(shadowFill, r.X + shadowOffset.Width, (r.Y + h) + shadowOffset.Height, r.Width, r.Height - (2 * h))
			Canvas.DrawFilledEllipse(shadowFill, r.X + shadowOffset.Width, r.Y + shadowOffset.Height, r.Width, 2 * h)

			' Starting at r.Y - 1 + Height - 2h puts the bottom of the base arc one pixel above
			' the rectangle's lower edge.
			Canvas.DrawFilledPie(filler, r.X, ((r.Y - 1) + r.Height) - (2 * h), r.Width, 2 * h, 0F, 180F)
			Canvas.DrawPie(cs, r.X, ((r.Y - 1) + r.Height) - (2 * h), r.Width, 2 * h, 0F, 180F)
			Canvas.DrawFilledEllipse(filler, r.X, r.Y, r.Width, 2 * h)
			Canvas.DrawEllipse(cs, r.X, r.Y, r.Width, 2 * h)
			' Drawn after the top ellipse, so it paints over that ellipse's lower half, outline
			' included; the side lines and the thin ellipse below put those edges back.
			Canvas.DrawFilledRectangle(filler, r.X, r.Y + h, r.Width, r.Height - (2 * h))
			Canvas.DrawLine(cs, r.X, r.Y + h, r.X, (r.Y + r.Height) - h)
			Canvas.DrawLine(cs, r.X + r.Width, r.Y + h, r.X + r.Width, (r.Y + r.Height) - h)

			' top ellipse outline - thin
			Dim thinCS As ConnectorStyle = cs.Clone
			' Redraws the top ellipse outline that the body rectangle covered, at width 1.
			thinCS.LineWidth = 1
			Canvas.DrawEllipse(thinCS, r.X, r.Y, r.Width, 2 * h)
		Else
			Canvas.DrawFilledEllipse(shadowFill, r.X + shadowOffset.Width, r.Y + shadowOffset.Height, r.Width, r.Height)
			Canvas.DrawFilledEllipse(filler, r)
			Canvas.DrawEllipse(cs, r)

			' Only ordinary places show tokens; the store branch draws none.
			drawTokens(place, place.Marking.Count, cs)
		End If
	End Sub

	Public Overrides Sub visitReferencePlace(ByVal refPlace As PNML.PNMLReferencePlace)
		If Not IsVisible(refPlace) Then Return

		Dim r As Rectangle
		r = New Rectangle(refPlace.Left, refPlace.Top, refPlace.Width, refPlace.Height)

		Dim cs As ConnectorStyle = StyleToUse(refPlace)
		Dim filler As Color = fillToUse(refPlace)

		' shadow
		Canvas.DrawFilledEllipse(shadowFill, refPlace.Left + shadowOffset.Width, refPlace.Top + shadowOffset.Height, refPlace.Width, refPlace.Height)

		Canvas.DrawFilledEllipse(filler, refPlace.Left, refPlace.Top, refPlace.Width, refPlace.Height)

		Dim sf As New StringFormat
		sf.Trimming = StringTrimming.Word
		sf.Alignment = StringAlignment.Center
		Dim x As Integer
		Dim y As Integer
		' Convert.ToInt32 rounds the centre; Left 100 and Width 30 give x = 115, then the nudges
		' below move the letter to x 116 and its top 6 px above the centre.
		x = Convert.ToInt32(refPlace.Left + (refPlace.Width / 2))
		y = Convert.ToInt32(refPlace.Top + (refPlace.Height / 2))

		x += 1
		y -= 6
		Dim ch As String
		' Maps the arc type to a single marker letter; any text not listed gets "s", and reset and
		' inflow sit one pixel higher.
		Select Case refPlace.ArcType
			Case "inhibitor"
				ch = "x"
			Case "reset"
				ch = "r"
				y -= 1
			Case "inflow"
				ch = "i"
				y -= 1
			Case "outflow"
				ch = "o"
			Case "biflow"
				ch = "b"
			Case ""
				ch = "?"
			Case Else
				ch = "s"
		End Select

		Dim f As Font
		f = New Font(visitEPNMLAndDraw.RegularFont, FontStyle.Bold)
		' The letter uses the canvas default fill color, not the node's fill, and the bold font is
		' disposed right after drawing.
		Canvas.DrawString(f, x, y, ch, Canvas.DefaultFillColor, sf)
		f.Dispose()

		' The count comes from the referenced place's marking, so a reference shows the same
		' tokens as its place.
		drawTokens(refPlace, refPlace.MyPlace.Marking.Count, cs)

		' The outline is drawn last so it stays on top of the letter and tokens.
		Canvas.DrawEllipse(cs, r)
	End Sub

	Public Overrides Sub visitTransition(ByVal trans As PNML.PNMLTransition)
		If Not IsVisible(trans) Then Return

		Dim cs As ConnectorStyle = StyleToUse(trans)
		Dim filler As Color = fillToUse(trans)
		' Rectangle is a structure, so Offset shifts only this local copy for the shadow and
		' trans.Bounds stays put.
		Dim r As Rectangle = trans.Bounds
		r.Offset(shadowOffset.Width, shadowOffset.Height)
		If trans.IsXor Then
			Canvas.DrawFilledDiamond(shadowFill, r)
			Canvas.DrawFilledDiamond(filler, trans.Bounds)
			Canvas.DrawDiamond(cs, trans.Bounds)
		Else
			Canvas.DrawFilledRectangle(shadowFill, r)
			Canvas.DrawFilledRectangle(filler, trans.Bounds)
			Canvas.DrawRectangle(cs, trans.Bounds)
		End If

		' At most one letter is drawn: a mixed-case XOR wins over emitter, and emitter over
		' collector.
		If trans.IsXor AndAlso trans.IsMixedCase Then
			drawCenteredString(trans, "?")
		ElseIf trans.IsEmitter Then
			drawCenteredString(trans, "E")
		ElseIf trans.IsCollector Then
			drawCenteredString(trans, "C")
		End If

		' When nets appear timeless or the transition is untimed, "!" appears only if the marking
		' feature is on. Reaching the ElseIf already implies a timed transition in a timed net, so
		' there only the feature flag decides; with the flag on, such a transition gets no mark.
		If PNML.DefaultConfiguration.Features.NetsAppearTimeless.Value OrElse Not trans.IsTimed Then
			If Features.MarkTimednessOnUntimedTransitions.Value Then
				drawCenteredString(trans, "!")
			End If
		ElseIf Not PNML.DefaultConfiguration.Features.NetsAppearTimeless.Value AndAlso trans.IsTimed AndAlso Not Features.MarkTimednessOnUntimedTransitions.Value Then
			Dim scaledCS As ConnectorStyle = cs.Clone
			scaledCS.LineWidth = 1
			If trans.IsEmitter OrElse trans.IsCollector Then scaledCS.Color = Color.DarkGoldenrod
			' The inner ellipse is inset by a twentieth of each dimension on every side; a 40 by
			' 40 transition gives a 36 by 36 ellipse starting 2 px in.
			Canvas.DrawEllipse(scaledCS, New RectangleF(trans.Left + CSng(trans.Width / 20), trans.Top + CSng(trans.Height / 20), trans.Width - (2 * CSng(trans.Width / 20)), trans.Height - (2 * CSng(trans.Height / 20))))
		End If

		' Transition tokens are read from the document's game state rather than from the node.
		drawTokens(trans, trans.Document.GameState.TransitionMarking.Count(trans), cs)
	End Sub

	Private Sub drawCenteredString(ByVal text As String, ByVal font As Font, ByVal center As Point)
		' Static keeps one StringFormat per visitor instance across calls; only horizontal
		' alignment is set, so vertical centring is done by hand below.
		Static format As New StringFormat
		format.Alignment = StringAlignment.Center

		' Shifting up by half the measured height centres the text on center.Y, plus one pixel; a
		' 20 px line at Y 50 is drawn from 41.
		Dim realLineHeight As Single = Canvas.MeasureString(text, font).Height

		Canvas.DrawString(text, font, Canvas.DefaultFillColor, center.X, center.Y - (realLineHeight / 2) + 1, format)
	End Sub

	''' <param name="text">Text to draw</param>
	Private Sub drawCenteredString(ByVal node As PNMLNode, ByVal text As String)
		Dim font As Font
		' The em size is half the node height, so a 40 px node gets a 20 unit font; it is disposed
		' after drawing.
		font = New Font(visitEPNMLAndDraw.RegularFont.FontFamily, CSng(node.Height / 2))
		drawCenteredString(text, font, node.Center)
		font.Dispose()
	End Sub

	Public Overrides Sub visitPage(ByVal page As PNML.PNMLPage)
		If Not IsVisible(page) Then Return

		Dim cs As ConnectorStyle = StyleToUse(page)
		Dim filler As Color = fillToUse(page)
		Dim r As Rectangle = page.Bounds
		r.Offset(shadowOffset.Width, shadowOffset.Height)
		If page.IsPlaceXor Then
			Canvas.DrawFilledDiamond(shadowFill, r)
			Canvas.DrawFilledDiamond(filler, page.Bounds)
			Canvas.DrawDiamond(cs, page.Bounds)
		Else
			Canvas.DrawFilledRectangle(shadowFill, r)
			Canvas.DrawFilledRectangle(filler, page.Bounds)
			Canvas.DrawRectangle(cs, page.Bounds)
		End If

		Dim entrySize As Single
		Dim center As PointF
		Dim xOffset As Single
		' entrySize is a sixth of the smaller side; 60 by 48 gives 8. The circle has diameter 16
		' with its top-left corner at cX - 12, cY - 12, so its centre sits 4 px up and left of the
		' page centre.
		entrySize = CSng(Math.Min(page.Width, page.Height) / 6.0)

		Dim scaledCS As ConnectorStyle = cs.Clone
		scaledCS.LineWidth = 1
		Canvas.DrawEllipse(scaledCS, page.cX - (entrySize * 3 / 2), page.cY - (entrySize * 3 / 2), 2 * entrySize, 2 * entrySize)

		' Adding entrySize/√2 (about 5.66 for 8) to the circle centre on both axes lands on its
		' rim at 45 degrees. The line then runs down-right from there for 2 × entrySize.
		xOffset = CSng(entrySize / Math.Sqrt(2))
		center = New PointF(page.cX - (entrySize * 1 / 2) + xOffset, page.cY - (entrySize * 1 / 2) + xOffset)
		scaledCS.LineWidth = 2
		Canvas.DrawLine(scaledCS, center.X, center.Y, center.X + (2 * xOffset), center.Y + (2 * xOffset))
	End Sub

	Private Sub drawTokens(ByVal node As PNMLNode, ByVal nrTokens As Integer, ByVal mycs As ConnectorStyle)
		' A zero count draws nothing.
		If nrTokens = 0 Then Exit Sub

		drawTokens(nrTokens, node.Center, node.Dimension, mycs.Color)
	End Sub

	Private Sub drawTokens(ByVal nrTokens As Integer, ByVal center As Point, ByVal dimension As Size, ByVal myColor As Color)
		Dim sz As Integer
		' d is a quarter of the average side; a 40 by 40 node gives d = 10, so dots sit on a grid
		' at offsets of -10, 0 and +10 from the centre.
		sz = Convert.ToInt32((dimension.Height + dimension.Width) / 2.0)

		Dim d As Integer
		d = Convert.ToInt32(sz / 4.0)

		Dim sf As StringFormat
		Dim fontHeight As Integer
		Dim countText As String

		Select Case nrTokens
			Case 1
				drawTokenAt(center, myColor)
			Case 2
				Me.drawTokenAt(New Point(center.X - d, center.Y - d), myColor)
				Me.drawTokenAt(New Point(center.X + d, center.Y + d), myColor)
			Case 3
				Me.drawTokenAt(New Point(center.X - d, center.Y - d), myColor)
				drawTokenAt(center, myColor)
				Me.drawTokenAt(New Point(center.X + d, center.Y + d), myColor)
			Case 4
				Me.drawTokenAt(New Point(center.X - d, center.Y - d), myColor)
				Me.drawTokenAt(New Point(center.X - d, center.Y + d), myColor)
				Me.drawTokenAt(New Point(center.X + d, center.Y - d), myColor)
				Me.drawTokenAt(New Point(center.X + d, center.Y + d), myColor)
			Case 5
				Me.drawTokenAt(New Point(center.X - d, center.Y - d), myColor)
				Me.drawTokenAt(New Point(center.X - d, center.Y + d), myColor)
				drawTokenAt(center, myColor)
				Me.drawTokenAt(New Point(center.X + d, center.Y - d), myColor)
				Me.drawTokenAt(New Point(center.X + d, center.Y + d), myColor)
			Case 6
				Me.drawTokenAt(New Point(center.X - d, center.Y - d), myColor)
				Me.drawTokenAt(New Point(center.X - d, center.Y), myColor)
				Me.drawTokenAt(New Point(center.X - d, center.Y + d), myColor)
				Me.drawTokenAt(New Point(center.X + d, center.Y - d), myColor)
				Me.drawTokenAt(New Point(center.X + d, center.Y), myColor)
				Me.drawTokenAt(New Point(center.X + d, center.Y + d), myColor)
			Case 7
				Me.drawTokenAt(New Point(center.X - d, center.Y - d), myColor)
				Me.drawTokenAt(New Point(center.X - d, center.Y), myColor)
				Me.drawTokenAt(New Point(center.X - d, center.Y + d), myColor)
				drawTokenAt(center, myColor)
				Me.drawTokenAt(New Point(center.X + d, center.Y - d), myColor)
				Me.drawTokenAt(New Point(center.X + d, center.Y), myColor)
				Me.drawTokenAt(New Point(center.X + d, center.Y + d), myColor)
			Case 8
				Me.drawTokenAt(New Point(center.X - d, center.Y - d), myColor)
				Me.drawTokenAt(New Point(center.X - d, center.Y), myColor)
				Me.drawTokenAt(New Point(center.X - d, center.Y + d), myColor)
				Me.drawTokenAt(New Point(center.X, center.Y - d), myColor)
				Me.drawTokenAt(New Point(center.X, center.Y + d), myColor)
				Me.drawTokenAt(New Point(center.X + d, center.Y - d), myColor)
				Me.drawTokenAt(New Point(center.X + d, center.Y), myColor)
				Me.drawTokenAt(New Point(center.X + d, center.Y + d), myColor)
			Case 9
				Me.drawTokenAt(New Point(center.X - d, center.Y - d), myColor)
				Me.drawTokenAt(New Point(center.X - d, center.Y), myColor)
				Me.drawTokenAt(New Point(center.X - d, center.Y + d), myColor)
				Me.drawTokenAt(New Point(center.X, center.Y - d), myColor)
				drawTokenAt(center, myColor)
				Me.drawTokenAt(New Point(center.X, center.Y + d), myColor)
				Me.drawTokenAt(New Point(center.X + d, center.Y - d), myColor)
				Me.drawTokenAt(New Point(center.X + d, center.Y), myColor)
				Me.drawTokenAt(New Point(center.X + d, center.Y + d), myColor)
			' Ten or more tokens are shown as the number, horizontally centred and raised by half
			' the regular font height so it sits on the centre.
			Case Else
				countText = CStr(nrTokens)

				fontHeight = visitEPNMLAndDraw.RegularFont.Height
				sf = New StringFormat
				sf.Alignment = StringAlignment.Center

				Canvas.DrawString(visitEPNMLAndDraw.RegularFont, center.X, center.Y - Convert.ToInt32(fontHeight / 2.0), countText, myColor, sf)
		End Select
	End Sub
	Private Sub drawTokenAt(ByVal center As Point, ByVal myColor As Color)
		' Each token is a filled circle built from its centre point and the tokenRadius size, in
		' the node's outline color.
		Dim token As New Drawing.RectangleByC(center, New Size(tokenRadius, tokenRadius))
		Canvas.DrawFilledCircle(token.ToRectangle, myColor)
	End Sub
End Class
