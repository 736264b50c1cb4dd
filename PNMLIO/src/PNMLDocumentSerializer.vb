Imports System.Xml
Imports System.IO
Imports System.Drawing
Imports System.Xml.Serialization
Imports System.Xml.Schema
Imports System.Xml.XPath

''' <summary>Reads, writes and stores PNML documents.</summary>
Public Class PNMLDocumentSerializer

    Implements IXmlSerializable


#Region " Instance fields and properties "


    ''' <summary>
    ''' The in-memory model this serializer reads into and writes from. ReadXml replaces it and
    ''' WriteXml writes it. It starts as a new empty document, so a write before any read produces
    ''' one empty net. ReadXml can leave it Nothing when loading fails or a validation handler
    ''' cancels.
    ''' </summary>
    Private _doc As PNML.PNMLDocument = New PNML.PNMLDocument
    Public Property Document() As PNML.PNMLDocument
        Get
            Return Me._doc
        End Get
        Set(ByVal value As PNML.PNMLDocument)
            Me._doc = value
        End Set
    End Property


    ''' <summary> Schema that the PNML documents supposingly comply to.</summary>
    Private _schema As XmlSchema
    ''' <summary> Number of erroneous conclusions from schema validation session</summary>
    Private _nrErrorsInLastSchema As Integer = 0
    ''' <summary> Wether or not to parse/write a multi-PNML file</summary>
    Private _asPossiblyMultiple As Boolean
    ''' <summary> Error handler for schema validation </summary>
    Private _errorHandler As PNMLValidationEventHandler
    ''' <summary>Handler for extensions to the serialized PNML data.</summary>
    Private _extSerializer As IPNMLExtensionSerializer
    ''' <summary>
    ''' Shared fallback used when the constructor gets no extension serializer. This means
    ''' _extSerializer is never Nothing after construction, and the reading and writing code calls
    ''' it without checks.
    ''' </summary>
    Private Shared dummyExtSerializer As New DummyExtensionSerializer


#End Region


#Region " IXmlSerializable "


    ''' <exclude />
    Private Sub passValidationEvent(ByVal sender As Object, ByVal e As PNMLValidationEventArgs)
        ' The client handler is optional. Without one, forwarded validation events are dropped.
        If Me._errorHandler IsNot Nothing Then
            Me._errorHandler(sender, e)
        End If
    End Sub


    ''' <exclude />
    Private Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
        ' Returns the compiled schema, or Nothing when the constructor could not load it cleanly.
        ' ReadXml uses Nothing to switch validation off altogether.
        Return Me._schema
    End Function


    ''' <exclude />
    Private Sub recordSchemaValidityEvent(ByVal sender As Object, ByVal e As ValidationEventArgs)
        ' Only Error severity is counted, so warnings from reading or compiling the schema do not
        ' cause it to be discarded.
        If e.Severity = Schema.XmlSeverityType.Error Then Me._nrErrorsInLastSchema += 1
    End Sub


    ''' <summary>
    ''' Stores the write mode and the optional handlers, then loads and compiles the schema file
    ''' from the installation folder. If the load throws, or if any error-severity event is reported
    ''' during reading or compiling, the schema is set to Nothing. Later reads then proceed without
    ''' validation instead of failing.
    ''' </summary>
    Public Sub New(ByVal asPossiblyMultiple As Boolean, ByVal errorHandler As PNMLValidationEventHandler, _
            ByVal extSerializer As IPNMLExtensionSerializer)
        Me._asPossiblyMultiple = asPossiblyMultiple

        Me._errorHandler = errorHandler

        If extSerializer Is Nothing Then
            Me._extSerializer = dummyExtSerializer
        Else
            Me._extSerializer = extSerializer
        End If

        Dim schemaValidityHandler _
              As ValidationEventHandler = _
              AddressOf recordSchemaValidityEvent

        ' The counter is reset before loading so that the check after compiling sees only errors
        ' from this load.
        Me._nrErrorsInLastSchema = 0
        Try
            Dim schemaXmlReader As XmlTextReader = _
                New XmlTextReader(PNMLUtilities.Installation.FullPathToFile("XMLSchema\Yasper_EPNML.xsd"))
            ' XmlSchema.Read reports problems to the handler rather than throwing for them, so
            ' errors here show up only in the counter.
            Me._schema = XmlSchema.Read(schemaXmlReader, schemaValidityHandler)
            schemaXmlReader.Close()
            ' Compile also reports through the same handler. An error here, for example an
            ' unresolved type reference, bumps the counter checked below.
            Me._schema.Compile(schemaValidityHandler)
        Catch ex As System.Exception
            ' No console output
            Me._schema = Nothing
        End Try

        ' For example, one error event during compile gives a count of 1, so the schema is dropped
        ' even though Read and Compile both returned normally.
        If Me._nrErrorsInLastSchema > 0 Then Me._schema = Nothing
    End Sub


    ''' <exclude />
    Private Class ValidationEventPasser

        ''' <summary>
        ''' Becomes True once any client handler sets Cancel, and is never reset. A passer therefore
        ''' serves exactly one load.
        ''' </summary>
        Private _cancelled As Boolean = False
        Public ReadOnly Property Cancelled() As Boolean
            Get
                Return _cancelled
            End Get
        End Property


        ''' <summary>
        ''' The client handler that each schema event is forwarded to, wrapped in
        ''' PNMLValidationEventArgs. When it is Nothing, schema events are received but not passed
        ''' on.
        ''' </summary>
        Private _eventPasser As PNMLValidationEventHandler


        ''' <summary>
        ''' Subscribes to the validating reader in the constructor. It must therefore be created
        ''' before the document is loaded, which parseAndStorePNML does as its first step.
        ''' </summary>
        Public Sub New(ByVal vr As Xml.XmlValidatingReader, _
                ByVal eventPasser As PNMLValidationEventHandler)

            AddHandler vr.ValidationEventHandler, AddressOf passSchemaValidationEvents
            _eventPasser = eventPasser
        End Sub

        Private Sub passSchemaValidationEvents(ByVal sender As Object, ByVal e As Schema.ValidationEventArgs)
            ' Without a client handler, events are swallowed and Cancelled stays False. Reading
            ' then continues regardless of schema errors.
            If Me._eventPasser IsNot Nothing Then
                Dim ea As New PNMLValidationEventArgs(e)
                Me._eventPasser(sender, ea)
                ' Cancellation is sticky. A later event that does not cancel cannot undo an
                ' earlier cancel.
                If ea.Cancel Then Me._cancelled = True
            End If
        End Sub

    End Class

    ''' <exclude />
    Private Sub ReadXml(ByVal reader As XmlReader) Implements IXmlSerializable.ReadXml
        ' Wraps the incoming reader in a validating reader so that schema checking happens while
        ' the XmlDocument is loaded.
        Dim vr As XmlValidatingReader
        ' An XmlTextReader can be wrapped directly. Any other reader kind is first converted
        ' through PNMLUtilities.XML.TextReaderFromReader.
        If TypeOf reader Is XmlTextReader Then
            vr = New XmlValidatingReader(reader)
        Else
            vr = New XmlValidatingReader(PNMLUtilities.XML.TextReaderFromReader(reader))
        End If
        ' Opens local files (a reader made from a path reads through it), fetches nothing from the network
        vr.XmlResolver = XmlResolver.FileSystemResolver

        ' Validation is enabled only when the constructor compiled the schema without errors.
        ' Otherwise every document is accepted as far as the schema is concerned.
        If Me.GetSchema IsNot Nothing Then
            vr.Schemas.Add(Me.GetSchema)
            vr.ValidationType = ValidationType.Schema
        Else
            vr.ValidationType = ValidationType.None
        End If
        ' The result may be Nothing, because of malformed XML or a client cancel. After a failed
        ' read, Document is therefore Nothing rather than the previous document.
        Me._doc = parseAndStorePNML(vr)
    End Sub

    ''' <exclude />
    Private Sub WriteXml(ByVal writer As XmlWriter) Implements IXmlSerializable.WriteXml
        ' A fresh visitor is built for each write, so its arc id generator and its toolspecific
        ' flag start clean every time.
        Dim serializer As New visitCreateEPNMLFile(writer, Me._asPossiblyMultiple, Me._extSerializer)
        serializer.visitDocument(Me._doc)
    End Sub


#End Region


#Region " Shared fields and properties "


    ''' <summary>
    ''' Bound to the "pnml" prefix for XPath queries. It is also written as the "type" attribute of
    ''' every net element.
    ''' </summary>
    Private Const EpnmlNamespace As String = "http://www.yasper.org/specs/epnml-1.1"
    ''' <summary>
    ''' Namespace of the tool-specific elements. Reading binds it to the tool prefix and to the
    ''' empty prefix, and writing passes it explicitly for tool elements.
    ''' </summary>
    Private Const YasperNamespace As String = _
            "http://www.yasper.org/specs/epnml-1.1/toolspec"


    Private Const toolName As String = "Yasper"
    ''' <summary>
    ''' Taken once from the executing assembly and stamped as the version attribute of every
    ''' toolspecific element written.
    ''' </summary>
    Private Shared toolVersion As String = _
            Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString


    ''' <exclude />
    Protected Shared yasperNsManager As XmlNamespaceManager

    ''' <summary>
    ''' Builds the shared namespace manager once for all XPath queries. Unprefixed names in XPath
    ''' 1.0 still match only elements without a namespace, which is why the lookup helpers try
    ''' prefixed and unprefixed forms in turn.
    ''' </summary>
    Shared Sub New()
        yasperNsManager = New XmlNamespaceManager(New NameTable)
        yasperNsManager.AddNamespace("pnml", EpnmlNamespace)
        yasperNsManager.AddNamespace("yasper", YasperNamespace)
        yasperNsManager.AddNamespace(String.Empty, YasperNamespace)
    End Sub


#End Region


#Region " XML parsing "


    ''' <summary>
    ''' Returns "" when the attribute is absent, because GetNamedItem then yields Nothing and
    ''' reading .Value throws. It also returns "" when the node has no attribute collection at all.
    ''' </summary>
    Private Shared Function getAttributeString(ByVal node As Xml.XmlNode, ByVal attribute As String) As String
        Dim s As String
        Try
            s = node.Attributes.GetNamedItem(attribute).Value
        Catch ex As System.Exception
            s = ""
        End Try
        Return s
    End Function

    Private Shared Function getAttributeInt(ByVal node As Xml.XmlNode, ByVal attribute As String) As Integer
        Return toInteger(getAttributeString(node, attribute))
    End Function

    ''' <summary>
    ''' Accepts exactly "true", "1", "false" or "0", case-sensitively. A missing attribute leaves s
    ''' empty, and any unlisted value falls out of the Select, returning the Boolean default False.
    ''' </summary>
    Private Shared Function getAttributeBool(ByVal node As Xml.XmlNode, ByVal attribute As String) As Boolean
        Dim s As String = ""
        Try
            s = node.Attributes.GetNamedItem(attribute).Value
        Catch ex As System.Exception
        End Try
        Select Case s
            Case "true", "1"
                Return True
            Case "false", "0"
                Return False
        End Select
    End Function


    ''' <summary> Return string with all whitespace removed.
    ''' </summary>
    Private Shared Function whitespaceNormalized(ByVal s As String) As String
        ' Without args, Split works on whitespace as delimiter
        Return String.Concat(s.Trim.Split)
    End Function

    ''' <summary> Return ContentEncoded InnerText of <c>node</c>,
    ''' possibly whitespace normalized,
    ''' or the empty string  if node is Nothing (or anything ill happens).
    ''' </summary>
    ''' <seealso cref="whitespaceNormalized"/>
    Private Shared Function getElementValue(ByVal node As Xml.XmlNode, ByVal normalizeWhitespace As Boolean, _
            ByVal replaceDot As Boolean) As String

        ' Used for the text child of a PNML attribute element. A missing text child therefore
        ' reads as "" instead of throwing.
        If node Is Nothing Then
            Return ""
        End If

        Dim s As String
        Try
            ' InnerText concatenates all descendant text, so markup nested inside the text element
            ' is flattened into one string.
            s = node.InnerText
        Catch ex As System.Exception
            Return ""
        End Try
        If normalizeWhitespace Then
            s = whitespaceNormalized(s)
        End If

        ' Every caller in this file passes False for replaceDot, so decimal points in text values
        ' are kept as they are.
        If replaceDot Then s = s.Replace(".", ",")
        ' Not needed now that documents have to comply to schema:
        s = s.Replace("&amp;", "&")
        s = s.Replace("&lt;", "<")
        s = s.Replace("&gt;", ">")
        Return s
    End Function


    ''' <summary> Reads PNML content of EpnmlReader and returns a new PNMLDocument
    ''' representing the content, possibly empty. 
    ''' Any schema violations found while reading the content will be sent to client,
    ''' and if PNMLValidationEventArgs.Cancel is set after handling a 
    ''' validation event, Nothing is returned.
    ''' </summary>
    Private Function parseAndStorePNML(ByVal rdr As XmlValidatingReader) As PNML.PNMLDocument
        ' The passer must be attached before Load, because schema events fire while the
        ' XmlDocument pulls nodes through the validating reader.
        Dim vep As New PNMLDocumentSerializer.ValidationEventPasser(rdr, _errorHandler)

        Dim doc As New XmlDocument
        ' The XmlDocument resolves nothing itself. Any resolution during loading goes through the
        ' validating reader's own resolver set in ReadXml.
        doc.XmlResolver = Nothing
        Try
            ' Malformed XML throws XmlException and yields Nothing. Schema violations arrive as
            ' events, because the passer has attached a handler, rather than as exceptions.
            doc.Load(rdr)
        Catch ex As XmlSchemaException
            Return Nothing
        Catch ex As XmlException
            Return Nothing
        End Try

        ' A cancel from the client discards the document even though the XML loaded completely.
        If vep.Cancelled Then
            Return Nothing
        ElseIf doc Is Nothing Then
            Return Nothing
        End If

        Dim netNodes As XmlNodeList
        ' Only net elements directly under a root pnml element without a namespace are found. A
        ' differently named or namespaced root gives zero nets.
        netNodes = doc.SelectNodes("/pnml/net")
        Select Case netNodes.Count
            ' With no nets, the result is an empty document. The extension serializer still gets
            ' the root node, which is Nothing when the root is not a plain pnml element.
            Case 0
                Dim d As New PNML.PNMLDocument
                Me._extSerializer.ReadXml(doc.SelectSingleNode("/pnml"), d)
                Return d

            Case 1
                ' A single net is parsed straight into the document that is returned, so its id
                ' becomes the document's id.
                Return parseAndStoreDocument(netNodes.Item(0), Me._extSerializer)

            ' Several nets are each parsed into their own document first, because ids are resolved
            ' per document. Each is then copied into a page of one fresh result document.
            Case Else ' many nets in doc
                Dim pNets As New ArrayList
                For Each n As Xml.XmlNode In netNodes
                    pNets.Add(parseAndStoreDocument(n, Me._extSerializer))
                Next
                Dim hits As New PNML.PNMLDocument
                Dim i As Integer = 0
                For Each p As PNML.PNMLDocument In pNets
                    ' Pages are laid out in a row. The page for net i goes at x = i × 2 × default
                    ' node width and y = 2 × default height, so the third net (i = 2) sits four
                    ' default widths to the right.
                    Dim pp As New PNML.PNMLPage( _
                            New Point(i * PNML.PNMLNode.DefaultSize.Width * 2, _
                                        PNML.PNMLNode.DefaultSize.Height * 2), _
                            PNML.PNMLNode.DefaultSize, hits)
                    ' The net content is copied from the parsed document, and name and description
                    ' are set separately afterwards.
                    pp.net.CopyFrom(p.ReferredThenRefs)
                    pp.net.Name = p.Name
                    pp.net.Description = p.Description
                    i += 1
                Next
                Return hits
        End Select

    End Function

    ''' <summary>
    ''' Builds one document from one net element. Roles are created first so that transition role
    ''' references, which are looked up by id in the document, can find them later.
    ''' </summary>
    Private Shared Function parseAndStoreDocument(ByVal docNode As Xml.XmlNode, _
            ByVal extSerializer As IPNMLExtensionSerializer) As PNML.PNMLDocument

        If docNode Is Nothing Then
            Return Nothing
        End If
        ' The net's "id" attribute becomes the document id, and is "" when the attribute is
        ' missing.
        Dim doc As New PNML.PNMLDocument(getAttributeString(docNode, "id"))

        ' First thing is to create the declared roles, 
        ' then fill in their actors,
        ' then parse the other net content in docNode.
        Dim rolesNodes As XmlNodeList = Nothing
        Try
            ' Any failure while locating the roles block is swallowed, and the net is then parsed
            ' without declared roles.
            Dim roleNodesParent As XmlNode = yasperSpecificElement(docNode, "roles")
            If roleNodesParent IsNot Nothing Then
                rolesNodes = yasperSpecificSubElements(roleNodesParent, "role")
            End If
        Catch ex As System.Exception
        End Try
        Dim actorsNodes As XmlNodeList
        Dim roleName As String
        Dim roleId As String
        If rolesNodes IsNot Nothing Then
            For Each roleNode As XmlNode In rolesNodes
                roleName = pnmlAttributeValue(roleNode, "name", False)
                Dim role As PNML.PNMLRole = Nothing
                roleId = getAttributeString(roleNode, "id")
                ' A role with an id is created under that id, so transition "ref" attributes can
                ' match it. A role without an id is looked up by name, so two id-less roles with
                ' the same name merge into one.
                If roleId <> "" Then
                    role = New PNML.PNMLRole(roleName, doc, roleId)
                Else
                    role = doc.ExistingOrNewRoleNamed(roleName)
                End If

                ' Actor elements are looked up under the role with the same three namespace
                ' attempts as other sub-elements.
                actorsNodes = yasperSpecificSubElements(roleNode, "actor")

                If actorsNodes IsNot Nothing Then
                    For Each actorNode As XmlNode In actorsNodes
                        ' avoid not wellformed but schema valid "documents"
                        Dim actorName As String = pnmlAttributeValue(actorNode, "name", False)
                        ' The actor name comes from a name/text pair, or else from a bare text
                        ' child. An actor with neither is still added, with an empty name.
                        If actorName = "" Then actorName = getElementValue(actorNode.Item("text"), False, False)
                        role.AddActor(actorName)
                    Next
                End If
            Next
        End If
        ' The extension serializer sees the net node before any places or transitions exist in the
        ' document.
        extSerializer.ReadXml(docNode, doc)
        processNetContent(docNode, doc, extSerializer)
        Return doc
    End Function

    ''' <summary>
    ''' Shared by top-level nets and by full pages, which recurse through parseAndStorePage. Order
    ''' matters: places before reference places, which look up their referred place by id; all nodes
    ''' before arcs, which resolve both ends by id; and XOR weights last, because they need the
    ''' postsets the arcs build.
    ''' </summary>
    Private Shared Sub processNetContent(ByVal netNode As Xml.XmlNode, ByVal net As PNML.PNMLNet, _
            ByVal extSerializer As IPNMLExtensionSerializer)
        net.Name = pnmlAttributeValue(netNode, "name", False)
        net.Description = pnmlAttributeValue(netNode, "description", False)

        ' Only direct children of the net node are read here. Nested page content is read when its
        ' page is processed, which happens after this net's reference places and transitions.
        processAllPlaces(netNode, net, extSerializer)
        processAllReferencePlaces(netNode, net, extSerializer)
        processAllTransitions(netNode, net, extSerializer)
        processAllPages(netNode, net, extSerializer)
        processAllComments(netNode, net, extSerializer)
        processAllArcs(netNode, net, extSerializer)

        ' Runs after processAllArcs, so each XOR transition's postset is complete when its
        ' connection weights are checked against it.
        postProcessAllXorTransitions(netNode, net)

        ' Handle non positive width or height:
        Dim empty As Size = Size.Empty
        ' Size.Empty is (0, 0), so negative components are clamped to zero. For example, (-5, 30)
        ' becomes (0, 30).
        If net.Dimension.Height < empty.Height Then _
            net.Dimension = New Size(net.Dimension.Width, empty.Height)
        If net.Dimension.Width < empty.Width _
                Then net.Dimension = New Size(empty.Width, net.Dimension.Height)
    End Sub

    ''' <summary>
    ''' A PNML attribute is a child element holding a "text" child. node.Item returns the first
    ''' child element with that name, and a missing element gives "".
    ''' </summary>
    Private Shared Function pnmlAttributeValue( _
            ByVal node As Xml.XmlNode, ByVal attrName As String, _
            ByVal normalizeWhitespace As Boolean) _
            As String
        Dim tn As XmlNode = node.Item(attrName)
        If tn Is Nothing Then Return ""
        Return getElementValue(tn.Item("text"), normalizeWhitespace, False)
    End Function

    Private Shared Function pnmlBooleanAttributeValue(ByVal node As Xml.XmlNode, ByVal attrname As String) As Boolean
        ' The value is whitespace-stripped and lowercased, so " TRUE " counts as true. Anything
        ' else, including a missing element, is False.
        Select Case pnmlAttributeValue(node, attrname, True).ToLower
            Case "true", "1"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Missing or unparsable text yields 0.0.
    ''' </summary>
    Private Shared Function pnmlDoubleAttributeValue(ByVal node As Xml.XmlNode, ByVal attrname As String) As Double
        Dim dv As String = pnmlAttributeValue(node, attrname, True)
        Dim result As Double
        Try
            ' Commas are first turned into points, so "1,5" and "1.5" both give 1.5. A value such
            ' as "1,000.5" becomes "1.000.5", fails to parse, and gives 0.
            result = toHackedDouble(dv)
        Catch ex As System.Exception
            ' No console output
            result = 0.0
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Returns the first match of the lookup below, or Nothing when there is none.
    ''' </summary>
    Private Shared Function yasperSpecificElement(ByVal node As XmlNode, ByVal eltName As String) As XmlNode
        For Each subElt As XmlNode In yasperSpecificElements(node, eltName)
            Return subElt
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds an XPath union that matches the element either directly under the node or under a
    ''' toolspecific child for this tool. Both placements are accepted.
    ''' </summary>
    Private Shared Function possiblyToolspecSubNodePath(ByVal eltname As String) As String
        Return eltname & "|toolspecific[@tool='Yasper']/" & eltname
    End Function

    Private Shared Function yasperSpecificElements(ByVal node As XmlNode, ByVal eltName As String) As XmlNodeList
        ' Elements in the tool namespace are tried first. Only when none are found are the same
        ' paths tried without a namespace.
        Dim nl As XmlNodeList = node.SelectNodes(possiblyToolspecSubNodePath("yasper:" & eltName), yasperNsManager)
        If nl.Count = 0 Then
            nl = node.SelectNodes(possiblyToolspecSubNodePath(eltName), yasperNsManager)
        End If
        Return nl
    End Function

    Private Shared Function yasperSpecificAttributeValue( _
            ByVal node As Xml.XmlNode, ByVal attrName As String, _
            ByVal normalizeWhitespace As Boolean) As String
        ' Scans every toolspecific block for this tool. The first block with a non-empty value
        ' wins, so a value repeated in several blocks resolves to the earliest one.
        For Each toolSpecNode As Xml.XmlNode In node.SelectNodes("toolspecific[@tool='Yasper']", yasperNsManager)
            yasperSpecificAttributeValue = pnmlAttributeValue(toolSpecNode, attrName, normalizeWhitespace)
            ' Assigning to the function name sets the return value, and Exit Function returns it
            ' as it stands.
            If yasperSpecificAttributeValue <> "" Then Exit Function
        Next
        ' avoid null refs etc.
        Return ""
    End Function
    Private Shared Function yasperSpecificBooleanAttributeValue(ByVal node As Xml.XmlNode, ByVal attrname As String) As Boolean
        Select Case yasperSpecificAttributeValue(node, attrname, True).ToLower
            Case "true", "1"
                Return True
            Case Else
                Return False
        End Select
    End Function
    Private Shared Function yasperSpecificDoubleAttributeValue(ByVal node As Xml.XmlNode, ByVal attrname As String) As Double
        Dim dv As String = yasperSpecificAttributeValue(node, attrname, True)
        ' Unlike pnmlDoubleAttributeValue, commas are not converted to points before parsing here.
        If dv = "" Then Return 0.0
        Dim result As Double
        Try
            result = toDouble(dv)
        Catch ex As InvalidCastException
            result = 0.0
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Tries the tool namespace, then the pnml namespace, then no namespace, and keeps the first
    ''' non-empty result. A Nothing node gives Nothing, not an empty list.
    ''' </summary>
    Private Shared Function yasperSpecificSubElements(ByVal node As Xml.XmlNode, ByVal eltName As String) As XmlNodeList
        If node Is Nothing Then Return Nothing
        Dim nl As XmlNodeList = node.SelectNodes("yasper:" & eltName, yasperNsManager)
        If nl Is Nothing OrElse nl.Count = 0 Then
            ' Try epnml1.01 syntax
            nl = node.SelectNodes("pnml:" & eltName, yasperNsManager)
        End If
        If nl Is Nothing OrElse nl.Count = 0 Then
            ' Try 1.01 syntax version
            nl = node.SelectNodes(eltName, yasperNsManager)
        End If
        Return nl
    End Function


    ''' <summary>Returns a double with the numeric value of <c>v</c> 
    ''' as if "." were used as decimal separator.</summary>
    Private Shared Function toHackedDouble(ByVal v As String) As Double
        ' Lets values written with a comma decimal separator parse under en-US rules. For example,
        ' "3,25" becomes "3.25".
        Return toDouble(v.Replace(",", "."))
    End Function

    ''' <summary>Uses en-US culture to avoid the problem with "," 
    ''' vs "." as decimal separator; returns 0 when <c>v</c> is not a number.</summary>
    Private Shared Function toDouble(ByVal v As String) As Double
        If v = "" Then Return 0

        ' A Static local inside a Shared method is created once for the whole process and reused
        ' on every call.
        Static yCultureInfo As New System.Globalization.CultureInfo("en-US")
        Dim result As Double
        Try
            ' Under en-US rules "." is the decimal separator, so parsing does not depend on the
            ' machine's culture settings.
            result = System.Convert.ToDouble(v, yCultureInfo)
        Catch ex As System.Exception
            ' No console output
            result = 0.0
        End Try
        Return result
    End Function

    ''' <summary>Uses <see cref="toDouble"/> to get the integer value of v;
    ''' returns 0 when the conversion fails.</summary>
    Private Shared Function toInteger(ByVal v As String) As Integer
        If v = "" Then Return 0

        Dim result As Integer
        Try
            ' Convert.ToInt32 rounds to the nearest even integer, so "2.5" gives 2 and "3.5" gives
            ' 4. Values outside the Int32 range throw and give 0.
            result = System.Convert.ToInt32(toDouble(v))
        Catch ex As System.Exception
            ' No console output
            result = 0
        End Try
        Return result
    End Function


    Private Shared Function getInitialMarking(ByVal node As Xml.XmlNode) As Integer
        ' A missing, empty or non-numeric initialMarking gives 0, so the place starts without
        ' tokens.
        Return toInteger(pnmlAttributeValue(node, "initialMarking", True))
    End Function


    Private Shared Function parseAndStorePlace(ByVal node As Xml.XmlNode, _
            ByVal parent As PNML.PNMLNet) As PNML.PNMLPlace

        Dim placeId As String = getAttributeString(node, "id")

        ' Pnml1.02-update:
        Dim store As Boolean = False
        ' Matches the "type" text "store" after whitespace stripping and lowercasing. Any other
        ' value gives an ordinary place.
        If "store" = pnmlAttributeValue(node, "type", True).ToLower Then store = True
        '%/Pnml1.02-update

        Dim asCaseSensitive As Boolean = parseTokenCaseSensitivity(node)

        Dim pos As Point = parsePosition(node)
        Dim sz As Size = parseDimension(node, PNML.PNMLRefOrPlace.DefaultSize)
        ' processAllPlaces discards the return value, so the place reaches the net only through
        ' what this constructor does with parent.
        Dim place As New PNML.PNMLPlace(store, asCaseSensitive, pos, sz, parent, placeId)
        place.Name = pnmlAttributeValue(node, "name", False)
        place.Description = pnmlAttributeValue(node, "description", False)

        Dim initialMarking As Integer = getInitialMarking(node)
        ' Adds one anonymous token per unit. For example, 3 gives three tokens, while 0 or a
        ' negative value leaves the marking empty.
        For mark As Integer = 1 To initialMarking
            place.Marking.Add(New PNML.PNMLTokenContent())
        Next

        Return place
    End Function

    Private Shared Function parseAndStoreReferencePlace(ByVal node As Xml.XmlNode, _
            ByVal parent As PNML.PNMLNet) As PNML.PNMLReferencePlace

        ' "id" is this reference place's own id, and "ref" is the id of the place or reference
        ' place it points to.
        Dim refId As String = getAttributeString(node, "id")
        Dim placeRefId As String = getAttributeString(node, "ref")
        Dim pos As Point = parsePosition(node)
        Dim sz As Size = parseDimension( _
                node, New Size(PNML.PNMLRefOrPlace.DefaultSize.Width, PNML.PNMLRefOrPlace.DefaultSize.Height))

#Region " Parse arc graphics support points "

        Dim arcSupportPoints As New PNML.Collections.Points
        Try
            ' Each child of the pathGraphics element contributes its x and y attributes as one
            ' support point, in document order. A failure part-way through keeps the points read
            ' so far.
            Dim graphicsParent As Xml.XmlNode = yasperSpecificElement(node, "pathGraphics")
            If graphicsParent IsNot Nothing Then
                For Each posNode As Xml.XmlNode In graphicsParent.ChildNodes
                    ' XmlNodes of graphicsParent only from here on.
                    Dim supX As Integer = getAttributeInt(posNode, "x")
                    Dim supY As Integer = getAttributeInt(posNode, "y")
                    arcSupportPoints.Add(New Point(supX, supY))
                Next
            End If

        Catch ex As System.Exception
            ' Unsuccesful reading arc support vectors.
        End Try

#End Region

        ' The referred element is looked up document-wide, so it must already exist. If the id is
        ' unknown, the reference place is not created.
        Dim placeRef As PNML.PNMLRefOrPlace = _
            CType(parent.Document.NetElementByID(placeRefId), PNML.PNMLRefOrPlace)
        If placeRef Is Nothing Then Return Nothing

        Dim placeRefNode As New PNML.PNMLReferencePlace(pos, sz, placeRef, parent, refId)
        ' The support points belong to the arc linking this reference place to the element it
        ' refers to. visitReferencePlace writes them back into pathGraphics.
        placeRefNode.Arc.SupportPoints = arcSupportPoints
        Return placeRefNode
    End Function


    ''' <summary>
    ''' Returns the first position found under the first graphics element, or (0, 0) when there is
    ''' none. writeOptionalNodeGraphics omits graphics at (0, 0), so that case round-trips.
    ''' </summary>
    Private Shared Function parsePosition(ByVal node As Xml.XmlNode) As Point
        For Each graph As Xml.XmlNode In yasperSpecificSubElements(node, "graphics")
            For Each pos As Xml.XmlNode In yasperSpecificSubElements(graph, "position")
                Return New Point( _
                          getAttributeInt(pos, "x"), _
                          getAttributeInt(pos, "y"))
            Next
        Next
        Return New Point(0, 0)
    End Function

    ''' <summary>
    ''' Each component falls back on its own. For example, x="0" and y="25" with a default of (W, H)
    ''' gives (W, 25). A missing dimension element returns the whole default.
    ''' </summary>
    Private Shared Function parseDimension(ByVal node As Xml.XmlNode, ByVal defaultSize As Size) As Size
        For Each graph As Xml.XmlNode In yasperSpecificSubElements(node, "graphics")
            For Each dim_ As Xml.XmlNode In yasperSpecificSubElements(graph, "dimension")
                Dim w As Integer = getAttributeInt(dim_, "x")
                If w = 0 Then w = defaultSize.Width
                Dim h As Integer = getAttributeInt(dim_, "y")
                If h = 0 Then h = defaultSize.Height
                Return New Size(w, h)
            Next
        Next
        Return defaultSize
    End Function


    ''' <summary>
    ''' Read from toolspecific only. A missing value means case-insensitive tokens.
    ''' </summary>
    Private Shared Function parseTokenCaseSensitivity(ByVal node As Xml.XmlNode) As Boolean
        Return yasperSpecificBooleanAttributeValue(node, "tokenCaseSensitive")
    End Function


    Private Shared Function parseAndStoreTransition(ByVal transNode As Xml.XmlNode, _
            ByVal parent As PNML.PNMLNet) As PNML.PNMLTransition

        Dim transId As String = getAttributeString(transNode, "id")
        ' "xor" in any letter case, surrounded by whitespace or not, makes an XOR transition. Any
        ' other type is treated as ordinary.
        Dim isXor As Boolean = _
            (pnmlAttributeValue(transNode, "type", True).ToUpper() = "XOR")
        Dim pos As Point = parsePosition(transNode)
        Dim sz As Size = parseDimension(transNode, PNML.PNMLNode.DefaultSize)
        Dim t As PNML.PNMLTransition
        If isXor Then
            t = New PNML.PNMLTransition(True, pos, sz, parent, transId)
        Else
            t = New PNML.PNMLTransition(False, pos, sz, parent, transId)
        End If
        t.Name = pnmlAttributeValue(transNode, "name", False)
        t.Description = pnmlAttributeValue(transNode, "description", False)

        ' The form text is read verbatim from toolspecific, and is "" when absent.
        t.Form = yasperSpecificAttributeValue(transNode, "form", False)

#Region " Processing cost "

        Try
            ' Cost values go through comma-tolerant parsing. Missing fixed or variable elements
            ' become 0.0.
            Dim procCostParent As Xml.XmlNode = yasperSpecificElement(transNode, "cost")
            If procCostParent IsNot Nothing Then
                t.ProcessingCostFixed = pnmlDoubleAttributeValue(procCostParent, "fixed")
                t.ProcessingCostPerTimeUnit = pnmlDoubleAttributeValue(procCostParent, "variable")
            End If
        Catch ex As System.Exception
            ' No error handling.
        End Try

#End Region

#Region " Processing time "

        Try
            ' up to PNML version 1.01 processing time node is directly in transition node
            ' change back when apropriate.
            Dim procTimeParent As Xml.XmlNode = yasperSpecificElement(transNode, "processingTime")
            ' An absent processingTime block sets both values to zero explicitly. The writer omits
            ' the block when both are zero, so that case round-trips.
            If procTimeParent Is Nothing Then
                t.ProcessingTimeMean = 0.0
                t.ProcessingTimeDeviation = 0.0
            Else
                t.ProcessingTimeMean = pnmlDoubleAttributeValue(procTimeParent, "mean")
                t.ProcessingTimeDeviation = pnmlDoubleAttributeValue(procTimeParent, "deviation")
            End If
        Catch ex As System.Exception
        End Try

#End Region

#Region " Firing weight "

        Try
            Dim firingWeight As Double = yasperSpecificDoubleAttributeValue(transNode, "firingWeight")
            ' Missing, zero or negative weights become 1.0. The writer omits a weight of exactly
            ' 1.0, so a default weight is never stored.
            If firingWeight > 0 Then
                t.Weight = firingWeight
            Else
                t.Weight = 1.0
            End If
        Catch ex As System.Exception
        End Try

#End Region

#Region " Transition roles "

        Dim rolesNodes As XmlNodeList = Nothing
        Try
            Dim roleNodesParent As XmlNode = yasperSpecificElement(transNode, "roles")
            If roleNodesParent IsNot Nothing Then
                rolesNodes = yasperSpecificSubElements(roleNodesParent, "role")
            End If
        Catch ex As System.Exception
        End Try
        If rolesNodes IsNot Nothing Then
            For Each roleNode As XmlNode In rolesNodes
                Dim role As PNML.PNMLRole = Nothing
                Try
                    ' The role is resolved by its "ref" id first. A ref naming some other kind of
                    ' element fails the cast, is swallowed, and falls through to the name lookup.
                    Dim roleIdRef As String = getAttributeString(roleNode, "ref")
                    role = CType(t.Document.NetElementByID(roleIdRef), PNML.PNMLRole)
                Catch ex As System.Exception
                End Try
                If role Is Nothing Then
                    Dim roleName As String = pnmlAttributeValue(roleNode, "name", False)
                    If roleName = "" Then
                        roleName = getElementValue(roleNode.Item("text"), False, False)
                    End If
                    ' Looked up or created by name. A role found this way with no actors gets one
                    ' actor with an empty name.
                    role = t.Document.ExistingOrNewRoleNamed(roleName)
                    If Not role.Actors.GetEnumerator.MoveNext Then role.AddActor("")
                End If
                ' The role is attached to the transition. A role listed twice in the XML is passed
                ' to AddRole twice.
                t.AddRole(role)
            Next
        End If

#End Region

        Return t
    End Function


    ''' <summary>
    ''' Full pages recurse into processNetContent for their own net, so nested pages can go to any
    ''' depth.
    ''' </summary>
    Private Shared Function parseAndStorePage(ByVal node As Xml.XmlNode, _
            ByVal parent As PNML.PNMLNet, _
            ByVal extSerializer As IPNMLExtensionSerializer) As PNML.PNMLPage
        Dim id As String = getAttributeString(node, "id")
        Dim pos As Point = parsePosition(node)
        Dim sz As Size = parseDimension( _
                node, New Size(PNML.PNMLNode.DefaultSize.Width, PNML.PNMLNode.DefaultSize.Height))
        Dim p As New PNML.PNMLPage(pos, sz, parent, id, "")
        p.Name = pnmlAttributeValue(node, "name", False)
        p.Description = pnmlAttributeValue(node, "description", False)
        processNetContent(node, p.net, extSerializer)
        Return p
    End Function

    ''' <summary>
    ''' Inline pages keep only id, geometry, name and description. No net content is read for them.
    ''' </summary>
    Private Shared Function parseAndStoreInPage(ByVal node As Xml.XmlNode, ByVal parent As PNML.PNMLNet, _
            ByVal extSerializer As IPNMLExtensionSerializer) As PNML.PNMLInPage
        Dim id As String = getAttributeString(node, "id")
        Dim pos As Point = parsePosition(node)
        Dim sz As Size = parseDimension( _
                node, New Size(PNML.PNMLNode.DefaultSize.Width, PNML.PNMLNode.DefaultSize.Height))
        Dim p As New PNML.PNMLInPage(pos, sz, parent, id)
        p.Name = pnmlAttributeValue(node, "name", False)
        p.Description = pnmlAttributeValue(node, "description", False)
        Return p
    End Function

    ''' <summary>
    ''' Comment nodes carry only geometry, name and description.
    ''' </summary>
    Private Shared Function parseAndStoreComment(ByVal node As Xml.XmlNode, ByVal parent As PNML.PNMLNet) As PNML.PNMLComment
        Dim id As String = getAttributeString(node, "id")
        Dim pos As Point = parsePosition(node)
        Dim sz As Size = parseDimension( _
                node, New Size(PNML.PNMLNode.DefaultSize.Width, PNML.PNMLNode.DefaultSize.Height))
        Dim c As New PNML.PNMLComment(pos, sz, parent, id)
        c.Name = pnmlAttributeValue(node, "name", False)
        c.Description = pnmlAttributeValue(node, "description", False)
        Return c
    End Function


    ''' <summary>
    ''' Returns Nothing whenever an end is missing or the ends are not one transition and one place
    ''' or reference place. processAllArcs ignores the result, so such arcs are simply not built.
    ''' </summary>
    Private Shared Function parseAndStoreArc(ByVal node As Xml.XmlNode, ByVal parent As PNML.PNMLNet) As PNML.PNMLTransPlaceArc
        Dim arcId As String = getAttributeString(node, "id")

        Dim srcId As String = getAttributeString(node, "source")
        Dim targetId As String = getAttributeString(node, "target")
        Dim insc As Integer
        Dim typ As String = pnmlAttributeValue(node, "type", True)

#Region " Parse arc graphics support points "

        Dim arcSupportPoints As New PNML.Collections.Points
        Try
            Dim graphicsParent As Xml.XmlNode
            ' Every child of every graphics element under the arc counts as a support point. This
            ' differs from reference places, whose points sit in pathGraphics.
            For Each graphicsParent In yasperSpecificSubElements(node, "graphics")
                For Each posNode As Xml.XmlNode In graphicsParent.ChildNodes
                    ' XmlNodes of graphicsParent only from here on.
                    Dim supX As Integer = getAttributeInt(posNode, "x")
                    Dim supY As Integer = getAttributeInt(posNode, "y")
                    arcSupportPoints.Add(New Point(supX, supY))
                Next
            Next

        Catch ex As System.Exception
            ' Unsuccesful reading arc support vectors.
        End Try

#End Region

        Dim pro As PNML.PNMLTransition = Nothing
        Dim plr As PNML.PNMLRefOrPlace = Nothing
        Dim srcNode As PNML.PNMLNetElement
        Dim targetNode As PNML.PNMLNetElement
        Try
            ' Both ends are looked up in the whole document, which is why all nodes of this net
            ' are parsed before its arcs.
            srcNode = parent.Document.NetElementByID(srcId)
            targetNode = parent.Document.NetElementByID(targetId)

            If srcNode Is Nothing OrElse targetNode Is Nothing Then
                Return Nothing
            End If

            ' If both ends are transitions, or both are places, one of pro and plr stays Nothing
            ' and the arc is rejected below.
            If TypeOf srcNode Is PNML.PNMLTransition Then _
                pro = CType(srcNode, PNML.PNMLTransition)
            If TypeOf targetNode Is PNML.PNMLTransition Then _
                pro = CType(targetNode, PNML.PNMLTransition)
            If TypeOf srcNode Is PNML.PNMLRefOrPlace Then _
                plr = CType(srcNode, PNML.PNMLRefOrPlace)
            If TypeOf targetNode Is PNML.PNMLRefOrPlace Then _
                plr = CType(targetNode, PNML.PNMLRefOrPlace)

        Catch ex As System.Exception
            Return Nothing
        End Try
        If pro Is Nothing OrElse plr Is Nothing Then Return Nothing

        Try
            ' Without a type, direction comes from which end is the place. A place as the source
            ' gives "inflow" and otherwise "outflow". Store places keep the empty type and pass it
            ' on to the arc constructor.
            If typ = "" AndAlso Not plr.MyPlace.IsStore Then
                If srcId = plr.Id Then
                    typ = "inflow"
                Else
                    typ = "outflow"
                End If
            End If
            Dim arc As New PNML.PNMLTransPlaceArc(typ, pro, plr, arcId)

            arc.Name = pnmlAttributeValue(node, "name", False)
            arc.Description = pnmlAttributeValue(node, "description", False)

            ' Only a positive inscription changes the token count, applied according to the arc's
            ' resulting FullType. A zero or missing inscription leaves whatever the constructor
            ' set.
            insc = toInteger(pnmlAttributeValue(node, "inscription", True))
            If insc > 0 Then
                Select Case arc.FullType
                    Case "inflow"
                        arc.SetNrTokensConsumed(insc)
                    Case "outflow"
                        arc.SetNrTokensProduced(insc)
                End Select
            End If

            arc.SupportPoints = arcSupportPoints
            Return arc
        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Second pass over this net's direct transition children, run after arcs exist. Transitions
    ''' inside pages are handled by the page's own processNetContent call.
    ''' </summary>
    Private Shared Sub postProcessAllXorTransitions(ByVal netNode As Xml.XmlNode, ByVal parent As PNML.PNMLNet)
        Dim trans As PNML.PNMLTransition
        For Each transNode As Xml.XmlNode In netNode.SelectNodes("transition")
            Try
                ' A failed lookup or cast affects only that transition. The loop carries on with
                ' the rest.
                trans = CType(parent.Document.NetElementByID( _
                    getAttributeString(transNode, "id")), PNML.PNMLTransition)
                postProcessXorTransition(transNode, trans)
            Catch ex As System.Exception
            End Try
        Next
    End Sub

    Private Shared Sub postProcessXorTransition(ByVal transNode As Xml.XmlNode, ByVal trans As PNML.PNMLTransition)
        ' Connection weights apply only to XOR transitions. Others return at once.
        If Not trans.IsXor Then Exit Sub

#Region " Set def. non-1 output weights, if any "

        Dim outWeightsNodes As XmlNodeList = Nothing
        Try
            Dim outWtsNodesParent As XmlNode = yasperSpecificElement(transNode, "connectionWeights")
            If outWtsNodesParent IsNot Nothing Then
                outWeightsNodes = yasperSpecificSubElements(outWtsNodesParent, "connectionWeight")
            End If
        Catch ex As System.Exception
            ' If the weights block cannot be located, no weights are applied to this transition.
            Exit Sub
        End Try
        If outWeightsNodes IsNot Nothing Then
            Dim doc As PNML.PNMLDocument = trans.Document
            Dim output As PNML.Collections.IPNMLRefOrPlacesRO = trans.Postset
            Dim plr As PNML.PNMLRefOrPlace
            Dim w As Double
            For Each weightNode As Xml.XmlNode In outWeightsNodes
                Try
                    plr = CType(doc.NetElementByID( _
                            getAttributeString(weightNode, "connection")), _
                            PNML.PNMLRefOrPlace)
                    w = pnmlDoubleAttributeValue(weightNode, "weight")
                    ' Weights of 0 and 1 are skipped, and so are places outside the postset. For
                    ' example, a weight of 2.5 for a place this transition does not output to is
                    ' ignored.
                    If w <> 0.0 AndAlso w <> 1.0 AndAlso output.Contains(plr) Then
                        trans.SetOutputWeight(plr, w)
                    End If
                Catch ex As System.Exception
                End Try
            Next
        End If

#End Region

    End Sub


    ''' <summary>
    ''' The Try has only an empty Finally, so an exception from any place propagates out of the
    ''' parse and up to the caller of ReadXml.
    ''' </summary>
    Private Shared Sub processAllPlaces(ByVal node As Xml.XmlNode, ByVal parent As PNML.PNMLNet, _
            ByVal extSerializer As IPNMLExtensionSerializer)
        Try
            For Each placeNode As XmlNode In node.SelectNodes("place")
                parseAndStorePlace(placeNode, parent)
            Next
        Finally
        End Try
    End Sub

    Private Shared Sub processAllReferencePlaces(ByVal node As Xml.XmlNode, _
            ByVal parent As PNML.PNMLNet, ByVal extSerializer As IPNMLExtensionSerializer)
        Try
            For Each placeRefNode As XmlNode In node.SelectNodes("referencePlace")
                parseAndStoreReferencePlace(placeRefNode, parent)
            Next
        Finally
        End Try
    End Sub

    Private Shared Sub processAllTransitions(ByVal node As Xml.XmlNode, ByVal parent As PNML.PNMLNet, _
            ByVal extSerializer As IPNMLExtensionSerializer)
        Try
            For Each transNode As XmlNode In node.SelectNodes("transition")
                parseAndStoreTransition(transNode, parent)
            Next
        Finally
        End Try
    End Sub


    Private Shared Sub processAllPages(ByVal node As Xml.XmlNode, ByVal parent As PNML.PNMLNet, _
            ByVal extSerializer As IPNMLExtensionSerializer)
        Try
            ' Each page element is split on the tool-specific inline flag: true gives an InPage
            ' without content, and anything else gives a full page with nested content.
            For Each pageOrInPageNode As XmlNode In node.SelectNodes("page")

                If yasperSpecificBooleanAttributeValue(pageOrInPageNode, "inline") _
                        Then parseAndStoreInPage(pageOrInPageNode, parent, extSerializer) _
                        Else parseAndStorePage(pageOrInPageNode, parent, extSerializer)
            Next
        Finally
        End Try
    End Sub


    Private Shared Sub processAllComments(ByVal node As Xml.XmlNode, ByVal parent As PNML.PNMLNet, _
            ByVal extSerializer As IPNMLExtensionSerializer)
        Try
            ' Comment nodes are found through the tool-specific lookup, so both a bare comment and
            ' one inside a toolspecific block are read.
            For Each commentNode As XmlNode In yasperSpecificElements(node, "comment")
                parseAndStoreComment(commentNode, parent)
            Next
        Finally
        End Try
    End Sub


    Private Shared Sub processAllArcs(ByVal node As Xml.XmlNode, ByVal parent As PNML.PNMLNet, _
            ByVal extSerializer As IPNMLExtensionSerializer)
        Try
            For Each arcNode As XmlNode In node.SelectNodes("arc")
                parseAndStoreArc(arcNode, parent)
            Next
        Finally
        End Try
    End Sub


#End Region


#Region " XML generation "


    ''' <exclude />
    Private Class visitCreateEPNMLFile : Inherits PNML.visitEPNML

        ''' <summary>
        ''' The writer receives every element and attribute in order. visitDocument closes it at the
        ''' end.
        ''' </summary>
        Private _xmlTextWriter As XmlWriter
        Private _asPossiblyMultiple As Boolean

        Private _extSerializer As IPNMLExtensionSerializer


        Public Sub New(ByVal output As XmlWriter, ByVal asPossiblyMultiple As Boolean, _
                ByVal extSerializer As IPNMLExtensionSerializer)
            Me._xmlTextWriter = output
            Me._asPossiblyMultiple = asPossiblyMultiple
            Me._extSerializer = extSerializer
        End Sub


        ''' <summary>
        ''' Arc ids are generated fresh on output, and the arcs' own ids are not written.
        ''' </summary>
        Private arcIdGenerator As New PNMLUtilities.IdFactory

        ''' <summary>
        ''' True while a toolspecific element is open. Begin and end are idempotent, so several tool
        ''' items in a row share one block. Every visitor that opens one must close it before
        ''' writing its own end element, or the end tag would close the wrong element.
        ''' </summary>
        Private _withinToolSpecific As Boolean = False

        ''' <summary>
        ''' Writes a PNML attribute as an element with a "text" child, matching what
        ''' pnmlAttributeValue reads back.
        ''' </summary>
        Private Sub writePNMLAttribute(ByVal name As String, ByVal value As String)
            _xmlTextWriter.WriteStartElement(name)
            _xmlTextWriter.WriteElementString("text", value)
            _xmlTextWriter.WriteEndElement()
        End Sub
        ''' <summary>
        ''' Opens a toolspecific block if none is open, then writes the element in the tool
        ''' namespace. The block stays open for the caller to close.
        ''' </summary>
        Private Sub writeYasperAttribute(ByVal name As String, ByVal value As String)
            beInSideToolSpecific()
            _xmlTextWriter.WriteStartElement(name, YasperNamespace)
            _xmlTextWriter.WriteElementString("text", value)
            _xmlTextWriter.WriteEndElement()
        End Sub

        Private Sub writeOptionalPNMLAttribute(ByVal name As String, ByVal value As String)
            If value <> "" Then Me.writePNMLAttribute(name, value)
        End Sub
        Private Sub writeOptionalYasperAttribute(ByVal name As String, ByVal value As String)
            If value <> "" Then Me.writeYasperAttribute(name, value)
        End Sub
        Private Sub writeBooleanYasperAttribute(ByVal name As String, ByVal value As Boolean)
            ' False writes nothing, which the reader's default of False reproduces.
            If value Then writeYasperAttribute(name, "true")
        End Sub
        ''' <summary>
        ''' Nests the optional tool-specific element inside the PNML attribute element. It closes
        ''' toolspecific before writing the text, so the text is not placed inside it.
        ''' </summary>
        Private Sub writePNMLAttributeWithOptionalYasperAttribute( _
                ByVal name As String, ByVal value As String, _
                ByVal yName As String, ByVal yValue As String)
            _xmlTextWriter.WriteStartElement(name)
            writeOptionalYasperAttribute(yName, yValue)
            beOutsideToolSpecific()
            _xmlTextWriter.WriteElementString("text", value)
            _xmlTextWriter.WriteEndElement()
        End Sub

        Private Sub writeObjectProperties(ByVal obj As PNML.PNMLObject)
            ' Attributes must be written before any child element. This is why callers write other
            ' attributes, such as "ref" or "type", before calling here.
            _xmlTextWriter.WriteAttributeString("id", obj.Id.ToString)
            ' Reference places get no name or description, since parseAndStoreReferencePlace does
            ' not read any back.
            If Not TypeOf obj Is PNML.PNMLReferencePlace Then
                writeOptionalPNMLAttribute("name", obj.Name)
                writeOptionalPNMLAttribute("description", obj.Description)
            End If
            ' Extension content is written inside the object's element, after name and description
            ' and before graphics.
            Me._extSerializer.WriteXml(Me._xmlTextWriter, obj)
        End Sub


        Private Sub writePosition(ByVal pos As Point)
            _xmlTextWriter.WriteStartElement("position")
            _xmlTextWriter.WriteAttributeString("x", pos.X.ToString)
            _xmlTextWriter.WriteAttributeString("y", pos.Y.ToString)
            _xmlTextWriter.WriteEndElement()
        End Sub
        Private Sub writeDimension(ByVal size As Size)
            _xmlTextWriter.WriteStartElement("dimension")
            _xmlTextWriter.WriteAttributeString("x", size.Width.ToString)
            _xmlTextWriter.WriteAttributeString("y", size.Height.ToString)
            _xmlTextWriter.WriteEndElement()
        End Sub
        ''' <summary>
        ''' The graphics element is always written for a net, and is empty when the dimension is (0,
        ''' 0).
        ''' </summary>
        Private Sub writeOptionalNetGraphics(ByVal net As PNML.PNMLNet)
            _xmlTextWriter.WriteStartElement("graphics")
            'Pnml1.02-update
            If Not net.Dimension.IsEmpty Then writeDimension(net.Dimension)
            '%/Pnml1.02-update
            _xmlTextWriter.WriteEndElement()
        End Sub
        Private Sub writeOptionalNodeGraphics(ByVal node As PNML.PNMLNode)
            'Pnml1.02-update
            If node.Center.IsEmpty Then Return
            '%/Pnml1.02-update
            _xmlTextWriter.WriteStartElement("graphics")
            writePosition(node.Center)
            'Pnml1.02-update
            If Not node.Dimension.IsEmpty Then Me.writeDimension(node.Dimension)
            '%/Pnml1.02-update
            _xmlTextWriter.WriteEndElement()
        End Sub


        ''' <summary>
        ''' Writes each point as a position element. These elements serve both as the children of
        ''' pathGraphics and as the children of arc graphics, which the reader treats as support
        ''' points.
        ''' </summary>
        Private Sub writeOptionalArcGraphics(ByVal supPts As PNML.Collections.Points)
            For Each sP As Point In supPts
                _xmlTextWriter.WriteStartElement("position")
                _xmlTextWriter.WriteAttributeString("x", sP.X.ToString)
                _xmlTextWriter.WriteAttributeString("y", sP.Y.ToString)
                _xmlTextWriter.WriteEndElement()
            Next
        End Sub


        ''' <summary>
        ''' Nothing is written for an empty role set. Otherwise the roles block is placed in its own
        ''' toolspecific element, and each role writes itself through visitRole.
        ''' </summary>
        Private Sub writeRoles(ByVal roles As PNML.Collections.IPNMLRoles)
            If roles.IsEmpty Then Exit Sub
            Me.beInSideToolSpecific()
            Me._xmlTextWriter.WriteStartElement("roles", YasperNamespace)
            For Each r As PNML.PNMLRole In roles
                r.Accept(Me)
            Next
            Me._xmlTextWriter.WriteEndElement()
            Me.beOutsideToolSpecific()
        End Sub


        Private Sub writeDocumentProperties(ByVal net As PNML.PNMLNet)
            ' The type attribute precedes writeObjectProperties, so both attributes come before
            ' any child element.
            Me._xmlTextWriter.WriteAttributeString("type", EpnmlNamespace)
            Me.writeObjectProperties(net)
            Me.writeOptionalNetGraphics(net)
            ' Makes sure no toolspecific block is open before writeRoles opens one. In the
            ' multi-net case every net element repeats the whole document's roles.
            Me.beOutsideToolSpecific()
            Me.writeRoles(net.Document.Roles)
        End Sub

        Private Sub writeProcessProperties(ByVal transOrPage As PNML.PNMLProcess)
            Me.writeNodeProperties(transOrPage)
        End Sub

        Private Sub writePageProperties(ByVal page As PNML.PNMLPage)
            Me.writeProcessProperties(page)
        End Sub

        Private Sub writeNetMembers(ByVal net As PNML.PNMLNet)
            ' Roles are skipped here because writeDocumentProperties writes them in the roles
            ' block. Arcs follow all nodes.
            For Each n As PNML.PNMLNetElement In net.Nodes
                If Not TypeOf n Is PNML.PNMLRole Then n.Accept(Me)
            Next
            For Each a As PNML.PNMLArc In net.arc
                a.Accept(Me)
            Next
        End Sub

        Private Sub writeNodeProperties(ByVal node As PNML.PNMLNode)
            writeObjectProperties(node)
            writeOptionalNodeGraphics(node)
        End Sub

        Private Sub writePlaceProperties(ByVal refOrP As PNML.PNMLRefOrPlace)
            writeNodeProperties(refOrP)
            ' Written into toolspecific after the graphics and closed right after, so the caller
            ' starts with no block open.
            writeBooleanYasperAttribute("tokenCaseSensitive", refOrP.MyPlace.IsCaseSensitive)
            beOutsideToolSpecific()
        End Sub

        ''' <summary>Returns a value that indicates the relative order of the objects being compared. The return value has the following meanings: Value Meaning Less than zero <c>n1</c> precedes <c>n2</c> in the sort order. Zero <c>n1</c> occurs in the same position as <c>n2</c> in the sort order. Greater than zero <c>n1</c> follows <c>n2</c> in the sort order.</summary>
        Private Function byCx(ByVal n1 As PNML.PNMLNode, ByVal n2 As PNML.PNMLNode) As Integer
            ' Orders nodes by centre x only. Pages with equal x compare as equal.
            Return n1.cX.CompareTo(n2.cX)
        End Function

        Private Sub visitPossiblyMultiNet(ByVal doc As PNML.PNMLDocument)
            ' Without the multi-net option, or when PNMLIO.CanBeMultipleNets rejects the document,
            ' the whole document is written as one net.
            If Not Me._asPossiblyMultiple OrElse Not PNMLIO.CanBeMultipleNets(doc) Then
                Me.visitNet(doc)
                Exit Sub
            End If

            ' Sorted by position, to write pages linearly left to right
            Dim sortedPages As New PNML.Collections.PNMLSortableNodes( _
                    New PNML.Collections.PNMLNodeComparator(AddressOf byCx))
            For Each p As PNML.PNMLPage In doc.page
                sortedPages.Add(p)
            Next
            ' With zero or one page, the document is written as one net even in multi mode.
            If sortedPages.Count <= 1 Then
                Me.visitNet(doc)
                Exit Sub
            End If

            sortedPages.Sort()
            ' Each page's net becomes a top-level net element, ordered left to right. In this
            ' branch only page contents are written, and no top-level net is written for the
            ' document itself.
            For Each p As PNML.PNMLPage In sortedPages
                Me.visitNet(p.net)
            Next
        End Sub

        ''' <summary>
        ''' Writes the document wrapper and closes the writer. The same XmlWriter cannot be used
        ''' afterwards.
        ''' </summary>
        Friend Sub visitDocument(ByVal doc As PNML.PNMLDocument)
            Me._xmlTextWriter.WriteStartDocument()
            Me._xmlTextWriter.WriteStartElement("pnml")
            Me.visitPossiblyMultiNet(doc)
            Me._xmlTextWriter.WriteEndElement()
            Me._xmlTextWriter.WriteEndDocument()
            Me._xmlTextWriter.Close()
        End Sub

        Public Overrides Sub visitNet(ByVal net As PNML.PNMLNet)
            Me._xmlTextWriter.WriteStartElement("net")
            Me.writeDocumentProperties(net)
            Me.writeNetMembers(net)
            Me._xmlTextWriter.WriteEndElement()
        End Sub

        Public Overrides Sub visitPlace(ByVal place As PNML.PNMLPlace)
            Me._xmlTextWriter.WriteStartElement("place")
            ' Only the token count is written as initialMarking. The reader rebuilds that many
            ' anonymous tokens, so token contents are not preserved.
            Me.writePlaceProperties(place)
            'Pnml1.02-update:
            If place.IsStore Then writePNMLAttribute("type", "store")
            '%/Pnml1.02-update
            writePNMLAttribute("initialMarking", place.Marking.Count.ToString)

            ' The toolspecific block was already closed in writePlaceProperties. This call returns
            ' at once unless something left one open.
            Me.beOutsideToolSpecific()
            Me._xmlTextWriter.WriteEndElement()
        End Sub

        Public Overrides Sub visitReferencePlace(ByVal refPlace As PNML.PNMLReferencePlace)
            Me._xmlTextWriter.WriteStartElement("referencePlace")
            ' The "ref" attribute must come before writeNodeProperties starts writing child
            ' elements.
            Me._xmlTextWriter.WriteAttributeString("ref", refPlace.Ref.Id.ToString)
            Me.writeNodeProperties(refPlace)

#Region " Write arc graphics support points "

            ' Support points go into a tool-specific pathGraphics element, where
            ' parseAndStoreReferencePlace looks for them.
            If refPlace.Arc.SupportPoints.Count > 0 Then

                beInSideToolSpecific()

                _xmlTextWriter.WriteStartElement("pathGraphics", YasperNamespace)
                writeOptionalArcGraphics(refPlace.Arc.SupportPoints)
                _xmlTextWriter.WriteEndElement()

                beOutsideToolSpecific()
            End If

#End Region

            Me._xmlTextWriter.WriteEndElement()
        End Sub

        ''' <summary>
        ''' Each actor becomes an actor element carrying only its name. An actor with an empty name
        ''' is written as an empty actor element.
        ''' </summary>
        Public Overrides Sub visitRole(ByVal role As PNML.PNMLRole)
            Me._xmlTextWriter.WriteStartElement("role")
            Me.writeObjectProperties(role)
            For Each a As PNML.IPNMLActor In role.Actors
                Me._xmlTextWriter.WriteStartElement("actor")
                Me.writeOptionalPNMLAttribute("name", a.Name)
                Me._xmlTextWriter.WriteEndElement()
            Next
            Me._xmlTextWriter.WriteEndElement()
        End Sub

#Region " ToolSpecific "

        ''' <summary> Begin toolspecific element.
        ''' </summary>
        Private Sub beInSideToolSpecific()

            ' Returning early keeps a single toolspecific element open across several tool items.
            If _withinToolSpecific Then Exit Sub

            _xmlTextWriter.WriteStartElement("toolspecific")
            _xmlTextWriter.WriteAttributeString("tool", toolName)
            _xmlTextWriter.WriteAttributeString("version", toolVersion)

            _withinToolSpecific = True
        End Sub

        ''' <summary> End toolspecific element.
        ''' </summary>
        Private Sub beOutsideToolSpecific()
            If Not _withinToolSpecific Then Exit Sub
            _xmlTextWriter.WriteEndElement()

            _withinToolSpecific = False
        End Sub

#End Region


        ''' <summary>
        ''' The toolspecific block is opened lazily by the first tool-specific item. It stays open
        ''' through roles, cost, time, weight and output weights, and is closed once just before the
        ''' transition element ends.
        ''' </summary>
        Public Overrides Sub visitTransition(ByVal trans As PNML.PNMLTransition)
            Me._xmlTextWriter.WriteStartElement("transition")
            Me.writeProcessProperties(trans)

            ' Handle toolspecific
            'Pnml1.02-update
            If trans.IsXor Then Me.writeOptionalPNMLAttribute("type", "XOR")
            '%/Pnml1.02-update
            Me.writeOptionalYasperAttribute("form", trans.Form)
            'Pnml1.02-update
            If trans.IsEmitter Then Me.writeYasperAttribute("emitor", "true")
            If trans.IsCollector Then Me.writeYasperAttribute("collector", "true")
            '%/Pnml1.02-update

            If Not trans.PossibleRoles.IsEmpty Then
                ' Roles are written as references by id, which the reader resolves through
                ' NetElementByID. The toolspecific block is deliberately left open.
                Me.beInSideToolSpecific()
                Me._xmlTextWriter.WriteStartElement("roles", YasperNamespace)
                For Each r As PNML.PNMLRole In trans.PossibleRoles
                    Me._xmlTextWriter.WriteStartElement("role")
                    Me._xmlTextWriter.WriteAttributeString("ref", r.Id)
                    Me._xmlTextWriter.WriteEndElement()
                Next
                Me._xmlTextWriter.WriteEndElement()
            End If

#Region " Processing cost "

            ' Cost is omitted when both values are zero, which the reader turns back into zeros.
            ' The en-US format keeps "." as the decimal separator.
            If trans.ProcessingCostFixed <> 0.0 OrElse trans.ProcessingCostPerTimeUnit <> 0.0 Then
                ' Write only if there is an non default value.

                beInSideToolSpecific()

                _xmlTextWriter.WriteStartElement("cost", YasperNamespace)
                _xmlTextWriter.WriteStartElement("fixed")
                _xmlTextWriter.WriteElementString("text", trans.ProcessingCostFixed.ToString(yCultureInfo))
                _xmlTextWriter.WriteEndElement()
                _xmlTextWriter.WriteStartElement("variable")
                _xmlTextWriter.WriteElementString("text", trans.ProcessingCostPerTimeUnit.ToString(yCultureInfo))
                _xmlTextWriter.WriteEndElement()
                _xmlTextWriter.WriteEndElement()

                ' Not end toolspecific
            End If

#End Region

#Region " Processing time "

            ' Omitted when mean and deviation are both zero. The reader then sets both to zero
            ' explicitly.
            If trans.ProcessingTimeMean <> 0.0 OrElse trans.ProcessingTimeDeviation <> 0.0 Then
                ' Write only if there is an non default value.

                beInSideToolSpecific()

                _xmlTextWriter.WriteStartElement("processingTime", YasperNamespace)
                _xmlTextWriter.WriteStartElement("mean")
                _xmlTextWriter.WriteElementString("text", trans.ProcessingTimeMean.ToString(yCultureInfo))
                _xmlTextWriter.WriteEndElement()
                _xmlTextWriter.WriteStartElement("deviation")
                _xmlTextWriter.WriteElementString("text", trans.ProcessingTimeDeviation.ToString(yCultureInfo))
                _xmlTextWriter.WriteEndElement()
                _xmlTextWriter.WriteEndElement()
            End If

#End Region

#Region " Firing weight "

            ' A weight of exactly 1.0 is omitted, and the reader maps a missing weight to 1.0.
            If trans.Weight <> 1.0 Then
                beInSideToolSpecific()

                writePNMLAttribute("firingWeight", trans.Weight.ToString(yCultureInfo))
            End If

#End Region

#Region " output weights "

            ' XOR transitions always get a connectionWeights element, even when no weight differs
            ' from 1.
            If trans.IsXor Then
                beInSideToolSpecific()

                _xmlTextWriter.WriteStartElement("connectionWeights", YasperNamespace)

                For Each outNode As PNML.PNMLRefOrPlace In trans.Postset()
                    ' Only non-default weights are written, and the reader likewise ignores
                    ' weights of 0 and 1.
                    If trans.OutputWeight(outNode) <> 1 Then
                        _xmlTextWriter.WriteStartElement("connectionWeight")
                        _xmlTextWriter.WriteAttributeString("connection", outNode.Id.ToString)
                        writePNMLAttribute("weight", trans.OutputWeight(outNode).ToString(yCultureInfo))
                        _xmlTextWriter.WriteEndElement()
                    End If
                Next

                _xmlTextWriter.WriteEndElement()
            End If

#End Region

            'End toolspecific:
            beOutsideToolSpecific()

            Me._xmlTextWriter.WriteEndElement()
        End Sub

        ''' <summary>
        ''' Full pages write their nested net members inside the page element, which
        ''' parseAndStorePage reads back recursively.
        ''' </summary>
        Public Overrides Sub visitPage(ByVal page As PNML.PNMLPage)
            Me._xmlTextWriter.WriteStartElement("page")
            Me.writePageProperties(page)

            Me.writeNetMembers(page.net)

            Me._xmlTextWriter.WriteEndElement()
        End Sub


        ''' <summary>
        ''' Inline pages carry only node properties and the inline flag. processAllPages uses that
        ''' flag to build an InPage.
        ''' </summary>
        Public Overrides Sub visitInPage(ByVal inPage As PNML.PNMLInPage)
            Me._xmlTextWriter.WriteStartElement("page")
            Me.writeNodeProperties(inPage)

            ' Handle toolspecific
            Me.writeYasperAttribute("inline", "true")

            Me.beOutsideToolSpecific()

            Me._xmlTextWriter.WriteEndElement()
        End Sub

        ''' <summary>
        ''' Each comment sits inside its own toolspecific block. writeNetMembers visits it with no
        ''' block open, so one is opened and closed around it.
        ''' </summary>
        Public Overrides Sub visitComment(ByVal comment As PNML.PNMLComment)
            beInSideToolSpecific()

            _xmlTextWriter.WriteStartElement("comment", YasperNamespace)
            Me.writeNodeProperties(comment)
            _xmlTextWriter.WriteEndElement()

            beOutsideToolSpecific()
        End Sub


        Private Sub writeSingularArc(ByVal arc As PNML.PNMLProcessPlaceArc, _
                    ByVal arcFullType As String)

            _xmlTextWriter.WriteStartElement("arc")

            ' Candidate ids are drawn from the generator until one names neither a net element nor
            ' a net in the document. For example, if "a1" is already a place id, the next
            ' generated id is tried instead.
            Dim arcId As String = "a" & arcIdGenerator.NextId.ToString
            While arc.Document.NetElementByID(arcId) IsNot Nothing OrElse Not arc.Document.NetByID(arcId) Is Nothing
                arcId = "a" & arcIdGenerator.NextId.ToString
            End While
            _xmlTextWriter.WriteAttributeString("id", arcId)
            ' Inflow runs from place to transition and outflow from transition to place. Other
            ' types are written from transition to place with an explicit type element, which the
            ' reader then uses as given.
            Select Case arcFullType
                Case "biflow"
                Case "inflow"
                    _xmlTextWriter.WriteAttributeString("source", arc.placeNode.Id)
                    _xmlTextWriter.WriteAttributeString("target", arc.processNode.Id)
                Case "outflow"
                    _xmlTextWriter.WriteAttributeString("source", arc.processNode.Id)
                    _xmlTextWriter.WriteAttributeString("target", arc.placeNode.Id)
                Case Else
                    _xmlTextWriter.WriteAttributeString("source", arc.processNode.Id)
                    _xmlTextWriter.WriteAttributeString("target", arc.placeNode.Id)
                    writeOptionalPNMLAttribute("type", arcFullType)
            End Select
            writeOptionalPNMLAttribute("name", arc.Name)
            writeOptionalPNMLAttribute("description", arc.Description)

#Region " Write arc graphics support points "

            If arc.SupportPoints.Count > 0 Then

                _xmlTextWriter.WriteStartElement("graphics")

                ' A biflow arc's points are reversed when it is written as an inflow element,
                ' because that element runs in the opposite direction to the stored points.
                If arc.FullType = "biflow" AndAlso arcFullType = "inflow" Then
                    ' Write reversed:
                    writeOptionalArcGraphics(arc.SupportPoints.Reversed)
                Else
                    ' Write as is:
                    writeOptionalArcGraphics(arc.SupportPoints)
                End If

                _xmlTextWriter.WriteEndElement()
            End If

#End Region

            _xmlTextWriter.WriteEndElement()
        End Sub


        Public Overrides Sub visitArc(ByVal arc As PNML.PNMLArc)
            ' Only transition–place arcs are written. Any other arc kind is skipped silently.
            If Not TypeOf arc Is PNML.PNMLTransPlaceArc Then Exit Sub
            Dim proPlArc As PNML.PNMLTransPlaceArc = CType(arc, PNML.PNMLTransPlaceArc)
            ' Directed types are written as one arc element per token. For example, an arc that
            ' consumes 2 and produces 1 gives two inflow elements and one outflow element, none of
            ' them with an inscription.
            If PNML.PNMLTransPlaceArc.IsDirectedChannelType(proPlArc.FullType) Then
                'An inflow, outflow or biflow arc: one singular arc per token
                For i As Integer = 1 To arc.NrTokensConsumed
                    writeSingularArc(proPlArc, "inflow")
                Next
                For i As Integer = 1 To arc.NrTokensProduced
                    writeSingularArc(proPlArc, "outflow")
                Next

            Else
                writeSingularArc(proPlArc, arc.FullType)
            End If
        End Sub


        ''' <summary>
        ''' Shared en-US culture, so numbers are written with "." as the decimal separator whatever
        ''' the machine's culture.
        ''' </summary>
        Private Shared yCultureInfo As New System.Globalization.CultureInfo("en-US")

    End Class


#End Region


End Class
