' Draws the decoration at one end of a connector, picked by cap type, in the canvas's current
' coordinates with the tip near the origin and the shape extending along positive x. NoCap draws
' nothing; fills take the style's colour.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Public Module ConnectorCaps
   Public Sub Draw(ByVal type As ConnectorCapType, ByVal g As GdiPlusCanvas, ByVal cs As ConnectorStyle)
      Select Case type
         Case ConnectorCapType.NoCap
            Exit Select
         Case ConnectorCapType.ArrowCap
            ConnectorCaps.DrawArrow(g, cs)
            Exit Select
         Case ConnectorCapType.CircleCap
            ConnectorCaps.DrawCircle(g, cs)
            Exit Select
         Case ConnectorCapType.ArrowCircleCap
            ConnectorCaps.DrawArrowCircle(g, cs)
            Exit Select
      End Select
   End Sub

   Private Sub DrawArrow(ByVal g As GdiPlusCanvas, ByVal cs As ConnectorStyle)
      ' draw arrow
      Dim p() As PointF = {New PointF(-0.5F, 0), New PointF(9.5F, -5), New PointF(9.5F, 5)}
      g.DrawFilledPolygon(cs.Color, p)
   End Sub

   'draw circle
   Private Sub DrawCircle(ByVal g As GdiPlusCanvas, ByVal cs As ConnectorStyle)
      ' An 8x8 box from (-0.5, -4) centres the disc on the x-axis at x 3.5.
      g.DrawFilledEllipse(cs.Color, -0.5F, -4, 8, 8)
   End Sub

   'draw arrow with circle
   Private Sub DrawArrowCircle(ByVal g As GdiPlusCanvas, ByVal cs As ConnectorStyle)
      DrawArrow(g, cs)
      ' The outline starts at x 11, clear of the arrow's base at 9.5.
      g.DrawEllipse(cs, 11, -4, 8, 8)
   End Sub

End Module
