Imports PNML
Imports PNMLIO.PNMLIO

''' <summary>PNMLIO reads and writes LoLA's net text.</summary>
Public Class LolaTests

    ''' <summary>
    ''' Writes the LoLA text to a string and turns the platform's newlines into LF, so the expected
    ''' texts below hold on any platform.
    ''' </summary>
    Private Shared Function Lola(ByVal doc As PNMLDocument) As String
        Dim writer As New StringWriter
        exportToLola(doc, writer)
        Return writer.ToString.Replace(Environment.NewLine, vbLf)
    End Function

    <Fact>
    Public Sub ReadsAndWritesLola()
        Dim text As String = File.ReadAllText(DataFile("net.lola"))
        ' Lines may end in any convention, whatever the platform's own.
        For Each doc As PNMLDocument In {ImportLola(text), ImportLola(New StreamReader(DataFile("net.lola"))),
                                         ImportLola(text.Replace(vbLf, vbCrLf)), ImportLola(text.Replace(vbLf, vbCr))}
            ' The text is read four ways: as a string, from a stream, with CRLF endings and with
            ' CR endings. Each must give the same places and transitions in file order.
            Assert.Equal({"p1", "p2", "p3"}, doc.place.Select(Function(p) p.Id))
            ' Marking.Count is the token count per place, so p1 starts with 2 tokens and the
            ' others with none.
            Assert.Equal({2, 0, 0}, doc.place.Select(Function(p) p.Marking.Count))
            Assert.Equal({"t1", "t2"}, doc.trans.Select(Function(t) t.Id))
            ' The document is written as PNML and converted to PIM, one matrix row per transition.
            ' For example, t1 takes 2 tokens from p1 (row "2 0 0") and puts one each on p2 and p3
            ' (row "0 1 1").
            Dim pim As String = Pnml2AnyText("-type=pim", PagesTests.Written(doc, False))
            Assert.Contains("# inputs, one line per transition:" & vbLf & "2 0 0 " & vbLf & "0 1 1 " & vbLf, pim)
            Assert.Contains("# outputs, one line per transition:" & vbLf & "0 1 1 " & vbLf & "1 0 0 " & vbLf, pim)
            ' MARKING lists only places holding tokens. CONSUME and PRODUCE are followed by two
            ' spaces, and each place is followed by its arc weight.
            Assert.Equal("PLACE p1, p2, p3;" & vbLf & "MARKING p1: 2;" & vbLf &
                         "TRANSITION t1" & vbLf & "CONSUME  p1: 2;" & vbLf & "PRODUCE  p2: 1, p3: 1;" & vbLf &
                         "TRANSITION t2" & vbLf & "CONSUME  p2: 1, p3: 1;" & vbLf & "PRODUCE  p1: 1;" & vbLf, Lola(doc))
        Next

        ' net.pnml's input of weight 2 from p1 must be written as one LoLA entry of 2.
        Dim fromPnml As PNMLDocument = Import(XmlFileReader(DataFile("net.pnml"), False))
        Assert.Contains("CONSUME  p1: 2;", Lola(fromPnml))
    End Sub

    <Fact>
    Public Sub ReadsBackWhatItWritesWithNoMarkingAndEmptyLists()
        ' The net is built by hand so it has no tokens, a transition with no inputs and a
        ' transition with no outputs.
        Dim doc As New PNMLDocument
        Dim p1 As New PNMLPlace(False, False, New Point(10, 10), PNMLRefOrPlace.DefaultSize, doc, "p1")
        Dim p2 As New PNMLPlace(False, False, New Point(50, 10), PNMLRefOrPlace.DefaultSize, doc, "p2")
        Dim source As New PNMLTransition(False, New Point(30, 40), PNMLNode.DefaultSize, doc, "source")
        Dim sink As New PNMLTransition(False, New Point(30, 80), PNMLNode.DefaultSize, doc, "sink")
        ' Connect joins source to p1 with a single arc, whose weight is set to 3.
        Connecting.Connect(source, p1).Arcs.One.SetNrTokensProduced(3)
        Connecting.Connect(p2, sink)
        Dim written As String = Lola(doc)
        ' With no tokens anywhere the MARKING line is left out, and each empty arc list is written
        ' as a bare "CONSUME ;" or "PRODUCE ;".
        Assert.DoesNotContain("MARKING", written)
        Assert.Contains("CONSUME ;", written)
        Assert.Contains("PRODUCE ;", written)

        ' Platform newlines are restored before reading back. The second export must match the
        ' first, and the weight 3 from source to p1 must survive.
        Dim back As PNMLDocument = ImportLola(written.Replace(vbLf, Environment.NewLine))
        Assert.Equal(written, Lola(back))
        Assert.Equal(3, CType(back.NetElementByID("source"), PNMLTransition).PostDerefBag.Count(CType(back.NetElementByID("p1"), PNMLPlace)))
    End Sub

End Class
