''' <summary>
''' The subject's window: request text, interval lamps, response buttons and keys.
''' Answer codes: 0..AFC-1 the answers, 256 the start key or button, 257 the next key, 258 Escape.
''' </summary>
Public Class frmExp
    Inherits Form

    Public Enum EXPFLAGS
        efNone = 0
    End Enum

    Public Function Init(ByVal lMode As Integer, ByVal lAFC As Integer, ByVal lIFC As Integer, Optional ByVal lFlags As EXPFLAGS = EXPFLAGS.efNone) As String
        Return ""
    End Function

    Public Sub SetResponseNames(ByVal szNames() As String)
    End Sub

    Public Sub SetResponseButtons(ByVal lSpacings() As Integer)
    End Sub

    Public Sub SetResponseKeys(ByVal lKeys() As Integer, ByVal lStartKey As Integer, ByVal lNextKey As Integer)
    End Sub

    Public Sub SetRequestText(ByVal szText As String, ByVal clr As Color)
    End Sub

    Public Sub SetSize(ByVal lLeft As Integer, ByVal lWidth As Integer, ByVal lTop As Integer, ByVal lHeight As Integer)
    End Sub

    Public Sub SetProgress(ByVal sPercent As Single)
    End Sub

    Public Sub ShowBlankScreen(ByVal blnOnTop As Boolean)
    End Sub

    Public Sub ShowStartScreen()
    End Sub

    Public Sub ShowStimScreen(ByVal lInterval As Integer)
    End Sub

    Public Sub ShowNextScreen(ByVal szText As String, ByVal clr As Color)
    End Sub

    Public Sub EnableResponse(ByVal blnAnswers As Boolean)
    End Sub

    Public Sub DisableResponse()
    End Sub

    Public Sub GetResponse(ByRef lCode As Integer)
    End Sub

End Class
