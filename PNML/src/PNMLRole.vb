''' <summary>A role of the document, and the actors that can play it.</summary>
Public Class PNMLRole
    Inherits PNMLNetElement

    Private ReadOnly _actors As New List(Of IPNMLActor)

    Public Sub New(ByVal name As String, ByVal doc As PNMLDocument, ByVal id As String)
        ' The document is passed as the parent, so every role sits in the document's top net,
        ' where Roles finds it.
        MyBase.New(doc, doc, id)
        Me.Name = name
    End Sub

    Public Sub AddActor(ByVal name As String)
        ' No check is made for duplicates: each call adds a new actor, even when the name repeats.
        _actors.Add(New PNMLActor(name))
    End Sub

    Public ReadOnly Property Actors As IEnumerable(Of IPNMLActor)
        Get
            ' The live list is returned, typed only as IEnumerable.
            Return _actors
        End Get
    End Property

    Public Overrides Sub Accept(ByVal visitor As visitEPNML)
        visitor.visitRole(Me)
    End Sub

End Class


Public Interface IPNMLActor
    ReadOnly Property Name As String
End Interface


Friend Class PNMLActor
    Implements IPNMLActor

    Private ReadOnly _name As String

    Public Sub New(ByVal name As String)
        _name = name
    End Sub

    Public ReadOnly Property Name As String Implements IPNMLActor.Name
        Get
            Return _name
        End Get
    End Property

End Class
