Imports PNML
Imports PNML.Collections


Imports System.Xml
Imports System.Drawing

Imports PNMLUtilities
Imports System.Globalization
Imports System.Reflection

''' <summary>
''' Reads an EPNML XmlDocument into the PNML object model, and through the nested visitor writes
''' that model back out in the same element shapes. Reading resolves every cross-reference (arc
''' ends, reference places, roles) through the owning document's NetElementByID, so the order of its
''' steps matters.
''' </summary>
Class XMLHandler

    ''' <summary>
    ''' Namespace of the base EPNML elements. The writer also emits it as the "type" attribute of
    ''' each net element.
    ''' </summary>
    Private Const EpnmlNamespace As String = "http://www.yasper.org/specs/epnml-1.1"
    ''' <summary>
    ''' Namespace of the tool-specific extension elements. The writer puts it on roles, cost,
    ''' processingTime, connectionWeights, pathGraphics, comment and flag elements.
    ''' </summary>
    Private Const YasperNamespace As String = EpnmlNamespace & "/toolspec"

    ''' <summary>
    ''' Written into every toolspecific "tool" attribute. The reader's XPath filters test the same
    ''' literal, so changing one without the others stops the reader from finding its own output.
    ''' </summary>
    Private Const toolName As String = "Yasper"
    ''' <summary>
    ''' Taken from the executing assembly's version. It is written into every toolspecific "version"
    ''' attribute and is never read back.
    ''' </summary>
    Private Shared toolVersion As String = Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString

    Protected Shared epnmlNsManager As XmlNamespaceManager
    Protected Shared yasperNsManager As XmlNamespaceManager

    ''' <summary>
    ''' Runs once, before any shared member is used, so every instance shares both managers. Both
    ''' resolve the "pnml" and "yasper" prefixes used in the XPath strings below; they differ only
    ''' in which namespace the empty prefix is mapped to.
    ''' </summary>
    Shared Sub New()
        epnmlNsManager = New XmlNamespaceManager(New NameTable)
        epnmlNsManager.AddNamespace("pnml", EpnmlNamespace)
        epnmlNsManager.AddNamespace("yasper", YasperNamespace)
        epnmlNsManager.AddNamespace(String.Empty, EpnmlNamespace)
        yasperNsManager = New XmlNamespaceManager(New NameTable)
        yasperNsManager.AddNamespace("pnml", EpnmlNamespace)
        yasperNsManager.AddNamespace("yasper", YasperNamespace)
        yasperNsManager.AddNamespace(String.Empty, YasperNamespace)
    End Sub

#Region "Helper functions for fetching values of Attributes, Elements and their text contents."
    ' Helper function to (try to) fetch a string attribute from a node, return empty string when non-existing
    Private Shared Function getAttributeString(ByVal node As XmlNode, ByVal attribute As String) As String
        ' A node with no attribute collection, or an attribute that is absent (GetNamedItem then
        ' gives Nothing), makes this line throw. The exception is swallowed, so every such failure
        ' becomes "".
        Try
            Return node.Attributes.GetNamedItem(attribute).Value
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ' Helper function to (try to) fetch an integer attribute from a node, return 0 when non-existing
    Private Shared Function getAttributeInt(ByVal node As XmlNode, ByVal attribute As String) As Integer
        ' Goes through toInteger, so "12" gives 12, "12.6" rounds to 13, and a missing attribute
        ' gives 0.
        Return toInteger(getAttributeString(node, attribute))
    End Function

    ' Helper function to (try to) fetch a boolean attribute from a node, return false when non-existing
    Private Shared Function getAttributeBool(ByVal node As XmlNode, ByVal attribute As String) As Boolean
        Dim v As String = ""
        Try
            v = node.Attributes.GetNamedItem(attribute).Value
        Catch ex As Exception
        End Try
        ' The comparison is case-sensitive and exact, so "True" or " true" falls to Case Else and
        ' gives False, just like a missing attribute.
        Select Case v
            Case "true", "1" : Return True
            Case "false", "0" : Return False
            Case Else : Return False
        End Select
    End Function

    'white spaces and control characters are removed after trimming
    Private Shared Function whitespaceNormalized(ByVal s As String) As String
        ' Split() with no arguments splits on every whitespace character, and Concat joins the
        ' pieces with nothing between them. So all inner whitespace is dropped too: " 1 2\n"
        ' becomes "12".
        Return String.Concat(s.Trim.Split())
    End Function

    ' Helper function to (try to) fetch the innertext of element node, return empty string when non-existing
    ' optionally removing whitespace and replacing the decimal separator (dot->comma character) 
    Private Shared Function getElementValue(ByVal node As XmlNode, ByVal normalizeWhitespace As Boolean, ByVal replaceDot As Boolean) As String
        ' Accepting Nothing lets callers pass a child lookup such as node("text") directly,
        ' without checking that the child exists.
        If (node Is Nothing) Then
            Return ""
        Else
            Dim s As String
            Try
                s = node.InnerText
            Catch ex As Exception
                Return ""
            End Try

            ' Whitespace is stripped before the dot replacement, so " 1.5 " becomes "1,5" when
            ' both flags are set.
            If normalizeWhitespace Then s = whitespaceNormalized(s)
            If replaceDot Then s = s.Replace(".", ",")

            ' These could be handled with CDATA, but CDATA can be detected AFTER parsing only
            ' so zap references to entities for now
            s = s.Replace("&amp;", "&")
            ' The XML parser has already decoded entities once when it produced InnerText, so
            ' these replacements act only on text that was escaped twice. For example, "&amp;lt;"
            ' in the file gives InnerText "&lt;", which becomes "<" here. Because "&amp;" is
            ' replaced first, a result such as "&lt;" from that step is decoded again on this
            ' line.
            s = s.Replace("&lt;", "<")
            s = s.Replace("&gt;", ">")

            Return s
        End If
    End Function
#End Region

#Region "Main entry point"
    ' Construct a new PNMLDocument from the XmlValidatingReader.
    ' Calling parseAndStore will parse the xml file and call the appropriate parsing
    ' methods. 
    Friend Function parseAndStorePNML(ByVal rdr As XmlValidatingReader) As PNMLDocument ' rdr must be connected to the file to be parsed...

        ' not sure if .load conincidentally closes the reader or if it already was closed
        Dim xml As New XmlDocument
        ' Load reads the whole reader into memory. Closing the reader afterwards therefore does
        ' not affect the XPath queries that follow, which run on the in-memory XmlDocument.
        xml.Load(rdr)
        rdr.Close()

        If xml Is Nothing Then Return Nothing

        ' select all nodes from the root that are named 'net'...
        Dim allDocNodes As XmlNodeList = xml.SelectNodes("/pnml/net")

        ' The number of top-level net elements picks the result. None gives an empty document, one
        ' is parsed as the document itself, and several are each parsed and then laid out as pages
        ' of a new document.
        Select Case allDocNodes.Count
            ' no 'net' nodes? -> assume partial file with no PN element and just create an empty PN
            Case 0
                Return New PNMLDocument
                ' exactly one 'net' node? -> great, parse that...
            Case 1
                ' With a single net, that net's id attribute becomes the document id.
                Return parseAndStoreDocument(allDocNodes.Item(0))
            Case Else
                ' More than one 'net' node? weird! parse them all as indicated nets
                Dim arrList As New ArrayList
                ' Each net is parsed into its own PNMLDocument, so id lookups during parsing never
                ' see another net's elements. Equal ids in two nets therefore do not clash while
                ' reading.
                For Each netNode As XmlNode In allDocNodes
                    arrList.Add(parseAndStoreDocument(netNode))
                Next

                'connect the nets, putting them on a sequence of pages
                Dim result As New PNMLDocument
                Dim i As Integer = 0
                For Each dcmt As PNMLDocument In arrList
                    ' Page i is placed at x = i·2·DefaultSize.Width and y = 2·DefaultSize.Height,
                    ' so the third net (i = 2) starts four default widths from the left. The
                    ' writer's byCx sort relies on this left-to-right order to write the nets back
                    ' in sequence.
                    Dim page As New PNMLPage(New Point(i * PNMLNode.DefaultSize.Width * 2, PNMLNode.DefaultSize.Height * 2), PNMLNode.DefaultSize, result)
                    page.net = New PNMLSubNet(page)
                    ' Each parsed net's contents are handed to the page's subnet in
                    ' nodes-then-arcs order.
                    page.net.CopyFrom(dcmt.NodesThenArcsRO)
                    i += 1
                Next

                Return result
        End Select

        Return Nothing
    End Function

#Region "Structural parsing methods"

    ' Parse a document given an XmlNode that represents it
    Private Function parseAndStoreDocument(ByVal docNode As XmlNode) As PNMLDocument
        ' A Nothing node gives Nothing instead of an empty document.
        If docNode Is Nothing Then Return Nothing

        ' at this point the id must be regarded as a gift from the cosmos, and stored separately
        Dim result As New PNMLDocument(getAttributeString(docNode, "id"))

        ' suppport sharing of roles, (YASPER extension)..
        ' To enable that, all roles are moved to the document level with a declaration of the role name.
        ' Subsequent references to the role from inside the document are formalized as an XML arc a
        ' references to that id.
        Dim allRoleNodes As XmlNodeList = Nothing
        ' Document-level roles are parsed before any net content, because transitions later
        ' resolve their role references through NetElementByID. A missing roles element, or an
        ' error while selecting it, leaves the list Nothing and skips this block.
        Try
            Dim t As XmlNode = yasperSpecificElement(docNode, "roles")
            If t IsNot Nothing Then allRoleNodes = yasperSpecificSubElements(t, "role")
        Catch ex As Exception
        End Try
        If allRoleNodes IsNot Nothing Then
            For Each roleNode As XmlNode In allRoleNodes
                ' A role with an id attribute is created under that id, so a transition's role
                ' "ref" can find it. A role without an id reuses any existing role of the same
                ' name, and otherwise is created new.
                Dim roleName As String = pnmlAttributeValue(roleNode, "name", False)
                Dim r As PNMLRole = Nothing
                Dim refid As String = getAttributeString(roleNode, "id")
                If refid <> "" Then
                    r = New PNMLRole(roleName, result, refid)
                Else
                    r = PNMLRole.NewOrExisting(roleName, result)
                End If

                Dim allActorNodes As XmlNodeList = yasperSpecificSubElements(roleNode, "actor")
                If allActorNodes IsNot Nothing Then
                    For Each actorNode As XmlNode In allActorNodes
                        Dim actorName As String = ""
                        actorName = pnmlAttributeValue(actorNode, "name", False)
                        ' The actor name comes from a "name" element's text; if that is empty, the
                        ' actor element's own direct "text" child is used. When both are empty, an
                        ' actor with name "" is still added.
                        If actorName = "" Then actorName = getElementValue(actorNode("text"), False, False)
                        r.AddActor(actorName)
                    Next
                End If
            Next
        End If

        ' Net content is processed only after the roles exist, for the lookup reason given at the
        ' roles step above.
        processNetContent(docNode, result)

        ' Now closure has occured
        Return result
    End Function

    Private Sub processNetContent(ByVal netNode As XmlNode, ByVal net As PNMLNet)
        ' Name and description are read from child elements' "text", not from XML attributes.
        net.name = pnmlAttributeValue(netNode, "name", False)
        net.description = pnmlAttributeValue(netNode, "description", False)

        ' Each step depends on the ones before it. Reference places resolve their "ref" against
        ' places parsed first. Arcs need both ends to exist, including elements inside pages.
        ' Pages parse their subnets recursively. Connection weights are read last so the Postset
        ' check in that step sees the connected arcs, after PruneArcs has run.
        processAllPlaces(netNode, net)
        processAllReferencePlaces(netNode, net)
        processAllTransitions(netNode, net)
        processAllPages(netNode, net)
        processAllComments(netNode, net)
        processAllArcs(netNode, net)
        net.PruneArcs()
        processAllTransitionConnectionWeights(netNode, net)

        'the document size may now be adjusted by upstream processes.
        'but something very wrong must have occurred when the size is negative
        'enforce some sane lowbound here
        Dim empty As Size = Size.Empty
        ' Size.Empty is 0×0, so each negative component is raised to 0 on its own: a dimension of
        ' (120, −5) becomes (120, 0).
        If net.Dimension.Height < empty.Height Then net.Dimension = New Size(net.Dimension.Width, empty.Height)
        If net.Dimension.Width < empty.Width Then net.Dimension = New Size(empty.Width, net.Dimension.Height)

    End Sub

    ' get the innertext of node named as attrname in the child namespace of node
    Private Shared Function pnmlAttributeValue(ByVal node As XmlNode, ByVal attrName As String, ByVal normalizeWhitespace As Boolean) As String
        ' XmlNode.Item returns the first child element whose Name equals attrName, so a prefixed
        ' element name does not match. The value is that child's "text" content:
        ' <name><text>P1</text></name> gives "P1". A missing element gives "".
        Dim subnode As XmlNode = node.Item(attrName)
        If subnode Is Nothing Then Return ""
        Return getElementValue(subnode("text"), normalizeWhitespace, False)
    End Function

    ' convert 'true', '1' or '0','false' innertext of named node in correct child namespace of node into boolean True or False
    Private Function pnmlBooleanAttributeValue(ByVal node As XmlNode, ByVal attrname As String) As Boolean
        ' Whitespace is removed and the text lowercased before comparing, so " TRUE " counts as
        ' true. Anything else, including a missing element, is false.
        Dim v As String = pnmlAttributeValue(node, attrname, True).ToLower
        Return (v = "true" OrElse v = "1")
    End Function

    ' convert 'value' in the innertext of named node in correct child namespace of node into Double (representing Currency)
    Private Function pnmlDoubleAttributeValue(ByVal node As XmlNode, ByVal attrname As String) As Double
        ' Accepts either a comma or a dot as the decimal separator, so "2,5" gives 2.5. Any
        ' failure gives 0.
        Dim v As String = pnmlAttributeValue(node, attrname, True)
        Try
            Return toHackedDouble(v)
        Catch
            Return 0
        End Try
    End Function

#End Region

#Region "YASPER proprietary extension parsing"
    'YASPER's toolspecific extensions are weak...
    'there is nothing *requiring* to use the YASPER xml namespace
    'to identify
    Private Function yasperSpecificElement(ByVal node As XmlNode, ByVal eltName As String) As XmlNode
        ' Returns the first node matched by the union path in document order, or Nothing when
        ' nothing matches.
        For Each yspecnode As XmlNode In yasperSpecificElements(node, eltName)
            Return yspecnode
        Next
        Return Nothing
    End Function

    Private Function toolspecSubNodePath(ByVal eltname As String) As String
        ' XPath union of two paths. The first is the element in the extension namespace under a
        ' toolspecific whose tool attribute is the tool literal. The second is a plain direct
        ' child of the same name. For "cost", both <toolspecific tool=…><yasper:cost/> and a bare
        ' <cost/> child are found.
        Return "toolspecific[@tool='Yasper']/yasper:" & eltname & "|" & eltname
    End Function

    ' Selects all yasper-specific nodes, i.e, select all nodes that have the correct yasper
    ' properties attached to them
    Private Function yasperSpecificElements(ByVal node As XmlNode, ByVal eltName As String) As XmlNodeList
        ' epnmlNsManager supplies the "yasper" prefix used in the path built by
        ' toolspecSubNodePath.
        Return node.SelectNodes(toolspecSubNodePath(eltName), epnmlNsManager)
    End Function

    ' Selects the value of the attribute of the first YASPER-specific node inside the node tree
    Private Shared Function yasperSpecificAttributeValue(ByVal node As XmlNode, ByVal attrName As String, ByVal normalizeWhitespace As Boolean) As String
        ' A node may carry several toolspecific blocks for the tool; they are scanned in document
        ' order, and the first non-empty value wins. An empty text is treated like an absent
        ' element.
        For Each subnode As XmlNode In node.SelectNodes("toolspecific[@tool='Yasper']", epnmlNsManager)
            Dim v As String = pnmlAttributeValue(subnode, attrName, normalizeWhitespace)
            If v <> "" Then Return v
        Next
        Return ""
    End Function

    ' Select the boolean value of the attribute of the first YASPER-specific node inside the node tree
    Private Shared Function yasperSpecificBooleanAttributeValue(ByVal node As XmlNode, ByVal attrname As String) As Boolean
        ' Same rules as pnmlBooleanAttributeValue, but the value is looked up inside the tool's
        ' toolspecific blocks.
        Dim v As String = yasperSpecificAttributeValue(node, attrname, True).ToLower
        Return (v = "true" OrElse v = "1")
    End Function

    ' Select the Double value of the attribute of the first YASPER-specific node inside the node tree
    Private Shared Function yasperSpecificDoubleAttributeValue(ByVal node As XmlNode, ByVal attrname As String) As Double
        Try
            ' CDbl of "" throws InvalidCastException, which gives 0. CDbl parses with the current
            ' culture, and only InvalidCastException is caught here.
            Return CDbl(yasperSpecificAttributeValue(node, attrname, True))
        Catch ex As InvalidCastException : Return 0
        End Try
    End Function

    ' Select all yasper sub-nodes of the given node with the given name
    ' If no properly tool specific nodes exist, try the generic ones before giving up.
    ' Break as far as possible legacy in protecting legacy from backward incompatibility.
    Private Shared Function yasperSpecificSubElements(ByVal node As XmlNode, ByVal eltName As String) As XmlNodeList
        ' Tries the extension namespace first, then the pnml-prefixed name, then the unprefixed
        ' name, and returns the first non-empty list. When nothing matches, the last (empty) list
        ' is returned rather than Nothing, so callers can run For Each over it directly.
        If (node Is Nothing) Then Return Nothing

        Dim subNodes As XmlNodeList = node.SelectNodes("yasper:" & eltName, yasperNsManager)
        If subNodes Is Nothing OrElse subNodes.Count = 0 Then
            subNodes = node.SelectNodes("pnml:" & eltName, yasperNsManager)
        End If
        If subNodes Is Nothing OrElse subNodes.Count = 0 Then
            subNodes = node.SelectNodes(eltName, yasperNsManager)
        End If
        Return subNodes
    End Function

    ' convert string to Double, whether or not comma or dot is used as a decimal separator
    Private Shared Function toHackedDouble(ByVal v As String) As Double
        ' Commas become dots before parsing, so "3,75" gives 3.75. A value with both separators,
        ' such as "1,000.5", becomes "1.000.5", fails to parse and gives 0.
        Return toDouble(v.Replace(",", "."))
    End Function

    ' convert string to Double, using the .NET Common Language Representation
    Private Shared Function toDouble(ByVal v As String) As Double
        If v = "" Then Return 0
        ' Static, so the culture is created once and reused. en-US fixes "." as the decimal
        ' separator whatever the machine's culture.
        Static ENCulture As New CultureInfo("en-US")
        Try
            ' Unparseable text such as "abc" is caught and gives 0.
            Return Convert.ToDouble(v, ENCulture) ' formatProvider
        Catch
            Return 0
        End Try
    End Function

    ' convert string to Integer, if possible, gracefully decoding from trailing periods '.' or commas ',' 
    Private Shared Function toInteger(ByVal v As String) As Integer
        If v = "" Then Return 0
        Try
            ' Convert.ToInt32(Double) rounds to the nearest integer, with ties going to the even
            ' one: "2.5" gives 2 and "3.5" gives 4. A value outside the Int32 range throws
            ' OverflowException, which is caught and gives 0.
            Return Convert.ToInt32(toDouble(v))
        Catch
            Return 0
        End Try
    End Function

    ' Get the initial marking
    Private Function getInitialMarking(ByVal node As XmlNode) As Integer
        ' A missing or unparseable initialMarking gives 0 tokens.
        Return toInteger(pnmlAttributeValue(node, "initialMarking", True))
    End Function
#End Region
#End Region

#Region "Specific element parsers (some base some extension)"
    Private Function parseAndStorePlace(ByVal node As XmlNode, ByVal parent As PNMLNet) As PNMLPlace
        ' The return value is discarded by processAllPlaces. Later steps find this place only
        ' through parent.document.NetElementByID with this id.
        Dim id As String = getAttributeString(node, "id")
        Dim isStore As Boolean = False
        ' The type is compared after whitespace removal and lowercasing, so "Store" also marks a
        ' store place. Any other type value is ignored.
        If "store" = pnmlAttributeValue(node, "type", True).ToLower Then isStore = True
        Dim isCaseSensitive As Boolean = parseTokenCaseSensitivity(node)

        Dim pos As Point = parsePosition(node)
        Dim dim_ As Size = parseDimension(node, PNMLRefOrPlace.DefaultSize)
        Dim p As New PNMLPlace(isStore, isCaseSensitive, pos, dim_, parent, id)

        p.name = pnmlAttributeValue(node, "name", False)
        p.description = pnmlAttributeValue(node, "description", False)

        Dim initialMarking As Integer = getInitialMarking(node)
        ' Only a token count is kept: initialMarking 3 adds three blank PNMLTokenContent tokens. A
        ' value of 0 or below adds none.
        For i As Integer = 1 To initialMarking
            p.Marking.Add(New PNMLTokenContent())
        Next
        Return p
    End Function

    Private Function parseAndStoreReferencePlace(ByVal node As XmlNode, ByVal parent As PNMLNet) As PNMLReferencePlace
        Dim id As String = getAttributeString(node, "id")
        ' Id of the element this reference place stands for. It must resolve, further down, to a
        ' place or reference place that is already parsed.
        Dim refid As String = getAttributeString(node, "ref")
        Dim name As String = pnmlAttributeValue(node, "name", False)
        Dim description As String = pnmlAttributeValue(node, "description", False)
        Dim pos As Point = parsePosition(node)
        Dim dim_ As Size = parseDimension(node, New Size(PNMLRefOrPlace.DefaultSize.Width, PNMLRefOrPlace.DefaultSize.Height))
        Dim supportPoints As New Collections.Points

        'file cast error, just to store something not disastrous
        Try
            ' Every child of pathGraphics is taken as a point, and a missing x or y becomes 0. An
            ' exception stops the collection but keeps the points read so far.
            Dim graphicsParent As XmlNode = yasperSpecificElement(node, "pathGraphics")
            If graphicsParent IsNot Nothing Then
                For Each pointNode As XmlNode In graphicsParent.ChildNodes
                    Dim x As Integer = getAttributeInt(pointNode, "x")
                    Dim y As Integer = getAttributeInt(pointNode, "y")
                    supportPoints.Add(New Point(x, y))
                Next
            End If
        Catch ex As Exception
        End Try

        ' The lookup covers the whole document, but only elements already created can be found.
        ' That means places and reference places of this net or of an enclosing net; pages at this
        ' level are parsed only after reference places.
        Dim placeRef As PNMLRefOrPlace = DirectCast(parent.document.NetElementByID(refid), PNMLRefOrPlace)
        ' An unresolved reference creates nothing, and the method gives Nothing.
        If (placeRef Is Nothing) Then Return Nothing

        'parse additional properties
        Dim rp As New PNMLReferencePlace(placeRef.arcType, pos, dim_, placeRef.ToConnectTo, parent, id)

        ' arcType and the element to connect to come from the referenced element; parseAndStoreArc
        ' overwrites arcType later when an arc attaches to this reference place.
        rp.name = name
        rp.description = description
        ' The path points are stored on the reference place's own Arc, which is where
        ' visitReferencePlace writes them from.
        rp.Arc.SupportPoints = supportPoints

        Return rp
    End Function

    Private Function parsePosition(ByVal node As XmlNode) As Point
        Dim pos As Point
        ' Only the first position of the first graphics element counts. Without one, the position
        ' is (0,0).
        For Each graph As XmlNode In yasperSpecificSubElements(node, "graphics")
            For Each posNode As XmlNode In yasperSpecificSubElements(graph, "position")
                pos.X = getAttributeInt(posNode, "x")
                pos.Y = getAttributeInt(posNode, "y")
                Return pos
            Next
        Next
        Return New Point(0, 0)
    End Function

    Private Function parseDimension(ByVal node As XmlNode, ByVal defaultSize As Size) As Size
        ' Each component falls back on its own. With x="0" and y="30", the width becomes
        ' defaultSize.Width and the height becomes 30. Without any dimension element, the whole
        ' defaultSize is returned.
        Dim dim_ As Size
        For Each graph As XmlNode In yasperSpecificSubElements(node, "graphics")
            For Each dimNode As XmlNode In yasperSpecificSubElements(graph, "dimension")
                dim_.Width = getAttributeInt(dimNode, "x")
                If dim_.Width = 0 Then dim_.Width = defaultSize.Width
                dim_.Height = getAttributeInt(dimNode, "y")
                If dim_.Height = 0 Then dim_.Height = defaultSize.Height
                Return dim_
            Next
        Next
        Return defaultSize 'always defined
    End Function

    Private Function parseTokenCaseSensitivity(ByVal node As XmlNode) As Boolean
        ' A missing flag means not case-sensitive.
        Return yasperSpecificBooleanAttributeValue(node, "tokenCaseSensitive")
    End Function

    'Parse the transition as with a transNode, and populate its appropriate
    'members with the proper values.  This is a cheesy, but very simple, parse.
    Private Function parseAndStoreTransition(ByVal transNode As XmlNode, ByVal parent As PNMLNet) As PNMLTransition
        Dim id As String = getAttributeString(transNode, "id")
        ' "xor" in any letter case, with whitespace removed, selects XOR firing; any other value,
        ' or none, selects AND firing.
        Dim semantics As String = pnmlAttributeValue(transNode, "type", True).ToUpper
        Dim firingSemantics As PNMLTransition.e_firingSemantics
        If semantics = "XOR" Then
            firingSemantics = PNMLTransition.e_firingSemantics.XORFiring
        Else
            firingSemantics = PNMLTransition.e_firingSemantics.ANDFiring
        End If

        Dim pos As Point = parsePosition(transNode)
        Dim dim_ As Size = parseDimension(transNode, PNMLNode.DefaultSize)

        Dim newTransition As New PNMLTransition(firingSemantics, pos, dim_, parent, id)

        newTransition.name = pnmlAttributeValue(transNode, "name", False)
        newTransition.description = pnmlAttributeValue(transNode, "description", False)
        ' The transformation text is stored with all whitespace removed.
        newTransition.Transformation = pnmlAttributeValue(transNode, "transformation", True)

        ' Both flags are read from the tool's toolspecific blocks and default to False.
        newTransition.IsEmitor = yasperSpecificBooleanAttributeValue(transNode, "emitor")
        newTransition.IsCollector = yasperSpecificBooleanAttributeValue(transNode, "collector")

        Try
            ' When there is no cost element, both cost values keep whatever the constructor set.
            ' Present values accept a comma or a dot decimal.
            Dim costNode As XmlNode = yasperSpecificElement(transNode, "cost")
            If (costNode IsNot Nothing) Then
                newTransition.ProcessingCostFixed = pnmlDoubleAttributeValue(costNode, "fixed")
                newTransition.ProcessingCostPerTimeUnit = pnmlDoubleAttributeValue(costNode, "variable")
            End If
        Catch ex As Exception
        End Try

        Try
            Dim timeNode As XmlNode = yasperSpecificElement(transNode, "processingTime")
            ' Unlike cost, a missing processingTime explicitly sets both mean and deviation to 0.
            If (timeNode Is Nothing) Then
                newTransition.ProcessingTimeMean = 0
                newTransition.ProcessingTimeDeviation = 0
            Else
                newTransition.ProcessingTimeMean = pnmlDoubleAttributeValue(timeNode, "mean")
                newTransition.ProcessingTimeDeviation = pnmlDoubleAttributeValue(timeNode, "deviation")
            End If
        Catch ex As Exception
        End Try

        Dim allRoleNodes As XmlNodeList = Nothing
        Try
            ' Each role entry either references a document-level role by "ref" or names a role
            ' directly.
            Dim t As XmlNode = yasperSpecificElement(transNode, "roles")
            If t IsNot Nothing Then allRoleNodes = yasperSpecificSubElements(t, "role")
        Catch ex As Exception
        End Try
        If allRoleNodes IsNot Nothing Then
            For Each roleNode As XmlNode In allRoleNodes
                Dim role As PNMLRole = Nothing
                Try
                    Dim refid As String = getAttributeString(roleNode, "ref")
                    ' CType throws when the id resolves to an element that is not a role. The
                    ' exception is swallowed, so the entry falls back to lookup by name.
                    role = CType(newTransition.document.NetElementByID(refid), PNMLRole)
                Catch ex As Exception
                End Try

                If role Is Nothing Then
                    Dim roleName As String = pnmlAttributeValue(roleNode, "name", False)
                    If roleName = "" Then roleName = getElementValue(roleNode("text"), False, False)
                    ' NewOrExisting reuses a same-named role in the document. A role with no
                    ' actors yet gets one blank actor, so every role reached here has at least
                    ' one.
                    role = PNMLRole.NewOrExisting(roleName, newTransition.document)
                    If Not role.Actors.GetEnumerator.MoveNext Then role.AddActor("")
                End If
                newTransition.AddRole(role)
            Next
        End If

        Return newTransition
    End Function

    Private Function parseAndStorePage(ByVal node As XmlNode, ByVal parent As PNMLNet) As PNMLPage
        Dim id As String = getAttributeString(node, "id")
        Dim pos As Point = parsePosition(node)
        Dim dim_ As Size = parseDimension(node, New Size(PNMLNode.DefaultSize.Width, PNMLNode.DefaultSize.Height))
        Dim newPage As New PNMLPage(pos, dim_, parent, id)
        newPage.name = pnmlAttributeValue(node, "name", False)
        newPage.description = pnmlAttributeValue(node, "description", False)
        newPage.net = New PNMLSubNet(newPage)
        processNetContent(node, newPage.net)
        Return newPage
    End Function

    Private Function parseAndStoreInPage(ByVal node As XmlNode, ByVal parent As PNMLNet) As PNMLInPage
        ' An inline page keeps only its id, position, size, name and description; any child
        ' content of the element is not read.
        Dim id As String = getAttributeString(node, "id")
        Dim pos As Point = parsePosition(node)
        Dim dim_ As Size = parseDimension(node, New Size(PNMLNode.DefaultSize.Width, PNMLNode.DefaultSize.Height))
        Dim newPage As New PNMLInPage(pos, dim_, parent, id)
        newPage.name = pnmlAttributeValue(node, "name", False)
        newPage.description = pnmlAttributeValue(node, "description", False)
        Return newPage
    End Function

    Private Function parseAndStoreComment(ByVal node As XmlNode, ByVal parent As PNMLNet) As PNMLComment
        ' Comments keep only their id, position, size, name and description.
        Dim id As String = getAttributeString(node, "id")
        Dim pos As Point = parsePosition(node)
        Dim dim_ As Size = parseDimension(node, New Size(PNMLNode.DefaultSize.Width, PNMLNode.DefaultSize.Height))
        Dim newComment As New PNMLComment(pos, dim_, parent, id)
        newComment.name = pnmlAttributeValue(node, "name", False)
        newComment.description = pnmlAttributeValue(node, "description", False)
        Return newComment
    End Function

    Private Function parseAndStoreArc(ByVal node As XmlNode, ByVal parent As PNMLNet) As PNMLTransPlaceArc

        ' pre-parse the arc members so they can be included in the constructor.
        Dim id As String = getAttributeString(node, "id")
        ' Source and target ids may come in either order relative to the place and the transition;
        ' their direction only decides the default type further down.
        Dim sourceId As String = getAttributeString(node, "source")
        Dim targetId As String = getAttributeString(node, "target")
        Dim type As String = pnmlAttributeValue(node, "type", True)
        ' Every child of every graphics element is read as a support point, in document order, and
        ' a missing x or y becomes 0. An exception keeps the points read so far.
        Dim supportPoints As New Collections.Points
        Try
            For Each GfxNode As XmlNode In yasperSpecificSubElements(node, "graphics")
                For Each pointNode As XmlNode In GfxNode.ChildNodes
                    Dim x As Integer = getAttributeInt(pointNode, "x")
                    Dim y As Integer = getAttributeInt(pointNode, "y")
                    supportPoints.Add(New Point(x, y))
                Next
            Next
        Catch ex As Exception
        End Try

        'the arc may not be inflow or outflow, but biflow (or regular), so connects the same Transition and RefOrPlace twice
        Dim trans As PNMLTransition = Nothing
        Dim place As PNMLRefOrPlace = Nothing
        Try
            ' Both ends are looked up across the whole document, so an arc can join elements on
            ' different pages. If both ends are of the same kind, trans or place stays Nothing and
            ' the arc is dropped at the check below. A throwing lookup also gives Nothing.
            Dim source As PNMLNetElement = parent.document.NetElementByID(sourceId)
            Dim target As PNMLNetElement = parent.document.NetElementByID(targetId)
            If (source Is Nothing OrElse target Is Nothing) Then Return Nothing
            If TypeOf (source) Is PNMLTransition Then trans = CType(source, PNMLTransition)
            If TypeOf (target) Is PNMLTransition Then trans = CType(target, PNMLTransition)
            If TypeOf (source) Is PNMLRefOrPlace Then place = CType(source, PNMLRefOrPlace)
            If TypeOf (target) Is PNMLRefOrPlace Then place = CType(target, PNMLRefOrPlace)
        Catch
            Return Nothing
        End Try

        If (trans Is Nothing OrElse place Is Nothing) Then Return Nothing

        Try

            ' A missing type is taken from the direction: source="p1" (a place) and target="t1"
            ' give "inflow", and the reverse gives "outflow".
            If "" = type Then
                If sourceId = place.id Then
                    type = "inflow"
                Else
                    type = "outflow"
                End If
            End If

            ' Read before the new arc is constructed, so the value reflects the place as it was
            ' before this arc.
            Dim wasConnectable As Boolean = place.CanBeConnectedTo
            Dim arc As New PNMLTransPlaceArc(type, trans, place, id)

            'if this place was not connectable before, see if there is already a stub arc to it
            Dim former As PNMLTransPlaceArc = Nothing
            ' Looks for an existing arc on the place that CanCombineWith accepts as a partner for
            ' the new one. Only the first such arc is kept.
            For Each testArc As PNMLTransPlaceArc In place.ConnectingArcs
                If testArc.CanCombineWith(arc) Then
                    former = testArc
                    Exit For
                End If
            Next
            ' A place that was not connectable, with no arc to combine with, gets no arc: the new
            ' arc is deleted and Nothing is returned.
            If (Not wasConnectable AndAlso former Is Nothing) Then
                arc.Delete()
                Return Nothing
            End If

            arc.name = pnmlAttributeValue(node, "name", False)
            arc.description = pnmlAttributeValue(node, "description", False)

            ' The inscription sets the token count only for plain "inflow" or "outflow" arcs;
            ' inscription "3" on an inflow arc gives nrTokensConsumed = 3. Zero, negative, missing
            ' or unparseable inscriptions keep the constructor's counts.
            Dim weight As Integer = toInteger(pnmlAttributeValue(node, "inscription", True))
            If weight > 0 Then
                Select Case arc.fullType
                    Case "inflow" : arc.nrTokensConsumed = weight
                    Case "outflow" : arc.nrTokensProduced = weight
                End Select
            End If

            arc.SupportPoints = supportPoints

            'store the arctype and it's support points in the reference place.
            'after all, the reality is that IF there are two arcs between the transition
            'and the realplace, then the arc can be attributed to the refplace.
            If (TypeOf place Is PNMLReferencePlace) Then
                ' On a reference place, a combinable former arc absorbs the new arc's counts. For
                ' example, a former inflow arc that consumes 1 plus a new outflow arc that
                ' produces 1 leaves the former arc with both counts, and the new arc is deleted.
                ' The reference place then records the resulting fullType as its arcType.
                Dim refPlace As PNMLReferencePlace = CType(arc.placeNode, PNMLReferencePlace)
                If former IsNot Nothing Then
                    former.nrTokensConsumed += arc.nrTokensConsumed
                    former.nrTokensProduced += arc.nrTokensProduced
                    arc.Delete()
                    arc = former
                End If
                refPlace.arcType = arc.fullType
            End If
            ' Any exception while setting up the arc makes the method give Nothing.
            Return arc
        Catch
        End Try
        Return Nothing
    End Function
#End Region

#Region "Multiple object file-order specific parse methods"
    Private Sub processAllTransitionConnectionWeights(ByVal netNode As XmlNode, ByVal parent As PNMLNet)
        ' Selects only direct transition children of this net level. Transitions inside pages are
        ' handled when processNetContent runs for each page. A missing or non-transition element
        ' is swallowed per transition.
        For Each transnode As XmlNode In netNode.SelectNodes("transition")
            Try
                Dim trans As PNMLTransition = CType(parent.document.NetElementByID(getAttributeString(transnode, "id")), PNMLTransition)
                parseAndStoreTransitionConnectionWeight(transnode, trans)
            Catch
            End Try
        Next
    End Sub

    Private Sub parseAndStoreTransitionConnectionWeight(ByVal transNode As XmlNode, ByVal trans As PNMLTransition)
        ' Transitions that cannot have output weights ignore any connectionWeights in the file.
        If Not trans.CanHaveOutputWeights Then Exit Sub

        Dim allConnectionNodes As XmlNodeList = Nothing
        Try
            Dim t As XmlNode = yasperSpecificElement(transNode, "connectionWeights")
            If t IsNot Nothing Then
                allConnectionNodes = yasperSpecificSubElements(t, "connectionWeight")
            End If
        Catch
            Exit Sub
        End Try
        If allConnectionNodes Is Nothing Then Exit Sub

        For Each weightNode As XmlNode In allConnectionNodes
            Try
                ' The "connection" attribute holds the place id, and the weight is read from a
                ' "weight" child's text with either decimal separator.
                Dim place As PNMLRefOrPlace = CType(trans.document.NetElementByID(getAttributeString(weightNode, "connection")), PNMLRefOrPlace)
                Dim weight As Double = pnmlDoubleAttributeValue(weightNode, "weight")
                ' Weights of 0 or 1, and places outside the Postset, are skipped. For example,
                ' "0,25" for a place in the Postset sets OutputWeight to 0.25.
                If weight = 0 OrElse weight = 1 OrElse Not trans.Postset.Contains(place) Then Continue For
                trans.OutputWeight(place) = weight
            Catch ex As Exception
            End Try
        Next
    End Sub
#End Region

#Region "Type specific collect methods"
    ''' <summary>
    ''' With a Finally and no Catch, an exception from any one place ends the loop and propagates
    ''' out of processNetContent. The other process* methods below share this behaviour.
    ''' </summary>
    Private Sub processAllPlaces(ByVal node As XmlNode, ByVal parent As PNMLNet)
        Try
            For Each placeNode As XmlNode In node.SelectNodes("place")
                parseAndStorePlace(placeNode, parent)
            Next
        Finally
        End Try
    End Sub

    Private Sub processAllReferencePlaces(ByVal node As XmlNode, ByVal parent As PNMLNet)
        Try
            For Each placeNode As XmlNode In node.SelectNodes("referencePlace")
                parseAndStoreReferencePlace(placeNode, parent)
            Next
        Finally
        End Try
    End Sub

    Private Sub processAllTransitions(ByVal node As XmlNode, ByVal parent As PNMLNet)
        Try
            For Each transnode As XmlNode In node.SelectNodes("transition")
                parseAndStoreTransition(transnode, parent)
            Next
        Finally
        End Try
    End Sub

    Private Sub processAllPages(ByVal node As XmlNode, ByVal parent As PNMLNet)
        Try
            For Each pagenode As XmlNode In node.SelectNodes("page")
                ' The inline flag in the tool's toolspecific decides between an inline page
                ' without content and a full page with a recursively parsed subnet.
                If yasperSpecificBooleanAttributeValue(pagenode, "inline") Then
                    parseAndStoreInPage(pagenode, parent)
                Else
                    parseAndStorePage(pagenode, parent)
                End If
            Next
        Finally
        End Try
    End Sub

    Private Sub processAllComments(ByVal node As XmlNode, ByVal parent As PNMLNet)
        Try
            ' Comments are found through the toolspecific-or-plain union path, which matches how
            ' visitComment wraps them.
            For Each commentNode As XmlNode In yasperSpecificElements(node, "comment")
                parseAndStoreComment(commentNode, parent)
            Next
        Finally
        End Try
    End Sub

    Private Sub processAllArcs(ByVal node As XmlNode, ByVal parent As PNMLNet)
        Try
            ' Arcs for which parseAndStoreArc gives Nothing are dropped without notice.
            For Each arcnode As XmlNode In node.SelectNodes("arc")
                parseAndStoreArc(arcnode, parent)
            Next
        Finally
        End Try
    End Sub
#End Region

#Region "EPNML XML write visitor"
    ''' <summary>
    ''' Walks the model as a visitor and writes EPNML to the given XmlWriter. visitDocument and
    ''' visitFiringSequence each write a complete document and close the writer, so one instance
    ''' serves one output. Ids for arcs come from this instance's own generator.
    ''' </summary>
    Friend Class visitCreateEPNMLFile
        Inherits visitEPNML
        Protected Friend Sub New(ByVal output As System.Xml.XmlWriter)
            _xmlTextWriter = output
        End Sub

        Private _xmlTextWriter As System.Xml.XmlWriter
        ''' <summary>
        ''' Writes &lt;name&gt;&lt;text&gt;value&lt;/text&gt;&lt;/name&gt;, the shape that
        ''' pnmlAttributeValue reads back.
        ''' </summary>
        Private Sub writePNMLAttribute(ByVal name As String, ByVal value As String)
            _xmlTextWriter.WriteStartElement(name)
            _xmlTextWriter.WriteElementString("text", value)
            _xmlTextWriter.WriteEndElement()
        End Sub

        ''' <summary>
        ''' Same shape as writePNMLAttribute, but the outer element is in the extension namespace.
        ''' This is what the reader's toolspecific-based lookups read back.
        ''' </summary>
        Private Sub writeYasperAttribute(ByVal name As String, ByVal value As String)
            _xmlTextWriter.WriteStartElement(name, YasperNamespace)
            _xmlTextWriter.WriteElementString("text", value)
            _xmlTextWriter.WriteEndElement()
        End Sub

        ''' <summary>
        ''' Empty values are left out; the reader turns a missing element into "", so the value
        ''' survives a round trip.
        ''' </summary>
        Private Sub writeOptionalPNMLAttribute(ByVal name As String, ByVal value As String)
            If value = "" Then Exit Sub
            writePNMLAttribute(name, value)
        End Sub

        Private Sub writeObjectProperties(ByVal obj As PNMLObject)
            ' The id is always written as an attribute; name and description only when non-empty.
            _xmlTextWriter.WriteAttributeString("id", obj.id.ToString())
            writeOptionalPNMLAttribute("name", obj.name)
            writeOptionalPNMLAttribute("description", obj.description)
        End Sub

        Private Sub writePosition(ByVal pos As Point)
            _xmlTextWriter.WriteStartElement("position")
            _xmlTextWriter.WriteAttributeString("x", pos.X.ToString())
            _xmlTextWriter.WriteAttributeString("y", pos.Y.ToString())
            _xmlTextWriter.WriteEndElement()
        End Sub

        Private Sub writeDimension(ByVal size As Size)
            _xmlTextWriter.WriteStartElement("dimension")
            _xmlTextWriter.WriteAttributeString("x", size.Width.ToString())
            _xmlTextWriter.WriteAttributeString("y", size.Height.ToString())
            _xmlTextWriter.WriteEndElement()
        End Sub

        Private Sub writeOptionalNetGraphics(ByVal net As PNMLNet)
            ' Point.IsEmpty and Size.IsEmpty are true only for (0,0) and 0×0. When both hold, no
            ' graphics element is written.
            If net.Position.IsEmpty AndAlso net.Dimension.IsEmpty Then Exit Sub
            _xmlTextWriter.WriteStartElement("graphics")
            If Not net.Position.IsEmpty Then writePosition(net.Position)
            If Not net.Dimension.IsEmpty Then writeDimension(net.Dimension)
            _xmlTextWriter.WriteEndElement()
        End Sub

        Private Sub writeOptionalNodeGraphics(ByVal node As PNMLNode)
            ' A node centred at (0,0) gets no graphics element at all, so its dimension is left
            ' out as well.
            If node.Center.IsEmpty Then Exit Sub
            _xmlTextWriter.WriteStartElement("graphics")
            writePosition(node.Center)
            If Not node.Dimension.IsEmpty Then writeDimension(node.Dimension)
            _xmlTextWriter.WriteEndElement()
        End Sub

        Private Sub writeOptionalArcGraphics(ByVal arc As PNMLArc)
            Dim pos As Point
            ' One position element per support point, in order. The caller writes the enclosing
            ' graphics or pathGraphics element.
            For Each pos In arc.SupportPoints
                _xmlTextWriter.WriteStartElement("position")
                _xmlTextWriter.WriteAttributeString("x", pos.X.ToString())
                _xmlTextWriter.WriteAttributeString("y", pos.Y.ToString())
                _xmlTextWriter.WriteEndElement()
            Next
        End Sub

        Private Sub writeRoles(ByVal roles As Collections.IPNMLRoles)
            ' With no roles, nothing is written. Otherwise one toolspecific holds a roles element,
            ' with each role written by visitRole through accept.
            If roles.IsEmpty Then Exit Sub
            _xmlTextWriter.WriteStartElement("toolspecific")
            _xmlTextWriter.WriteAttributeString("tool", toolName)
            _xmlTextWriter.WriteAttributeString("version", toolVersion)

            _xmlTextWriter.WriteStartElement("roles", YasperNamespace)
            For Each role As PNMLRole In roles
                role.accept(Me)
            Next
            _xmlTextWriter.WriteEndElement()
            _xmlTextWriter.WriteEndElement()
        End Sub

        Private Sub writeDocumentProperties(ByVal net As PNMLNet)
            ' Each net element written here also carries the entire document's role list through
            ' writeRoles.
            _xmlTextWriter.WriteAttributeString("type", EpnmlNamespace)
            writeObjectProperties(net) 'name and description
            writeOptionalNetGraphics(net)

            writeRoles(net.document.roles)
        End Sub

        Private Sub writeProcessProperties(ByVal transOrPage As PNMLProcess)
            writeNodeProperties(transOrPage)
        End Sub

        Private Sub writePageProperties(ByVal page As PNMLPage)
            writeProcessProperties(page)
        End Sub

        Private Sub writeNetMembers(ByVal net As PNMLNet)
            'write first all nodes, roles first
            For Each netelement As PNMLNetElement In net.Nodes
                ' Roles are skipped here because writeRoles already writes them in the net's
                ' toolspecific block.
                If TypeOf netelement Is PNMLRole Then Continue For
                netelement.accept(Me)
            Next

            'then the arcs
            For Each netelement As PNMLTransPlaceArc In net.arc
                netelement.accept(Me)
            Next
        End Sub

        Private Sub writeNodeProperties(ByVal node As PNMLNode)
            writeObjectProperties(node) 'write the id, name, description, type....
            writeOptionalNodeGraphics(node)
        End Sub

        Private Sub writeRefOrPlaceProperties(ByVal refOrP As PNMLRefOrPlace)
            writeNodeProperties(refOrP)
            ' The flag comes from refOrP.MyPlace and is written as tokenCaseSensitive, which
            ' parseTokenCaseSensitivity reads back.
            If refOrP.MyPlace.IsCaseSensitive Then
                _xmlTextWriter.WriteStartElement("toolspecific")
                _xmlTextWriter.WriteAttributeString("tool", toolName)
                _xmlTextWriter.WriteAttributeString("version", toolVersion)
                _xmlTextWriter.WriteStartElement("tokenCaseSensitive", YasperNamespace)
                _xmlTextWriter.WriteElementString("text", "true")
                _xmlTextWriter.WriteEndElement()
                _xmlTextWriter.WriteEndElement()
            End If
        End Sub

#Region "epnml specific visitors"
        Public Overrides Sub visitFiringSequence(ByVal fseq As Collections.PNMLFiringSequence)
            ' A firing sequence is written as its own document and closes the writer, so it cannot
            ' share an instance with visitDocument.
            _xmlTextWriter.WriteStartDocument()
            _xmlTextWriter.WriteStartElement("firingSequence")
            For Each f As Collections.PNMLFiring In fseq
                visitFiring(f)
            Next
            _xmlTextWriter.WriteEndElement()
            _xmlTextWriter.WriteEndDocument()
            _xmlTextWriter.Close()
        End Sub

        Private Sub visitFiring(ByVal f As Collections.PNMLFiring)
            _xmlTextWriter.WriteStartElement("firing")
            ' The "role" attribute gets the transition's id, and the time uses the current
            ' culture's formatting.
            _xmlTextWriter.WriteAttributeString("role", f.transition.id)
            _xmlTextWriter.WriteAttributeString("time", f.time.ToString())

            _xmlTextWriter.WriteStartElement("consume")
            ' One token element per entry of loss, so a place listed twice gives two token
            ' elements.
            For Each p As PNMLPlace In f.loss
                _xmlTextWriter.WriteStartElement("token")
                _xmlTextWriter.WriteAttributeString("place", p.id)
                _xmlTextWriter.WriteEndElement()
            Next
            _xmlTextWriter.WriteEndElement()

            _xmlTextWriter.WriteStartElement("produce")
            For Each p As PNMLPlace In f.gain
                _xmlTextWriter.WriteStartElement("token")
                _xmlTextWriter.WriteAttributeString("place", p.id)
                _xmlTextWriter.WriteEndElement()
            Next
            _xmlTextWriter.WriteEndElement()

            _xmlTextWriter.WriteEndElement()
        End Sub

        Private Function byCx(ByVal n1 As PNMLNode, ByVal n2 As PNMLNode) As Integer
            ' Ascending order of cX, so pages come out left to right.
            Return n1.cX.CompareTo(n2.cX)
        End Function

        Private Shared ReadOnly Property containsNonPage(ByVal net As PNMLNet) As Boolean
            Get
                ' Arcs count as non-page elements too, since NodesThenArcsRO yields them. An empty
                ' net gives False.
                For Each element As PNMLNetElement In net.NodesThenArcsRO
                    If Not (TypeOf (element) Is PNMLPage) Then Return True
                Next
                Return False
            End Get
        End Property

        'only when multiple pages exist, and no nodes are outside a page: do it
        Private Sub visitPossiblyMultiNet(ByVal doc As PNMLDocument)
            ' Mixed content is written as one net. Only when two or more pages exist and nothing
            ' else does is each page's subnet written as its own net element. This reverses the
            ' multi-net layout built by parseAndStorePNML.
            If (containsNonPage(doc)) Then
                visitNet(doc) 'upcast is a hack, now beautified by the containsNonPage method
                Exit Sub
            End If

            ' Pages at cX 200, 0 and 400 are written in the order 0, 200, 400 once sorted.
            Dim sortedPages As New Collections.PNMLSortableNodes(AddressOf byCx)
            For Each pge As PNMLPage In doc.page
                sortedPages.Add(pge)
            Next

            If (sortedPages.Count <= 1) Then
                visitNet(doc) 'upcast is a hack, now beautified by the containsNonPage method
                Exit Sub
            End If

            'else sort them so the nets might be in the correct order
            sortedPages.Sort()
            For Each pge As PNMLPage In sortedPages
                ' In this mode the page element itself is not written; only its subnet's
                ' properties and members are.
                visitNet(pge.net) 'subnets always need a page; even the net page, signaling it in the toolspecifics.
            Next
        End Sub

        Friend Sub visitDocument(ByVal doc As PNMLDocument)
            ' Entry point for saving a document. The writer is closed after the pnml root element
            ' ends.
            _xmlTextWriter.WriteStartDocument()

            'pnml root element
            '   This element wraps the entire document with a namespace, making it possible
            '   to host in one element multiple nets as subelements, as items.
            '   XML has a problem with hosting multiple root elements as siblings.
            _xmlTextWriter.WriteStartElement("pnml")

            'does the doc contain only a single net? Then make the net the root element
            'Else just follow the children
            visitPossiblyMultiNet(doc)

            _xmlTextWriter.WriteEndElement()
            _xmlTextWriter.WriteEndDocument()
            _xmlTextWriter.Close()
        End Sub

        Public Overrides Sub visitNet(ByVal net As PNMLNet)
            _xmlTextWriter.WriteStartElement("net")
            writeDocumentProperties(net)
            writeNetMembers(net)
            _xmlTextWriter.WriteEndElement()
        End Sub

        Public Overrides Sub visitPlace(ByVal place As PNMLPlace)
            _xmlTextWriter.WriteStartElement("place")
            writeRefOrPlaceProperties(place)
            ' Only the store type is written. The marking is written as a token count, which the
            ' reader turns back into that many blank tokens.
            If place.IsStore Then writePNMLAttribute("type", "store") 'currently only "store" place types are inferred, multisets etc...
            If place.Marking.Count <> 0 Then writePNMLAttribute("initialMarking", place.Marking.Count.ToString())
            _xmlTextWriter.WriteEndElement()
        End Sub

        Public Overrides Sub visitReferencePlace(ByVal refPlace As PNMLReferencePlace)
            'we must use here a separate notation, in order not to trigger errors or data loss with other PNML-tools.
            _xmlTextWriter.WriteStartElement("referencePlace")
            ' The referenced element's id goes into "ref". On reading, the target must already be
            ' parsed for the reference to resolve.
            _xmlTextWriter.WriteAttributeString("ref", refPlace.ref.id.ToString())

            writeRefOrPlaceProperties(refPlace)

            ' pathGraphics is written only when the reference place's own arc has support points.
            If refPlace.Arc.SupportPoints.Count > 0 Then
                _xmlTextWriter.WriteStartElement("toolspecific")
                _xmlTextWriter.WriteAttributeString("tool", toolName)
                _xmlTextWriter.WriteAttributeString("version", toolVersion)

                _xmlTextWriter.WriteStartElement("pathGraphics", YasperNamespace)
                writeOptionalArcGraphics(refPlace.Arc)
                _xmlTextWriter.WriteEndElement()
                _xmlTextWriter.WriteEndElement()
            End If

            _xmlTextWriter.WriteEndElement()
        End Sub

        Public Overrides Sub visitRole(ByVal role As PNMLRole)
            _xmlTextWriter.WriteStartElement("role")
            ' Writes the role's id, name and description. Each actor gets an actor element whose
            ' name is omitted when empty; the reader turns that back into an actor named "".
            writeObjectProperties(role)

            For Each actor As IPNMLActor In role.Actors
                _xmlTextWriter.WriteStartElement("actor")
                writeOptionalPNMLAttribute("name", actor.Name)
                _xmlTextWriter.WriteEndElement()
            Next

            _xmlTextWriter.WriteEndElement()
        End Sub

        Public Overrides Sub visitTransition(ByVal trans As PNMLTransition)
            _xmlTextWriter.WriteStartElement("transition")
            writeProcessProperties(trans)

            ' Only XOR is written; a missing type reads back as AND firing.
            If trans.firingSemantics = PNMLTransition.e_firingSemantics.XORFiring Then
                writeOptionalPNMLAttribute("type", "XOR")
            End If

            writeOptionalPNMLAttribute("transformation", trans.Transformation)

            'no need to output an empty toolspecific if nothing to write
            If trans.ProcessingCostFixed <> 0 OrElse trans.ProcessingCostPerTimeUnit <> 0 OrElse _
                trans.ProcessingTimeDeviation <> 0 OrElse trans.ProcessingTimeMean <> 0 OrElse _
                trans.CanHaveOutputWeights OrElse _
                trans.IsEmitor OrElse trans.IsCollector OrElse _
                Not trans.PossibleRoles.IsEmpty Then

                ' The static en-US culture writes numbers with a "." decimal; the reader also
                ' accepts ",".
                Static ENCulture As New CultureInfo("en-US")

                ' Written whenever the guard holds, including when CanHaveOutputWeights is the
                ' only reason. In that case the toolspecific holds just an empty connectionWeights
                ' element.
                _xmlTextWriter.WriteStartElement("toolspecific")
                _xmlTextWriter.WriteAttributeString("tool", toolName)
                _xmlTextWriter.WriteAttributeString("version", toolVersion)

                If trans.IsEmitor Then writeYasperAttribute("emitor", "true")

                If trans.IsCollector Then writeYasperAttribute("collector", "true")

                If Not trans.PossibleRoles.IsEmpty Then
                    _xmlTextWriter.WriteStartElement("roles", YasperNamespace)
                    For Each role As PNMLRole In trans.PossibleRoles
                        _xmlTextWriter.WriteStartElement("role")
                        ' Roles are written only as ref ids here; their definitions come from
                        ' writeRoles at the net level, and the reader resolves the refs to them.
                        _xmlTextWriter.WriteAttributeString("ref", role.id)
                        _xmlTextWriter.WriteEndElement()
                    Next
                    _xmlTextWriter.WriteEndElement()
                End If

                'no need for cost and no need to process time is rudimentary
                If trans.ProcessingCostFixed <> 0 OrElse trans.ProcessingCostPerTimeUnit <> 0 Then
                    ' Both fixed and variable are written as soon as either one is non-zero.
                    _xmlTextWriter.WriteStartElement("cost", YasperNamespace)
                    _xmlTextWriter.WriteStartElement("fixed")
                    _xmlTextWriter.WriteElementString("text", trans.ProcessingCostFixed.ToString(ENCulture))
                    _xmlTextWriter.WriteEndElement()
                    _xmlTextWriter.WriteStartElement("variable")
                    _xmlTextWriter.WriteElementString("text", trans.ProcessingCostPerTimeUnit.ToString(ENCulture))
                    _xmlTextWriter.WriteEndElement()
                    _xmlTextWriter.WriteEndElement()
                End If

                ' Mean and deviation are written together when either is non-zero; a missing
                ' element reads back as 0 and 0.
                If trans.ProcessingTimeMean <> 0 OrElse trans.ProcessingTimeDeviation <> 0 Then
                    _xmlTextWriter.WriteStartElement("processingTime", YasperNamespace)
                    _xmlTextWriter.WriteStartElement("mean")
                    _xmlTextWriter.WriteElementString("text", trans.ProcessingTimeMean.ToString(ENCulture))
                    _xmlTextWriter.WriteEndElement()
                    _xmlTextWriter.WriteStartElement("deviation")
                    _xmlTextWriter.WriteElementString("text", trans.ProcessingTimeDeviation.ToString(ENCulture))
                    _xmlTextWriter.WriteEndElement()
                    _xmlTextWriter.WriteEndElement()
                End If

                If trans.CanHaveOutputWeights Then
                    _xmlTextWriter.WriteStartElement("connectionWeights", YasperNamespace)
                    For Each p As PNMLRefOrPlace In trans.Postset
                        ' Weights equal to 1 are skipped. With weights 1 and 0.5 on two places,
                        ' only the 0.5 entry is written.
                        If Not trans.OutputWeight(p) = 1 Then
                            _xmlTextWriter.WriteStartElement("connectionWeight")
                            _xmlTextWriter.WriteAttributeString("connection", p.id.ToString())
                            ' Written with en-US formatting, so 0.5 becomes "0.5", which
                            ' pnmlDoubleAttributeValue reads back.
                            writePNMLAttribute("weight", trans.OutputWeight(p).ToString(ENCulture))
                            _xmlTextWriter.WriteEndElement()
                        End If
                    Next
                    _xmlTextWriter.WriteEndElement()
                End If

                _xmlTextWriter.WriteEndElement()
            End If

            _xmlTextWriter.WriteEndElement()
        End Sub

        Public Overrides Sub visitPage(ByVal page As PNMLPage)
            ' A nested page's subnet is written inline as children of the page element, without
            ' roles. processAllPages and parseAndStorePage read it back through processNetContent.
            _xmlTextWriter.WriteStartElement("page")
            writePageProperties(page)
            writeNetMembers(page.net)
            _xmlTextWriter.WriteEndElement()
        End Sub

        Public Overrides Sub visitInPage(ByVal inPage As PNMLInPage)
            ' An inline page is written as a page element with an inline flag and no members;
            ' processAllPages uses that flag to rebuild a PNMLInPage.
            _xmlTextWriter.WriteStartElement("page")
            writeNodeProperties(inPage)

            ' an inline page cannot have subnodes
            _xmlTextWriter.WriteStartElement("toolspecific")
            _xmlTextWriter.WriteAttributeString("tool", toolName)
            _xmlTextWriter.WriteAttributeString("version", toolVersion)
            writeYasperAttribute("inline", "true")
            _xmlTextWriter.WriteEndElement()
            _xmlTextWriter.WriteEndElement()
        End Sub

        Public Overrides Sub visitComment(ByVal comment As PNMLComment)
            ' The comment's id, name, description and graphics sit inside a comment element in the
            ' extension namespace within a toolspecific. This is the shape processAllComments
            ' finds.
            _xmlTextWriter.WriteStartElement("toolspecific")
            _xmlTextWriter.WriteAttributeString("tool", toolName)
            _xmlTextWriter.WriteAttributeString("version", toolVersion)

            _xmlTextWriter.WriteStartElement("comment", YasperNamespace)
            writeNodeProperties(comment)
            _xmlTextWriter.WriteEndElement()
            _xmlTextWriter.WriteEndElement()
        End Sub

        ''' <summary>
        ''' The counter belongs to this visitor instance and continues across all arcs it writes.
        ''' </summary>
        Private arcIdGenerator As New PNMLUtilities.IdFactory()
        Private Sub writeSingularArc(ByVal arc As PNMLProcessPlaceArc, ByVal arcFullType As String)
            _xmlTextWriter.WriteStartElement("arc")

            'begin with the weird id hack
            Dim idcandidate As String = "a" & arcIdGenerator.NextId.ToString
            ' Candidates already used by a net element or a net in the document are skipped. For
            ' example, if "a1" is a place id, the next number is tried.
            While Not arc.document.NetElementByID(idcandidate) Is Nothing OrElse _
                  Not arc.document.NetByID(idcandidate) Is Nothing
                idcandidate = "a" & arcIdGenerator.NextId.ToString
            End While
            _xmlTextWriter.WriteAttributeString("id", idcandidate)

            ' Biflow arcs are written with no source or target. Inflow goes place to transition
            ' and outflow goes transition to place; the reader infers these two types from
            ' direction alone. Any other type is written transition to place with an explicit type
            ' element.
            Select Case (arcFullType)
                Case "biflow"
                    'do not mention the action as source and target are reversed
                Case "inflow"
                    _xmlTextWriter.WriteAttributeString("source", arc.placeNode.id)
                    _xmlTextWriter.WriteAttributeString("target", arc.processNode.id)
                Case "outflow"
                    _xmlTextWriter.WriteAttributeString("source", arc.processNode.id)
                    _xmlTextWriter.WriteAttributeString("target", arc.placeNode.id)
                Case Else
                    _xmlTextWriter.WriteAttributeString("source", arc.processNode.id)
                    _xmlTextWriter.WriteAttributeString("target", arc.placeNode.id)
                    writeOptionalPNMLAttribute("type", arcFullType)
            End Select

            writeOptionalPNMLAttribute("name", arc.name)
            writeOptionalPNMLAttribute("description", arc.description)

            ' Support points go inside a graphics element, whose children parseAndStoreArc reads
            ' back as points.
            If arc.SupportPoints.Count > 0 Then
                _xmlTextWriter.WriteStartElement("graphics")
                writeOptionalArcGraphics(arc)
                _xmlTextWriter.WriteEndElement()
            End If

            _xmlTextWriter.WriteEndElement()
        End Sub

        Public Overrides Sub visitArc(ByVal arc As PNMLArc)
            'non PNMLTransPlaceArcs and their specializations never populate the epnml
            'I somehow think this is very weird, but I inherited this
            If Not TypeOf arc Is PNMLTransPlaceArc Then Exit Sub

            Dim tpArc As PNMLTransPlaceArc = CType(arc, PNMLTransPlaceArc)
            ' Directed channel types are expanded into one arc per token, and no inscription is
            ' written. An arc consuming 2 and producing 1 becomes three arc elements: two inflow
            ' and one outflow. Any other type is written as a single element.
            If PNMLTransPlaceArc.IsDirectedChannelType(tpArc.fullType) Then
                For i As Integer = 1 To arc.nrTokensConsumed
                    writeSingularArc(tpArc, "inflow")
                Next
                For i As Integer = 1 To arc.nrTokensProduced
                    writeSingularArc(tpArc, "outflow")
                Next
            Else
                writeSingularArc(tpArc, arc.fullType)
            End If
        End Sub
#End Region

    End Class
#End Region

End Class
