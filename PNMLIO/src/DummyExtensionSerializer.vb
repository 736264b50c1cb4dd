' Acts as an extension serializer whose ReadXml and WriteXml bodies are empty, so reading or
' writing through it leaves the node, writer and object untouched; only its tool namespace carries
' a value.
Imports System.Xml
Imports PNML

Public Class DummyExtensionSerializer
    Implements IPNMLExtensionSerializer

    Private Sub IPNMLExtensionSerializer_ReadXml(ByVal node As System.Xml.XmlNode, ByVal obj As PNML.PNMLObject) Implements IPNMLExtensionSerializer.ReadXml
    End Sub

    Private Sub IPNMLExtensionSerializer_WriteXml(ByVal wtr As System.Xml.XmlWriter, ByVal obj As PNML.PNMLObject) Implements IPNMLExtensionSerializer.WriteXml
    End Sub

    Private ReadOnly Property IPNMLExtensionSerializer_ToolNamespace() As System.Uri Implements IPNMLExtensionSerializer.ToolNamespace
        Get
            ' A Static local is created once, on the first Get, and then kept, so every later read
            ' returns that same Uri instance.
            Static toolNS As New Uri("http://www.petrinet-tool.example/specs/extension/dummy")
            Return toolNS
        End Get
    End Property
End Class
