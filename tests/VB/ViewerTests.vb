Imports PNML

' A host puts a DiagramViewer on a form and shows a net read from a PNML file.
Public Class ViewerTests

    Private Shared Function Render(viewer As Control) As Bitmap
        Dim bmp As New Bitmap(viewer.Width, viewer.Height)
        viewer.DrawToBitmap(bmp, New Rectangle(Point.Empty, viewer.Size))
        Return bmp
    End Function

    ''' <summary>The rendered colour at diagram point (x, y).</summary>
    Private Shared Function At(bmp As Bitmap, viewer As YasFormsLite.UserControls.DiagramViewer, x As Single, y As Single) As Integer
        Dim lt = viewer.LeftTopAsPnml, sc = viewer.DiagramScale
        Return bmp.GetPixel(CInt((x - lt.X) * sc.X), CInt((y - lt.Y) * sc.Y)).ToArgb()
    End Function

    <Fact>
    Public Sub ViewerShowsTheNetZoomsAndFocusesASubnet()
        Dim net = PNMLIO.PNMLIO.ImportFile(DataFile("draw-petri.pnml"))
        Dim green = Color.FromArgb(153, 204, 0).ToArgb(), yellow = Color.Yellow.ToArgb()
        Using form As New Form()
            form.ClientSize = New Size(420, 260)
            Dim viewer As New YasFormsLite.UserControls.DiagramViewer()
            viewer.Bounds = New Rectangle(0, 0, 400, 240)
            viewer.SelectionColor = Color.Blue
            form.Controls.Add(viewer)
            form.Show()
            Application.DoEvents()
            ' an empty viewer with the grid on shows its lines: x = 40 is one, x = 50 lies between
            viewer.GridSize = New Size(20, 20)
            viewer.GridLineWidth = 1
            viewer.GridVisible = True
            Dim grid = Render(viewer)
            Assert.NotEqual(grid.GetPixel(50, 10).ToArgb(), grid.GetPixel(40, 10).ToArgb())
            viewer.GridVisible = False
            viewer.Initialize(net.ContentAsSelection)

            ' transition t1 at (160, 80) and case-sensitive place p2 at (260, 80)
            Dim bmp = Render(viewer)
            Assert.Equal(green, At(bmp, viewer, 160, 80))
            Assert.Equal(yellow, At(bmp, viewer, 260, 80))

            ' at scale 2 they are 200 pixels apart
            viewer.DiagramScale = New PointF(2, 2)
            bmp = Render(viewer)
            Assert.Equal(New PointF(2, 2), viewer.DiagramScale)
            Assert.Equal(green, At(bmp, viewer, 160, 80))
            Assert.Equal(yellow, At(bmp, viewer, 260, 80))

            viewer.DiagramScale = New PointF(1, 1)
            Dim changes = 0
            AddHandler viewer.NetChanged, Sub() changes += 1
            viewer.TryFocus("sub")
            Assert.Equal(1, changes)
            ' the subnet's transition ts (an emitter) at (100, 60); where t1 was is empty now
            bmp = Render(viewer)
            Assert.Equal(yellow, At(bmp, viewer, 110, 68))
            Assert.NotEqual(green, At(bmp, viewer, 160, 80))
        End Using
    End Sub

End Class
