Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

''' <summary>
''' Stores information about the draw style of a connector
''' </summary>
Public Class ConnectorStyle
   ''' <summary>
   ''' Color stays Color.Empty until set. Width, line style and caps keep their property defaults.
   ''' </summary>
   Public Sub New()
   End Sub

   ''' <summary>
   ''' Create a style
   ''' </summary>
   ''' <param name="myColor"></param>
   ''' <param name="lw"></param>
   ''' <param name="ls"></param>
   Public Sub New(ByVal myColor As Color, Optional ByVal lw As Integer = 1, Optional ByVal ls As LineStyleType = LineStyleType.Solid)
      LineStyle = ls
      LineWidth = lw
      Color = myColor
   End Sub

   Public Property LineWidth() As Integer = 1
   Public Property LineStyle() As LineStyleType = LineStyleType.Solid
   Public Property Color() As Color
   Public Property BeginCap() As ConnectorCapType = ConnectorCapType.NoCap
   Public Property EndCap() As ConnectorCapType = ConnectorCapType.NoCap

   Public Function Clone() As ConnectorStyle
      Dim cs As New ConnectorStyle(Color, LineWidth, LineStyle)
      ' The constructor does not take caps, so they are copied here. Every copied member is a
      ' value, so the clone shares no state.
      cs.BeginCap = BeginCap
      cs.EndCap = EndCap
      Return cs

   End Function

End Class
