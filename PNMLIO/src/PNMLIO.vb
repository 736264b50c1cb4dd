Imports System.Xml
Imports PNML
Imports System.Drawing
Imports System.IO
Imports System.Text

''' <summary>
''' Extension hook that every import and export routine below passes unchanged to the
''' PNMLDocumentSerializer constructor; each member receives either the XML node being read or the
''' writer, together with the PNMLObject concerned.
''' </summary>
Public Interface IPNMLExtensionSerializer
    ReadOnly Property ToolNamespace As Uri
    Sub ReadXml(ByVal node As XmlNode, ByVal obj As PNMLObject)
    Sub WriteXml(ByVal wtr As XmlWriter, ByVal obj As PNMLObject)
End Interface

''' <summary>
''' Handlers receive the schema validation event through e.SchemaValidationEvent and can stop
''' reading by setting e.Cancel, as CancelOnError does.
''' </summary>
Public Delegate Sub PNMLValidationEventHandler(ByVal sender As Object, ByVal e As PNMLValidationEventArgs)

Public Module PNMLIO
    ''' <summary>
    ''' Default handler used by Import: only Error severity sets Cancel, so warnings leave reading
    ''' unaffected.
    ''' </summary>
    Public Sub CancelOnError(ByVal sender As Object, ByVal e As PNMLValidationEventArgs)
        If (e.SchemaValidationEvent.Severity = System.Xml.Schema.XmlSeverityType.Error) Then
            e.Cancel = True
        End If
    End Sub

    Public Function Import(ByVal reader As XmlReader, Optional ByVal extSerializer As IPNMLExtensionSerializer = Nothing) As PNMLDocument

        Return Import2(reader, AddressOf CancelOnError, extSerializer)
    End Function

    ''' <summary>
    ''' Reads a whole PNML document from reader, reporting validation events to errorHandler; the
    ''' first constructor argument is False here and in Export, and True only in
    ''' ExportAsPossiblyMultiple.
    ''' </summary>
    Public Function Import2(ByVal reader As XmlReader, ByVal errorHandler As PNMLValidationEventHandler, Optional ByVal extSerializer As IPNMLExtensionSerializer = Nothing) As PNMLDocument
        Dim serializer As PNMLDocumentSerializer = New PNMLDocumentSerializer(False, errorHandler, extSerializer)
        ' ReadXml and WriteXml are called through the IXmlSerializable interface rather than on
        ' the serializer variable.
        Dim irs As System.Xml.Serialization.IXmlSerializable = serializer
        ' The Finally closes the reader whether or not ReadXml throws, so the caller must not
        ' reuse it after this call.
        Try
            irs.ReadXml(reader)
        Finally
            reader.Close()
        End Try
        ' Document is the result that ReadXml filled in.
        Return serializer.Document
    End Function

    Public Sub Export(ByVal doc As PNMLDocument, ByVal writer As XmlWriter, Optional ByVal extSerializer As IPNMLExtensionSerializer = Nothing)
        ' Export passes no validation handler, since nothing is validated on output.
        Dim serializer As PNMLDocumentSerializer = New PNMLDocumentSerializer(False, Nothing, extSerializer)
        Dim irs As System.Xml.Serialization.IXmlSerializable = serializer
        ' Document must be assigned before WriteXml, because the serializer writes whatever
        ' document it holds.
        serializer.Document = doc
        irs.WriteXml(writer)
        ' The writer is closed once writing returns, so callers cannot append to it afterwards.
        writer.Close()
    End Sub

    Public Sub ExportAsPossiblyMultiple(ByVal doc As PNMLDocument, ByVal writer As XmlWriter, Optional ByVal extSerializer As IPNMLExtensionSerializer = Nothing)
        Dim serializer As PNMLDocumentSerializer = New PNMLDocumentSerializer(True, Nothing, extSerializer)
        Dim irs As System.Xml.Serialization.IXmlSerializable = serializer
        serializer.Document = doc
        irs.WriteXml(writer)
        writer.Close()
    End Sub


    ''' <summary>
    ''' A net with zero or one page gives False; only two or more pages give True.
    ''' </summary>
    Public Function CanBeMultipleNets(ByVal net As PNMLNet) As Boolean
        Return net.page.Count() > 1
    End Function

    ''' <summary>
    ''' Consumes leading whitespace so the XML parser starts at the first real character, since an
    ''' XML declaration must be the very first thing in a document; Peek returning -1 means end of
    ''' input and stops the loop.
    ''' </summary>
    Private Sub skipInitialWhitespace(ByVal rdr As TextReader)
        While True
            Dim nextChar As Integer = rdr.Peek
            If nextChar = -1 Then
                Exit While
            Else
                If Char.IsWhiteSpace(Convert.ToChar(nextChar)) Then
                    rdr.Read()
                Else
                    Exit While
                End If
            End If
        End While
    End Sub

    Public Function XmlStringReader(ByVal content As String, ByVal skipAnyInitialWhitespace As Boolean) As XmlTextReader
        'Create XmlTextReader for StringReader based on PNMLString
        Dim rdr As StringReader = New StringReader(content)
        If skipAnyInitialWhitespace Then
            skipInitialWhitespace(rdr)
        End If
        Dim reader As New XmlTextReader(rdr)
        Return reader
    End Function

    Public Function XmlFileReader(ByVal filePath As String, ByVal skipAnyInitialWhitespace As Boolean) As XmlTextReader
        Dim FiStr As New FileStream(filePath, FileMode.Open, FileAccess.Read)
        Dim rdr As StreamReader
        ' With skipping, the stream is wrapped in a StreamReader so characters can be peeked and
        ' consumed; otherwise XmlTextReader reads the raw FileStream itself.
        If skipAnyInitialWhitespace Then
            rdr = New StreamReader(FiStr)
            skipInitialWhitespace(rdr)
            Return New XmlTextReader(rdr)
        Else
            Return New XmlTextReader(FiStr)
        End If
    End Function

    Public Function XmlFileWriter(ByVal filePath As String) As XmlTextWriter
        ' create a writer and open the file
        Static utf8 As UTF8Encoding = New UTF8Encoding(False) 'False to not emit Byte Order Mark
        ' This constructor creates the file, or overwrites it if it already exists.
        Dim wr = New XmlTextWriter(filePath, utf8)
        'Choose pretty layouting
        wr.Formatting = Formatting.Indented
        Return wr
    End Function

    Public Function XmlStringWriter(ByVal content As StringBuilder) As XmlTextWriter
        ' Output accumulates in the caller's StringBuilder; unlike XmlFileWriter, no indented
        ' formatting is set.
        Return New XmlTextWriter(New StringWriter(content))
    End Function


    ''' <summary>
    ''' Reads the reader to its end and closes it before handing the text to the string overload.
    ''' </summary>
    Public Function ImportLola(ByVal rdr As System.IO.TextReader) As PNMLDocument
        Dim netTokenContent = rdr.ReadToEnd
        rdr.Close()
        Return ImportLola(netTokenContent)
    End Function

    ''' <summary>
    ''' Parses LoLA text of the form "PLACE a, b; MARKING a: 1; TRANSITION t CONSUME a: 1; PRODUCE
    ''' b: 1;" into a new document, with ';' ending every segment.
    ''' </summary>
    Public Function ImportLola(ByVal lolaString As String) As PNMLDocument
        ' Layout: places go in a column at x=20 starting at y=3*32=96, each one 30 lower;
        ' transitions go in a row at y=32 starting at x=60, each one 42 to the right.
        Dim PlaceDiameter As Integer = 20
        Const heightTPplace As Integer = 3
        Dim rowSep As Integer = 10

        Dim TransWidth As Integer = 32
        Dim colSep As Integer = 10


        Dim newDoc As New PNMLDocument
        ' Line breaks become spaces, so keywords are separated only by spaces and the newline
        ' layout exportToLola writes reads back the same.
        lolaString = lolaString.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")
        Dim charPos As Integer

        Dim command As String
        Dim name As String

        Dim places As String
        Dim placeWeight As String
        Dim trName As String

        Dim rowTran As Integer = 0 'index for nr of emitted transitions

        Dim rowPlace As Integer = 0

        ' The input must be at least five characters long, or Substring throws.
        Dim lblStr As String = lolaString.Substring(0, 5)

        Dim placeSize As New Size(PlaceDiameter, PlaceDiameter)
        Dim placePos As New Point(PlaceDiameter, heightTPplace * TransWidth)
        Dim nPlace As PNMLPlace
        Dim tokens As String
        Dim t As Integer
        Dim placeMarking As String
        Dim p As Integer

        Dim transSize As New Size(TransWidth, TransWidth)
        Dim transPos As New Point(PlaceDiameter * 3, TransWidth)
        Dim nTransition As PNMLTransition
        Dim placeStrings() As String = Nothing
        Dim arcPlace As PNML.PNMLPlace
        Dim connection As IPNMLSelection

        ' For "PLACE a, b;" charPos is 10 and Substring(6, 4) gives "a, b"; a missing ';' makes
        ' IndexOf return -1 and Substring throw.
        If lblStr.ToUpper = "PLACE" Then
            charPos = lolaString.IndexOf(";")
            lblStr = lolaString.Substring(6, charPos - 6)
            places = lblStr
            For Each name In places.Split(",".ToCharArray)
                ' Later MARKING, CONSUME and PRODUCE entries look places up through NetElementByID
                ' by this trimmed name.
                nPlace = New PNMLPlace(False, False, placePos, placeSize, newDoc, name.Trim)
                placePos.Y += rowSep + PlaceDiameter
                rowPlace += 1
            Next
            If lolaString.IndexOf(";", charPos + 1) > 0 Then
                lblStr = lolaString.Substring(charPos + 1, lolaString.IndexOf(";", charPos + 1) - (charPos + 1)).Trim
                ' The segment must contain a space after its keyword, or Substring(0, -1) throws.
                command = lblStr.Substring(0, lblStr.IndexOf(" "))
                If command.ToUpper = "MARKING" Then
                    ' charPos advances only when the segment is MARKING; otherwise the same
                    ' segment is read again below as the first transition.
                    charPos = lolaString.IndexOf(";", charPos + 1)
                    lblStr = lblStr.Substring(7).Trim
                    tokens = lblStr
                    For Each placeMarking In tokens.Split(",".ToCharArray)
                        placeStrings = placeMarking.Split(":".ToCharArray)
                        ' For "a: 2", two PNMLTokenContent objects are added to a's marking; a
                        ' count of zero or less adds none.
                        t = Int32.Parse(placeStrings(1).Trim)
                        For p = 1 To t
                            CType(newDoc.NetElementByID(placeStrings(0).Trim), PNMLPlace).Marking.Add(New PNMLTokenContent)
                        Next
                    Next 'placeMarking
                End If
            End If
        End If

        ' When no further ';' follows, command stays empty and the document holds only places.
        If lolaString.IndexOf(";", charPos + 1) > 0 Then
            lblStr = lolaString.Substring(charPos + 1, lolaString.IndexOf(";", charPos + 1) - (charPos + 1)).Trim
            charPos = lolaString.IndexOf(";", charPos + 1)
            command = lblStr.Substring(0, lblStr.IndexOf(" "))
            lblStr = lblStr.Substring(lblStr.IndexOf(" ")).Trim
        Else
            command = ""
        End If
' Each pass handles one transition: its name and CONSUME clause share one segment, and PRODUCE is
' the next segment.
nextTransition:
        If command.ToUpper = "TRANSITION" Then
            trName = lblStr.Substring(0, lblStr.IndexOf(" ")).Trim
            ' For "t1 CONSUME a: 1", trName is "t1" and lblStr becomes "CONSUME a: 1 "; the
            ' appended space lets the next IndexOf find the keyword's end even when nothing
            ' follows it.
            lblStr = lblStr.Substring(lblStr.IndexOf(" ")).Trim & " "
            rowTran += 1
            nTransition = New PNMLTransition(False, transPos, transSize, newDoc, trName)
            nTransition.IsTimed = False
            transPos.X += TransWidth + colSep

            command = lblStr.Substring(0, lblStr.IndexOf(" ")).Trim
            lblStr = lblStr.Substring(lblStr.IndexOf(" ")).Trim
            If command.ToUpper = "CONSUME" Then
                ' RemoveEmptyEntries lets an empty list such as "CONSUME ;" create no arcs.
                For Each placeWeight In lblStr.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                    placeStrings = placeWeight.Split(":".ToCharArray)
                    arcPlace = CType(newDoc.NetElementByID(placeStrings(0).Trim), PNMLPlace)
                    ' Connect from place to transition gives an input arc whose consumed weight is
                    ' set from the number after ':'.
                    connection = PNML.Connecting.Connect(arcPlace, nTransition)
                    connection.Arcs.One.SetNrTokensConsumed(Int32.Parse(placeStrings(1).Trim()))
                Next 'consume
                ' A further ';'-terminated segment must follow the CONSUME clause; for "PRODUCE ;"
                ' the padding gives command "PRODUCE" and an empty list.
                lblStr = lolaString.Substring(charPos + 1, lolaString.IndexOf(";", charPos + 1) - (charPos + 1)).Trim & " "
                charPos = lolaString.IndexOf(";", charPos + 1)
                command = lblStr.Substring(0, lblStr.IndexOf(" "))
                lblStr = lblStr.Substring(lblStr.IndexOf(" ")).Trim
            End If

            If command.ToUpper = "PRODUCE" Then
                For Each placeWeight In lblStr.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                    placeStrings = placeWeight.Split(":".ToCharArray)
                    arcPlace = CType(newDoc.NetElementByID(placeStrings(0).Trim), PNMLPlace)
                    ' The reverse direction, from transition to place, gives an output arc whose
                    ' produced weight is set.
                    connection = PNML.Connecting.Connect(nTransition, arcPlace)
                    connection.Arcs.One.SetNrTokensProduced(Int32.Parse(placeStrings(1).Trim()))
                Next 'produce

            End If

            ' Parsing ends when the ';' just consumed is the last character of the trimmed input;
            ' otherwise the next segment must start with TRANSITION for the loop to continue.
            If charPos <> lolaString.Trim.Length - 1 Then
                lblStr = lolaString.Substring(charPos + 1, lolaString.IndexOf(";", charPos + 1) - (charPos + 1)).Trim
                charPos = lolaString.IndexOf(";", charPos + 1)
                command = lblStr.Substring(0, lblStr.IndexOf(" "))
                lblStr = lblStr.Substring(lblStr.IndexOf(" ")).Trim
            Else
                command = ""
            End If

        End If
        If command.ToUpper = "TRANSITION" Then GoTo nextTransition

        Return newDoc

    End Function

    ''' <summary>
    ''' Writes places, the initial marking as a token count per place, then one TRANSITION, CONSUME
    ''' and PRODUCE block per transition, before closing the writer.
    ''' </summary>
    Public Sub exportToLola(ByVal doc As PNMLDocument, ByVal writer As TextWriter)
        Dim lolaStr As String = ""
        Dim markingString As String = ""
        Dim places As String = ""

        'Find all places
        Dim nPlace As PNMLPlace
        ' Each entry is prefixed with ", ", and Substring(2) later strips the first separator.
        For Each nPlace In doc.place
            places = places + ", " + nPlace.Id
            If nPlace.Marking.Count > 0 Then
                markingString = markingString + ", " + nPlace.Id + ": " + nPlace.Marking.Count.ToString
            End If
        Next
        ' An empty list becomes ", ", so Substring(2) yields "" and the output is "PLACE ;".
        If places.Length = 0 Then
            places = ", "
        End If
        If markingString.Length = 0 Then
            markingString = ", "
        End If
        lolaStr = lolaStr + "PLACE " + places.Substring(2) + ";" + System.Environment.NewLine
        ' The MARKING line is written only when at least one place holds tokens.
        If markingString.Length > 2 Then lolaStr = lolaStr + "MARKING " + markingString.Substring(2) + ";" + System.Environment.NewLine

        Dim trStr As String
        Dim nTrans As PNMLTransition
        Dim nTPArc As PNMLTransPlaceArc
        Dim disConsumeString As String
        Dim disProduceString As String
        For Each nTrans In doc.trans
            trStr = "TRANSITION " + nTrans.Id + System.Environment.NewLine
            disConsumeString = ""
            disProduceString = ""
            ' A biflow arc contributes to both lists; arcs of any other FullType are left out.
            For Each nTPArc In nTrans.ConnectingArcs
                If nTPArc.FullType = "inflow" Then
                    disConsumeString = disConsumeString + ", " + nTPArc.placeNode.Id + ": " + nTPArc.NrTokensConsumed.ToString
                ElseIf nTPArc.FullType = "outflow" Then
                    disProduceString = disProduceString + ", " + nTPArc.placeNode.Id + ": " + nTPArc.NrTokensProduced.ToString
                ElseIf nTPArc.FullType = "biflow" Then
                    disConsumeString = disConsumeString + ", " + nTPArc.placeNode.Id + ": " + nTPArc.NrTokensConsumed.ToString
                    disProduceString = disProduceString + ", " + nTPArc.placeNode.Id + ": " + nTPArc.NrTokensProduced.ToString
                End If
            Next
            ' Substring(1) removes only the leading comma, so ", a: 1, b: 2" becomes " a: 1, b:
            ' 2"; the "," placeholder gives an empty list and "CONSUME ;".
            If disConsumeString = "" Then
                disConsumeString = ","
            End If
            trStr = trStr + "CONSUME " + disConsumeString.Substring(1) + ";" + System.Environment.NewLine
            If disProduceString = "" Then
                disProduceString = ","
            End If
            trStr = trStr + "PRODUCE " + disProduceString.Substring(1) + ";" + System.Environment.NewLine
            lolaStr = lolaStr + trStr
        Next
        'Return the content of the file
        writer.Write(lolaStr)
        ' The writer is closed here, so callers cannot write to it afterwards.
        writer.Close()

    End Sub
End Module
