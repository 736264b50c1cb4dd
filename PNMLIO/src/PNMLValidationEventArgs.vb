' Wraps a schema ValidationEventArgs for PNML validation handlers and adds a Cancel flag that
' starts False and that handlers may set.
Imports System.Xml.Schema

Public Class PNMLValidationEventArgs
    Private _schemaEvent As ValidationEventArgs
    Private _cancel As Boolean = False

    ReadOnly Property SchemaValidationEvent() As ValidationEventArgs
        Get
            Return _schemaEvent
        End Get
    End Property

    Property Cancel() As Boolean
        Get
            Return _cancel
        End Get
        Set(ByVal Value As Boolean)
            _cancel = Value
        End Set
    End Property

    ''' <summary>
    ''' The wrapped event is only ever set here, since the property has no setter, so it stays the
    ''' one passed in.
    ''' </summary>
    Public Sub New(ByVal e As ValidationEventArgs)
        _schemaEvent = e
    End Sub

End Class
