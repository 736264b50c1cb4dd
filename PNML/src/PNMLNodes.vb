''' <summary>A node of a net, drawn at <see cref="Center"/> in a box of <see cref="Dimension"/>.</summary>
Public MustInherit Class PNMLNode
    Inherits PNMLNetElement

    Public Shared ReadOnly DefaultSize As New Size(32, 32)

    Public Property Center As Point
    Public Property Dimension As Size

    Protected Sub New(ByVal center As Point, ByVal size As Size, ByVal parent As PNMLNet, ByVal id As String)
        MyBase.New(parent.Document, parent, id)
        Me.Center = center
        Me.Dimension = size
    End Sub

    Public ReadOnly Property cX As Integer
        Get
            Return Center.X
        End Get
    End Property

End Class


''' <summary>A node that does work: a transition or a page.</summary>
Public MustInherit Class PNMLProcess
    Inherits PNMLNode

    Protected Sub New(ByVal center As Point, ByVal size As Size, ByVal parent As PNMLNet, ByVal id As String)
        MyBase.New(center, size, parent, id)
    End Sub

End Class


''' <summary>A place, or a reference place that leads to one.</summary>
Public MustInherit Class PNMLRefOrPlace
    Inherits PNMLNode

    Public Shared Shadows ReadOnly DefaultSize As New Size(24, 24)

    Protected Sub New(ByVal center As Point, ByVal size As Size, ByVal parent As PNMLNet, ByVal id As String)
        MyBase.New(center, size, parent, id)
    End Sub

    ''' <summary>The place itself, or the place that a reference place leads to.</summary>
    Public MustOverride ReadOnly Property MyPlace As PNMLPlace

End Class


Public Class PNMLPlace
    Inherits PNMLRefOrPlace

    Public ReadOnly Property IsStore As Boolean
    Public ReadOnly Property IsCaseSensitive As Boolean
    ''' <summary>The tokens in the place.</summary>
    Public ReadOnly Property Marking As New List(Of PNMLTokenContent)

    Public Sub New(ByVal isStore As Boolean, ByVal isCaseSensitive As Boolean, ByVal center As Point, ByVal size As Size, _
            ByVal parent As PNMLNet, ByVal id As String)
        MyBase.New(center, size, parent, id)
        Me.IsStore = isStore
        Me.IsCaseSensitive = isCaseSensitive
    End Sub

    Public Overrides ReadOnly Property MyPlace As PNMLPlace
        Get
            Return Me
        End Get
    End Property

    Public Overrides Sub Accept(ByVal visitor As visitEPNML)
        visitor.visitPlace(Me)
    End Sub

End Class


''' <summary>One token of a place's marking.</summary>
Public Class PNMLTokenContent
End Class


''' <summary>A node that stands for another place (or reference place) of the document.</summary>
Public Class PNMLReferencePlace
    Inherits PNMLRefOrPlace

    Public ReadOnly Property Ref As PNMLRefOrPlace
    ''' <summary>The link to <see cref="Ref"/>, as drawn.</summary>
    Public ReadOnly Property Arc As PNMLArc

    Public Sub New(ByVal center As Point, ByVal size As Size, ByVal ref As PNMLRefOrPlace, ByVal parent As PNMLNet, ByVal id As String)
        MyBase.New(center, size, parent, id)
        Me.Ref = ref
        Arc = New PNMLArc(parent.Document, Nothing, "", "")
    End Sub

    Public Overrides ReadOnly Property MyPlace As PNMLPlace
        Get
            Return Ref.MyPlace
        End Get
    End Property

    Public Overrides Sub Accept(ByVal visitor As visitEPNML)
        visitor.visitReferencePlace(Me)
    End Sub

End Class


Public Class PNMLTransition
    Inherits PNMLProcess

    Public ReadOnly Property IsXor As Boolean
    Public Property Form As String = ""
    Public Property ProcessingCostFixed As Double
    Public Property ProcessingCostPerTimeUnit As Double
    Public Property ProcessingTimeMean As Double
    Public Property ProcessingTimeDeviation As Double
    ''' <summary>Firing weight.</summary>
    Public Property Weight As Double = 1.0
    Public Property IsTimed As Boolean

    Private ReadOnly _roles As New Collections.PNMLRoles
    Private ReadOnly _outputWeights As New Dictionary(Of PNMLRefOrPlace, Double)

    Public Sub New(ByVal isXor As Boolean, ByVal center As Point, ByVal size As Size, ByVal parent As PNMLNet, ByVal id As String)
        MyBase.New(center, size, parent, id)
        Me.IsXor = isXor
    End Sub

    ''' <summary>True when the transition takes no token from any place.</summary>
    Public ReadOnly Property IsEmitter As Boolean
        Get
            Return Not ConnectingArcs.Any(Function(a) a.NrTokensConsumed > 0)
        End Get
    End Property

    ''' <summary>True when the transition puts no token in any place.</summary>
    Public ReadOnly Property IsCollector As Boolean
        Get
            Return Not ConnectingArcs.Any(Function(a) a.NrTokensProduced > 0)
        End Get
    End Property

    Public Sub AddRole(ByVal role As PNMLRole)
        If Not _roles.Contains(role) Then _roles.Add(role)
    End Sub

    Public ReadOnly Property PossibleRoles As Collections.IPNMLRoles
        Get
            Return _roles
        End Get
    End Property

    ''' <summary>The arcs between this transition and its places.</summary>
    Public ReadOnly Property ConnectingArcs As IEnumerable(Of PNMLTransPlaceArc)
        Get
            Return ParentNet.Elements.OfType(Of PNMLTransPlaceArc)().Where(Function(a) a.processNode Is Me)
        End Get
    End Property

    ''' <summary>The nodes that firing puts tokens in.</summary>
    Public Function Postset() As Collections.IPNMLRefOrPlacesRO
        Return New Collections.PNMLRefOrPlaces(ConnectingArcs.Where(Function(a) a.NrTokensProduced > 0).Select(Function(a) a.placeNode).Distinct())
    End Function

    Public Function OutputWeight(ByVal node As PNMLRefOrPlace) As Double
        Dim w As Double = 1.0
        _outputWeights.TryGetValue(node, w)
        Return w
    End Function

    Public Sub SetOutputWeight(ByVal node As PNMLRefOrPlace, ByVal weight As Double)
        _outputWeights(node) = weight
    End Sub

    ''' <summary>Tokens that one firing takes from each place.</summary>
    Public ReadOnly Property PreDerefBag As Collections.IPNMLPlaceBagRO
        Get
            Return derefBag(True)
        End Get
    End Property

    ''' <summary>Tokens that one firing puts in each place.</summary>
    Public ReadOnly Property PostDerefBag As Collections.IPNMLPlaceBagRO
        Get
            Return derefBag(False)
        End Get
    End Property

    ''' <summary>Tokens taken (or put) per place, an arc to a reference place counted for the
    ''' place it leads to.</summary>
    Private Function derefBag(ByVal consumed As Boolean) As Collections.PNMLPlaceBag
        Dim bag As New Collections.PNMLPlaceBag
        For Each a As PNMLTransPlaceArc In ConnectingArcs
            bag.Add(a.placeNode.MyPlace, If(consumed, a.NrTokensConsumed, a.NrTokensProduced))
        Next
        Return bag
    End Function

    Public Overrides Sub Accept(ByVal visitor As visitEPNML)
        visitor.visitTransition(Me)
    End Sub

End Class


''' <summary>A node that holds a net of its own, in the same document; page and net share
''' their name and description.</summary>
Public Class PNMLPage
    Inherits PNMLProcess

    Public ReadOnly Property net As PNMLNet

    Public Sub New(ByVal center As Point, ByVal size As Size, ByVal parent As PNMLNet)
        Me.New(center, size, parent, "", "")
    End Sub

    Public Sub New(ByVal center As Point, ByVal size As Size, ByVal parent As PNMLNet, ByVal id As String, ByVal netId As String)
        MyBase.New(center, size, parent, id)
        net = New PNMLNet(parent.Document, netId)
    End Sub

    Public Overrides Property Name As String
        Get
            Return net.Name
        End Get
        Set(ByVal value As String)
            net.Name = value
        End Set
    End Property

    Public Overrides Property Description As String
        Get
            Return net.Description
        End Get
        Set(ByVal value As String)
            net.Description = value
        End Set
    End Property

    Public Overrides Sub Accept(ByVal visitor As visitEPNML)
        visitor.visitPage(Me)
    End Sub

End Class


''' <summary>A page drawn inline in its net.</summary>
Public Class PNMLInPage
    Inherits PNMLNode

    Public Sub New(ByVal center As Point, ByVal size As Size, ByVal parent As PNMLNet, ByVal id As String)
        MyBase.New(center, size, parent, id)
    End Sub

    Public Overrides Sub Accept(ByVal visitor As visitEPNML)
        visitor.visitInPage(Me)
    End Sub

End Class


Public Class PNMLComment
    Inherits PNMLNode

    Public Sub New(ByVal center As Point, ByVal size As Size, ByVal parent As PNMLNet, ByVal id As String)
        MyBase.New(center, size, parent, id)
    End Sub

    Public Overrides Sub Accept(ByVal visitor As visitEPNML)
        visitor.visitComment(Me)
    End Sub

End Class
