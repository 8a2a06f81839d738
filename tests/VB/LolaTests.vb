Imports PNML

Public Class LolaTests

    ''' <summary>The places with their markings, then per transition its input and output weights, of a flat net.</summary>
    Private Shared Function flatNet(ByVal doc As PNMLDocument) As String
        Dim parts As New List(Of String)
        parts.Add(String.Join(" ", doc.Nodes.OfType(Of PNMLPlace).Select(Function(p) p.Id & "=" & p.Marking.Count)))
        For Each t As PNMLTransition In doc.trans
            Dim part As String = t.Id & ":"
            For Each a As PNMLArc In doc.ContentAsSelection.Arcs
                If a.targetNode Is t Then part &= " -" & a.sourceNode.Id & "*" & a.NrTokensConsumed
                If a.sourceNode Is t Then part &= " +" & a.targetNode.Id & "*" & a.NrTokensProduced
            Next
            parts.Add(part)
        Next
        Return String.Join(" | ", parts)
    End Function

    <Fact>
    Public Sub ExportToLola_ThenImport_KeepsPlacesTransitionsWeightsAndMarking()
        Dim doc As PNMLDocument = PNMLIO.PNMLIO.ImportFile(DataFile("io-full.pnml"))
        Dim writer As New IO.StringWriter()
        PNML2Lola.IO.ExportToLola(doc, writer)
        Assert.Throws(Of ObjectDisposedException)(Sub() writer.Write("x")) ' the export closed the writer
        Dim back As PNMLDocument = PNML2Lola.IO.ImportLola(New IO.StringReader(writer.ToString()))
        ' All nets flattened, the reference place r1 stands for pOut, reset and inhibitor arcs (pRes, pInh) left out,
        ' read/write/biflow arcs give both directions, the XOR tX gives one transition for each of its channel outputs.
        Assert.Equal("pIn=2 pMid=0 s=0 pOut=0 pRes=1 pInh=0 pS=0 pI=0" &
                     " | tA: -pIn*2 +pMid*1 +s*1 | tX_pMid: -pMid*1 -s*1 +pMid*2 +s*1 | tX_pOut: -pMid*1 -s*1 +pOut*3 +s*1" &
                     " | tS: -pOut*1 +pS*1", flatNet(back))
    End Sub

    <Fact>
    Public Sub ImportLola_ReadsAFile_OnAGrid()
        Dim doc As PNMLDocument
        Using reader As New IO.StreamReader(DataFile("io-net.lola"))
            doc = PNML2Lola.IO.ImportLola(reader)
        End Using
        Assert.Equal("idle=1 busy=0 ready=0 queue=3 done=0" &
                     " | start: -idle*1 -queue*2 +busy*1 | finish: -busy*1 +idle*1 +done*2 +ready*1 | spawn: +queue*1", flatNet(doc))
        Assert.Equal("finish", doc.trans.ElementAt(1).Name)
        Dim centres As List(Of Point) = doc.Nodes.Select(Function(n) n.Center).ToList()
        Assert.Equal(8, centres.Distinct().Count())
    End Sub

    <Theory>
    <InlineData("MARKING ;")>
    <InlineData("PLACE a; MARKING b: 1;")>
    <InlineData("PLACE a, a; MARKING ;")>
    <InlineData("PLACE a; MARKING ; TRANSITION t CONSUME a: x; PRODUCE ;")>
    <InlineData("PLACE a; MARKING ; TRANSITION t CONSUME a: 1;")>
    <InlineData("PLACE a { open")>
    Public Sub ImportLola_BadInput_Throws(ByVal text As String)
        Assert.Throws(Of FormatException)(Function() PNML2Lola.IO.ImportLola(New IO.StringReader(text)))
    End Sub

End Class
