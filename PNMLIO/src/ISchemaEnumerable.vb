' Declares a typed, forward-only enumeration contract over schema validation events, shaped like
' IEnumerator but yielding ValidationEventArgs.
Imports System.Xml.Serialization
Imports System.Xml.Schema
Public Interface ISchemaValidationEventEnumerator
    'the event
    ReadOnly Property Current() As ValidationEventArgs
    'the access
    Function MoveNext() As Boolean
    Sub Reset()
End Interface

Public Interface ISchemaValidationEventEnumerable
    Function GetEnumerator() As ISchemaValidationEventEnumerator
End Interface
