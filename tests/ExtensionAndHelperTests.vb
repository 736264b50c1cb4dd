Imports PNML
Imports PNMLIO
Imports PNMLIO.PNMLIO

''' <summary>PNMLIO's other public calls: the extension serializer hook, readers and writers.</summary>
Public Class ExtensionAndHelperTests

    ''' <summary>Writes a mark in every object and records the nodes it is given to read.</summary>
    Private Class Marker
        Implements IPNMLExtensionSerializer

        ''' <summary>
        ''' Collects every node handed to ReadXml, in call order. The test expects exactly one, the
        ''' net element.
        ''' </summary>
        Public ReadOnly Reads As New List(Of XmlNode)

        Public ReadOnly Property ToolNamespace As Uri Implements IPNMLExtensionSerializer.ToolNamespace
            Get
                ' This is the namespace of the mark element written by WriteXml, and the one the
                ' test binds to the prefix x.
                Return New Uri("urn:example")
            End Get
        End Property

        ''' <summary>
        ''' The object is ignored; only the node is recorded.
        ''' </summary>
        Public Sub ReadXml(ByVal node As XmlNode, ByVal obj As PNMLObject) Implements IPNMLExtensionSerializer.ReadXml
            Reads.Add(node)
        End Sub

        Public Sub WriteXml(ByVal wtr As XmlWriter, ByVal obj As PNMLObject) Implements IPNMLExtensionSerializer.WriteXml
            ' Writes an empty mark element in urn:example inside whatever element the exporter has
            ' open when it calls the hook.
            wtr.WriteStartElement("mark", "urn:example")
            wtr.WriteEndElement()
        End Sub
    End Class

    <Fact>
    Public Sub HandsTheExtensionSerializerEveryObject()
        Dim doc As PNMLDocument = Import(XmlFileReader(DataFile("net.pnml"), False))
        ' Both export paths are run, each with and without a serializer, and compared the same
        ' way.
        For Each asMultiple As Boolean In {False, True}
            Dim plain As New StringBuilder, marked As New StringBuilder
            If asMultiple Then
                ExportAsPossiblyMultiple(doc, XmlStringWriter(plain))
                ExportAsPossiblyMultiple(doc, XmlStringWriter(marked), New Marker)
            Else
                Export(doc, XmlStringWriter(plain))
                Export(doc, XmlStringWriter(marked), New Marker)
            End If
            ' Without a serializer the extension namespace must not appear anywhere in the output.
            Assert.DoesNotContain("urn:example", plain.ToString)
            Dim output As New XmlDocument
            output.LoadXml(marked.ToString)
            Dim ns As New XmlNamespaceManager(output.NameTable)
            ns.AddNamespace("x", "urn:example")
            ' The net, both places and the transition must each hold a mark as a direct child;
            ' arcs are not checked.
            For Each path As String In {"/pnml/net", "/pnml/net/place[@id='p1']", "/pnml/net/place[@id='p2']", "/pnml/net/transition"}
                Assert.NotNull(output.SelectSingleNode(path & "/x:mark", ns))
            Next

            Dim reader As New Marker
            Dim lister As New PNMLValidationErrorLister
            ' The marked output is imported with a fresh Marker as reader, and validation events
            ' go to lister.Collect. An empty error list shows the extra mark elements do not fail
            ' validation.
            Assert.NotNull(Import2(XmlStringReader(marked.ToString, False), AddressOf lister.Collect, reader))
            Assert.Empty(ValidationTests.Errors(lister))
            ' Single fails unless ReadXml was called exactly once, and that one node must be named
            ' net.
            Assert.Equal("net", reader.Reads.Single.Name)
        Next
    End Sub

    <Fact>
    Public Sub ReadersSkipLeadingWhitespaceWhenAskedAndWritersWriteWhatImportReads()
        ' The XML declaration must come first in a document, so the two spaces and newline before
        ' it make this text unreadable unless they are skipped.
        Dim content As String = "  " & vbLf & "<?xml version=""1.0""?><pnml><net id=""n""><place id=""p""/></net></pnml>"
        ' True skips the leading whitespace, so the place p is found. With False, Import returns
        ' Nothing rather than throwing.
        Assert.NotNull(Import(XmlStringReader(content, True)).NetElementByID("p"))
        Assert.Null(Import(XmlStringReader(content, False)))
        ' A plain XmlReader over the trimmed text is accepted as well.
        Assert.NotNull(Import(XmlReader.Create(New StringReader(content.Trim))).NetElementByID("p"))
        ' The same pair of checks runs again through a file on disk.
        File.WriteAllText(DataFile("helpers-in.pnml"), content)
        Assert.NotNull(Import(XmlFileReader(DataFile("helpers-in.pnml"), True)).NetElementByID("p"))
        Assert.Null(Import(XmlFileReader(DataFile("helpers-in.pnml"), False)))

        Dim doc As PNMLDocument = Import(XmlFileReader(DataFile("net.pnml"), False))
        Export(doc, XmlFileWriter(DataFile("helpers-out.pnml")))
        ' The first byte being '<' shows the file writer puts no byte order mark or whitespace
        ' before the document.
        Assert.Equal(AscW("<"), File.ReadAllBytes(DataFile("helpers-out.pnml"))(0))
        ' The output is indented, with the net element on its own line two spaces in.
        Assert.Contains(vbLf & "  <net", File.ReadAllText(DataFile("helpers-out.pnml")))
        Assert.NotNull(Import(XmlFileReader(DataFile("helpers-out.pnml"), False)).NetElementByID("p1"))
        Dim sb As New StringBuilder
        Export(doc, XmlStringWriter(sb))
        ' The string writer writes places with their ids as attributes, in the same form Import
        ' reads.
        Assert.Contains("<place id=""p1"">", sb.ToString)
    End Sub

End Class
