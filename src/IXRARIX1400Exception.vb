''' <summary>
''' Exception type that carries only a message, which it passes unchanged to the base Exception.
''' </summary>
Public Class IXRARIX1400Exception
    Inherits Exception

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

End Class
