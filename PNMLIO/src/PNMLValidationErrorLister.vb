' Gathers schema validation events in arrival order and replays them through one shared
' enumerator. Collect has an event-handler signature and stores the ValidationEventArgs wrapped in
' each PNMLValidationEventArgs, while GetEnumerator hands out that same list-backed cursor, so
' concurrent readers move each other's position.
Imports System.Xml.Serialization
Imports System.Xml.Schema
Imports System.Collections
Imports PNML
Public Class PNMLValidationErrorLister
    Implements ISchemaValidationEventEnumerable
    'The collector that is being passed this list of errors

    'instance data
    Dim _collector As TypedEnumerator
    'constructors
    Public Sub New()
        _collector = New TypedEnumerator
    End Sub
    'notice, we do not need the sender
    Public Sub Collect(ByVal sender As Object, ByVal e As PNMLValidationEventArgs)
        _collector.Add(e.SchemaValidationEvent)

    End Sub
    Private Class TypedEnumerator
        Implements ISchemaValidationEventEnumerator
        Private _indexOfCurrent As Integer
        Private _errors As ArrayList
        Sub New()
            _indexOfCurrent = -1
            _errors = New ArrayList()
        End Sub
        Public Sub Add(ByVal e As ValidationEventArgs)
            _errors.Add(e)
        End Sub
        ReadOnly Property Current() As ValidationEventArgs Implements ISchemaValidationEventEnumerator.Current
            Get
                ' Reading before the first MoveNext, or after MoveNext returned False, indexes
                ' outside the list, and ArrayList then throws ArgumentOutOfRangeException.
                Return CType(_errors.Item(_indexOfCurrent), ValidationEventArgs)
            End Get
        End Property
        Function MoveNext() As Boolean Implements ISchemaValidationEventEnumerator.MoveNext
            ' The index always increments, so the first call moves from -1 to 0; with two events
            ' the calls return True, True, then False.
            _indexOfCurrent = _indexOfCurrent + 1
            Return _indexOfCurrent < _errors.Count
        End Function
        Sub Reset() Implements ISchemaValidationEventEnumerator.Reset
            _indexOfCurrent = -1
        End Sub
    End Class

    Public Function GetEnumerator() As ISchemaValidationEventEnumerator Implements ISchemaValidationEventEnumerable.GetEnumerator
        ' Every call returns the same enumerator, reset to before the first event.
        _collector.Reset()
        Return _collector
    End Function
End Class
