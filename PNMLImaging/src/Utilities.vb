Public Module Utilities

    ''' <summary>The image format for a dotted file extension such as ".png"; Nothing for an
    ''' extension it does not know.</summary>
    Public Function ImageFormat(ByVal extension As String) As System.Drawing.Imaging.ImageFormat
        Select Case extension.ToLower
            Case ".bmp"
                Return System.Drawing.Imaging.ImageFormat.Bmp
            Case ".gif"
                Return System.Drawing.Imaging.ImageFormat.Gif
            Case ".jpg", ".jpeg"
                Return System.Drawing.Imaging.ImageFormat.Jpeg
            Case ".png"
                Return System.Drawing.Imaging.ImageFormat.Png
            Case ".tif", ".tiff"
                Return System.Drawing.Imaging.ImageFormat.Tiff
            Case Else
                Return Nothing
        End Select
    End Function

End Module
