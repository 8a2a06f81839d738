Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports PNML

''' <summary>
''' Module to generate an image of a Petri Net in a PNMLNet
''' </summary>
''' <remarks>
''' DrawNet makes the bitmap for display
''' </remarks>
Public Module Imager
   Private Sub drawNet(ByVal g As Graphics, ByVal net As PNMLNet, ByVal useUmlAd As Boolean, ByVal scale As Single)
      ' Static locals are built once and reused by every call. Both visitors share this canvas,
      ' whose Graphics is replaced on each call.
      Static gdipcanvas As New GdiPlusCanvas
      Static umlVisitor As New visitEPNMLAndDrawUMLActivityDiagram(gdipcanvas)
      Static petrinetVisitor As New visitEPNMLAndDrawPetrinet(gdipcanvas)
      ' translate so top of net is at top of bitmap

      g.ScaleTransform(scale, scale)
      Dim boundingBox As Rectangle = net.ContentAsSelection.BoundingBoxMargined()
      ' TranslateTransform prepends, so points are shifted first and scaled second. With Left =
      ' 100 and scale 2, x = 150 becomes 50 and then 100.
      g.TranslateTransform(-boundingBox.Left, -boundingBox.Top)

      ' The visitors get a copy, so anything they change does not reach the caller's net.
      Dim netClone As PNMLNet = net.Clone()
      ' canvas is set up to draw for GdiPlus/BasicGraphics
      gdipcanvas.Graphics = g
      If useUmlAd Then
         umlVisitor.visitNet(netClone)
      Else
         petrinetVisitor.visitNet(netClone)
      End If
   End Sub

   ''' <summary>
   ''' Make a bitmap with a Petri Net in it.
   ''' </summary>
   ''' <param name="net"></param>
   ''' <returns></returns>
   ''' <remarks>Bitmaps are fixed resolution.</remarks>
   Public Function BitmapWithNet(ByVal net As PNMLNet, ByVal useUmlAD As Boolean, ByVal scale As Single) As Bitmap

      Dim boundingBox As Rectangle = net.ContentAsSelection.BoundingBoxMargined()
      ' The pixel size is the margined box times scale. For example, 200x100 at scale 1.5 gives
      ' 300x150.
      Dim newBoxSize As New SizeF(boundingBox.Width * scale, boundingBox.Height * scale)
      Dim bitmapSize As Size = Size.Round(newBoxSize)

      ' An empty net gives no bitmap.
      If bitmapSize.Width = 0 Or bitmapSize.Height = 0 Then
         Return Nothing
      End If
      ' make big enough for the entire drawing
      Dim bmp As New Bitmap(bitmapSize.Width, bitmapSize.Height, PixelFormat.Format32bppArgb) ' need alpha for transparency
      Dim g As Graphics = Nothing
      Try
         g = Graphics.FromImage(bmp)
         ' try to get really fine resolution
         g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
         g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality
         g.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality

         ' clear to white
         g.Clear(Color.White)

         drawNet(g, net, useUmlAD, scale)
      Finally
         ' Only the Graphics is disposed here. The bitmap is returned, and the caller owns it.
         g.Dispose()
      End Try

      Return bmp
   End Function

   ''' <summary>
   ''' Make a vector image of the net.
   ''' </summary>
   ''' <param name="net"></param>
   ''' <returns>An image as a metafile</returns>
   ''' <remarks>Metafiles are linescaleable images.</remarks>
   Public Function MetaFileWithNet(ByVal net As PNMLNet, ByVal useUmlAD As Boolean, ByVal scale As Single) As Metafile

      Dim boundingBox As Rectangle = net.ContentAsSelection.BoundingBoxMargined()
      ' make a bitmap only to get the resolution reference

      Dim newBoxSize As New SizeF(boundingBox.Width * scale, boundingBox.Height * scale)
      Dim bitmapSize As Size = Size.Round(newBoxSize)

      ' make big enough for the entire drawing; an empty net gives no metafile
      If bitmapSize.Width = 0 Or bitmapSize.Height = 0 Then Return Nothing
      Dim bmp As New Bitmap(bitmapSize.Width, bitmapSize.Height, PixelFormat.Format32bppArgb) ' need alpha for transparency

      Dim metafilePointer As IntPtr
      Dim mf As Metafile = Nothing
      Dim g As Graphics = Nothing
      Try
         g = Graphics.FromImage(bmp)
         metafilePointer = g.GetHdc()
         ' EmfPlusOnly records GDI+ records only, with no GDI fallback.
         mf = New Metafile(metafilePointer, EmfType.EmfPlusOnly)
         Dim mg As Graphics = Graphics.FromImage(mf)
         Try
            ' Drawing errors are swallowed, so the metafile may be partly drawn.
            drawNet(mg, net, useUmlAD, scale)
         Catch ex As Exception
            ' an exception means something drawn but not all, or not correctly
            ' even if an exception, return something
         Finally
            ' Recording ends when mg is disposed, so this must happen before the metafile is used.
            mg.Dispose()
         End Try
      Catch ex As Exception
      Finally
         ' The HDC taken from g has to be released before g is disposed.
         g.ReleaseHdc(metafilePointer)
         g.Dispose()
         bmp.Dispose()
      End Try
      ' If an error occurs before the metafile is created, the outer catch swallows it and Nothing
      ' is returned.
      Return mf
   End Function

End Module
