''' <summary>Hands out the numbers 1, 2, 3, ... for making ids.</summary>
Public Class IdFactory

    Private _lastId As Integer = 0

    Public Function NextId() As Integer
        _lastId += 1
        Return _lastId
    End Function

End Class
