''' <summary>
''' Stimulation on the implant research interface: load the stimulus files of both ears, start,
''' wait until ready, and the high-precision pauses between stimuli.
''' </summary>
Module Stimulation

    Public Function LoadStimulationFile(ByVal szLeft As String, ByVal szRight As String, Optional ByVal lLeftTrigger As Integer = 0, Optional ByVal lRightTrigger As Integer = 0) As String
        Return ""
    End Function

    Public Function StartStimulation() As String
        Return ""
    End Function

    Public Function WaitForReady(ByVal lTimeout As Integer) As String
        Return ""
    End Function

    Public Function WaitHP(ByRef sngTime As Decimal, ByVal lTime As Integer) As Boolean
        Return gblnCancel
    End Function

End Module
