''' <summary>Pnml2Any reads PNML and writes it back.</summary>
Public Class BuildJobTests

    ''' <summary>PNML with the arc ids left out, which the writer numbers anew.</summary>
    Public Shared Function WithoutArcIds(ByVal pnml As String) As String
        ' The pattern drops the id attribute from each arc start tag, so `<arc id="a7"
        ' source="p1"` becomes `<arc source="p1"`. Two outputs whose arcs were numbered
        ' differently then compare equal. It only matches an id written directly after "<arc ", as
        ' the first attribute.
        Return Regex.Replace(pnml, "<arc id=""[^""]*""", "<arc")
    End Function

    <Fact>
    Public Sub ConvertsPnmlToPnml()
        ' With no -type the program writes PNML to standard output. The XPath checks below confirm
        ' that the net name, place names, markings, positions and transition names all come
        ' through.
        Dim out As String = Pnml2AnyText("net.pnml")
        Dim doc As New XmlDocument
        doc.LoadXml(out)
        Assert.Equal(1, doc.SelectNodes("/pnml/net").Count)
        Dim net As XmlNode = doc.SelectSingleNode("/pnml/net")
        Assert.Equal("Producer", net.SelectSingleNode("name/text").InnerText)
        Dim p1 As XmlNode = net.SelectSingleNode("place[@id='p1']")
        Assert.Equal("ready", p1.SelectSingleNode("name/text").InnerText)
        Assert.Equal("2", p1.SelectSingleNode("initialMarking/text").InnerText)
        Assert.Equal("40", p1.SelectSingleNode("graphics/position/@x").Value)
        Assert.Equal("60", p1.SelectSingleNode("graphics/position/@y").Value)
        Assert.Equal("0", net.SelectSingleNode("place[@id='p2']/initialMarking/text").InnerText)
        Assert.Equal("produce", net.SelectSingleNode("transition[@id='t1']/name/text").InnerText)
        ' Two separate arcs from p1 to t1 are expected in the output, out of three arcs in all.
        Assert.Equal(2, net.SelectNodes("arc[@source='p1' and @target='t1']").Count)
        Assert.Equal(1, net.SelectNodes("arc[@source='t1' and @target='p2']").Count)
        Assert.Equal(3, net.SelectNodes("arc").Count)

        ' The program runs with the data folder as its working directory, so saving the output
        ' there lets it be read back by bare file name.
        File.WriteAllText(DataFile("build-out.pnml"), out)
        ' Reading the written file back, whether by name here or through standard input on the
        ' next line, must give the same text apart from arc ids.
        Assert.Equal(WithoutArcIds(out), WithoutArcIds(Pnml2AnyText("build-out.pnml")))
        Assert.Equal(WithoutArcIds(out), WithoutArcIds(Pnml2AnyText("", out)))
        ' Feeding net.pnml through standard input must give exactly the same output as naming the
        ' file, arc ids included.
        Assert.Equal(out, Pnml2AnyText("", File.ReadAllText(DataFile("net.pnml"))))
        ' Two names in one argument string give the single-file output twice, joined with nothing
        ' in between.
        Assert.Equal(out & out, Pnml2AnyText("net.pnml  net.pnml"))
    End Sub

    <Fact>
    Public Sub ReadsBackActorsAndFiringWeightsAsWritten()
        ' The culture is saved so the Finally block can restore it, keeping de-DE from leaking
        ' into later tests on the same thread.
        Dim before As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        ' A culture whose decimal separator is a comma.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' Both the Yasper actor inside a role and a firing weight of 1.5 must survive import
            ' and export. If the number were parsed or written with the current comma-decimal
            ' culture, it would not come back as "1.5".
            Dim doc As PNML.PNMLDocument = PNMLIO.PNMLIO.Import(PNMLIO.PNMLIO.XmlStringReader(
                "<pnml><net id=""n""><toolspecific tool=""Yasper""><roles><role id=""r""><name><text>clerk</text></name>" &
                "<actor><name><text>Ann</text></name></actor></role></roles></toolspecific><transition id=""t"">" &
                "<toolspecific tool=""Yasper""><firingWeight><text>1.5</text></firingWeight></toolspecific></transition></net></pnml>", False))
            Dim out As New XmlDocument
            out.LoadXml(PagesTests.Written(doc, False))
            ' local-name() matches the actor and its name whatever namespace the writer gives
            ' them. The firingWeight path, by contrast, expects unqualified elements.
            Assert.Equal("Ann", out.SelectSingleNode("//*[local-name()='actor']/*[local-name()='name']").InnerText)
            Assert.Equal("1.5", out.SelectSingleNode("//transition/toolspecific/firingWeight").InnerText)
        Finally
            Globalization.CultureInfo.CurrentCulture = before
        End Try
    End Sub

    <Fact>
    Public Sub ReportsAMissingFileAndWritesNothingForMalformedXml()
        ' A missing input file gives error text starting "Fatal error: " and no bytes on standard
        ' output.
        Dim missing = Pnml2Any("nosuch.pnml")
        Assert.StartsWith("Fatal error: ", missing.Errors)
        Assert.Empty(missing.Output)
        ' The net element is never closed, so the XML is malformed; the test only checks that
        ' nothing is written.
        Assert.Empty(Pnml2Any("", "<pnml><net id=""n1""></pnml>").Output)
    End Sub

End Class
