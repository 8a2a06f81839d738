Imports PNML

''' <summary>A structural walk over a document through the public model: one line per net, node and arc.</summary>
Friend Module IoDescription
    ''' <summary>
    ''' Describe writes one line per net from AllNets, then one line per node with its type name,
    ''' id, name, centre and size plus type-specific flags, then one line per arc. Two documents
    ''' with the same structure give the same text, which is what the round-trip and namespace tests
    ''' compare.
    ''' </summary>
    Function Describe(ByVal doc As PNMLDocument) As String
        Dim sb As New Text.StringBuilder
        For Each net As PNMLNet In doc.AllNets()
            sb.AppendLine("net " & net.Id & " '" & net.Name & "'")
            For Each n As PNMLNode In net.Nodes
                sb.Append(n.GetType().Name & " " & n.Id & " '" & n.Name & "' " & n.Center.ToString() & n.Dimension.ToString())
                ' Places and reference places both take this branch: a place names itself ("of
                ' pIn" for pIn), a reference place names the place it points to ("of pOut" for
                ' r1).
                If TypeOf n Is PNMLRefOrPlace Then sb.Append(" of " & CType(n, PNMLRefOrPlace).MyPlace.Id)
                If TypeOf n Is PNMLPlace Then
                    Dim p As PNMLPlace = CType(n, PNMLPlace)
                    sb.Append(" store=" & p.IsStore & " cs=" & p.IsCaseSensitive & " m=" & p.Marking.Count)
                    ' The capacity part is added only when CapacityFor is set, giving for example
                    ' "cap=pMid" for the store place s.
                    If p.CapacityFor IsNot Nothing Then sb.Append(" cap=" & p.CapacityFor.Id)
                End If
                If TypeOf n Is PNMLTransition Then
                    Dim t As PNMLTransition = CType(n, PNMLTransition)
                    sb.Append(" xor=" & t.IsXor & " timed=" & t.IsTimed & " roles=")
                    ' Each role is written as id/name followed by ";". A transition without roles
                    ' ends at "roles=", as tX does.
                    For Each r As PNMLRole In t.PossibleRoles
                        sb.Append(r.Id & "/" & r.Name & ";")
                    Next
                End If
                If TypeOf n Is PNMLPage Then sb.Append(" placeXor=" & CType(n, PNMLPage).IsPlaceXor)
                If TypeOf n Is PNMLComment Then sb.Append(" text=" & CType(n, PNMLComment).Description)
                sb.AppendLine()
            Next
            ' Arcs are read through the net's ContentAsSelection rather than its Nodes list, one
            ' line each, with consumed/produced counts.
            For Each a As PNMLArc In net.ContentAsSelection.Arcs
                sb.Append("arc " & a.Id & " " & a.sourceNode.Id & ">" & a.targetNode.Id & " " & a.FullType & " " & a.NrTokensConsumed & "/" & a.NrTokensProduced)
                ' The loop reads SupportPoints from index 1 through Count. An arc without support
                ' points gets nothing here, as "arc a2 tA>pMid outflow 0/1" shows.
                For i As Integer = 1 To a.SupportPoints.Count
                    sb.Append(" " & a.SupportPoints(i).ToString())
                Next
                sb.AppendLine()
            Next
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The split uses Environment.NewLine, the terminator AppendLine writes. RemoveEmptyEntries
    ''' drops the empty piece after the last line break, so every entry is a full line.
    ''' </summary>
    Function Lines(ByVal description As String) As String()
        Return description.Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
    End Function
End Module

Public Class PnmlIOTests

    ''' <summary>
    ''' Each call imports the file again, so a test gets a document no other step has touched.
    ''' </summary>
    Private Shared Function full() As PNMLDocument
        Return PNMLIO.PNMLIO.ImportFile(DataFile("io-full.pnml"))
    End Function

    <Fact>
    Public Sub ImportFile_ReadsEveryFeature()
        Dim doc As PNMLDocument = full()
        ' FilePath keeps the exact path that was passed to ImportFile.
        Assert.Equal(DataFile("io-full.pnml"), doc.FilePath)
        Dim d As String() = Lines(Describe(doc))
        ' Nets in depth-first order: the document, the page Sub, the page Inner nested in it.
        Assert.Equal({"net full 'Full'", "net pg1 'Sub'", "net pg2 'Inner'"}, d.Where(Function(l) l.StartsWith("net ")).ToArray())
        ' m is the count of tokens in the place's marking, 2 for pIn and 0 for s.
        Assert.Contains("PNMLPlace pIn 'Start' {X=60,Y=80}{Width=30, Height=30} of pIn store=False cs=True m=2", d)
        Assert.Contains("PNMLPlace s 'Store' {X=260,Y=200}{Width=30, Height=30} of s store=True cs=False m=0 cap=pMid", d)
        Assert.Contains("PNMLTransition tA 'A' {X=160,Y=80}{Width=40, Height=30} xor=False timed=True roles=clerk/Clerk;", d)
        Assert.Contains("PNMLTransition tX 'X' {X=360,Y=80}{Width=40, Height=30} xor=True timed=False roles=", d)
        Assert.Contains("PNMLPage pg1 'Sub' {X=360,Y=200}{Width=50, Height=40} placeXor=True", d)
        Assert.Contains("PNMLReferencePlace r1 'End ref' {X=60,Y=60}{Width=30, Height=30} of pOut", d)
        Assert.Contains("PNMLComment c1 'Note' {X=100,Y=300}{Width=100, Height=40} text=Read me", d)
        Assert.Contains("PNMLInPage ip1 'Region' {X=300,Y=100}{Width=400, Height=160}", d)
        ' Every arc type with its counts; the type follows from the direction where the file gives none.
        Assert.Contains("arc a1 pIn>tA inflow 2/0 {X=110,Y=40} {X=130,Y=50}", d)
        Assert.Contains("arc a2 tA>pMid outflow 0/1", d)
        Assert.Contains("arc a3 pMid>tX biflow 1/2", d)
        Assert.Contains("arc a4 tX>pOut outflow 0/3", d)
        ' Reset and inhibitor arcs report 0/0, while read and write arcs carry counts.
        Assert.Contains("arc a5 pRes>tA reset 0/0", d)
        Assert.Contains("arc a6 pInh>tA inhibitor 0/0", d)
        Assert.Contains("arc a7 s>tX read 1/1", d)
        Assert.Contains("arc a8 tA>s write 0/1", d)
        Assert.Contains("arc b1 r1>tS inflow 1/0", d)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub Export_ThenImport_GivesTheSameStructure(ByVal multiple As Boolean)
        Dim doc As PNMLDocument = full()
        Dim sb As New Text.StringBuilder
        If multiple Then
            ' With multiple set, each subnet is written as its own net element. Otherwise the
            ' export writes a single net.
            PNMLIO.PNMLIO.ExportAsPossiblyMultiple(doc, PNMLIO.PNMLIO.XmlStringWriter(sb), Nothing)
        Else
            PNMLIO.PNMLIO.Export(doc, PNMLIO.PNMLIO.XmlStringWriter(sb), Nothing)
        End If
        ' The writer is closed by the export, so the text is complete; one net element per subnet when multiple.
        Dim xml As String = sb.ToString()
        Assert.EndsWith("</pnml>", xml)
        ' Splitting on "<net " yields one piece more than there are occurrences. That gives 3 for
        ' full, pg1 and pg2 when multiple, and 1 otherwise.
        Assert.Equal(If(multiple, 3, 1), xml.Split({"<net "}, StringSplitOptions.None).Length - 1)
        ' The second argument asks for a namespace-aware reader, as the namespace test names it.
        Dim back As PNMLDocument = PNMLIO.PNMLIO.Import(PNMLIO.PNMLIO.XmlStringReader(xml, True), Nothing)
        Assert.Equal(Describe(doc), Describe(back))
    End Sub

    <Fact>
    Public Sub Export_ToFile_ClosesIt_AndReadsBack()
        Dim doc As PNMLDocument = full()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "io-export-test.pnml")
        PNMLIO.PNMLIO.ExportAsPossiblyMultiple(doc, PNMLIO.PNMLIO.XmlFileWriter(path), Nothing)
        IO.File.AppendAllText(path, "") ' fails when the file is still open for writing
        Assert.Equal(Describe(doc), Describe(PNMLIO.PNMLIO.ImportFile(path)))
        IO.File.Delete(path)
    End Sub

    <Theory>
    <InlineData(True, True)>
    <InlineData(False, True)>
    <InlineData(True, False)>
    <InlineData(False, False)>
    Public Sub Import_WithOrWithoutNamespace(ByVal keepNamespace As Boolean, ByVal namespaceAware As Boolean)
        Dim text As String = IO.File.ReadAllText(DataFile("io-full.pnml"))
        ' Removing the xmlns attribute leaves every element in no namespace. All four combinations
        ' of text and reader must still describe the same structure as the file read from disk.
        If Not keepNamespace Then text = text.Replace(" xmlns=""http://www.pnml.org/version-2009/grammar/pnml""", "")
        Dim doc As PNMLDocument = PNMLIO.PNMLIO.Import(PNMLIO.PNMLIO.XmlStringReader(text, namespaceAware), Nothing)
        Assert.Equal(Describe(full()), Describe(doc))
    End Sub

    <Theory>
    <InlineData("not xml")>
    <InlineData("<net id=""n""/>")>
    <InlineData("<pnml/>")>
    <InlineData("<pnml><net id=""n""><page id=""g""><place id=""p""/><arc id=""a"" source=""p"" target=""t""/></page></net></pnml>")>
    <InlineData("<pnml><net id=""n""><page id=""g""><place id=""p""/><place id=""q""/><arc id=""a"" source=""p"" target=""q""/></page></net></pnml>")>
    <InlineData("<pnml><net id=""n""><page id=""g""><referencePlace id=""r"" ref=""x""/></page></net></pnml>")>
    Public Sub Import_BadInput_Throws(ByVal xml As String)
        ' Six inputs: text that is not XML, a net without a pnml root, an empty pnml, an arc to an
        ' unknown target, an arc from place to place, and a reference to an unknown place.
        ' ThrowsAny accepts any exception type, so only the failure itself is fixed, not its kind.
        Assert.ThrowsAny(Of Exception)(Function() PNMLIO.PNMLIO.Import(PNMLIO.PNMLIO.XmlStringReader(xml, True), Nothing))
    End Sub

End Class
