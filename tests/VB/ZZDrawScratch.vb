' TEMPORARY (DRAW helper): saves images to /tmp for a visual check; removed before the report.
Public Class ZZDrawScratch
    <Fact>
    Public Sub SaveImages()
        For Each f In {"draw-petri", "draw-uml"}
            Dim net = PNMLIO.PNMLIO.ImportFile(DataFile(f & ".pnml"))
            PNMLImaging.Imager.BitmapWithNet(net, False, 2).Save("/tmp/" & f & "-petri.png")
            PNMLImaging.Imager.BitmapWithNet(net, True, 2).Save("/tmp/" & f & "-uml.png")
        Next
        Dim n2 = PNMLIO.PNMLIO.ImportFile(DataFile("draw-petri.pnml"))
        Using form As New Form()
            form.ClientSize = New Size(660, 420)
            Dim viewer As New YasFormsLite.UserControls.DiagramViewer()
            viewer.Bounds = New Rectangle(0, 0, 640, 400)
            form.Controls.Add(viewer)
            form.Show()
            Application.DoEvents()
            viewer.Initialize(n2.ContentAsSelection)
            Dim bmp As New Bitmap(640, 400)
            viewer.DrawToBitmap(bmp, New Rectangle(0, 0, 640, 400))
            bmp.Save("/tmp/draw-viewer.png")
            IO.File.WriteAllText("/tmp/draw-viewer.txt", viewer.LeftTopAsPnml.ToString() & viewer.DiagramScale.ToString())
        End Using
    End Sub
End Class
Public Class ZZDrawScratch2
    <Fact>
    Public Sub Dump()
        Dim net = PNMLIO.PNMLIO.ImportFile(DataFile("draw-petri.pnml"))
        Dim s = ""
        For Each n In net.AllNets()
            Dim pn = DirectCast(n, PNML.PNMLNet)
            s &= pn.Id & ": " & String.Join(",", pn.Nodes.Select(Function(x) x.Id)) & " | " & String.Join(",", pn.ContentAsSelection.NodesThenArcsWithVirtual.OfType(Of PNML.PNMLArc).Select(Function(x) x.Id & "=" & x.sourceNode.Id & ">" & x.targetNode.Id)) & vbLf
        Next
        IO.File.WriteAllText("/tmp/draw-dump.txt", s)
    End Sub
End Class
