Imports PNMLIO

''' <summary>PNML is checked against the schema on import.</summary>
Public Class ValidationTests

    ''' <summary>
    ''' Keeps only the messages of Error events, in the order the lister yields them; warnings are
    ''' dropped.
    ''' </summary>
    Friend Shared Function Errors(ByVal lister As PNMLValidationErrorLister) As List(Of String)
        Dim found As New List(Of String)
        For Each e As ValidationEventArgs In lister
            If e.Severity = XmlSeverityType.Error Then found.Add(e.Message)
        Next
        Return found
    End Function

    <Fact>
    Public Sub RejectsWhatTheSchemaDoesNotHold()
        ' With no handler given, an invalid file makes Import return Nothing, and the program
        ' writes nothing for it.
        Assert.Null(PNMLIO.PNMLIO.Import(New XmlTextReader(DataFile("invalid.pnml"))))
        Assert.Empty(Pnml2Any("invalid.pnml").Output)

        Dim lister As New PNMLValidationErrorLister
        ' With a handler, Import2 still builds the document and hands every event to the lister.
        Dim doc As PNML.PNMLDocument = Import2(New XmlTextReader(DataFile("invalid.pnml")), AddressOf lister.Collect)
        Assert.IsType(Of PNML.PNMLPlace)(doc.NetElementByID("p1"))
        Assert.IsType(Of PNML.PNMLTransition)(doc.NetElementByID("t1"))
        ' The errors must mention the colour element and the source attribute.
        Assert.Contains(Errors(lister), Function(m) m.Contains("'colour'"))
        Assert.Contains(Errors(lister), Function(m) m.Contains("'source'"))
    End Sub

    <Fact>
    Public Sub AcceptsWhatExportWrites()
        For Each name As String In {"net.pnml", "pim.pnml", "two.pnml", "page.pnml"}
            ' Both each data file and the program's output of it must validate without errors.
            ' True lets the reader skip any leading whitespace.
            For Each content As String In {File.ReadAllText(DataFile(name)), Pnml2AnyText(name)}
                Dim lister As New PNMLValidationErrorLister
                Assert.NotNull(Import2(XmlStringReader(content, True), AddressOf lister.Collect))
                Assert.Empty(Errors(lister))
            Next
        Next
    End Sub

    <Fact>
    Public Sub ListerYieldsEveryEventInOrderOnEachPass()
        Dim lister As New PNMLValidationErrorLister
        ' The net lacks its id and holds an unknown element, giving exactly two errors in document
        ' order: id first, then bad.
        Import2(XmlStringReader("<pnml><net><bad/></net></pnml>", False), AddressOf lister.Collect)
        Dim first As List(Of String) = Errors(lister)
        Assert.Equal(2, first.Count)
        Assert.Contains("'id'", first(0))
        Assert.Contains("'bad'", first(1))
        ' Enumerating the lister a second time must give the same errors again.
        Assert.Equal(first, Errors(lister))
    End Sub

    <Fact>
    Public Sub CancelOnErrorCancelsForAnError()
        Dim lister As New PNMLValidationErrorLister
        Import2(XmlStringReader("<pnml><net/></pnml>", False), AddressOf lister.Collect)
        ' CancelOnError must set Cancel for each event this import collected.
        For Each e As ValidationEventArgs In lister
            Dim args As New PNMLValidationEventArgs(e)
            CancelOnError(Nothing, args)
            Assert.True(args.Cancel)
        Next
        ' A handler of a later call is the one that hears of it.
        Dim later As New PNMLValidationErrorLister
        ' Single shows the later lister holds only its own one error, not the earlier import's
        ' events as well.
        Import2(XmlStringReader("<pnml><net/></pnml>", False), AddressOf later.Collect)
        Assert.Single(Errors(later))
    End Sub

End Class
