Public Module XML

    ''' <summary>An XmlTextReader over the document that <c>reader</c> is about to read.</summary>
    Public Function TextReaderFromReader(ByVal reader As XmlReader) As XmlTextReader
        reader.MoveToContent()
        Return New XmlTextReader(New StringReader(reader.ReadOuterXml()))
    End Function

End Module
