''' <summary>A net: its nodes and arcs, in the order they were added.</summary>
Public Class PNMLNet
    Inherits PNMLObject

    ''' <summary>
    ''' Remove from and add to this list only through Add and Remove, so the document's id registry
    ''' stays in step with it.
    ''' </summary>
    Friend ReadOnly Elements As New List(Of PNMLNetElement)
    Public Property Dimension As Size
    Public ReadOnly Property Document As PNMLDocument

    ''' <summary>A net of <c>doc</c>; with no <c>doc</c>, the net is a document itself.</summary>
    Friend Sub New(ByVal doc As PNMLDocument, ByVal id As String)
        ' A PNMLDocument passes Nothing because its own fields are not yet initialized while this
        ' base constructor runs. That is why it sets its own Id after MyBase.New.
        If doc Is Nothing Then
            Document = CType(Me, PNMLDocument)
        Else
            Document = doc
            ' The id is freed before AddNet, so a page net is checked against the nets already
            ' there and not against itself.
            Me.Id = doc.FreeId(id)
            doc.AddNet(Me)
        End If
    End Sub

    Public ReadOnly Property Nodes As IEnumerable(Of PNMLNode)
        Get
            ' OfType filters lazily. Each enumeration re-reads Elements, so changing the net while
            ' enumerating throws.
            Return Elements.OfType(Of PNMLNode)()
        End Get
    End Property

    Public ReadOnly Property place As IEnumerable(Of PNMLPlace)
        Get
            Return Elements.OfType(Of PNMLPlace)()
        End Get
    End Property

    Public ReadOnly Property trans As IEnumerable(Of PNMLTransition)
        Get
            Return Elements.OfType(Of PNMLTransition)()
        End Get
    End Property

    Public ReadOnly Property arc As IEnumerable(Of PNMLArc)
        Get
            Return Elements.OfType(Of PNMLArc)()
        End Get
    End Property

    Public ReadOnly Property page As IEnumerable(Of PNMLPage)
        Get
            Return Elements.OfType(Of PNMLPage)()
        End Get
    End Property

    Friend Sub Add(ByVal element As PNMLNetElement)
        Elements.Add(element)
        ' The element's Id must already be final here, because the registry is keyed by it; the
        ' PNMLNetElement constructor sets it before calling Add.
        Document.Register(element)
    End Sub

    Friend Sub Remove(ByVal element As PNMLNetElement)
        Elements.Remove(element)
        Document.Unregister(element)
    End Sub

    Public Overrides Sub Accept(ByVal visitor As visitEPNML)
        visitor.visitNet(Me)
    End Sub

    ''' <summary>The elements in the order that <see cref="CopyFrom"/> needs: roles, places,
    ''' reference places (each after the one it refers to), the other nodes, pages, arcs.</summary>
    Public ReadOnly Property ReferredThenRefs As IEnumerable(Of PNMLNetElement)
        Get
            ' Roles come first because a copied transition looks up its roles among the copies
            ' already made.
            Dim result As New List(Of PNMLNetElement)(Elements.OfType(Of PNMLRole)())
            result.AddRange(place)
            Dim refs As New List(Of PNMLReferencePlace)(Elements.OfType(Of PNMLReferencePlace)())
            ' Each pass takes a reference place whose Ref is not itself still waiting. For
            ' R2→R1→P, R1 comes out before R2, so CopyFrom finds R1's copy when it reaches R2.
            While refs.Count > 0
                Dim ready As PNMLReferencePlace = refs.Find(Function(r) Not refs.Contains(TryCast(r.Ref, PNMLReferencePlace)))
                result.Add(ready)
                refs.Remove(ready)
            End While
            ' This adds transitions, in-pages and comments. Pages come after these, and arcs come
            ' last because an arc is copied only when both its ends already have copies.
            result.AddRange(Nodes.Where(Function(n) Not TypeOf n Is PNMLRefOrPlace AndAlso Not TypeOf n Is PNMLPage))
            result.AddRange(page)
            result.AddRange(arc)
            Return result
        End Get
    End Property

    ''' <summary>Puts a copy of each of <c>elements</c> (of any document, in the order of
    ''' <see cref="ReferredThenRefs"/>) in this net, each under its own id where that is still free.</summary>
    Public Sub CopyFrom(ByVal elements As IEnumerable(Of PNMLNetElement))
        ' Each call starts a fresh map, so an element whose node or role lies outside elements is
        ' not linked, or is not copied at all.
        CopyFrom(elements, New Dictionary(Of PNMLNetElement, PNMLNetElement))
    End Sub

    ''' <param name="copies">The copy made of each element so far.</param>
    Private Sub CopyFrom(ByVal elements As IEnumerable(Of PNMLNetElement), ByVal copies As Dictionary(Of PNMLNetElement, PNMLNetElement))
        For Each e As PNMLNetElement In elements
            ' The copy stays Nothing for an element whose needed copies are missing. It then stays
            ' out of copies, so elements that depend on it are skipped as well.
            Dim copy As PNMLNetElement = Nothing
            If TypeOf e Is PNMLPlace Then
                Dim p As PNMLPlace = CType(e, PNMLPlace)
                ' Passing Me as the parent registers the copy in this net. Copying within one
                ' document gives new ids, because the old ones are taken.
                Dim c As New PNMLPlace(p.IsStore, p.IsCaseSensitive, p.Center, p.Dimension, Me, p.Id)
                For Each token As PNMLTokenContent In p.Marking
                    ' Only the number of tokens is carried over, as new PNMLTokenContent objects.
                    c.Marking.Add(New PNMLTokenContent)
                Next
                copy = c
            ElseIf TypeOf e Is PNMLReferencePlace Then
                Dim r As PNMLReferencePlace = CType(e, PNMLReferencePlace)
                ' Ref must have been copied already, which the order of ReferredThenRefs provides.
                ' A reference to a place outside elements is dropped.
                If copies.ContainsKey(r.Ref) Then
                    Dim c As New PNMLReferencePlace(r.Center, r.Dimension, CType(copies(r.Ref), PNMLRefOrPlace), Me, r.Id)
                    ' The copy gets the same Points object, so later edits to one list show in
                    ' both.
                    c.Arc.SupportPoints = r.Arc.SupportPoints
                    copy = c
                End If
            ElseIf TypeOf e Is PNMLTransition Then
                Dim t As PNMLTransition = CType(e, PNMLTransition)
                Dim c As New PNMLTransition(t.IsXor, t.Center, t.Dimension, Me, t.Id)
                c.Form = t.Form
                c.ProcessingCostFixed = t.ProcessingCostFixed
                c.ProcessingCostPerTimeUnit = t.ProcessingCostPerTimeUnit
                c.ProcessingTimeMean = t.ProcessingTimeMean
                c.ProcessingTimeDeviation = t.ProcessingTimeDeviation
                c.Weight = t.Weight
                c.IsTimed = t.IsTimed
                For Each role As PNMLRole In t.PossibleRoles
                    If copies.ContainsKey(role) Then c.AddRole(CType(copies(role), PNMLRole))
                Next
                For Each output As PNMLRefOrPlace In t.Postset()
                    ' Each copied output node gets its weight, and 1.0 where none was set. The
                    ' weight dictionary needs no arc, so it can be filled before the arcs are
                    ' copied.
                    If copies.ContainsKey(output) Then c.SetOutputWeight(CType(copies(output), PNMLRefOrPlace), t.OutputWeight(output))
                Next
                copy = c
            ElseIf TypeOf e Is PNMLPage Then
                Dim pg As PNMLPage = CType(e, PNMLPage)
                ' The page's net is copied with the same copies map, so reference places inside
                ' the page can point to copies made in this net.
                Dim c As New PNMLPage(pg.Center, pg.Dimension, Me, pg.Id, pg.net.Id)
                c.net.Dimension = pg.net.Dimension
                c.net.CopyFrom(pg.net.ReferredThenRefs, copies)
                copy = c
            ElseIf TypeOf e Is PNMLInPage Then
                Dim n As PNMLNode = CType(e, PNMLNode)
                copy = New PNMLInPage(n.Center, n.Dimension, Me, n.Id)
            ElseIf TypeOf e Is PNMLComment Then
                Dim n As PNMLNode = CType(e, PNMLNode)
                copy = New PNMLComment(n.Center, n.Dimension, Me, n.Id)
            ElseIf TypeOf e Is PNMLTransPlaceArc Then
                Dim a As PNMLTransPlaceArc = CType(e, PNMLTransPlaceArc)
                If copies.ContainsKey(a.processNode) AndAlso copies.ContainsKey(a.placeNode) Then
                    Dim c As New PNMLTransPlaceArc(a.ArcType, CType(copies(a.processNode), PNMLTransition), CType(copies(a.placeNode), PNMLRefOrPlace), a.Id)
                    c.Consumed = a.NrTokensConsumed
                    c.Produced = a.NrTokensProduced
                    c.SupportPoints = a.SupportPoints
                    copy = c
                End If
            ElseIf TypeOf e Is PNMLRole Then
                Dim r As PNMLRole = CType(e, PNMLRole)
                ' A role's constructor places it in the document's top net, even when the copy is
                ' made into a page's net.
                Dim c As New PNMLRole(r.Name, Document, r.Id)
                For Each actor As IPNMLActor In r.Actors
                    c.AddActor(actor.Name)
                Next
                copy = c
            End If
            If copy IsNot Nothing Then
                ' For a page, setting Name writes to its net's name.
                copy.Name = e.Name
                copy.Description = e.Description
                copies(e) = copy
            End If
        Next
    End Sub

End Class


''' <summary>A PNML document: the top net, with every page's net, role and id in it.</summary>
Public Class PNMLDocument
    Inherits PNMLNet

    ''' <summary>
    ''' This holds elements of all nets of the document, top net and page nets alike, keyed by Id.
    ''' </summary>
    Private ReadOnly _elementsById As New Dictionary(Of String, PNMLNetElement)
    Private ReadOnly _pageNets As New List(Of PNMLNet)
    Private ReadOnly _idFactory As New PNMLUtilities.IdFactory

    Public Sub New()
        Me.New("")
    End Sub

    Public Sub New(ByVal id As String)
        ' The base gets Nothing, so the net takes this object as its document. The id is freed
        ' only after the fields exist.
        MyBase.New(Nothing, "")
        Me.Id = FreeId(id)
    End Sub

    ''' <summary>The element of the document, in any of its nets, with the id; Nothing if none.</summary>
    Public Function NetElementByID(ByVal id As String) As PNMLNetElement
        Dim element As PNMLNetElement = Nothing
        ' A Nothing id would make Dictionary throw, so it returns Nothing instead.
        If id IsNot Nothing Then _elementsById.TryGetValue(id, element)
        Return element
    End Function

    ''' <summary>The document itself or the net of one of its pages with the id; Nothing if none.</summary>
    Public Function NetByID(ByVal id As String) As PNMLNet
        If Me.Id = id Then Return Me
        Return _pageNets.Find(Function(n) n.Id = id)
    End Function

    Public ReadOnly Property Roles As Collections.IPNMLRoles
        Get
            ' A new list is built on each call, so changes to it do not reach the document.
            Return New Collections.PNMLRoles(Elements.OfType(Of PNMLRole)())
        End Get
    End Property

    Public Function ExistingOrNewRoleNamed(ByVal name As String) As PNMLRole
        For Each role As PNMLRole In Roles
            If role.Name = name Then Return role
        Next
        ' The new role registers itself in the document through its constructor.
        Return New PNMLRole(name, Me, "")
    End Function

    ''' <summary><c>id</c> when it is not empty and not used in the document, else a new one.</summary>
    Friend Function FreeId(ByVal id As String) As String
        ' Net ids are checked too, because nets are not in _elementsById. Taken or empty ids are
        ' replaced repeatedly until one is free.
        While id = "" OrElse NetElementByID(id) IsNot Nothing OrElse NetByID(id) IsNot Nothing
            id = "id" & _idFactory.NextId
        End While
        Return id
    End Function

    Friend Sub AddNet(ByVal net As PNMLNet)
        _pageNets.Add(net)
    End Sub

    Friend Sub Register(ByVal element As PNMLNetElement)
        ' Ids come from FreeId, so this does not normally overwrite another element.
        _elementsById(element.Id) = element
    End Sub

    Friend Sub Unregister(ByVal element As PNMLNetElement)
        _elementsById.Remove(element.Id)
    End Sub

End Class
