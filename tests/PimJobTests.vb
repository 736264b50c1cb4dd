''' <summary>Pnml2Any -type=pim writes the incidence matrices of a net.</summary>
Public Class PimJobTests

    <Fact>
    Public Sub WritesIncidenceMatrices()
        Dim expected As String = String.Join(vbLf, {"PIM 1.0", "# created with Pnml2Pim, VB.NET version", "",
            "# number of places:", "2", "", "# number of transitions:", "2", "",
            "# initial marking:", "1 0 ", "",
            "# inputs, one line per transition:", "1 0 ", "0 1 ", "",
            "# outputs, one line per transition:", "1 3 ", "0 0 ", ""})
        Assert.Equal(expected, Pnml2AnyText("-type=pim pim.pnml"))
        ' The loop p1 -> t1 -> p1 is written as two arcs and read back as one.
        Assert.Equal(expected, Pnml2AnyText("-type=pim", Pnml2AnyText("pim.pnml")))

        Dim fromNet As String = Pnml2AnyText("-type=pim net.pnml")
        Assert.Contains("# initial marking:" & vbLf & "2 0 " & vbLf, fromNet)
        Assert.Contains("# inputs, one line per transition:" & vbLf & "2 0 " & vbLf, fromNet)
        Assert.Contains("# outputs, one line per transition:" & vbLf & "0 1 " & vbLf, fromNet)

        ' Each file of a run writes to the same standard output, which stays open for the next.
        Dim before As TextWriter = Console.Out
        Dim out As New StringWriter
        Console.SetOut(out)
        Try
            For Each name As String In {"net.pnml", "pim.pnml"}
                Console.SetIn(New StreamReader(DataFile(name)))
                Global.Pnml2Any.PnmlConverter.Outputting("pim").ConvertedStdinToStdout()
            Next
        Finally
            Console.SetOut(before)
        End Try
        Assert.Equal(fromNet & expected, out.ToString.Replace(Environment.NewLine, vbLf))
    End Sub

End Class
