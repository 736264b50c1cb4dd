''' <summary>Anything of a PNML document: it has an id, a name and a description.</summary>
Public MustInherit Class PNMLObject

    Private _id As String = ""

    Public Property Id() As String
        Get
            Return _id
        End Get
        Friend Set(ByVal value As String)
            _id = value
        End Set
    End Property

    Private _name As String = ""
    Public Overridable Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Private _description As String = ""
    Public Overridable Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property

    ''' <summary>Calls the visit method of <c>visitor</c> for this kind of object.</summary>
    Public MustOverride Sub Accept(ByVal visitor As visitEPNML)

End Class


''' <summary>An element of a net: a node, an arc or a role.</summary>
Public MustInherit Class PNMLNetElement
    Inherits PNMLObject

    Public ReadOnly Property Document As PNMLDocument
    ''' <summary>The net that holds the element; Nothing for an element held by none.</summary>
    Friend ReadOnly Property ParentNet As PNMLNet

    ''' <summary>Puts the element in <c>parent</c> under <c>id</c>, or under a free id when
    ''' <c>id</c> is empty or already used in the document.</summary>
    Protected Sub New(ByVal doc As PNMLDocument, ByVal parent As PNMLNet, ByVal id As String)
        Document = doc
        ParentNet = parent
        If parent IsNot Nothing Then
            Me.Id = doc.FreeId(id)
            parent.Add(Me)
        End If
    End Sub

End Class


''' <summary>Visits each kind of PNML object, through <see cref="PNMLObject.Accept"/>.</summary>
Public MustInherit Class visitEPNML
    Public MustOverride Sub visitNet(ByVal net As PNMLNet)
    Public MustOverride Sub visitPlace(ByVal place As PNMLPlace)
    Public MustOverride Sub visitReferencePlace(ByVal refPlace As PNMLReferencePlace)
    Public MustOverride Sub visitRole(ByVal role As PNMLRole)
    Public MustOverride Sub visitTransition(ByVal trans As PNMLTransition)
    Public MustOverride Sub visitPage(ByVal page As PNMLPage)
    Public MustOverride Sub visitInPage(ByVal inPage As PNMLInPage)
    Public MustOverride Sub visitComment(ByVal comment As PNMLComment)
    Public MustOverride Sub visitArc(ByVal arc As PNMLArc)
End Class
