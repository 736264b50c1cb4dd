Public Class BuildJobTests

    <Fact>
    Public Sub Smoke()
        Dim out As String = Pnml2AnyText("net.pnml")
        Assert.Contains("Producer", out)
    End Sub

End Class
