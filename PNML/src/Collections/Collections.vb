Namespace Collections

    ''' <summary>Support points of an arc.</summary>
    Public Class Points
        Inherits List(Of Point)

        ''' <summary>
        ''' The copy is reversed, not the list itself, so the arc keeps its own order; for example
        ''' (1,1),(5,5) gives (5,5),(1,1).
        ''' </summary>
        Public Function Reversed() As Points
            Dim result As New Points
            result.AddRange(Me)
            result.Reverse()
            Return result
        End Function

    End Class


    Public Class PNMLArcs
        Inherits List(Of PNMLArc)

        ''' <summary>The (first) arc.</summary>
        Public ReadOnly Property One As PNMLArc
            Get
                ' The List indexer throws ArgumentOutOfRangeException when the list is empty. A
                ' PNMLSelection made by its constructor holds one arc, so this is that arc.
                Return Me(0)
            End Get
        End Property

    End Class


    Public Interface IPNMLRoles
        Inherits IEnumerable(Of PNMLRole)
        ReadOnly Property IsEmpty As Boolean
    End Interface

    Friend Class PNMLRoles
        Inherits List(Of PNMLRole)
        Implements IPNMLRoles

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The roles are copied into a new list, so adding to or removing from this list leaves the
        ''' source untouched.
        ''' </summary>
        Public Sub New(ByVal roles As IEnumerable(Of PNMLRole))
            MyBase.New(roles)
        End Sub

        Public ReadOnly Property IsEmpty As Boolean Implements IPNMLRoles.IsEmpty
            Get
                Return Count = 0
            End Get
        End Property

    End Class


    Public Interface IPNMLRefOrPlacesRO
        Inherits IEnumerable(Of PNMLRefOrPlace)
        Function Contains(ByVal node As PNMLRefOrPlace) As Boolean
    End Interface

    ''' <summary>
    ''' Callers outside the assembly see only the interface, which allows enumeration and Contains
    ''' but no changes.
    ''' </summary>
    Friend Class PNMLRefOrPlaces
        Inherits List(Of PNMLRefOrPlace)
        Implements IPNMLRefOrPlacesRO

        Public Sub New(ByVal nodes As IEnumerable(Of PNMLRefOrPlace))
            MyBase.New(nodes)
        End Sub

        ''' <summary>
        ''' This forwards to List.Contains, which uses Equals; none of the shown node classes
        ''' override it, so the match is by reference.
        ''' </summary>
        Private Function containsNode(ByVal node As PNMLRefOrPlace) As Boolean Implements IPNMLRefOrPlacesRO.Contains
            Return Contains(node)
        End Function

    End Class


    ''' <summary>How many tokens there are of each place.</summary>
    Public Interface IPNMLPlaceBagRO
        Function Count(ByVal place As PNMLPlace) As Integer
    End Interface

    Friend Class PNMLPlaceBag
        Implements IPNMLPlaceBagRO

        ''' <summary>
        ''' A place with no entry counts 0 tokens.
        ''' </summary>
        Private ReadOnly _counts As New Dictionary(Of PNMLPlace, Integer)

        ''' <summary>
        ''' Counts add up. An arc to place P that consumes 1 and an arc to a reference place of P
        ''' that consumes 1 give Count(P) = 2.
        ''' </summary>
        Public Sub Add(ByVal place As PNMLPlace, ByVal n As Integer)
            _counts(place) = Count(place) + n
        End Sub

        Public Function Count(ByVal place As PNMLPlace) As Integer Implements IPNMLPlaceBagRO.Count
            Dim n As Integer = 0
            ' On a miss TryGetValue sets n to 0, so unknown places count 0.
            _counts.TryGetValue(place, n)
            Return n
        End Function

    End Class


    Public Class PNMLTransitions
        Inherits List(Of PNMLTransition)
    End Class

    Public Class PNMLPlaces
        Inherits List(Of PNMLPlace)
    End Class


    ''' <summary>
    ''' The comparator returns negative, zero or positive, as List.Sort expects.
    ''' </summary>
    Public Delegate Function PNMLNodeComparator(ByVal n1 As PNMLNode, ByVal n2 As PNMLNode) As Integer

    ''' <summary>Nodes that <see cref="Sort"/> puts in the order of the comparator.</summary>
    Public Class PNMLSortableNodes
        Inherits List(Of PNMLNode)

        Private ReadOnly _comparator As PNMLNodeComparator

        Public Sub New(ByVal comparator As PNMLNodeComparator)
            _comparator = comparator
        End Sub

        Public Shadows Sub Sort()
            ' Shadows hides only this overload. Sort called through a List(Of PNMLNode) reference
            ' runs the base sort with the default comparer instead. The lambda adapts the delegate
            ' to a Comparison, and the sort is not stable.
            MyBase.Sort(Function(n1, n2) _comparator(n1, n2))
        End Sub

    End Class

End Namespace
