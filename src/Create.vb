''' <summary>
''' Builds stimulus files for a two-channel setup and picks the files for one trial of the
''' experiment list. CreateStimFileName derives a file name from every stimulus parameter, so the
''' same parameters always give the same name. CreateStimSequence uses that name with
''' CheckStimulationFile to skip any file that already exists. For missing files it calls
''' CreateStimulus, which fills gstLeft or gstRight and runs NewStimulus, MatlabStimulus and
''' AssembleStimulus before CloseStimulus. In experiment types 1 and 2, CreateStimSequence first
''' updates the row's amplitude or ITD history from the last responses in ItemList, then builds a
''' reference pair and a target pair.
''' </summary>
Module Create

    ''' <summary>
    ''' The name joins the assembly name, the condition, the IP offset, both ITDs, all four
    ''' amplitudes and the channel. The condition and the offset are joined with no separator
    ''' between them. Because all four amplitudes go into every name, the left and right names for
    ''' one parameter set differ only in the trailing channel number. None of the ByRef arguments is
    ''' written.
    ''' </summary>
    Public Function CreateStimFileName(ByRef lCh As Integer, ByVal szCondition As String, ByRef sIPOff As Double, ByRef sAITD As Double, ByRef sBITD As Double, ByRef sAAmpL As Double, ByRef sAAmpR As Double, ByRef sBAmpL As Double, ByRef sBAmpR As Double) As String

        'erstellen des stimulusnamens

        CreateStimFileName = My.Application.Info.AssemblyName & "_" & szCondition & Proc.TStr(sIPOff) & "_AITD" & Proc.TStr(sAITD) & "_AAL" & Proc.TStr(sAAmpL) & "_AAR" & Proc.TStr(sAAmpR) & "_BITD" & Proc.TStr(sBITD) & "_BAL" & Proc.TStr(sBAmpL) & "_BAR" & Proc.TStr(sBAmpR) & "_" & Proc.TStr(lCh)
    End Function
    ''' <summary>
    ''' Returns an empty string on success, or an error text that starts with the channel number.
    ''' Channel 0 builds into gstLeft and channel 1 into gstRight. Any other channel value builds
    ''' nothing and returns an empty string. On success, szStimName receives the final szStimFile of
    ''' the channel record.
    ''' </summary>
    Public Function CreateStimulus(ByRef lCh As Integer, ByVal szCondition As String, ByRef sIPOff As Double, ByRef sAITD As Double, _
         ByRef sBITD As Double, ByRef sAAmpL As Double, ByRef sAAmpR As Double, _
         ByRef sBAmpL As Double, ByRef sBAmpR As Double, ByRef szStimName As String) As String

        Dim astimParams() As clsSTIMULUS = Nothing

        Dim lPiDur As Integer
        Dim szError As String

        ' This is the number of pulse periods in the stimulus. For example, glStimLength 300 and
        ' gsIPI 1000 give 1000*300/1000 = 300 periods. Assigning the result to an Integer rounds
        ' away any fraction.
        lPiDur = Val(1000 * glStimLength / gsIPI)

        'Beide Kanäle
        'Linkes Ohr berechnen
        Select Case lCh
            ' The left branch and the right branch (Case 1) run the same steps against different
            ' globals. A change to one branch usually needs the same change in the other.
            Case 0
                With gstLeft
                    .szStimFile = szStimName
                    .freqPar = gfreqParL
                    ' Offsets and fades are stored as counts of sTimeBase ticks. Fades are
                    ' multiplied by 1000 first. For example, gsFadeIn 0.05 with sTimeBase 2.5
                    ' gives 50/2.5 = 20 ticks. Math.Round rounds halves to even.
                    .lOffset = CInt(Math.Round(glOffsetL / .sTimeBase))
                    .lFadeIn = CInt(Math.Round(gsFadeIn * 1000.0# / .sTimeBase))
                    .lFadeOut = CInt(Math.Round(gsFadeOut * 1000.0# / .sTimeBase))

                    'neuer stimulus
                    szError = NewStimulus(gstLeft)
                    If Len(szError) Then GoTo CreateStimulus_Error
                    frmMain.SetStatus("Stimulus for the left ear.")
                    frmMain.SetOutputStatus(lCh, frmMain.OUTPUTSTATUS.Calculating)

                    'Erstellung der Impulsfolge
                    Dim lElNum As Integer       'Electrodennummer
                    Dim lPuiTot As Integer      'Elekrodendauer insgesamt

                    ' Slots 0 and 1 hold electrode A and electrode B for the left ear.
                    ReDim Preserve astimParams(1)
                    lPuiTot = 0

                    '--- elektrode A ---
                    astimParams(0) = New clsSTIMULUS
                    With astimParams(0)
                        .sAmp = CSng(sAAmpL)          'Amplitude
                        .lElectrode = glAElL      'Electrodennummer Word
                        ' Electrode numbers are 1-based, but the freqPar index is 0-based.
                        ' Electrode 1 therefore reads freqPar(0). An electrode number of 0 would
                        ' index -1 and fail.
                        lElNum = .lElectrode - 1  'Electrodennummer für Range
                        .lRange = gstLeft.freqPar(lElNum).lRange    'Range
                        ' The phase duration is converted to ticks. Each electrode's ticks are
                        ' summed into lPuiTot for the fit check below.
                        .lPhDur = CInt(Math.Round(gstLeft.freqPar(lElNum).lPhDur / gstLeft.sTimeBase))
                        lPuiTot = lPuiTot + .lPhDur     'Gesamtdauer des Impulses
                    End With

                    '--- elektrode B ---
                    astimParams(1) = New clsSTIMULUS
                    With astimParams(1)
                        .sAmp = CSng(sBAmpL)          'Amplitude
                        .lElectrode = glBElL      'Electrodennummer Word
                        lElNum = .lElectrode - 1  'Electrodennummer für Range
                        .lRange = gstLeft.freqPar(lElNum).lRange    'Range
                        .lPhDur = CInt(Math.Round(gstLeft.freqPar(lElNum).lPhDur / gstLeft.sTimeBase))
                        lPuiTot = lPuiTot + .lPhDur     'Gesamtdauer des Impulses
                    End With

                    ' Each phase sum is counted twice, and 2 ticks are added. For example, phases
                    ' of 10 and 12 ticks give 2*22+2 = 46. With gsIPI 1000 and sTimeBase 2.5, the
                    ' period is 400 ticks, so 46 fits and no question is asked.
                    lPuiTot = 2 * lPuiTot + 2
                    If lPuiTot > Math.Round(gsIPI / gstLeft.sTimeBase) Then
                        ' A period that is too short only triggers a question. If the user answers
                        ' Yes, the build continues with the longer stimulus. DefaultButton2 makes
                        ' No the preselected answer.
                        If (MsgBox("The number of electrodes does not fit in the pulse period." + vbCrLf + "The stimulus will be longer than the given stimulus length." + vbCrLf + vbCrLf + "Do you want to continue?", _
                                   MsgBoxStyle.YesNo Or MsgBoxStyle.Critical Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, "Left channel") = MsgBoxResult.No) Then
                            frmMain.SetStatus("Stimulation canceled.")
                            szError = "Electrodes does not fit in the pulse period."
                            GoTo CreateStimulus_Error
                        End If
                    End If

                    '3 interpulse interval
                    szError = MatlabStimulus("AppendMultiPulseTrain", astimParams, lPiDur, Math.Round(gsIPI / gstLeft.sTimeBase), "[" & Proc.TStr(Math.Round(sAITD / gstLeft.sTimeBase)) & ", " & Proc.TStr(Math.Round(sBITD / gstLeft.sTimeBase)) & "]", Math.Round(glOffsetL / gstLeft.sTimeBase), szCondition, Math.Round(sIPOff / gstLeft.sTimeBase))
                    If Len(szError) Then GoTo CreateStimulus_Error

                    'console beschreiben
                    szError = AssembleStimulus(gblnShowStimulus)
                    If Len(szError) Then GoTo CreateStimulus_Error
                    frmMain.SetOutputStatus(0, frmMain.OUTPUTSTATUS.Off)
                    ' The name is copied back from the channel record so the caller holds the name
                    ' that was actually written.
                    szStimName = gstLeft.szStimFile

                    ' The stimulus is closed here on success. The error label also closes it, so
                    ' every path through Case 0 ends with CloseStimulus.
                    CloseStimulus()

                End With

            Case 1
                'rechtes Ohr berechnen
                With gstRight
                    ' Same sequence as the left channel, using the right-ear globals gstRight,
                    ' gfreqParR, glOffsetR and the electrodes glAElR and glBElR.
                    .szStimFile = szStimName
                    .freqPar = gfreqParR
                    .lOffset = CInt(Math.Round(glOffsetR / .sTimeBase))
                    .lFadeIn = CInt(Math.Round(gsFadeIn * 1000.0# / .sTimeBase))
                    .lFadeOut = CInt(Math.Round(gsFadeOut * 1000.0# / .sTimeBase))

                    'neuer stimulus
                    szError = NewStimulus(gstRight)
                    If Len(szError) Then GoTo CreateStimulus_Error
                    frmMain.SetStatus("Stimulus for the right ear.")
                    frmMain.SetOutputStatus(lCh, frmMain.OUTPUTSTATUS.Calculating)

                    'Erstellung der Impulsfolge
                    Dim lElNum As Integer       'Electrodennummer
                    Dim lPuiTot As Integer      'Elekrodendauer insgesamt

                    ' Electrodes A and B for the right ear go into slots 1 and 2.
                    ReDim Preserve astimParams(2)
                    lPuiTot = 0

                    '--- elektrode A ---
                    astimParams(1) = New clsSTIMULUS
                    With astimParams(1)
                        .sAmp = CSng(sAAmpR)      'Amplitude
                        .lElectrode = glAElR      'Electrodennummer Word
                        lElNum = .lElectrode - 1  'Electrodennummer für Range
                        .lRange = gstRight.freqPar(lElNum).lRange    'Range
                        .lPhDur = CInt(Math.Round(gstRight.freqPar(lElNum).lPhDur / gstRight.sTimeBase))
                        lPuiTot = lPuiTot + .lPhDur     'Gesamtdauer des Impulses
                    End With

                    '--- elektrode B ---
                    astimParams(2) = New clsSTIMULUS
                    With astimParams(2)
                        .sAmp = CSng(sBAmpR)          'Amplitude
                        .lElectrode = glBElR      'Electrodennummer Word
                        lElNum = .lElectrode - 1  'Electrodennummer für Range
                        .lRange = gstRight.freqPar(lElNum).lRange    'Range
                        .lPhDur = CInt(Math.Round(gstRight.freqPar(lElNum).lPhDur / gstRight.sTimeBase))
                        lPuiTot = lPuiTot + .lPhDur     'Gesamtdauer des Impulses
                    End With

                    lPuiTot = 2 * lPuiTot + 2
                    ' The check is the same as for the left channel, measured against
                    ' gstRight.sTimeBase.
                    If lPuiTot > Math.Round(gsIPI / gstRight.sTimeBase) Then
                        If (MsgBox("The number of electrodes does not fit in the pulse period." + vbCrLf + "The stimulus will be longer than the given stimulus length." + vbCrLf + vbCrLf + "Do you want to continue?", _
                                   MsgBoxStyle.YesNo Or MsgBoxStyle.Critical Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, "Right channel") = MsgBoxResult.No) Then
                            frmMain.SetStatus("Stimulation canceled.")
                            szError = "Electrodes does not fit in the pulse period."
                            GoTo CreateStimulus_Error
                        End If
                    End If

                    '3 interpulse interval
                    szError = MatlabStimulus("AppendMultiPulseTrain", astimParams, lPiDur, Math.Round(gsIPI / gstRight.sTimeBase), "[" & Proc.TStr(Math.Round(sAITD / gstRight.sTimeBase)) & ", " & Proc.TStr(Math.Round(sBITD / gstRight.sTimeBase)) & "]", Math.Round(glOffsetR / gstRight.sTimeBase), szCondition, Math.Round(sIPOff / gstRight.sTimeBase))
                    If Len(szError) Then GoTo CreateStimulus_Error

                    'console beschreiben
                    szError = AssembleStimulus(gblnShowStimulus)
                    If Len(szError) Then GoTo CreateStimulus_Error
                    frmMain.SetOutputStatus(lCh, frmMain.OUTPUTSTATUS.Off)
                    szStimName = gstRight.szStimFile

                    CloseStimulus()

                End With

        End Select

        ' An empty return value means success to CreateStimSequence, which tests only the length
        ' of the result.
        CreateStimulus = ""

        Exit Function

' CloseStimulus runs even when NewStimulus itself failed.
CreateStimulus_Error:
        CloseStimulus()
        ' The returned text starts with the channel number so the caller can tell which ear
        ' failed.
        CreateStimulus = "CreateStimulus, Channel " & Proc.TStr(lCh) & ": " & szError

        Exit Function

    End Function

    ''' <summary>
    ''' Fills the four ByRef names: target left and right, plus the reference left and right. The
    ''' return value is empty on success. Otherwise it is an error text from CreateStimulus,
    ''' "SkipItem", or "Experiment Canceled". For a glExpType other than 0, 1 or 2, the names stay
    ''' unchanged and the result is empty.
    ''' </summary>
    Public Function CreateStimSequence(ByVal lRow As Integer, ByRef szLeft As String, ByRef szRight As String, ByRef szLeftref As String, ByRef szRightref As String) As String


        Dim szError As String

        Select Case glExpType
            ' Type 0 takes fixed values from the row. The ITD goes only to the ear named in
            ' CHANNEL.
            Case 0

                Dim lCh As Integer, szCondition As String, sIPOff As Double, sAAmpL As Double
                Dim sAAmpR As Double, sBAmpL As Double, sBAmpR As Double
                Dim sAITD As Double, sBITD As Double


                With ItemList
                    szCondition = UCase(.Item(lRow, "CONDITION"))
                    sIPOff = Val(.Item(lRow, "IP OFFSET"))
                    sAITD = Val(.Item(lRow, "A ITD"))
                    sBITD = Val(.Item(lRow, "B ITD"))
                    sAAmpL = Val(.Item(lRow, "A AMP L"))
                    sAAmpR = Val(.Item(lRow, "A AMP R"))
                    sBAmpL = Val(.Item(lRow, "B AMP L"))
                    sBAmpR = Val(.Item(lRow, "B AMP R"))
                    lCh = CInt(Val(.Item(lRow, "CHANNEL")))
                End With

                'bei adaptivem verfahren idar => Stimulus Ref
                szLeftref = CreateStimFileName(0, szCondition, sIPOff, 0.0#, 0.0#, sAAmpL, sAAmpR, sBAmpL, sBAmpR)
                If Not CheckStimulationFile(szLeftref) Then

                    szError = CreateStimulus(0, szCondition, sIPOff, 0.0#, 0.0#, sAAmpL, sAAmpR, sBAmpL, sBAmpR, szLeftref)
                    If Len(szError) Then GoTo CreateStimSequence_Error
                End If


                szRightref = CreateStimFileName(1, szCondition, sIPOff, 0.0#, 0.0#, sAAmpL, sAAmpR, sBAmpL, sBAmpR)
                If Not CheckStimulationFile(szRightref) Then

                    szError = CreateStimulus(1, szCondition, sIPOff, 0.0#, 0.0#, sAAmpL, sAAmpR, sBAmpL, sBAmpR, szRightref)
                    If Len(szError) Then GoTo CreateStimSequence_Error
                End If

                ' Only the CHANNEL ear gets a file with ITDs. The other ear reuses its zero-ITD
                ' reference file. A CHANNEL value other than 0 or 1 leaves szLeft and szRight
                ' unchanged.
                Select Case lCh
                    Case 0
                        szLeft = CreateStimFileName(lCh, szCondition, sIPOff, sAITD, sBITD, sAAmpL, sAAmpR, sBAmpL, sBAmpR)
                        If Not CheckStimulationFile(szLeft) Then

                            szError = CreateStimulus(lCh, szCondition, sIPOff, sAITD, sBITD, sAAmpL, sAAmpR, sBAmpL, sBAmpR, szLeft)
                            If Len(szError) Then GoTo CreateStimSequence_Error
                        End If

                        szRight = szRightref
                    Case 1

                        szRight = CreateStimFileName(lCh, szCondition, sIPOff, sAITD, sBITD, sAAmpL, sAAmpR, sBAmpL, sBAmpR)
                        If Not CheckStimulationFile(szRight) Then
                            szError = CreateStimulus(lCh, szCondition, sIPOff, sAITD, sBITD, sAAmpL, sAAmpR, sBAmpL, sBAmpR, szRight)
                            If Len(szError) Then GoTo CreateStimSequence_Error
                        End If

                        szLeft = szLeftref
                End Select

            ' Type 1 is an amplitude staircase. AMPS holds one bracketed group "[AL AR BL BR]" per
            ' trial, and RESPONSES holds the space-separated answers. After each update, AMPS
            ' holds one more group than there are responses.
            Case 1

                Dim szRefCondition As String
                Dim szCondition As String, sIPOff As Double, sAAmpL As Double
                Dim sAAmpR As Double, sBAmpL As Double, sBAmpR As Double
                Dim sStepDR(3) As Double, sThr(3) As Double, sMCL(3) As Double
                Dim lDecisionRule As Integer
                Dim szListParts() As String
                Dim sStepSize As Double
                Dim lReCount As Long
                Dim strTemp As String
                Dim szAmps() As String, lRespNum As Integer, szResponse() As String
                Dim i As Integer, szTurnarounds() As String

                With ItemList
                    szRefCondition = UCase(.Item(lRow, "REF. CONDITION"))

                    szCondition = UCase(.Item(lRow, "TARGET CONDITION"))
                    sIPOff = Val(.Item(lRow, "IP OFFSET"))
                    sAAmpL = Val(.Item(lRow, "A START AMP L"))
                    sAAmpR = Val(.Item(lRow, "A START AMP R"))
                    sBAmpL = Val(.Item(lRow, "B START AMP L"))
                    sBAmpR = Val(.Item(lRow, "B START AMP R"))
                    lDecisionRule = CInt(Val(.Item(lRow, "DEC. RULE")))

                    ' On the first trial the start amplitudes become the first AMPS group, and no
                    ' step is applied.
                    If Len(.Item(lRow, "AMPS")) = 0 Or Len(.Item(lRow, "RESPONSES")) = 0 Then
                        'Startamplituden entnehmen
                        sAAmpL = Val(.Item(lRow, "A START AMP L"))
                        sAAmpR = Val(.Item(lRow, "A START AMP R"))
                        sBAmpL = Val(.Item(lRow, "B START AMP L"))
                        sBAmpR = Val(.Item(lRow, "B START AMP R"))
                        .Item(lRow, "AMPS") = "[" & sAAmpL.ToString & " " & sAAmpR.ToString & " " & sBAmpL.ToString & " " & sBAmpR.ToString & "]"

                    Else
                        'Liste entsprechend letztem Durchgang
                        szListParts = Split(.Item(lRow, "AMPS"), "] [")
                        szResponse = Split(.Item(lRow, "RESPONSES"))
                        'Doppelte info in RESPONSE-Liste => erster eintrag entfernen
                        If UBound(szListParts) > UBound(szResponse) Then
                            ReDim Preserve szListParts(UBound(szResponse))
                            strTemp = szListParts(0)
                            If UBound(szListParts) > 0 Then
                                For i = 1 To UBound(szListParts)
                                    strTemp = strTemp & "] [" & szListParts(i)
                                Next
                            End If
                            .Item(lRow, "AMPS") = strTemp & "]"
                        End If

                        ' The newest group must contain four space-separated values. Only the
                        ' outer brackets are stripped before Val reads them.
                        szAmps = Split(szListParts(UBound(szListParts)), " ")
                        sAAmpL = Val(szAmps(0).Replace("[", ""))
                        sAAmpR = Val(szAmps(1))
                        sBAmpL = Val(szAmps(2))
                        sBAmpR = Val(szAmps(3).Replace("]", ""))

                        'Turnarounds
                        sStepSize = glStepSizeBegin       'Anfangstepsize

                        ' Änderung der Stepsize, abhängig von der Zahl der Umkehrungen.
                        If Len(.Item(lRow, "TURNAROUNDS")) > 0 Then
                            szTurnarounds = Split(.Item(lRow, "TURNAROUNDS"), "] ")
                            sStepSize = glStepSizeBegin * gsStepSizeFactor ^ (UBound(szTurnarounds) + 1)
                            If sStepSize < glStepSizeEnd Then sStepSize = glStepSizeEnd
                        End If

                        ' Konversion der Stepsize in [uA]
                        sStepDR(0) = ConvertStepSize(sStepSize, glAElL, Implant.EARTYPE.LEFT)
                        sStepDR(1) = ConvertStepSize(sStepSize, glAElR, Implant.EARTYPE.RIGHT)
                        sStepDR(2) = ConvertStepSize(sStepSize, glBElL, Implant.EARTYPE.LEFT)
                        sStepDR(3) = ConvertStepSize(sStepSize, glBElR, Implant.EARTYPE.RIGHT)

                        ' Amplitude modifizieren
                        lDecisionRule = CInt(Val(.Item(lRow, "DEC. RULE")))

                        ' CDbl raises an exception on a response that is not numeric.
                        If CDbl(szResponse(UBound(szResponse))) = lDecisionRule Then
                            ' Wenn letzte Antwort gleich der Decision Rule
                            ' Zählen der Antworten in der Liste, die der Decision Rule entsprechen
                            ' vom letzten Eintrag zurückverfolgen bis Antwort der DR sich ändert.

                            i = 0
                            ' lRespNum runs from -UBound up to 0, so szResponse(-lRespNum) walks
                            ' from the last entry back to the first. The loop counts the trailing
                            ' run of answers equal to the rule. For example, "1 0 1 1" with rule 1
                            ' gives a run of 2.
                            For lRespNum = -UBound(szResponse) To LBound(szResponse)
                                If CDbl(szResponse(-lRespNum)) = lDecisionRule Then
                                    i = i + 1
                                Else
                                    Exit For
                                End If
                            Next

                            ' Prüfen, ob Liste mit Schema abgearbeitet ist.
                            ' 3down1up -> Zählliste Anzahl / 4 = ganzzahlig?
                            ' The step is applied only when that run is a whole multiple of
                            ' gconstExp(13). With a value of 3, runs of 3 and 6 move the amplitudes
                            ' and a run of 4 does not. The setting must be non-zero, because
                            ' integer Mod by zero raises an exception.
                            lReCount = i Mod CInt(Val(gconstExp(13).varValue))
                            If lReCount = 0 Then
                                ' Schwierigkeit
                                If lDecisionRule = 0 Then 'links
                                    sAAmpL = sAAmpL - sStepDR(0)
                                    sAAmpR = sAAmpR - sStepDR(1)
                                    sBAmpL = sBAmpL - sStepDR(2)
                                    sBAmpR = sBAmpR - sStepDR(3)
                                ElseIf lDecisionRule = 1 Then
                                    sAAmpL = sAAmpL + sStepDR(0)
                                    sAAmpR = sAAmpR + sStepDR(1)
                                    sBAmpL = sBAmpL + sStepDR(2)
                                    sBAmpR = sBAmpR + sStepDR(3)
                                End If
                            End If

                        Else
                            'Antwort war falsch
                            If lDecisionRule = 0 Then
                                sAAmpL = sAAmpL + sStepDR(0)
                                sAAmpR = sAAmpR + sStepDR(1)
                                sBAmpL = sBAmpL + sStepDR(2)
                                sBAmpR = sBAmpR + sStepDR(3)
                            ElseIf lDecisionRule = 1 Then
                                sAAmpL = sAAmpL - sStepDR(0)
                                sAAmpR = sAAmpR - sStepDR(1)
                                sBAmpL = sBAmpL - sStepDR(2)
                                sBAmpR = sBAmpR - sStepDR(3)
                            End If
                        End If

                        ' A new group is appended only when there are no more groups than
                        ' responses. This includes the case just trimmed. Values are rounded to
                        ' one decimal.
                        If UBound(szListParts) <= UBound(szResponse) Then .Item(lRow, "AMPS") = .Item(lRow, "AMPS") & " [" & Proc.TStr(Math.Round(sAAmpL, 1)) & " " & Proc.TStr(Math.Round(sAAmpR, 1)) & " " & Proc.TStr(Math.Round(sBAmpL, 1)) & " " & Proc.TStr(Math.Round(sBAmpR, 1)) & "]"

                        ItemList.SetOptimalColWidth()
                    End If

                    ' Condition "A" checks only the electrode-A amplitudes and "B" checks only the
                    ' electrode-B amplitudes. Any other condition checks all four. A value below
                    ' sTHR or above sMCL ends the item through the level-range label. This check
                    ' also runs on the first trial.
                    Select Case szCondition
                        Case "A"
                            sThr(0) = gfreqParL(glAElL - 1).sTHR
                            sMCL(0) = gfreqParL(glAElL - 1).sMCL
                            sThr(1) = gfreqParR(glAElR - 1).sTHR
                            sMCL(1) = gfreqParR(glAElR - 1).sMCL
                            If (sAAmpL < sThr(0) Or sAAmpL > sMCL(0) Or sAAmpR < sThr(1) Or sAAmpR > sMCL(1)) Then
                                GoTo CreateStimSeqLevelRange_Error
                            End If
                        Case "B"
                            sThr(2) = gfreqParL(glBElL - 1).sTHR
                            sMCL(2) = gfreqParL(glBElL - 1).sMCL
                            sThr(3) = gfreqParR(glBElR - 1).sTHR
                            sMCL(3) = gfreqParR(glBElR - 1).sMCL
                            If (sBAmpL < sThr(2) Or sBAmpL > sMCL(2) Or sBAmpR < sThr(3) Or sBAmpR > sMCL(3)) Then
                                GoTo CreateStimSeqLevelRange_Error
                            End If
                        Case Else
                            sThr(0) = gfreqParL(glAElL - 1).sTHR
                            sMCL(0) = gfreqParL(glAElL - 1).sMCL
                            sThr(1) = gfreqParR(glAElR - 1).sTHR
                            sMCL(1) = gfreqParR(glAElR - 1).sMCL
                            sThr(2) = gfreqParL(glBElL - 1).sTHR
                            sMCL(2) = gfreqParL(glBElL - 1).sMCL
                            sThr(3) = gfreqParR(glBElR - 1).sTHR
                            sMCL(3) = gfreqParR(glBElR - 1).sMCL
                            If (sAAmpL < sThr(0) Or sAAmpL > sMCL(0) Or sAAmpR < sThr(1) Or sAAmpR > sMCL(1)) Or (sBAmpL < sThr(2) Or sBAmpL > sMCL(2) Or sBAmpR < sThr(3) Or sBAmpR > sMCL(3)) Then
                                GoTo CreateStimSeqLevelRange_Error
                            End If
                    End Select

                End With

                'bei adaptivem verfahren idar => Stimulus Ref
                szLeftref = CreateStimFileName(0, szRefCondition, 0.0#, 0.0#, 0.0#, glArefAmpL, glArefAmpR, glBrefAmpL, glBrefAmpR)
                If Not CheckStimulationFile(szLeftref) Then
                    szError = CreateStimulus(0, szRefCondition, 0.0#, 0.0#, 0.0#, glArefAmpL, glArefAmpR, glBrefAmpL, glBrefAmpR, szLeftref)
                    If Len(szError) Then GoTo CreateStimSequence_Error
                End If


                szRightref = CreateStimFileName(1, szRefCondition, 0.0#, 0.0#, 0.0#, glArefAmpL, glArefAmpR, glBrefAmpL, glBrefAmpR)
                If Not CheckStimulationFile(szRightref) Then
                    szError = CreateStimulus(1, szRefCondition, 0.0#, 0.0#, 0.0#, glArefAmpL, glArefAmpR, glBrefAmpL, glBrefAmpR, szRightref)
                    If Len(szError) Then GoTo CreateStimSequence_Error
                End If


                ' Both target files use the updated amplitudes and zero ITDs.
                szLeft = CreateStimFileName(0, szCondition, sIPOff, 0.0#, 0.0#, sAAmpL, sAAmpR, sBAmpL, sBAmpR)
                If Not CheckStimulationFile(szLeft) Then
                    szError = CreateStimulus(0, szCondition, sIPOff, 0.0#, 0.0#, sAAmpL, sAAmpR, sBAmpL, sBAmpR, szLeft)
                    If Len(szError) Then GoTo CreateStimSequence_Error
                End If


                szRight = CreateStimFileName(1, szCondition, sIPOff, 0.0#, 0.0#, sAAmpL, sAAmpR, sBAmpL, sBAmpR)
                If Not CheckStimulationFile(szRight) Then
                    szError = CreateStimulus(1, szCondition, sIPOff, 0.0#, 0.0#, sAAmpL, sAAmpR, sBAmpL, sBAmpR, szRight)
                    If Len(szError) Then GoTo CreateStimSequence_Error
                End If

            ' Type 2 is an ITD staircase with fixed amplitudes. ALL ITDS holds one value per
            ' trial, and CORRECT holds 1 for a correct answer.
            Case 2

                Dim szCondition As String, sIPOff As Double, sAAmpL As Double
                Dim sAAmpR As Double, sBAmpL As Double, sBAmpR As Double
                Dim sITD As Double
                Dim sStepSize As Double
                Dim lReCount As Long
                Dim strTemp As String
                Dim szItd() As String, szCorrect() As String, lRespNum As Integer
                Dim i As Integer, szTurnarounds() As String

                With ItemList
                    szCondition = UCase(.Item(lRow, "TARGET CONDITION"))
                    sIPOff = Val(.Item(lRow, "IP OFFSET"))
                    sAAmpL = Val(.Item(lRow, "A AMP L"))
                    sAAmpR = Val(.Item(lRow, "A AMP R"))
                    sBAmpL = Val(.Item(lRow, "B AMP L"))
                    sBAmpR = Val(.Item(lRow, "B AMP R"))


                    ' On the first trial the ITD starts at gsStartITD, and no step is applied.
                    If Len(.Item(lRow, "ALL ITDS")) = 0 Or Len(.Item(lRow, "CORRECT")) = 0 Then
                        'Startamplituden entnehmen
                        sITD = gsStartITD
                        .Item(lRow, "ALL ITDS") = CStr(sITD)
                    Else
                        'Liste entsprechend letztem Durchgang
                        szItd = Split(.Item(lRow, "ALL ITDS"), " ")
                        szCorrect = Split(.Item(lRow, "CORRECT"), " ")
                        'Doppelte info in RESPONSE-Liste => erster eintrag entfernen
                        If UBound(szItd) > UBound(szCorrect) Then
                            ReDim Preserve szItd(UBound(szCorrect))
                            strTemp = szItd(0)
                            If UBound(szItd) > 0 Then
                                For i = 1 To UBound(szItd)
                                    strTemp = strTemp & " " & szItd(i)
                                Next
                            End If
                            .Item(lRow, "ALL ITDS") = strTemp
                        End If

                        sITD = Val(szItd(UBound(szItd)))

                        sStepSize = glStepSizeBegin       'Anfangstepsize

                        ' Änderung der Stepsize, abhängig von der Zahl der Umkehrungen.
                        If Len(.Item(lRow, "TURNAROUNDS")) > 0 Then
                            ' Here turnarounds are counted by splitting on single spaces. Type 1
                            ' splits on "] " instead.
                            szTurnarounds = Split(.Item(lRow, "TURNAROUNDS"), " ")
                            sStepSize = glStepSizeBegin * gsStepSizeFactor ^ (UBound(szTurnarounds) + 1)
                            If sStepSize < glStepSizeEnd Then sStepSize = glStepSizeEnd
                        End If

                        ' Amplitude modifizieren
                        If Val(szCorrect(UBound(szCorrect))) = 1 Then
                            ' Wenn letzte Antwort gleich der Decision Rule (RICHTIG)
                            ' Zählen der Antworten in der Liste, die der Decision Rule entsprechen
                            ' vom letzten Eintrag zurückverfolgen bis Antwort der DR sich ändert.

                            i = 0
                            ' Counts the trailing run of correct answers, walking backward as in
                            ' type 1.
                            For lRespNum = -UBound(szCorrect) To LBound(szCorrect)
                                If Val(szCorrect(-lRespNum)) = 1 Then
                                    i = i + 1
                                Else
                                    Exit For
                                End If
                            Next

                            ' Prüfen, ob Liste mit Schema abgearbeitet ist.
                            ' 3down1up -> Zählliste Anzahl / 4 = ganzzahlig?
                            lReCount = i Mod CInt(Val(gconstExp(13).varValue))
                            If lReCount = 0 Then
                                ' Schwierigkeit erhöhen!
                                sITD = sITD - sStepSize
                            End If
                        Else

                            'Antwort war falsch
                            sITD = sITD + sStepSize

                        End If

                        ' The ITD never goes below 0. For example, 30 minus a step of 50 becomes
                        ' 0.
                        If sITD < 0 Then sITD = 0

                        If UBound(szItd) <= UBound(szCorrect) Then .Item(lRow, "ALL ITDS") = .Item(lRow, "ALL ITDS") & " " & Proc.TStr(sITD)

                        ItemList.SetOptimalColWidth()
                    End If

                    ' An ITD above gsTerminateITD ends the item instead of building files.
                    ' Reaching the limit exactly is still allowed.
                    If sITD > gsTerminateITD Then GoTo CreateStimSeqITDRange_Error


                End With

                'bei adaptivem verfahren idar => Stimulus Ref
                szLeftref = CreateStimFileName(0, szCondition, sIPOff, 0.0#, 0.0#, sAAmpL, sAAmpR, sBAmpL, sBAmpR)
                If Not CheckStimulationFile(szLeftref) Then
                    szError = CreateStimulus(0, szCondition, sIPOff, 0.0#, 0.0#, sAAmpL, sAAmpR, sBAmpL, sBAmpR, szLeftref)
                    If Len(szError) Then GoTo CreateStimSequence_Error
                End If


                szRightref = CreateStimFileName(1, szCondition, sIPOff, 0.0#, 0.0#, sAAmpL, sAAmpR, sBAmpL, sBAmpR)
                If Not CheckStimulationFile(szRightref) Then
                    szError = CreateStimulus(1, szCondition, sIPOff, 0.0#, 0.0#, sAAmpL, sAAmpR, sBAmpL, sBAmpR, szRightref)
                    If Len(szError) Then GoTo CreateStimSequence_Error
                End If


                szLeft = CreateStimFileName(0, szCondition, sIPOff, sITD, sITD, sAAmpL, sAAmpR, sBAmpL, sBAmpR)
                If Not CheckStimulationFile(szLeft) Then
                    szError = CreateStimulus(0, szCondition, sIPOff, sITD, sITD, sAAmpL, sAAmpR, sBAmpL, sBAmpR, szLeft)
                    If Len(szError) Then GoTo CreateStimSequence_Error
                End If


                szRight = CreateStimFileName(1, szCondition, sIPOff, sITD, sITD, sAAmpL, sAAmpR, sBAmpL, sBAmpR)
                If Not CheckStimulationFile(szRight) Then
                    szError = CreateStimulus(1, szCondition, sIPOff, sITD, sITD, sAAmpL, sAAmpR, sBAmpL, sBAmpR, szRight)
                    If Len(szError) Then GoTo CreateStimSequence_Error
                End If

        End Select

        CreateStimSequence = ""

        Exit Function

' The text from CreateStimulus already names the channel, so it is passed on unchanged.
CreateStimSequence_Error:
        CreateStimSequence = szError

        Exit Function

' Marks the row's description with a warning, then continues to the shared item-end steps.
CreateStimSeqLevelRange_Error:
        ' Es gab leider ein Error
        ' Das Item wird abeschlossen, wenn die geforderte Range weit öfter als gestattet überschritten worden ist
        ItemList.Item(lRow, "DESCRIPTION") = "!!! WARNING: Level(s) out of Range!!! " & ItemList.Item(lRow, "DESCRIPTION")
        GoTo CreateStimSeq_ItemEnd

' Falls through directly into CreateStimSeq_ItemEnd.
CreateStimSeqITDRange_Error:
        ' Es gab leider ein Error
        ' Das Item wird abeschlossen, wenn die geforderte Range weit öfter als gestattet überschritten worden ist
        ItemList.Item(lRow, "DESCRIPTION") = "!!! WARNING: ITD out of Range!!! " & ItemList.Item(lRow, "DESCRIPTION")

' The item is closed as FinishedError with THR and STD cleared. No stimulus names are set on this
' path.
CreateStimSeq_ItemEnd:

        With ItemList
            .Item(lRow, "THR") = ""
            .Item(lRow, "STD") = ""

            .ItemStatus(lRow, "") = clsItemList.Status.FinishedError
            .SetOptimalColWidth()
        End With


        frmExp.ShowNextScreen("Nächster Ton...", Color.Black)

        ' When gblnCancel is set, the result is "Experiment Canceled". In the normal case it is
        ' "SkipItem", so the caller can move on to the next row.
        If gblnCancel Then
            CreateStimSequence = "Experiment Canceled"
        ElseIf szError = Keys.Escape Then
            CreateStimSequence = "Experiment Canceled"
        Else
            CreateStimSequence = "SkipItem"
        End If

        Exit Function

    End Function

    ''' <summary>
    ''' Converts a step given as a percentage of the dynamic range (MCL minus THR) into amplitude
    ''' units. The electrode number is 1-based. An Ear value other than LEFT or RIGHT leaves both
    ''' limits at 0, so the result is 0.
    ''' </summary>
    Private Function ConvertStepSize(ByVal sStepDR As Double, ByVal lElectrode As Long, ByVal Ear As Implant.EARTYPE) As Double

        Dim sThr As Double, sMCL As Double

        Select Case Ear
            Case Implant.EARTYPE.LEFT
                sThr = gfreqParL(lElectrode - 1).sTHR
                sMCL = gfreqParL(lElectrode - 1).sMCL

            Case Implant.EARTYPE.RIGHT
                sThr = gfreqParR(lElectrode - 1).sTHR
                sMCL = gfreqParR(lElectrode - 1).sMCL
        End Select

        ' For example, a step of 5 with THR 100 and MCL 300 gives 5*200/100 = 10. The result is
        ' rounded to a whole number, with halves going to even.
        Return Math.Round((sStepDR * (sMCL - sThr)) / 100)

    End Function

End Module
