' Stand-in for the implant research interface (a device that cannot be had here).
Public Class Implant

    Public Enum EARTYPE
        LEFT = 0
        RIGHT = 1
    End Enum

    Public Shared Function Connect() As String
        Return ""
    End Function

    Public Shared Sub Disconnect()
    End Sub

    Public Shared ReadOnly Property Connected As Boolean
        Get
            Return False
        End Get
    End Property

End Class
