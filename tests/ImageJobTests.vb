''' <summary>Pnml2Any -type=png (and other image types) draws the net.</summary>
Public Class ImageJobTests

    Private Shared Function IsDark(ByVal c As Color) As Boolean
        Return c.GetBrightness() < 0.6
    End Function

    <Fact>
    Public Sub DrawsTheNet()
        Using bm As New Bitmap(New MemoryStream(Pnml2Any("-type=png net.pnml").Output))
            Assert.Equal(Color.White.ToArgb, bm.GetPixel(0, 0).ToArgb)
            ' The box of what is drawn: from p1's left edge (x 28) to p2's right edge (x 212),
            ' from t1's top (y 44) down to the names.
            Dim left As Integer = bm.Width, right As Integer = 0, top As Integer = bm.Height
            For x As Integer = 0 To bm.Width - 1
                For y As Integer = 0 To bm.Height - 1
                    If IsDark(bm.GetPixel(x, y)) Then
                        left = Math.Min(left, x)
                        right = Math.Max(right, x)
                        top = Math.Min(top, y)
                    End If
                Next
            Next
            Assert.InRange(right - left, 182, 186)
            Dim dx As Integer = left - 28, dy As Integer = top - 44
            ' Arcs between the nodes, at their height; inside t1 and p2 it is white.
            Assert.True(IsDark(bm.GetPixel(80 + dx, 60 + dy)) OrElse IsDark(bm.GetPixel(80 + dx, 59 + dy)))
            Assert.True(IsDark(bm.GetPixel(170 + dx, 60 + dy)) OrElse IsDark(bm.GetPixel(170 + dx, 59 + dy)))
            Assert.False(IsDark(bm.GetPixel(120 + dx, 50 + dy)))
            Assert.False(IsDark(bm.GetPixel(200 + dx, 60 + dy)))
            ' p1 shows its 2 tokens.
            Assert.True(Enumerable.Range(34, 12).Any(Function(x) IsDark(bm.GetPixel(x + dx, 60 + dy))))

            For Each type As String In {"bmp", "gif", "jpg", "jpeg", "tif", "tiff", "PNG"}
                Using other As New Bitmap(New MemoryStream(Pnml2Any("-type=" & type & " net.pnml").Output))
                    Assert.Equal(bm.Size, other.Size)
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub RefusesAnUnknownImageType()
        Dim result = Pnml2Any("-type=xyz net.pnml")
        Assert.StartsWith("Fatal error: ", result.Errors)
        Assert.Empty(result.Output)
    End Sub

    <Fact>
    Public Sub GivesAConverterForEachExtension()
        Assert.Equal("image/png", PnmlConverter.Outputting("png").MimeType)
        Assert.Equal("image/gif", PnmlConverter.Outputting("gif").MimeType)
        Assert.Equal("application/postscript", PnmlConverter.Outputting("eps").MimeType)
    End Sub

End Class
