Imports PNML
Imports PNMLIO.PNMLIO

''' <summary>Several nets in one PNML file, and pages.</summary>
Public Class PagesTests

    ''' <summary>
    ''' Exports either as a single net or, when asMultiple is set, through ExportAsPossiblyMultiple,
    ''' and returns the PNML text. Other test classes use it too.
    ''' </summary>
    Friend Shared Function Written(ByVal doc As PNMLDocument, ByVal asMultiple As Boolean) As String
        Dim sb As New StringBuilder
        If asMultiple Then ExportAsPossiblyMultiple(doc, XmlStringWriter(sb)) Else Export(doc, XmlStringWriter(sb))
        Return sb.ToString
    End Function

    ''' <summary>Checks that <c>doc</c> has the pages Left and Right of two.pnml.</summary>
    Private Shared Sub AssertLeftAndRight(ByVal doc As PNMLDocument)
        ' The pages must come in file order, Left then Right. Single fails if a page has more or
        ' fewer than one place or transition.
        Dim pages As List(Of PNMLPage) = doc.page.ToList
        Assert.Equal({"Left", "Right"}, pages.Select(Function(p) p.net.Name))
        Dim left As PNMLPlace = pages(0).net.place.Single
        Assert.Equal(1, left.Marking.Count)
        ' Left's transition takes one token from its place, while Right's transition puts one on
        ' its own place.
        Assert.Equal(1, pages(0).net.trans.Single.PreDerefBag.Count(left))
        Dim right As PNMLPlace = pages(1).net.place.Single
        Assert.Equal(0, right.Marking.Count)
        Assert.Equal(1, pages(1).net.trans.Single.PostDerefBag.Count(right))
        Assert.Single(pages(0).net.arc)
        Assert.Single(pages(1).net.arc)
    End Sub

    <Fact>
    Public Sub ReadsAndWritesSeveralNets()
        Dim doc As PNMLDocument = Import(XmlFileReader(DataFile("two.pnml"), False))
        AssertLeftAndRight(doc)
        ' two.pnml can be written back as separate nets; net.pnml, with no such pages, cannot.
        Assert.True(CanBeMultipleNets(doc))
        Assert.False(CanBeMultipleNets(Import(XmlFileReader(DataFile("net.pnml"), False))))

        Dim multiple As New XmlDocument
        multiple.LoadXml(Written(doc, True))
        Assert.Equal({"Left", "Right"}, multiple.SelectNodes("/pnml/net/name/text").Cast(Of XmlNode).Select(Function(n) n.InnerText))
        ' The second net element must hold the arc into the second page's place. That place's id
        ' is taken from the document because it need not be p1.
        Assert.Equal(1, multiple.SelectNodes("/pnml/net[2]/arc[@target='" & doc.page(1).net.place.Single.Id & "']").Count)
        ' Reading the multiple-net text back must rebuild the same two pages.
        AssertLeftAndRight(Import(XmlStringReader(multiple.OuterXml, False)))

        ' Written as one net, the two pages stay as page elements inside a single net and still
        ' read back as Left and Right.
        Dim oneNet As String = Written(doc, False)
        Dim one As New XmlDocument
        one.LoadXml(oneNet)
        Assert.Equal(2, one.SelectNodes("/pnml/net/page").Count)
        AssertLeftAndRight(Import(XmlStringReader(oneNet, False)))
        ' The program's own output of two.pnml also keeps a single net with two pages.
        one.LoadXml(Pnml2AnyText("two.pnml"))
        Assert.Equal(1, one.SelectNodes("/pnml/net").Count)
        Assert.Equal(2, one.SelectNodes("/pnml/net/page").Count)
    End Sub

    <Fact>
    Public Sub GivesAClashingIdAFreeOne()
        Dim doc As PNMLDocument = Import(XmlFileReader(DataFile("two.pnml"), False))
        Dim ids As New List(Of String)
        For Each p As PNMLPage In doc.page
            For Each n As PNMLNode In p.net.Nodes
                ' Each node must be the very object the document's id lookup returns for its id.
                Assert.Same(n, doc.NetElementByID(n.Id))
                ids.Add(n.Id)
            Next
        Next
        ' Four distinct ids across both pages, so no two nodes share one.
        Assert.Equal(4, ids.Distinct.Count)
        Assert.Equal("p1", doc.page(0).net.place.Single.Id)
        ' The first page keeps p1, while the second page's place is given another id.
        Assert.NotEqual("p1", doc.page(1).net.place.Single.Id)
    End Sub

    <Fact>
    Public Sub LeadsAReferencePlaceToItsPlace()
        Dim doc As PNMLDocument = Import(XmlFileReader(DataFile("page.pnml"), False))
        Dim outer As PNMLPlace = CType(doc.NetElementByID("outer"), PNMLPlace)
        Dim pageNet As PNMLNet = doc.page.Single.net
        Dim r1 As PNMLReferencePlace = CType(doc.NetElementByID("r1"), PNMLReferencePlace)
        ' The reference place belongs to the page's net, but it points to the place outer.
        Assert.Contains(r1, pageNet.Nodes)
        Assert.Same(outer, r1.MyPlace)
        ' The arc from r1 to t1 counts as an input from outer itself, since the bag counts the
        ' place that r1 leads to.
        Assert.Equal(1, CType(doc.NetElementByID("t1"), PNMLTransition).PreDerefBag.Count(outer))

        Dim output As New XmlDocument
        output.LoadXml(Written(doc, False))
        Dim page As XmlNode = output.SelectSingleNode("/pnml/net/page")
        ' On export the reference place, its ref and the arc from r1 are kept rather than
        ' redirected to outer.
        Assert.NotNull(page.SelectSingleNode("referencePlace[@id='r1' and @ref='outer']"))
        Assert.NotNull(page.SelectSingleNode("transition[@id='t1']"))
        Assert.NotNull(page.SelectSingleNode("arc[@source='r1' and @target='t1']"))

        ' A reference place may lead to a place of its own net.
        Dim sameNet As PNMLDocument = Import(XmlStringReader("<pnml><net id=""n""><referencePlace id=""r"" ref=""p""/>" &
            "<place id=""p""/><transition id=""t""/><arc id=""a"" source=""r"" target=""t""/></net></pnml>", False))
        ' Here the reference place comes before its place in the XML, so the reference is resolved
        ' even though it points forward.
        Dim p As PNMLPlace = CType(sameNet.NetElementByID("p"), PNMLPlace)
        Assert.Same(p, CType(sameNet.NetElementByID("r"), PNMLReferencePlace).MyPlace)
        Assert.Equal(1, CType(sameNet.NetElementByID("t"), PNMLTransition).PreDerefBag.Count(p))
    End Sub

End Class
