''' <summary>An arc, with the tokens it takes from and puts in its place.</summary>
Public Class PNMLArc
    Inherits PNMLNetElement

    ''' <summary>The type the arc was made with.</summary>
    Friend ReadOnly ArcType As String
    ''' <summary>Tokens of this arc itself.</summary>
    Friend Consumed, Produced As Integer
    ''' <summary>Tokens of the arc between the same nodes that this arc took the place of.</summary>
    Protected EarlierConsumed, EarlierProduced As Integer

    Public Property SupportPoints As New Collections.Points

    Friend Sub New(ByVal doc As PNMLDocument, ByVal parent As PNMLNet, ByVal type As String, ByVal id As String)
        MyBase.New(doc, parent, id)
        ArcType = type
    End Sub

    ''' <summary>For a directed channel: "inflow", "outflow" or "biflow" as the arc takes
    ''' tokens, puts them or both; else the type it was made with.</summary>
    Public ReadOnly Property FullType As String
        Get
            If Not PNMLTransPlaceArc.IsDirectedChannelType(ArcType) Then Return ArcType
            If NrTokensConsumed > 0 AndAlso NrTokensProduced > 0 Then Return "biflow"
            If NrTokensConsumed > 0 Then Return "inflow"
            If NrTokensProduced > 0 Then Return "outflow"
            Return ArcType
        End Get
    End Property

    Public ReadOnly Property NrTokensConsumed As Integer
        Get
            Return EarlierConsumed + Consumed
        End Get
    End Property

    Public ReadOnly Property NrTokensProduced As Integer
        Get
            Return EarlierProduced + Produced
        End Get
    End Property

    Public Sub SetNrTokensConsumed(ByVal n As Integer)
        Consumed = n
    End Sub

    Public Sub SetNrTokensProduced(ByVal n As Integer)
        Produced = n
    End Sub

    Public Overrides Sub Accept(ByVal visitor As visitEPNML)
        visitor.visitArc(Me)
    End Sub

End Class


''' <summary>An arc between a process and a place (or reference place).</summary>
Public MustInherit Class PNMLProcessPlaceArc
    Inherits PNMLArc

    Public ReadOnly Property placeNode As PNMLRefOrPlace
    Public ReadOnly Property processNode As PNMLProcess

    Protected Sub New(ByVal type As String, ByVal process As PNMLProcess, ByVal placeOrRef As PNMLRefOrPlace, ByVal id As String)
        MyBase.New(process.Document, process.ParentNet, type, id)
        placeNode = placeOrRef
        processNode = process
    End Sub

End Class


''' <summary>An arc between a transition and a place. A transition and a place are joined by
''' one such arc: a new directed one takes the place of the one before and adds its tokens to
''' them, so an inflow and an outflow arc make one biflow arc.</summary>
Public Class PNMLTransPlaceArc
    Inherits PNMLProcessPlaceArc

    Public Sub New(ByVal type As String, ByVal trans As PNMLTransition, ByVal placeOrRef As PNMLRefOrPlace, ByVal id As String)
        MyBase.New(type, trans, placeOrRef, id)
        If type = "inflow" OrElse type = "biflow" Then Consumed = 1
        If type = "outflow" OrElse type = "biflow" Then Produced = 1
        If Not IsDirectedChannelType(type) Then Return
        Dim earlier As PNMLTransPlaceArc = trans.ConnectingArcs.FirstOrDefault( _
            Function(a) a IsNot Me AndAlso a.placeNode Is placeOrRef AndAlso IsDirectedChannelType(a.ArcType))
        If earlier Is Nothing Then Return
        EarlierConsumed = earlier.NrTokensConsumed
        EarlierProduced = earlier.NrTokensProduced
        ParentNet.Remove(earlier)
    End Sub

    Public Shared Function IsDirectedChannelType(ByVal type As String) As Boolean
        Return type = "inflow" OrElse type = "outflow" OrElse type = "biflow"
    End Function

End Class


''' <summary>Some elements of a net.</summary>
Public Interface IPNMLSelection
    ReadOnly Property Arcs As Collections.PNMLArcs
End Interface


Friend Class PNMLSelection
    Implements IPNMLSelection

    Private ReadOnly _arcs As New Collections.PNMLArcs

    Public Sub New(ByVal arc As PNMLArc)
        _arcs.Add(arc)
    End Sub

    Public ReadOnly Property Arcs As Collections.PNMLArcs Implements IPNMLSelection.Arcs
        Get
            Return _arcs
        End Get
    End Property

End Class


Public Module Connecting

    ''' <summary>Joins <c>place</c> to <c>trans</c> with an inflow arc.</summary>
    Public Function Connect(ByVal place As PNMLRefOrPlace, ByVal trans As PNMLTransition) As IPNMLSelection
        Return New PNMLSelection(New PNMLTransPlaceArc("inflow", trans, place, ""))
    End Function

    ''' <summary>Joins <c>trans</c> to <c>place</c> with an outflow arc.</summary>
    Public Function Connect(ByVal trans As PNMLTransition, ByVal place As PNMLRefOrPlace) As IPNMLSelection
        Return New PNMLSelection(New PNMLTransPlaceArc("outflow", trans, place, ""))
    End Function

End Module
