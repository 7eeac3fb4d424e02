''' <summary>
''' Stimulation on the implant research interface: load the stimulus files of both ears, start,
''' wait until ready, and the high-precision pauses between stimuli.
''' </summary>
Module Stimulation

    Private ReadOnly mswClock As Stopwatch = Stopwatch.StartNew

    ''' <summary>Loads the stimulus files szLeft and szRight (names without extension) on the implant.</summary>
    Public Function LoadStimulationFile(ByVal szLeft As String, ByVal szRight As String, Optional ByVal lLeftTrigger As Integer = 0, Optional ByVal lRightTrigger As Integer = 0) As String
        LoadStimulationFile = Implant.Load(Implant.EARTYPE.LEFT, StimulusFilePath(szLeft), gstLeft.sTimeBase)
        If Len(LoadStimulationFile) Then Exit Function
        LoadStimulationFile = Implant.Load(Implant.EARTYPE.RIGHT, StimulusFilePath(szRight), gstRight.sTimeBase)
    End Function

    Public Function StartStimulation() As String
        Return Implant.Start()
    End Function

    ''' <summary>Waits until the implant is ready; error text after lTimeout ms.</summary>
    Public Function WaitForReady(ByVal lTimeout As Integer) As String
        Dim swWait As Stopwatch = Stopwatch.StartNew
        Do Until Implant.Ready
            If swWait.ElapsedMilliseconds > lTimeout Then Return "Implant still busy after " & TStr(lTimeout) & " ms."
            Application.DoEvents()
            Threading.Thread.Sleep(1)
        Loop
        Return ""
    End Function

    ''' <summary>
    ''' lTime 0 marks the current time (ms) in sngTime; otherwise waits until lTime ms after the
    ''' mark (or a cancel) and marks again. Returns gblnCancel.
    ''' </summary>
    Public Function WaitHP(ByRef sngTime As Decimal, ByVal lTime As Integer) As Boolean
        If lTime <> 0 Then
            Do While mswClock.Elapsed.TotalMilliseconds < sngTime + lTime And Not gblnCancel
                Application.DoEvents()
                Threading.Thread.Sleep(1)
            Loop
        End If
        sngTime = CDec(mswClock.Elapsed.TotalMilliseconds)
        Return gblnCancel
    End Function

End Module
