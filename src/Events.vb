''' <summary>
''' Configures and runs a two-interval stimulation experiment through callbacks that share
''' module-level globals. OnLoad fills the per-type arrays, the gconstExp and gvarExp tables and the
''' settings-form callbacks; OnCreateItemList expands the parsed variable arrays into ItemList rows
''' for the current glExpType; OnExpShow prepares frmExp for one type. Each played interval follows
''' one order: CreateStimSequence, LoadStimulationFile, both outputs set to Preload, a WaitHP delay,
''' StartStimulation, then WaitForReady. OnStartExperiment walks ItemList with NextItem, storing
''' responses as space-separated text in row columns and, for types 1 and 2, finding turnarounds in
''' those strings.
''' </summary>
Module Events


#Region "Callback Functions"



	''' <summary>
	''' Startup registration. The three experiment-type slots written here are indexed by the same
	''' number that OnExpShow receives as lType and that OnStartExperiment reads as glExpType, so a
	''' new type needs an entry in every g*Exp* array. The settings callbacks are registered only
	''' after both the constant and variable tables have been sized and filled.
	''' </summary>
	Sub OnLoad()
		'
		' ********************
		' Default Data Directories
		' ********************
		'
		'	Write all data directories you want to be displayed in the 
		'	Settings Form. (Settings -> Datadirectories) Add them in the
		'	format:
		'	Call DataDirectory.AddDir("Name of Datadirectory", "Path")
		'
		Call FWintern.DataDirectory.AddDir("Default data directory", "D:\Share")
		Call FWintern.DataDirectory.AddDir("my directory number 2", "C:\Windows")
		'
		' Any library constants or variables that uses
		' a value other than the default configuration
		' must be declared here at startup.
		'
		Call INISettings.SignalDefault(0, 1.0!, 2.0!, 3.0!, 4.0!, 5.0!, 6.0!, 20)
		' ********************
		' Experiment types
		' ********************
		' 2AFC, Discrimination
		gszExpTypeNames(0) = "Discrimination, Classic"
		' glExpAFC is the number of response alternatives: OnExpShow sizes its button and key
		' arrays to glExpAFC - 1, and the trial loops accept only responses 0 to glExpAFC - 1, so
		' 2 here means responses 0 and 1.
		glExpAFC(0) = 2
		glExpIFC(0) = 2
		' glExpMode, glExpAFC and glExpIFC are passed in that order to frmExp.Init by OnExpShow;
		' type 1 uses mode 3 while types 0 and 2 use mode 0.
		glExpMode(0) = 0
		' OnExpShow splits this text on ';' into one label per alternative, here two labels at
		' indexes 0 and 1, matching glExpAFC of 2.
		gszExpResponseNames(0) = "Links;Rechts"
		' The request text is shown by OnExpShow and again at the start of OnStartExperiment,
		' looked up by the same type index.
		gszExpRequestText(0) = "War der zweite Ton links oder rechts vom ersten Ton?"
		' ALB, Loudness balancing
		gszExpTypeNames(1) = "Adaptive Loudness Balancing"
		glExpAFC(1) = 2
		glExpIFC(1) = 2
		glExpMode(1) = 3
		' For type 1 the raw response is later flipped according to which stimulus was played
		' first (the RefTarget handling in OnStartExperiment), so these labels describe interval
		' order while the stored value does not.
		gszExpResponseNames(1) = "Erstes lauter;Zweites lauter"
		gszExpRequestText(1) = "Welcher Ton war lauter?"
		' Discrimination, Adaptive
		gszExpTypeNames(2) = "Discrimination, Adaptive"
		glExpAFC(2) = 2
		glExpIFC(2) = 2
		glExpMode(2) = 0
		gszExpResponseNames(2) = "Links;Rechts"
		gszExpRequestText(2) = "War der zweite Ton links oder rechts vom ersten Ton?"
		' ********************
		' Experimental constants
		' ********************
		ReDim gconstExp(13)
		With gconstExp(0)
			.szName = "Stimulus Pulse Period"
			.szDescription = "Sets the pulse period for electrode pairs A and B."
			.szUnit = "us"
			' OnDisconnect writes back exactly this combination and OnConnect writes this
			' combination plus vfStatic, so any change here has to be mirrored in both of them.
			.Flags = VariableFlags.vfEnabled Or VariableFlags.vfNumeric Or VariableFlags.vfIntegerValue Or VariableFlags.vfNonExpValue Or VariableFlags.vfPositive
			' Constants take their defaults as text in varDefault, even numeric ones such as
			' "10000".
			.varDefault = "10000"
		End With
		With gconstExp(1)
			.szName = "Stimulus Duration"
			.szDescription = "Sets the duration of the stimulus. Offset is not included."
			.szUnit = "ms"
			.Flags = VariableFlags.vfEnabled Or VariableFlags.vfNumeric Or VariableFlags.vfIntegerValue Or VariableFlags.vfExpValue Or VariableFlags.vfDynrange Or VariableFlags.vfPositive
			.varDefault = "250"
			' Each constant that sets both dMin and dMax also carries vfDynrange in its flags;
			' entries that give only a lower bound (6 to 10) leave vfDynrange out.
			.dMin = 1
			.dMax = 1000
		End With
		With gconstExp(2)
			.szName = "Reference Pair B Electrode Left"
			.szDescription = "Sets the left electrode of reference electrode pair B."
			.szUnit = ""
			' Only entries 0 and 1 carry vfEnabled; the electrode entries carry a single electrode
			' flag and nothing else, left or right.
			.Flags = VariableFlags.vfElectrodeL
			.varDefault = "1"
		End With
		With gconstExp(3)
			.szName = "Reference Pair B Electrode Right"
			.szDescription = "Sets the right electrode of reference electrode pair B."
			.szUnit = ""
			.Flags = VariableFlags.vfElectrodeR
			.varDefault = "1"
		End With
		With gconstExp(4)
			.szName = "Amplitude Ref. Pair B Electrode Left"
			.szDescription = "Sets the amplitude of left electrode of reference electrode pair B."
			.szUnit = "CU"
			.Flags = VariableFlags.vfNumeric Or VariableFlags.vfIntegerValue Or VariableFlags.vfExpValue Or VariableFlags.vfDynrange Or VariableFlags.vfPositive
			.varDefault = "0"
			.dMin = 0
			.dMax = 127
		End With
		With gconstExp(5)
			.szName = "Amplitude Ref. Pair B Electrode Right"
			.szDescription = "Sets the amplitude of right electrode of reference electrode pair B."
			.szUnit = "CU"
			.Flags = VariableFlags.vfNumeric Or VariableFlags.vfIntegerValue Or VariableFlags.vfExpValue Or VariableFlags.vfDynrange Or VariableFlags.vfPositive
			.varDefault = "0"
			.dMin = 0
			.dMax = 127
		End With
		With gconstExp(6)
			.szName = "Number of Interleaved Items"
			.szDescription = "1: No interleaving; enter a high value like '1e9' to interleave all items"
			' Unlike its neighbours this entry omits vfNumeric and vfPositive, keeping only the
			' integer and experiment-value flags with a lower bound of 1 and no upper bound.
			.Flags = VariableFlags.vfIntegerValue Or VariableFlags.vfExpValue
			.dMin = 1
			.varDefault = "4"
		End With
		With gconstExp(7)
			.szName = "Turnarounds"
			.szDescription = "Sets the number of Turnarounds for every item."
			.Flags = VariableFlags.vfNumeric Or VariableFlags.vfIntegerValue Or VariableFlags.vfExpValue Or VariableFlags.vfPositive
			.dMin = 1
			.varDefault = "4"
		End With
		With gconstExp(8)
			.szName = "Turnarounds for Calculation"
			.szDescription = "Sets the number of Turnarounds used for threshold calculation. It is recommended to use an even number!"
			.Flags = VariableFlags.vfNumeric Or VariableFlags.vfIntegerValue Or VariableFlags.vfExpValue Or VariableFlags.vfPositive
			.dMin = 1
			.varDefault = "2"
		End With
		With gconstExp(9)
			.szName = "Initial Step Size"
			.szDescription = "Step size for adaptive procedure. (Initial value, will be decreased with Factor at every Turnaround.)"
			.szUnit = "% DR"
			.Flags = VariableFlags.vfNumeric
			.varDefault = "6"
			.dMin = 1
		End With
		With gconstExp(10)
			.szName = "Min. Step Size"
			.szDescription = "Minimal Step size for adaptive procedure. (Initial value will be decreased with Factor until it reaches Min. Step Size Value.)"
			.szUnit = "% DR"
			.Flags = VariableFlags.vfNumeric Or VariableFlags.vfExpValue Or VariableFlags.vfPositive
			.varDefault = "2"
			.dMin = 1
		End With
		With gconstExp(11)
			.szName = "Factor to decrease Step Size"
			.szDescription = "Initial value will be decreased with that Factor at every Turnaround. If value is '0' Step Size will jump to Min. Value after first Turnaround. If value is '1' Step Size will not deviate from Initial Step Size."
			.Flags = VariableFlags.vfNumeric Or VariableFlags.vfExpValue Or VariableFlags.vfDynrange Or VariableFlags.vfPositive
			' Bounds 0 and 1 frame the factor; the description spells out the two end cases, 0
			' jumping to the minimum and 1 keeping the initial step.
			.varDefault = "0.7"
			.dMin = 0
			.dMax = 1
		End With
		With gconstExp(12)
			.szName = "Terminate above"
			' Entry 12 sets only a name and flags; its description, unit, default and bounds keep
			' the values ReDim gave them.
			.Flags = VariableFlags.vfUnit Or VariableFlags.vfStatic
		End With
		With gconstExp(13)
			.szName = "N of N-down 1-up Rule"
			' OnStartExperiment type 2 reads this entry's varValue as N, both as the run length of
			' correct answers that counts as a step and as the number of earlier answers summed
			' after a wrong one.
			.szDescription = "Number of answers in a row (correct, or equal to the decision rule) after which the adaptive procedures take a step."
			.Flags = VariableFlags.vfNumeric Or VariableFlags.vfIntegerValue Or VariableFlags.vfExpValue Or VariableFlags.vfDynrange Or VariableFlags.vfPositive
			.varDefault = "2"
			.dMin = 1
			.dMax = 100
		End With
		' ********************
		' Experimental variables
		' ********************
		ReDim gvarExp(9)
		With gvarExp(0)
			.szName = "Reference Condition"
			' szUnit lists the allowed choices separated by ';'. OnCreateItemList compares
			' conditions against exactly "A", "B" and "AB", so these choices and vfUpperCase have
			' to stay in step with those literals.
			.szUnit = "A;B;AB"
			.Flags = VariableFlags.vfUpperCase
			.szDefault = "A"
			.szDescription = "Toggles between Single- and Multi-Electrode Stimulation in the reference condition. A: Pair A only; B: Pair B only; AB: Pairs A and B simultaneously."
		End With
		With gvarExp(1)
			.szName = "Target Condition"
			.szUnit = "A;B;AB"
			.Flags = VariableFlags.vfUpperCase
			.szDefault = "AB"
			.szDescription = "Toggles between Single- and Multi-Electrode Stimulation. A: Pair A only; B: Pair B only; AB: Pairs A and B simultaneously."
		End With
		With gvarExp(2)
			.szName = "Inter Pulse Offset"
			.szUnit = "us"
			.Flags = VariableFlags.vfNumeric Or VariableFlags.vfNonExpValue Or VariableFlags.vfPositive
			.szDefault = "5000"
			.szDescription = "Sets the pulse offset between electrodes A and B when both pairs a stimulated simultaneously."
		End With
		With gvarExp(3)
			.szName = "Pair A ITD"
			.szDescription = "Sets the ITDs for electrode pair A."
			.szUnit = "us"
			.Flags = VariableFlags.vfNumeric Or VariableFlags.vfExpValue Or VariableFlags.vfPositive
			.dMin = 0
			' Several values are given as one ';'-separated default, four ITDs here.
			.szDefault = "100;200;400;800"
		End With
		With gvarExp(4)
			.szName = "Pair B ITD"
			.szDescription = "Sets the ITDs for electrode pair B."
			.szUnit = "us"
			' The value 4 shifted left by 16 is ORed into bit 16 and up of the flag word; entries
			' 6, 7, 8 and 9 do the same with their own index, while entries 0 to 3 and 5 carry no
			' such value.
			.Flags = VariableFlags.vfNumeric Or VariableFlags.vfExpValue Or VariableFlags.vfPositive Or CType(4 << 16, VariableFlags)
			.dMin = 0
			.szDefault = "100;200;400;800"
		End With
		With gvarExp(5)
			.szName = "Pair A Amplitude Left"
			.szDescription = "Sets the left amplitude of electrode pair A."
			.szUnit = "CU or dB FS"
			.Flags = VariableFlags.vfNumeric Or VariableFlags.vfExpValue Or VariableFlags.vfDynrange Or VariableFlags.vfPositive
			.szDefault = "0"
			.dMin = 0
			.dMax = 127
		End With
		With gvarExp(6)
			.szName = "Pair A Amplitude Right"
			.szDescription = "Sets the right amplitude of electrode pair A."
			.szUnit = "CU or dB FS"
			.Flags = VariableFlags.vfNumeric Or VariableFlags.vfExpValue Or VariableFlags.vfDynrange Or VariableFlags.vfPositive Or CType(6 << 16, VariableFlags)
			.szDefault = "0"
			.dMin = 0
			.dMax = 127
		End With
		With gvarExp(7)
			.szName = "Pair B Amplitude Left"
			.szDescription = "Sets the left amplitude of electrode pair B."
			.szUnit = "CU or dB FS"
			.Flags = VariableFlags.vfNumeric Or VariableFlags.vfExpValue Or VariableFlags.vfDynrange Or VariableFlags.vfPositive Or CType(7 << 16, VariableFlags)
			.szDefault = "0"
			.dMin = 0
			.dMax = 127
		End With
		With gvarExp(8)
			.szName = "Pair B Amplitude Right"
			.szDescription = "Sets the right amplitude of electrode pair B."
			.szUnit = "CU or dB FS"
			.Flags = VariableFlags.vfNumeric Or VariableFlags.vfExpValue Or VariableFlags.vfDynrange Or VariableFlags.vfPositive Or CType(8 << 16, VariableFlags)
			.szDefault = "0"
			.dMin = 0
			.dMax = 127
		End With
		With gvarExp(9)
			.szName = "Decision Rule"
			' OnStartExperiment type 1 reads the DEC. RULE column through Val, rejects unfinished
			' rows whose value is below 0 or above 1, and compares each normalized response with
			' it.
			.szDescription = "Sets the decision rule for the corresponding adaptive sequence: '0': two consecutive responses of louder (lauter) cause the intensity of the stimulus to be decreased; '1': two consecutive responses of softer (leiser) cause the intensity of the stimulus to be increased."
			.szUnit = "0;1"
			.Flags = VariableFlags.vfNumeric Or VariableFlags.vfExpValue Or VariableFlags.vfDynrange Or VariableFlags.vfPositive Or CType(9 << 16, VariableFlags)
			.szDefault = "0"
			.dMin = 0
			.dMax = 1
		End With
		' ********************
		' Result list
		' ********************
		frmMain.SetResultList("Show Average Results;Show Response Distribution")
		' ********************
		' Register Settings incl. event functions
		' ********************
		frmSettings.SetOnSetCallback(AddressOf EventsSettings.OnSet)
		' Together with the OnSet registration just above, four EventsSettings handlers are handed
		' to frmSettings as delegates.
		frmSettings.SetOnLoadCallback(AddressOf EventsSettings.OnLoad)
		frmSettings.SetOnChangeCallback(AddressOf EventsSettings.OnChange)
		frmSettings.SetOnExpTypeCallback(AddressOf EventsSettings.OnExpTypeChange)
	End Sub
    ''' <summary>
    ''' Prepares frmExp for experiment type lType: Init with that type's mode, alternatives and
    ''' intervals, then response names, button spacings, keys and request text, and only then Show
    ''' and SetSize. If Init returns any text the message is shown and the form is neither
    ''' configured nor shown. lFlags goes straight to Init.
    ''' </summary>
    Public Sub OnExpShow(ByRef lType As Integer, ByRef rectPos As RECT, Optional ByRef lFlags As frmExp.EXPFLAGS = Nothing)
        Dim szError As String
        Dim szName() As String
        Dim lSpacings() As Integer
        ' Initialize experimental form
        szError = frmExp.Init(glExpMode(lType), glExpAFC(lType), glExpIFC(lType), lFlags)
        If Len(szError) Then
            MsgBox(szError, vbCritical)
            Exit Sub
        End If
        ' Set response names
        szName = Split(gszExpResponseNames(lType), ";")
        Call frmExp.SetResponseNames(szName)
        ' Set response buttons
        ReDim lSpacings(glExpAFC(lType) - 1)
        ' Types 0, 2 and 1 currently get the same spacings 6 and 7. Any other lType matches
        ' neither Select block, so zeros are passed to SetResponseButtons and SetResponseKeys is
        ' never called.
        Select Case lType
            Case 0, 2
                lSpacings(0) = 6
                lSpacings(1) = 7
            Case 1
                lSpacings(0) = 6
                lSpacings(1) = 7
        End Select
        Call frmExp.SetResponseButtons(lSpacings)
        ' Set response keys
        ReDim lSpacings(glExpAFC(lType) - 1)
        Select Case lType
            ' Types 0 and 2 map the two alternatives to NumPad4 and NumPad6, type 1 to NumPad1 and
            ' NumPad2; Keys.Add is passed for both remaining key parameters in either case.
            Case 0, 2
                lSpacings(0) = Keys.NumPad4
                lSpacings(1) = Keys.NumPad6
                Call frmExp.SetResponseKeys(lSpacings, Keys.Add, Keys.Add)
            Case 1
                lSpacings(0) = Keys.NumPad1
                lSpacings(1) = Keys.NumPad2
                Call frmExp.SetResponseKeys(lSpacings, Keys.Add, Keys.Add)
        End Select
        ' Set request text
        Call frmExp.SetRequestText(gszExpRequestText(lType), System.Drawing.Color.Empty)
        ' Display Form
        Call frmExp.Show()
        ' Position the form
        Call frmExp.SetSize(rectPos.Left, rectPos.Width, rectPos.Top, rectPos.Height)
    End Sub
    ''' <summary>
    ''' Rebuilds ItemList from the parsed global arrays for the current glExpType and returns 0 on
    ''' success, or 1 after a message box on any validation failure. The shared checks run before
    ''' the list is touched; type-specific checks run after .Clear(), so a type-specific failure
    ''' leaves the list empty while a shared failure leaves the old list in place.
    ''' </summary>
    Public Function OnCreateItemList() As Integer
        Dim lFirstError As Integer
        Dim lExp As Integer
        Dim lAITD As Integer
        Dim lAAMP As Integer
        Dim lIndex As Integer
        Dim i As Integer
        Dim szError As String
        ' Validation
        If IsNothing(gCondition) Then
            szError = "No conditions defined"
        ElseIf IsNothing(gIPOff) Then
            szError = "No inter pulse offset defined"
        ElseIf IsNothing(gAAmpL) Then
            szError = "No amplitudes for pair A defined"
        ElseIf IsNothing(gAAmpR) Then
            szError = "No amplitudes for pair A defined"
        ElseIf IsNothing(gBAmpL) Then
            szError = "No amplitudes for pair B defined"
        ElseIf IsNothing(gBAmpR) Then
            szError = "No amplitudes for pair B defined"
        ElseIf UBound(gAAmpL) <> UBound(gAAmpR) Then
            szError = "Number of left and right amplitudes for pair A not equal"
        ElseIf UBound(gAAmpL) <> UBound(gBAmpR) Then
            szError = "Number of the amplitudes for pairs A and B not equal"
        ElseIf UBound(gBAmpL) <> UBound(gBAmpR) Then
            szError = "Number of left and right amplitudes for pair B not equal"
        Else
            ' Clear the item list and rise item count
            With ItemList
                .Clear()
                ' A glExpType with no Case here leaves the cleared list empty and still returns 0.
                Select Case glExpType
                Case 0  'Experiment "Discrimination"
                    If IsNothing(gAITD) Then
                        szError = "No ITDs for pair A defined"
                        GoTo LExit
                    ElseIf IsNothing(gBITD) Then
                        szError = "No ITDs for pair B defined"
                        GoTo LExit
                    Else
                        lIndex = 0
                        For lExp = 0 To UBound(gCondition)
                            If gCondition(lExp) = "A" Or gCondition(lExp) = "B" Then
                                ' For single-pair conditions the ITD loop is outside the amplitude
                                ' loop. gBITD is read with the A-ITD index, so it needs at least
                                ' as many entries as gAITD; only its presence is checked.
                                For lAITD = 0 To UBound(gAITD)
                                    For lAAMP = 0 To UBound(gAAmpL)
                                        ' ItemCount is raised by two before the pair is written so
                                        ' both lIndex and lIndex + 1 exist. Example: with lIndex 4
                                        ' it becomes 6, rows 4 and 5 get CHANNEL "0" and "1", and
                                        ' lIndex ends at 6.
                                        .ItemCount = lIndex + 2
                                        .Item(lIndex, "INDEX") = TStr(lIndex + 1)
                                        .Item(lIndex, "CONDITION") = gCondition(lExp)
                                        ' IP OFFSET is fixed at "0" for A and B; only AB rows take
                                        ' values from gIPOff.
                                        .Item(lIndex, "IP OFFSET") = "0"
                                        .Item(lIndex, "B ITD") = TStr(gBITD(lAITD))
                                        .Item(lIndex, "A ITD") = TStr(gAITD(lAITD))
                                        .Item(lIndex, "A AMP L") = TStr(gAAmpL(lAAMP))
                                        .Item(lIndex, "A AMP R") = TStr(gAAmpR(lAAMP))
                                        .Item(lIndex, "B AMP L") = TStr(gBAmpL(lAAMP))
                                        .Item(lIndex, "B AMP R") = TStr(gBAmpR(lAAMP))
                                        ' Each parameter combination appears twice, identical
                                        ' except for CHANNEL; OnStartExperiment type 0 scores a
                                        ' trial by comparing the response with this column.
                                        .Item(lIndex, "CHANNEL") = "0"
                                        lIndex = lIndex + 1
                                        .Item(lIndex, "INDEX") = TStr(lIndex + 1)
                                        .Item(lIndex, "CONDITION") = gCondition(lExp)
                                        .Item(lIndex, "IP OFFSET") = "0"
                                        .Item(lIndex, "B ITD") = TStr(gBITD(lAITD))
                                        .Item(lIndex, "A ITD") = TStr(gAITD(lAITD))
                                        .Item(lIndex, "A AMP L") = TStr(gAAmpL(lAAMP))
                                        .Item(lIndex, "A AMP R") = TStr(gAAmpR(lAAMP))
                                        .Item(lIndex, "B AMP L") = TStr(gBAmpL(lAAMP))
                                        .Item(lIndex, "B AMP R") = TStr(gBAmpR(lAAMP))
                                        .Item(lIndex, "CHANNEL") = "1"
                                        lIndex = lIndex + 1
                                    Next
                                Next
                            ElseIf gCondition(lExp) = "AB" Then
                                ' For AB the nesting is amplitude, then ITD, then inter pulse
                                ' offset, each producing two rows. Example: 2 amplitudes, 4 ITDs
                                ' and 3 offsets give 2*4*3*2 = 48 rows for one AB condition,
                                ' against 4*2*2 = 16 for one A condition.
                                For lAAMP = 0 To UBound(gAAmpL)
                                    For lAITD = 0 To UBound(gAITD)
                                        For i = 0 To UBound(gIPOff)
                                            .ItemCount = lIndex + 2
                                            .Item(lIndex, "INDEX") = TStr(lIndex + 1)
                                            .Item(lIndex, "CONDITION") = gCondition(lExp)
                                            ' The offset is stored as held in gIPOff, without
                                            ' passing through TStr.
                                            .Item(lIndex, "IP OFFSET") = gIPOff(i)
                                            .Item(lIndex, "B ITD") = TStr(gBITD(lAITD))
                                            .Item(lIndex, "A ITD") = TStr(gAITD(lAITD))
                                            .Item(lIndex, "A AMP L") = TStr(gAAmpL(lAAMP))
                                            .Item(lIndex, "A AMP R") = TStr(gAAmpR(lAAMP))
                                            .Item(lIndex, "B AMP L") = TStr(gBAmpL(lAAMP))
                                            .Item(lIndex, "B AMP R") = TStr(gBAmpR(lAAMP))
                                            .Item(lIndex, "CHANNEL") = "0"
                                            lIndex = lIndex + 1
                                            .Item(lIndex, "INDEX") = TStr(lIndex + 1)
                                            .Item(lIndex, "CONDITION") = gCondition(lExp)
                                            .Item(lIndex, "IP OFFSET") = gIPOff(i)
                                            .Item(lIndex, "B ITD") = TStr(gBITD(lAITD))
                                            .Item(lIndex, "A ITD") = TStr(gAITD(lAITD))
                                            .Item(lIndex, "A AMP L") = TStr(gAAmpL(lAAMP))
                                            .Item(lIndex, "A AMP R") = TStr(gAAmpR(lAAMP))
                                            .Item(lIndex, "B AMP L") = TStr(gBAmpL(lAAMP))
                                            .Item(lIndex, "B AMP R") = TStr(gBAmpR(lAAMP))
                                            .Item(lIndex, "CHANNEL") = "1"
                                            lIndex = lIndex + 1
                                        Next
                                    Next
                                Next
                            End If
                        Next
                    End If
                ' Type 1 writes one row per combination rather than pairs. gDecRule must match
                ' gBAmpL in length because the same index lAAMP also picks the four start
                ' amplitudes.
                Case 1  'Experiment "Adaptive Loudness Balancing"
                    If IsNothing(gConditionRef) Then
                        szError = "No reference condition defined"
                        GoTo LExit
                    ElseIf IsNothing(gDecRule) Then
                        szError = "No decision rule defined"
                        GoTo LExit
                    ElseIf UBound(gBAmpL) <> UBound(gDecRule) Then
                        szError = "Number of starting amplitudes and decision rules not equal"
                        GoTo LExit
                    Else
                        lIndex = 0
                        ' lAITD here walks gCondition, not ITDs. Nesting is reference condition,
                        ' target condition, then for AB offset and amplitude index. Example: 2
                        ' reference conditions, targets A and AB, 3 offsets and 2 rules give 2*(2
                        ' + 3*2) = 16 rows.
                        For lExp = 0 To UBound(gConditionRef)
                            For lAITD = 0 To UBound(gCondition)
                                If gCondition(lAITD) = "A" Or gCondition(lAITD) = "B" Then
                                    For lAAMP = 0 To UBound(gDecRule)
                                        ' ItemCount grows by one per row in types 1 and 2.
                                        .ItemCount = lIndex + 1
                                        .Item(lIndex, "INDEX") = TStr(lIndex + 1)
                                        .Item(lIndex, "REF. CONDITION") = gConditionRef(lExp)
                                        .Item(lIndex, "TARGET CONDITION") = gCondition(lAITD)
                                        .Item(lIndex, "IP OFFSET") = "0"
                                        .Item(lIndex, "A START AMP L") = TStr(gAAmpL(lAAMP))
                                        .Item(lIndex, "A START AMP R") = TStr(gAAmpR(lAAMP))
                                        .Item(lIndex, "B START AMP L") = TStr(gBAmpL(lAAMP))
                                        .Item(lIndex, "B START AMP R") = TStr(gBAmpR(lAAMP))
                                        .Item(lIndex, "DEC. RULE") = TStr(gDecRule(lAAMP))
                                        lIndex = lIndex + 1
                                    Next
                                ElseIf gCondition(lAITD) = "AB" Then
                                    For i = 0 To UBound(gIPOff)
                                        For lAAMP = 0 To UBound(gDecRule)
                                            .ItemCount = lIndex + 1
                                            .Item(lIndex, "INDEX") = TStr(lIndex + 1)
                                            .Item(lIndex, "REF. CONDITION") = gConditionRef(lExp)
                                            .Item(lIndex, "TARGET CONDITION") = gCondition(lAITD)
                                            .Item(lIndex, "IP OFFSET") = gIPOff(i)
                                            .Item(lIndex, "A START AMP L") = TStr(gAAmpL(lAAMP))
                                            .Item(lIndex, "A START AMP R") = TStr(gAAmpR(lAAMP))
                                            .Item(lIndex, "B START AMP L") = TStr(gBAmpL(lAAMP))
                                            .Item(lIndex, "B START AMP R") = TStr(gBAmpR(lAAMP))
                                            .Item(lIndex, "DEC. RULE") = TStr(gDecRule(lAAMP))
                                            lIndex = lIndex + 1
                                        Next
                                    Next
                                End If
                            Next
                        Next
                    End If
                ' Type 2 adds no checks of its own. Any condition other than AB, including an
                ' unexpected string, gets a single row with IP OFFSET "0".
                Case 2 'Experiment "Discrimination, Adaptive"
                    lIndex = 0
                    For lExp = 0 To UBound(gCondition)
                        For lAAMP = 0 To UBound(gAAmpL)
                            If gCondition(lExp) = "AB" Then
                                For i = 0 To UBound(gIPOff)
                                    .ItemCount = lIndex + 1
                                    .Item(lIndex, "INDEX") = TStr(lIndex + 1)
                                    .Item(lIndex, "TARGET CONDITION") = gCondition(lExp)
                                    .Item(lIndex, "IP OFFSET") = gIPOff(i)
                                    ' Val then TStr turns each amplitude back into number text, so
                                    ' " 12" and "12abc" both end up as TStr's text for 12.
                                    .Item(lIndex, "A AMP L") = TStr(Val(gAAmpL(lAAMP)))
                                    .Item(lIndex, "A AMP R") = TStr(Val(gAAmpR(lAAMP)))
                                    .Item(lIndex, "B AMP L") = TStr(Val(gBAmpL(lAAMP)))
                                    .Item(lIndex, "B AMP R") = TStr(Val(gBAmpR(lAAMP)))
                                    lIndex = lIndex + 1
                                Next
                            Else
                                .ItemCount = lIndex + 1
                                .Item(lIndex, "INDEX") = TStr(lIndex + 1)
                                .Item(lIndex, "TARGET CONDITION") = gCondition(lExp)
                                .Item(lIndex, "IP OFFSET") = "0"
                                .Item(lIndex, "A AMP L") = TStr(Val(gAAmpL(lAAMP)))
                                .Item(lIndex, "A AMP R") = TStr(Val(gAAmpR(lAAMP)))
                                .Item(lIndex, "B AMP L") = TStr(Val(gBAmpL(lAAMP)))
                                .Item(lIndex, "B AMP R") = TStr(Val(gBAmpR(lAAMP)))
                                lIndex = lIndex + 1
                            End If
                        Next
                    Next
                End Select
                ' Reached whenever no check failed, including an unmatched glExpType; column
                ' widths are refitted once after all rows exist.
                OnCreateItemList = 0
                Call .SetOptimalColWidth()
            End With
            Exit Function
        End If
LExit:
        ' lFirstError is still 0 when LExit is reached, so an empty message would show TStr(0),
        ' and the lines below turn the result into 1; callers see 0 for success and 1 for any
        ' failure.
        If Len(szError) = 0 Then
            szError = TStr(lFirstError)
        End If
        MsgBox(szError, vbCritical, "Create Item List")
        If lFirstError = 0 Then
            lFirstError = 1
        End If
        OnCreateItemList = lFirstError
    End Function

    ''' <summary>
    ''' Plays the two stimuli of row lRow with no response step and returns "" on success or cancel,
    ''' or the error prefixed with "Stimulate Selected Item: ". lTO is ByRef and receives the
    ''' timeout base, so OnStimulateAll gets it in lDelay. The first interval plays the file
    ''' CreateStimSequence wrote into szFile; the second plays szLeft and szRight.
    ''' </summary>
    Public Function OnStimulateSelected(ByRef lRow As Integer, ByRef lTO As Integer, ByRef szLeft As String, ByRef szRight As String) As String
        Dim szError As String
        Dim sngTime As System.Decimal
        Dim szFile As String
        Dim szDummy As String
        szDummy = ""
        szFile = ""
        ' WaitHP with 0 is called before each timed stretch; later WaitHP calls on the same
        ' sngTime with a delay return a flag that is treated as cancellation and jumps to LCancel.
        Call WaitHP(sngTime, 0)
        ' Move cursor to selected row
        ItemList.ItemIndex = lRow
        ' create stimulation sequence
        szError = CreateStimSequence(lRow, szLeft, szRight, szFile, szDummy)
        If Len(szError) Then GoTo LExit
        ' Set timeout length for file output
        lTO = CInt(glStimLength + glOffsetL / 1000)
        ' Load stimulation file
        szError = LoadStimulationFile(szFile, szDummy)
        If Len(szError) Then GoTo LExit
        ' Set Outputstatus
        Call frmMain.SetOutputStatus(0, frmMain.OUTPUTSTATUS.Preload)
        Call frmMain.SetOutputStatus(1, frmMain.OUTPUTSTATUS.Preload)
        If WaitHP(sngTime, glPreStimBreak) Then GoTo LCancel
        ' A cancel seen here only sets the status text; the function still falls through to the
        ' success return of "".
        If gblnCancel Then
            frmMain.SetStatus("Stimulation canceled")
        Else
            ' Start stimulation
            szError = StartStimulation()
            If Len(szError) Then GoTo LExit
            frmMain.SetStatus("Stimulation in process - Please wait...")
            'Wait end of stimulation
            szError = WaitForReady(lTO * 2)
            If Len(szError) Then GoTo LExit
            If gblnCancel Then
                frmMain.SetStatus("Stimulation canceled")
            Else
                'Wait end of stimulation
                Call WaitHP(sngTime, 0)
                ' Load stimulation file
                szError = LoadStimulationFile(szLeft, szRight, 0, 0)
                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                Else
                    If Len(szError) Then GoTo LExit
                    ' Set Outputstatus
                    Call frmMain.SetOutputStatus(0, frmMain.OUTPUTSTATUS.Preload)
                    Call frmMain.SetOutputStatus(1, frmMain.OUTPUTSTATUS.Preload)
                    ' The gap before the second stimulus is the sum of three delays; for example
                    ' 500 + 300 + 200 gives one wait of 1000 in WaitHP's units.
                    If WaitHP(sngTime, glPreStimVisu + glInterStimBreak + glPostStimVisu) Then GoTo LCancel
                    ' Start stimulation
                    szError = StartStimulation()
                    If Len(szError) Then GoTo LExit
                    frmMain.SetStatus("Stimulation in process - Please wait...")
                    'Wait end of stimulation
                    szError = WaitForReady(lTO * 2)
                    If Len(szError) Then GoTo LExit
                End If
            End If
        End If
        ' Success path; GoTo skips the cancel message. LExit then replaces the "" result only when
        ' szError holds text.
        OnStimulateSelected = ""
        GoTo LExit
LCancel:
        MsgBox("Stimulation canceled", vbCritical, "Stimulate Selected Item")
        OnStimulateSelected = ""
LExit:
        If Len(szError) Then OnStimulateSelected = "Stimulate Selected Item: " & szError
    End Function

    ''' <summary>
    ''' Creates the stimulus sequence for every row of a type-0 list, one CreateStimSequence call
    ''' per row, advancing the progress bar. Types other than 0 do nothing at all, not even a status
    ''' message. The first error text or a cancel stops the loop and shows a message box.
    ''' </summary>
    Public Sub OnCreateAllStimuli()
        Dim lIndex As Integer
        Dim szLeft As String
        Dim szRight As String
        Dim szMIR As String
        Dim szDummy As String
        Dim szError As String
        szLeft = ""
        szRight = ""
        szMIR = ""
        szDummy = ""
        With ItemList
            Select Case glExpType
            Case 0
                For lIndex = 0 To .ItemCount - 1
                    .ItemIndex = lIndex
                    ' Create stimulation sequence
                    szError = CreateStimSequence(lIndex, szLeft, szRight, szMIR, szDummy)
                    If Len(szError) > 0 Then GoTo LError
                    ' DoEvents lets pending window messages run before gblnCancel is read, so a
                    ' cancel made during the loop is seen at the next row.
                    Call Application.DoEvents()
                    If gblnCancel Then
                        szError = "Creating canceled"
                        GoTo LError
                    Else
                        ' Percent done after this row: with 12 rows, index 2 gives 3 / 12 * 100 =
                        ' 25.
                        Call frmMain.SetProgressbar(CSng(lIndex + 1) / .ItemCount * 100)
                    End If
                Next lIndex
                Call frmMain.SetStatus("All stimuli created.")
            Case 1
            End Select
        End With
LExit:
        Exit Sub
LError:
        MsgBox(szError, vbCritical, "Create All Stimuli")
        GoTo LExit
    End Sub

    ''' <summary>
    ''' Stimulates every row of a type-0 list in order through OnStimulateSelected, which moves
    ''' ItemIndex to each row itself; the first returned error text stops the loop in a message box,
    ''' and a cancel stops it with a status message.
    ''' </summary>
    Public Sub OnStimulateAll()
        Dim lIndex As Integer
        Dim szError As String
        Dim lDelay As Integer
        Dim szLeft As String
        Dim szRight As String
        szLeft = Nothing
        szRight = Nothing
        Select Case glExpType
        Case 0
            With ItemList
                Call frmMain.SetProgressbar(0)
                For lIndex = 0 To .ItemCount - 1
                    .ItemIndex = lIndex
                    ' lDelay is overwritten by each call with that row's timeout base; szLeft and
                    ' szRight are passed on by reference to the same call for every row.
                    szError = OnStimulateSelected(lIndex, lDelay, szLeft, szRight)
                    If Len(szError) > 0 Then GoTo LError
                    Call Application.DoEvents()
                    If gblnCancel Then
                        frmMain.SetStatus("Stimulation canceled")
                        GoTo LExit
                    Else
                        Call frmMain.SetProgressbar(CSng(lIndex + 1) / .ItemCount * 100)
                    End If
                Next lIndex
            End With
            Call frmMain.SetStatus("All items stimulated.")
        Case 1
        End Select
LExit:
        Exit Sub
LError:
        MsgBox(szError, vbCritical, "Stimulate All")
        GoTo LExit
    End Sub

    ''' <summary>
    ''' Runs the trials for glExpType from the current ItemList row and returns "" when done,
    ''' "Experiment canceled." on cancel, or "Experiment Error: " plus the message after marking the
    ''' current row FinishedError. Each trial waits for a start input, plays two intervals, waits
    ''' for a response between 0 and glExpAFC - 1, records it on the row, and moves on with NextItem
    ''' until that reports the end.
    ''' </summary>
    Function OnStartExperiment(ByRef lRow As Integer) As String
        Dim szError As String
        Dim szError2 As String
        Dim lStimLength As Int32
        Dim szLeft As String
        Dim szRight As String
        Dim szLeftMIR As String
        Dim szRightMIR As String
        Dim sngTime As System.Decimal
        Dim lResponse As Int32
        Dim sngCorrectRun As Single
        Dim szAmp As String
        Dim i As Integer
        Dim j As Int64
        Dim k As Integer
        Dim sngLastITD As Double
        Dim szITD As String

        szError = ""
        szLeft = ""
        szLeftMIR = ""
        szRight = ""
        szRightMIR = ""

        ' This screen setup runs for every type; types 1 and 2 repeat it after their parameter
        ' checks, with the request text in black instead of Color.Empty.
        With frmExp
            Call .SetProgress(0)
            Call frmExp.SetRequestText(gszExpRequestText(glExpType), System.Drawing.Color.Empty)
            Call frmExp.ShowBlankScreen(gblnExpOnTop)
            Call frmExp.DisableResponse()
            Call frmExp.ShowStartScreen()
        End With

        With ItemList
            Select Case glExpType
            Case 0
                Do
                    If gblnCancel Then GoTo LCancel

                    ' deletation of old threshold and std value for current item
                    If .ItemStatus(.ItemIndex) = clsItemList.Status.Fresh Or .ItemStatus(.ItemIndex) = clsItemList.Status.Processing Then
                        .Item(.ItemIndex, "RESPONSE") = ""
                        .Item(.ItemIndex, "CORRECT") = ""
                    End If

                    .ItemStatus(.ItemIndex) = clsItemList.Status.Processing
                    Call frmMain.SetStatus("Waiting for subject...")
                    Call frmExp.EnableResponse(False)
                    ' Get response
                    i = -1
                    ' The start prompt ends only on 256, 257, 258 or a cancel; 258 cancels the
                    ' whole experiment, while 256 and 257 both start the trial. Resetting i to -1
                    ' first keeps a code left from the previous trial from ending the loop.
                    Do
                        Call Application.DoEvents()
                        Call frmExp.GetResponse(i)
                    Loop Until i = 256 Or i = 258 Or i = 257 Or gblnCancel
                    Call frmExp.DisableResponse()
                    If gblnCancel Then GoTo LCancel
                    If i = 258 Then GoTo LCancel

                    ' ShowStimScreen gets 0 during the first interval, 1 during the second, and
                    ' 256 before, between and after them.
                    Call frmExp.ShowStimScreen(256)
                    Call Application.DoEvents()
                    Call WaitHP(sngTime, 0)
                    ' Create stimulation sequence
                    szError = CreateStimSequence(.ItemIndex, szLeft, szLeftMIR, szRight, szRightMIR)
                    If Len(szError) Then GoTo LError
                    ' Set timeout length for file output
                    lStimLength = CInt(glStimLength + glOffsetL / 1000)
                    ' Load stimulation file
                    szError = LoadStimulationFile(szRight, szRightMIR)
                    If Len(szError) Then GoTo LError
                    ' Set Outputstatus
                    Call frmMain.SetOutputStatus(0, frmMain.OUTPUTSTATUS.Preload)
                    Call frmMain.SetOutputStatus(1, frmMain.OUTPUTSTATUS.Preload)

                    If WaitHP(sngTime, glPreStimBreak) Then GoTo LCancel

                    Call frmExp.ShowStimScreen(0)
                    Call Application.DoEvents()

                    If WaitHP(sngTime, glPreStimVisu) Then GoTo LCancel
                    ' Start stimulation
                    Call frmMain.SetStatus("Starting stimulation 1")
                    szError = StartStimulation()
                    If Len(szError) Then GoTo LError
                    'Wait end of stimulation
                    szError = WaitForReady(lStimLength * 2)
                    If Len(szError) Then GoTo LError
                    'Wait end of stimulation
                    If WaitHP(sngTime, 0) Then GoTo LCancel

                    'Inter stimuli break
                    If WaitHP(sngTime, glPostStimVisu) Then GoTo LCancel

                    Call frmExp.ShowStimScreen(256)
                    Call Application.DoEvents()

                    ' Load stimulation file
                    szError = LoadStimulationFile(szLeft, szLeftMIR)
                    If Len(szError) Then GoTo LError
                    ' Set Outputstatus
                    Call frmMain.SetOutputStatus(0, frmMain.OUTPUTSTATUS.Preload)
                    Call frmMain.SetOutputStatus(1, frmMain.OUTPUTSTATUS.Preload)

                    If WaitHP(sngTime, glInterStimBreak) Then GoTo LCancel

                    Call frmExp.ShowStimScreen(1)
                    Call Application.DoEvents()

                    If WaitHP(sngTime, glPreStimVisu) Then GoTo LCancel
                    ' Start stimulation
                    Call frmMain.SetStatus("Starting stimulation 2")
                    szError = StartStimulation()
                    If Len(szError) Then GoTo LError

                    ' Responses are enabled as soon as the second stimulus starts, before its
                    ' WaitForReady, so input during the second stimulus is allowed.
                    Call frmExp.EnableResponse(True)
                    'Wait end of stimulation
                    szError = WaitForReady(lStimLength * 2)
                    If Len(szError) Then GoTo LError

                    'Wait end of stimulation
                    If WaitHP(sngTime, glPostStimVisu) Then GoTo LCancel

                    Call frmExp.ShowStimScreen(256)
                    Call Application.DoEvents()

                    Call frmMain.SetStatus("Waiting for subject response...")
                    ' Get response
                    lResponse = -1
                    Do
                        Call Application.DoEvents()
                        Call frmExp.GetResponse(lResponse)
                    Loop Until (lResponse >= 0 And lResponse < glExpAFC(glExpType)) Or lResponse = 258 Or gblnCancel
                    Call frmExp.DisableResponse()
                    If gblnCancel Then GoTo LCancel
                    If lResponse = 258 Then GoTo LCancel
                    ' Store the response
                    .Item(.ItemIndex, "RESPONSE") = TStr(lResponse)
                    ' CHANNEL is read back through Val. A response equal to it is stored as
                    ' CORRECT "0" and shown in red; any other valid response is stored as "1".
                    ' Example: CHANNEL "1" with response 0 gives CORRECT "1".
                    i = CInt(Val(.Item(.ItemIndex, "CHANNEL")))
                    If lResponse = i Then
                        .Item(.ItemIndex, "CORRECT") = "0"
                        Call frmExp.ShowNextScreen("Nicht Richtig", System.Drawing.Color.Red)
                    Else
                        .Item(.ItemIndex, "CORRECT") = "1"
                        Call frmExp.ShowNextScreen("Richtig", System.Drawing.Color.DarkGreen)
                    End If

                    ' Set status of current item to FinishedOK
                    .ItemStatus(.ItemIndex) = clsItemList.Status.FinishedOK
                Loop While Not .NextItem()
            Case 1  'Adaptive loudness balancing, 2AFC
                Dim lDecisionRule As Integer
                Dim sngRuleRun As Single
                Dim BufferString As String

                Dim Exp As clsItemList

                Dim LastTA() As String
                Dim Amps() As String
                Dim Responses() As String

                Dim lRnd As Integer
                Dim RefTarget As Boolean
                ' Higher value -> Reference (test) stimulus is played back first
                ' Lower value -> Target (standard) stimulus is played back first

                Exp = ItemList

                ' These checks run before anything is shown. Each failure jumps to LError, which
                ' also marks the row at ItemIndex FinishedError even though no trial has run.
                If glNta < 1 Then
                    szError = "Number of Turnarounds (" & TStr(glNta) & ") must be at least 1!" & vbCrLf & "(Settings -> Constants -> Turnarounds)"
                    GoTo LError
                End If

                If glNtaCalc < 1 Then
                    szError = "Number of Turnarounds for Calculation (" & TStr(glNtaCalc) & ") must be at least 1!" & vbCrLf & "(Settings -> Constants -> Turnarounds for Calculation)"
                    GoTo LError
                End If

                ' glNtaCalc may equal glNta but not exceed it.
                If glNtaCalc > glNta Then
                    szError = "Number of Turnarounds (" & TStr(glNta) & ") may not be less than Number of Turnarounds for Calculation (" & TStr(glNtaCalc) & ")!" & vbCrLf & "(Settings -> Constants -> Turnarounds)" & vbCrLf & "(Settings -> Constants -> Turnarounds for Calculation)"
                    GoTo LError
                End If

                If glStepSizeEnd < 0 Then
                    szError = "Minimum Step Size (" & TStr(glStepSizeEnd) & ") may not be negative!" & vbCrLf & "(Settings -> Constants -> Min. Step Size)"
                    GoTo LError
                End If

                ' The check is one-sided: only factors above 1 are rejected here.
                If gsStepSizeFactor > 1 Then
                    szError = "Factor to decrease stepsize (" & TStr(gsStepSizeFactor) & ") must be between 0 and 1!" & vbCrLf & "(Settings -> Constants -> Factor to decrease Step Size)"
                    GoTo LError
                End If

                If glStimLength < 1 Then
                    szError = "Stimulus Duration (" & TStr(glStimLength) & " ms) too short!" & vbCrLf & "(Settings -> Constants -> Stimulus Duration)"
                    GoTo LError
                End If

                If glNumberInterleaved < 1 Then
                    szError = "Number of Interleaved Items must be at least 1!" & vbCrLf & "(1: No items interleaved)" & vbCrLf & "(Settings -> Constants -> Number of Interleaved Items)"
                    GoTo LError
                End If

                ' An odd glNtaCalc is allowed after confirmation; choosing Cancel goes to LCancel
                ' and returns "Experiment canceled.".
                If glNtaCalc Mod 2 = 1 Then
                    If MsgBox("Number of Turnarounds for Calculation (" & TStr(glNtaCalc) & ") is odd! It is recommended to use even values!" & vbCrLf & _
                        "You can continue now, change the value later and re-calculate the results (Results Box)!" & vbCrLf & _
                        "(Settings -> Constants -> Turnarounds for Calculation)" & vbCrLf & vbCrLf & _
                        "Click OK to start the experiment!", MsgBoxStyle.OkCancel Or MsgBoxStyle.Information) = MsgBoxResult.Cancel Then
                        GoTo LCancel
                    End If
                End If

                ' Every unfinished row between the experiment's first and last item is checked,
                ' and all bad rows are gathered into one message instead of stopping at the first.
                ' Val of empty text is 0, so a blank DEC. RULE passes, and so does 0.5.
                For i = frmMain.GetFirstItemOfExp To frmMain.GetLastItemOfExp

                    If Exp.ItemStatus(i) = clsItemList.Status.Fresh Or Exp.ItemStatus(i) = clsItemList.Status.Processing Then
                        If Val(Exp.Item(i, "DEC. RULE")) < 0 Or _
                                Val(Exp.Item(i, "DEC. RULE")) > 1 Then
                            szError = szError & vbCrLf & "Item #" & TStr(i + 1) & ": No (valid) decision rule defined (0: two responses of louder -> stimulus intensitiy decreases" & _
                                ", 1: two responses of softer -> stimulus intensitiy increases)!"
                        End If
                    End If

                Next i
                If Len(szError) Then
                    szError = "The following errors occured:" & vbCrLf & szError
                    GoTo LError
                End If

                Call frmExp.SetRequestText(gszExpRequestText(glExpType), System.Drawing.Color.Black)
                Call frmExp.ShowBlankScreen(gblnExpOnTop)
                Call frmExp.DisableResponse()
                Call frmExp.ShowStartScreen()

                With frmExp
                    Call .SetProgress(0)
                End With

                Call frmMain.SetProgressbar(0)

                szError = WaitForReady(2 * glStimLength)

                Do
                    If gblnCancel Then GoTo LCancel

                    Call WaitHP(sngTime, 0)

                    ' deletation of old threshold and std value for current item
                    If Exp.ItemStatus(Exp.ItemIndex) = clsItemList.Status.Fresh Then
                        Exp.Item(Exp.ItemIndex, "AMPS") = ""
                        Exp.Item(Exp.ItemIndex, "THR") = ""
                        Exp.Item(Exp.ItemIndex, "STD") = ""
                        Exp.Item(Exp.ItemIndex, "TURNAROUNDS") = ""
                        Exp.Item(Exp.ItemIndex, "RESPONSES") = ""
                        Exp.SetOptimalColWidth()
                    End If

                    Call frmMain.SetStatus("Waiting for subject...")
                    Call frmExp.EnableResponse(False)

                    ' Get response
                    i = -1
                    Do
                        Call Application.DoEvents()
                        Call frmExp.GetResponse(i)
                    Loop Until i = 256 Or i = 258 Or i = 257 Or gblnCancel
                    Call frmExp.DisableResponse()
                    If gblnCancel Then GoTo LCancel
                    If i = 258 Then GoTo LCancel

                    Call frmExp.ShowStimScreen(256)
                    Call Application.DoEvents()
                    Call WaitHP(sngTime, 0)

                    ' Create stimulation sequence
                    szError = CreateStimSequence(Exp.ItemIndex, szLeft, szLeftMIR, szRight, szRightMIR)

                    If Len(szError) Then
                        ' The exact text "SkipItem" from CreateStimSequence skips playback and
                        ' scoring and goes straight to the next item; any other text is an error.
                        If szError = "SkipItem" Then
                            GoTo LNextPart
                        ElseIf Len(szError) Then
                            GoTo LError
                        End If
                    End If

                    ' Set timeout length for file output
                    lStimLength = CInt(glStimLength + glOffsetL / 1000)

                    Randomize()
                    ' Rnd lies in [0, 1), so 2 * Rnd() + 1 lies in [1, 3) and Int gives 1 or 2
                    ' with equal chance. 2 plays szRight first and sets RefTarget False; 1 plays
                    ' szLeft first and sets RefTarget True.
                    lRnd = Int((2 * Rnd()) + 1)

                    If lRnd = 2 Then
                        RefTarget = False
                        ' Load stimulation file
                        szError = LoadStimulationFile(szRight, szRightMIR)
                        If Len(szError) Then GoTo LError
                        ' Set Outputstatus
                        Call frmMain.SetOutputStatus(0, frmMain.OUTPUTSTATUS.Preload)
                        Call frmMain.SetOutputStatus(1, frmMain.OUTPUTSTATUS.Preload)

                        If WaitHP(sngTime, glPreStimBreak) Then GoTo LCancel
                        Call frmExp.ShowStimScreen(0)
                        Call Application.DoEvents()
                        If WaitHP(sngTime, glPreStimVisu) Then GoTo LCancel
                        ' Start (reference) stimulation
                        Call frmMain.SetStatus("Starting stimulation: Reference [1]")
                        szError = StartStimulation()
                        If Len(szError) Then GoTo LError

                        'Wait end of (reference) stimulation
                        szError = WaitForReady(2 * lStimLength)
                        If Len(szError) Then GoTo LError

                        'Wait end of (reference) stimulation
                        If WaitHP(sngTime, 0) Then GoTo LCancel
                        If WaitHP(sngTime, glPostStimVisu) Then GoTo LCancel

                        Call frmExp.ShowStimScreen(256)
                        Call Application.DoEvents()

                        ' Load target stimulation file
                        szError = LoadStimulationFile(szLeft, szLeftMIR)
                        If Len(szError) Then GoTo LError
                        ' Set Outputstatus
                        Call frmMain.SetOutputStatus(0, frmMain.OUTPUTSTATUS.Preload)
                        Call frmMain.SetOutputStatus(1, frmMain.OUTPUTSTATUS.Preload)

                        If WaitHP(sngTime, glInterStimBreak) Then GoTo LCancel
                        Call frmExp.ShowStimScreen(1)
                        Call Application.DoEvents()

                        If WaitHP(sngTime, glPreStimVisu) Then GoTo LCancel

                        ' Start (target) stimulation
                        Call frmMain.SetStatus("Starting stimulation: Target [2]")
                        szError = StartStimulation()
                        If Len(szError) Then GoTo LError
                        Call frmExp.EnableResponse(True)

                        'Wait end of (target) stimulation
                        szError = WaitForReady(2 * lStimLength)
                        If Len(szError) Then GoTo LError

                    ElseIf lRnd = 1 Then
                        RefTarget = True
                        ' Load target stimulation file
                        szError = LoadStimulationFile(szLeft, szLeftMIR)
                        If Len(szError) Then GoTo LError
                        ' Set Outputstatus
                        Call frmMain.SetOutputStatus(0, frmMain.OUTPUTSTATUS.Preload)
                        Call frmMain.SetOutputStatus(1, frmMain.OUTPUTSTATUS.Preload)

                        If WaitHP(sngTime, glPreStimBreak) Then GoTo LCancel

                        Call frmExp.ShowStimScreen(0)
                        Call Application.DoEvents()
                        If WaitHP(sngTime, glPreStimVisu) Then GoTo LCancel
                        ' Start (target) stimulation
                        Call frmMain.SetStatus("Starting stimulation: Target [1]")
                        szError = StartStimulation()
                        If Len(szError) Then GoTo LError

                        'Wait end of (target) stimulation
                        szError = WaitForReady(2 * lStimLength)
                        If Len(szError) Then GoTo LError

                        'Wait end of (target) stimulation
                        If WaitHP(sngTime, 0) Then GoTo LCancel
                        If WaitHP(sngTime, glPostStimVisu) Then GoTo LCancel

                        Call frmExp.ShowStimScreen(256)
                        Call Application.DoEvents()

                        ' Load reference stimulation file
                        szError = LoadStimulationFile(szRight, szRightMIR)
                        If Len(szError) Then GoTo LError
                        ' Set Outputstatus
                        Call frmMain.SetOutputStatus(0, frmMain.OUTPUTSTATUS.Preload)
                        Call frmMain.SetOutputStatus(1, frmMain.OUTPUTSTATUS.Preload)

                        If WaitHP(sngTime, glInterStimBreak) Then GoTo LCancel
                        Call frmExp.ShowStimScreen(1)
                        Call Application.DoEvents()

                        If WaitHP(sngTime, glPreStimVisu) Then GoTo LCancel

                        ' Start (reference) stimulation
                        Call frmMain.SetStatus("Starting stimulation: Reference [2]")
                        szError = StartStimulation()
                        If Len(szError) Then GoTo LError
                        Call frmExp.EnableResponse(True)

                        'Wait end of (reference) stimulation
                        szError = WaitForReady(2 * lStimLength)
                        If Len(szError) Then GoTo LError
                    End If

                    ' Inter stimuli break
                    If WaitHP(sngTime, glPostStimVisu) Then GoTo LCancel
                    ' Both outputs are switched Off once the second interval has ended, before the
                    ' response is read.
                    Call frmMain.SetOutputStatus(0, frmMain.OUTPUTSTATUS.Off)
                    Call frmMain.SetOutputStatus(1, frmMain.OUTPUTSTATUS.Off)

                    Call frmExp.ShowStimScreen(256)
                    Call Application.DoEvents()

                    Call frmMain.SetStatus("Waiting for subject response...")
                    ' Get response
                    lResponse = -1
                    Do
                        Call Application.DoEvents()
                        Call frmExp.GetResponse(lResponse)
                    Loop Until (lResponse >= 0 And lResponse < glExpAFC(glExpType)) Or lResponse = 258 Or gblnCancel
                    Call frmExp.DisableResponse()
                    If gblnCancel Then GoTo LCancel
                    If lResponse = 258 Then GoTo LCancel

                    ' The run length is recomputed from RESPONSES on every trial, so it starts
                    ' from 0 here.
                    sngRuleRun = 0

                    Exp.ItemStatus(Exp.ItemIndex) = clsItemList.Status.Processing
                    If Not RefTarget Then
                        ' When szRight played first (RefTarget False) the response is flipped: Not
                        ' CBool(0) is True, CInt(True) is -1 and Abs gives 1, while 1 becomes 0.
                        ' The stored value thus refers to the same stimulus whichever order was
                        ' played.
                        lResponse = Math.Abs(CInt(Not CBool(lResponse)))
                    End If

                    lDecisionRule = CInt(Val(Exp.Item(Exp.ItemIndex, "DEC. RULE")))

                    ' A response equal to the decision rule extends a run of rule answers. A run
                    ' of even length is a step point, and a turnaround when the answer before that
                    ' pair differs from the rule.
                    If lResponse = lDecisionRule Then

                        ' The first entry is written without a leading space, so Split on " "
                        ' never yields an empty first element.
                        If Len(Exp.Item(Exp.ItemIndex, "RESPONSES")) = 0 Then
                            Exp.Item(Exp.ItemIndex, "RESPONSES") = lResponse.ToString
                        Else
                            Exp.Item(Exp.ItemIndex, "RESPONSES") = Exp.Item(Exp.ItemIndex, "RESPONSES") & " " & lResponse.ToString
                        End If

                        Responses = Split(Exp.Item(Exp.ItemIndex, "RESPONSES"), " ")

                        ' i runs from -UBound up to 0, so Responses(-i) reads from the last entry
                        ' backwards and the loop stops at the first entry that differs from the
                        ' rule. Example with rule 0: "1 0 0" gives a run of 2.
                        For i = -UBound(Responses) To LBound(Responses)
                            If CDbl(Responses(-i)) = lDecisionRule Then
                                sngRuleRun = sngRuleRun + 1
                            Else
                                Exit For
                            End If
                        Next i

                        j = sngRuleRun Mod 2

                        If j = 0 Then
                            ' j is set to 2 only so that the status text reads "#2/2".
                            j = 2
                            If UBound(Responses) >= 2 Then
                                ' Turnaround
                                If CDbl(Responses(UBound(Responses) - 2)) <> lDecisionRule Then
                                    Console.WriteLine("TURNAROUND")

                                    ' AMPS is split on "] " and, when it holds more entries than
                                    ' RESPONSES, cut to the same count and written back joined by
                                    ' spaces. The last remaining entry becomes the turnaround
                                    ' amplitude appended to TURNAROUNDS.
                                    Amps = Split(Exp.Item(Exp.ItemIndex, "AMPS"), "] ")
                                    Responses = Split(Exp.Item(Exp.ItemIndex, "RESPONSES"), " ")
                                    If UBound(Amps) > UBound(Responses) Then
                                        ReDim Preserve Amps(UBound(Responses))

                                        BufferString = Amps(0)
                                        If UBound(Amps) > 0 Then
                                            For i = 1 To UBound(Amps) Step 1
                                                BufferString &= " " & Amps(i)
                                            Next i
                                        End If
                                        Exp.Item(Exp.ItemIndex, "AMPS") = BufferString
                                    End If
                                    szAmp = Amps(UBound(Amps))
                                    If Len(Exp.Item(Exp.ItemIndex, "TURNAROUNDS")) = 0 Then
                                        Exp.Item(Exp.ItemIndex, "TURNAROUNDS") = szAmp
                                    Else
                                        Exp.Item(Exp.ItemIndex, "TURNAROUNDS") = Exp.Item(Exp.ItemIndex, "TURNAROUNDS") & " " & szAmp
                                    End If

                                    ' The turnaround count is the number of "] " separators in
                                    ' TURNAROUNDS plus one.
                                    LastTA = Split(Exp.Item(Exp.ItemIndex, "TURNAROUNDS"), "] ")

                                    Call frmMain.SetStatus("** Item: " & TStr(Exp.ItemIndex + 1) & " Correct! #" & TStr(j) & _
                                                           "/2; Number of Turnarounds: " & TStr(UBound(LastTA) + 1) & "/" & TStr(glNta))

                                    ' When the count reaches glNta, CalcThrStdForItem computes the
                                    ' row's results; only if it returns no text is the row marked
                                    ' FinishedOK.
                                    If UBound(LastTA) + 1 >= glNta Then
                                        szError = CalcThrStdForItem(Exp.ItemIndex)
                                        If Len(szError) Then GoTo LError
                                        Exp.ItemStatus(Exp.ItemIndex) = clsItemList.Status.FinishedOK
                                    End If
                                Else
                                    Call frmMain.SetStatus("** Item: " & TStr(Exp.ItemIndex + 1) & " Correct! #" & TStr(j) & "/2")
                                End If
                            Else
                                Call frmMain.SetStatus("** Item: " & TStr(Exp.ItemIndex + 1) & " Correct! #" & TStr(j) & "/2")
                            End If
                        Else
                            Call frmMain.SetStatus("** Item: " & TStr(Exp.ItemIndex + 1) & " Correct! #" & TStr(j) & "/2")
                        End If

                    Else
                        If Len(Exp.Item(Exp.ItemIndex, "RESPONSES")) = 0 Then
                            Exp.Item(Exp.ItemIndex, "RESPONSES") = lResponse.ToString
                        Else
                            Exp.Item(Exp.ItemIndex, "RESPONSES") = Exp.Item(Exp.ItemIndex, "RESPONSES") & " " & lResponse.ToString
                        End If

                        Responses = Split(Exp.Item(Exp.ItemIndex, "RESPONSES"), " ")

                        If UBound(Responses) >= 2 Then
                            ' A response against the rule is a turnaround when the two answers
                            ' before it both matched the rule: their sum is 0 for rule 0 or 2 for
                            ' rule 1. Example with rule 1: "1 1 0" sums 2 and turns around, "0 1
                            ' 0" sums 1 and does not.
                            If Val(Responses(UBound(Responses) - 1)) + Val(Responses(UBound(Responses) - 2)) = 0 _
                                    AndAlso lDecisionRule = 0 Then

                            ElseIf Val(Responses(UBound(Responses) - 1)) + Val(Responses(UBound(Responses) - 2)) = 2 _
                                    AndAlso lDecisionRule = 1 Then

                            Else
                                GoTo LNotTurnaround
                            End If

                            Console.WriteLine("TURNAROUND")

                            Amps = Split(Exp.Item(Exp.ItemIndex, "AMPS"), "] ")
                            Responses = Split(Exp.Item(Exp.ItemIndex, "RESPONSES"), " ")
                            If UBound(Amps) > UBound(Responses) Then
                                ReDim Preserve Amps(UBound(Responses))

                                BufferString = Amps(0)
                                If UBound(Amps) > 0 Then
                                    For i = 1 To UBound(Amps)
                                        BufferString &= " " & Amps(i)
                                    Next i
                                End If
                                Exp.Item(Exp.ItemIndex, "AMPS") = BufferString
                            End If
                            szAmp = Amps(UBound(Amps))
                            If Len(Exp.Item(Exp.ItemIndex, "TURNAROUNDS")) = 0 Then
                                Exp.Item(Exp.ItemIndex, "TURNAROUNDS") = szAmp
                            Else
                                Exp.Item(Exp.ItemIndex, "TURNAROUNDS") = Exp.Item(Exp.ItemIndex, "TURNAROUNDS") & " " & szAmp
                            End If

                            LastTA = Split(Exp.Item(Exp.ItemIndex, "TURNAROUNDS"), "] ")

                            If UBound(LastTA) + 1 >= glNta Then
                                ' Here the row is marked FinishedOK before the calculation; if
                                ' CalcThrStdForItem returns text, LError overwrites the status
                                ' with FinishedError, the same end state as on the matching-rule
                                ' branch.
                                Exp.ItemStatus(Exp.ItemIndex) = clsItemList.Status.FinishedOK
                                szError = CalcThrStdForItem(Exp.ItemIndex)
                                If Len(szError) Then GoTo LError
                            End If

                            Call frmMain.SetStatus("** Item: " & TStr(Exp.ItemIndex + 1) & " Wrong! Number of Turnarounds: " & _
                                                        TStr(UBound(LastTA) + 1) & "/" & TStr(glNta))
                            GoTo LWrongDone
LNotTurnaround:
                            Call frmMain.SetStatus("** Item: " & TStr(Exp.ItemIndex + 1) & " Wrong!")
LWrongDone:
                        Else
                            Call frmMain.SetStatus("** Item: " & TStr(Exp.ItemIndex + 1) & " Wrong!")
                        End If
                    End If

                    Call frmExp.ShowNextScreen("Nächster Ton...", System.Drawing.Color.Black)

LNextPart:
                    ' Both finished and skipped trials land here; NextItem(glNumberInterleaved)
                    ' picks the next row, and its True result ends the run.
                    Call Exp.SetOptimalColWidth()
                Loop While Not Exp.NextItem(glNumberInterleaved)

                Exp = Nothing

            ' Adaptive discrimination: the same checks as type 1 without the decision-rule scan, a
            ' random target side k, and a turnaround rule driven by N from gconstExp(13).
            Case 2    'Discrimination, adaptive, 2AFC

                Dim szResp() As String
                Dim szResp2() As String
                Dim lCorrectSum As Integer
                sngLastITD = 0
                szITD = ""
                Dim Exp As clsItemList

                Exp = ItemList

                If glNta < 1 Then
                    szError = "Number of Turnarounds (" & TStr(glNta) & ") must be at least 1!" & vbCrLf & "(Settings -> Constants -> Turnarounds)"
                    GoTo LError
                End If

                If glNtaCalc < 1 Then
                    szError = "Number of Turnarounds for Calculation (" & TStr(glNtaCalc) & ") must be at least 1!" & vbCrLf & "(Settings -> Constants -> Turnarounds for Calculation)"
                    GoTo LError
                End If

                If glNtaCalc > glNta Then
                    szError = "Number of Turnarounds (" & TStr(glNta) & ") may not be less than Number of Turnarounds for Calculation (" & TStr(glNtaCalc) & ")!" & vbCrLf & "(Settings -> Constants -> Turnarounds)" & vbCrLf & "(Settings -> Constants -> Turnarounds for Calculation)"
                    GoTo LError
                End If

                If glStepSizeEnd < 0 Then
                    szError = "Minimum Step Size (" & TStr(glStepSizeEnd) & ") may not be negative!" & vbCrLf & "(Settings -> Constants -> Min. Step Size)"
                    GoTo LError
                End If

                If gsStepSizeFactor > 1 Then
                    szError = "Stepsize (" & TStr(gsStepSizeFactor) & ") must be between 0 and 1!" & vbCrLf & "(Settings -> Constants -> Factor to decrease Step Size)"
                    GoTo LError
                End If

                If glStimLength < 1 Then
                    szError = "Stimulus Duration (" & TStr(glStimLength) & " ms) too short!" & vbCrLf & "(Settings -> Constants -> Stimulus Duration)"
                    GoTo LError
                End If

                If glNumberInterleaved < 1 Then
                    szError = "Number of Interleaved Items must be at least 1!" & vbCrLf & "(1: No items interleaved)" & vbCrLf & "(Settings -> Constants -> Number of Interleaved Items)"
                    GoTo LError
                End If

                If glNtaCalc Mod 2 = 1 Then
                    If MsgBox("Number of Turnarounds for Calculation (" & TStr(glNtaCalc) & ") is odd! It is recommended to use even values!" & vbCrLf & _
                        "You can continue now, change the value later and re-calculate the results (Results Box)!" & vbCrLf & _
                        "(Settings -> Constants -> Turnarounds for Calculation)" & vbCrLf & vbCrLf & _
                        "Click OK to start the experiment!", MsgBoxStyle.OkCancel Or MsgBoxStyle.Information) = MsgBoxResult.Cancel Then
                        GoTo LCancel
                    End If
                End If

                If Len(szError) Then
                    szError = "The following errors occured:" & vbCrLf & szError
                    GoTo LError
                End If

                Call frmExp.SetRequestText(gszExpRequestText(glExpType), System.Drawing.Color.Black)
                Call frmExp.ShowBlankScreen(gblnExpOnTop)
                Call frmExp.DisableResponse()
                Call frmExp.ShowStartScreen()

                With frmExp
                    Call .SetProgress(0)
                End With

                Call frmMain.SetProgressbar(0)

                szError = WaitForReady(2 * glStimLength)

                Do
                If gblnCancel Then GoTo LCancel

                Call WaitHP(sngTime, 0)

                ' deletation of old threshold and std value for current item
                If Exp.ItemStatus(Exp.ItemIndex) = clsItemList.Status.Fresh Then
                    Exp.Item(Exp.ItemIndex, "ALL ITDS") = ""
                    Exp.Item(Exp.ItemIndex, "THR") = ""
                    Exp.Item(Exp.ItemIndex, "STD") = ""
                    Exp.Item(Exp.ItemIndex, "TURNAROUNDS") = ""
                    Exp.Item(Exp.ItemIndex, "CORRECT") = ""
                    Exp.SetOptimalColWidth()
                End If

                Call frmMain.SetStatus("Waiting for subject...")
                Call frmExp.EnableResponse(False)

                ' Get response
                i = -1
                Do
                    Call Application.DoEvents()
                    Call frmExp.GetResponse(i)
                Loop Until i = 256 Or i = 258 Or i = 257 Or gblnCancel
                Call frmExp.DisableResponse()
                If gblnCancel Then GoTo LCancel
                If i = 258 Then GoTo LCancel

                Call frmExp.ShowStimScreen(256)
                Call Application.DoEvents()
                Call WaitHP(sngTime, 0)

                ' Create stimulation sequence
                szError = CreateStimSequence(Exp.ItemIndex, szLeft, szLeftMIR, szRight, szRightMIR)
                If Len(szError) Then
                    If szError = "SkipItem" Then
                        GoTo LNextPart2
                    Else
                        GoTo LError
                    End If
                End If

                ' Set timeout length for file output
                lStimLength = CInt(glStimLength + glOffsetL / 1000)

                Randomize()
                ' Int(Rnd() * 2) gives 0 or 1, and k is also the response counted as correct. k =
                ' 0 loads szRight with szLeftMIR and labels the target "left"; k = 1 loads szLeft
                ' with szRightMIR and labels it "right".
                k = Int(Rnd() * 2)

                ' Load reference stimulation file
                szError = LoadStimulationFile(szRight, szRightMIR)
                If Len(szError) Then GoTo LError
                ' Set Outputstatus
                Call frmMain.SetOutputStatus(0, frmMain.OUTPUTSTATUS.Preload)
                Call frmMain.SetOutputStatus(1, frmMain.OUTPUTSTATUS.Preload)

                If WaitHP(sngTime, glPreStimBreak) Then GoTo LCancel
                Call frmExp.ShowStimScreen(0)
                Call Application.DoEvents()
                If WaitHP(sngTime, glPreStimVisu) Then GoTo LCancel
                ' Start (reference) stimulation
                Call frmMain.SetStatus("Starting stimulation: Reference")
                szError = StartStimulation()
                If Len(szError) Then GoTo LError

                'Wait end of (reference) stimulation
                szError = WaitForReady(2 * lStimLength)
                If Len(szError) Then GoTo LError

                'Wait end of (reference) stimulation
                If WaitHP(sngTime, 0) Then GoTo LCancel
                If WaitHP(sngTime, glPostStimVisu) Then GoTo LCancel

                Call frmExp.ShowStimScreen(256)
                Call Application.DoEvents()

                If k = 0 Then
                    'Correct stimulation left
                    szError = LoadStimulationFile(szRight, szLeftMIR)
                    szITD = "left"
                ElseIf k = 1 Then
                    'Correct stimulation right
                    szError = LoadStimulationFile(szLeft, szRightMIR)
                    szITD = "right"
                End If

                If Len(szError) Then GoTo LError

                ' Set Outputstatus
                Call frmMain.SetOutputStatus(0, frmMain.OUTPUTSTATUS.Preload)
                Call frmMain.SetOutputStatus(1, frmMain.OUTPUTSTATUS.Preload)

                If WaitHP(sngTime, glInterStimBreak) Then GoTo LCancel

                Call frmExp.ShowStimScreen(1)
                Call Application.DoEvents()

                If WaitHP(sngTime, glPreStimVisu) Then GoTo LCancel
                ' Start (target) stimulation
                szResp = Split(Exp.Item(Exp.ItemIndex, "ALL ITDS"), " ")
                sngLastITD = Val(szResp(UBound(szResp)))

                Call frmMain.SetStatus("Starting stimulation: " & "ITD " & sngLastITD.ToString & " us; " & "Target " & szITD)
                szError = StartStimulation()
                If Len(szError) Then GoTo LError
                Call frmExp.EnableResponse(True)

                'Wait end of (target) stimulation
                szError = WaitForReady(2 * lStimLength)
                If Len(szError) Then GoTo LError

                'Wait end of (target) stimulation
                If WaitHP(sngTime, glPostStimVisu) Then GoTo LCancel
                Call frmMain.SetOutputStatus(0, frmMain.OUTPUTSTATUS.Off)
                Call frmMain.SetOutputStatus(1, frmMain.OUTPUTSTATUS.Off)

                Call frmExp.ShowStimScreen(256)
                Call Application.DoEvents()

                Call frmMain.SetStatus("Waiting for subject response...")
                ' Get response
                lResponse = -1
                Do
                    Call Application.DoEvents()
                    Call frmExp.GetResponse(lResponse)
                Loop Until (lResponse >= 0 And lResponse < glExpAFC(glExpType)) Or lResponse = 258 Or gblnCancel
                Call frmExp.DisableResponse()
                If gblnCancel Then GoTo LCancel
                If lResponse = 258 Then GoTo LCancel

                sngCorrectRun = 0

                Exp.ItemStatus(Exp.ItemIndex) = clsItemList.Status.Processing

                ' Correct means the response equals the random side k.
                If lResponse = k Then
                    Call frmExp.ShowNextScreen("Richtig", System.Drawing.Color.DarkGreen)

                    If Len(Exp.Item(Exp.ItemIndex, "CORRECT")) = 0 Then
                        Exp.Item(Exp.ItemIndex, "CORRECT") = "1"
                    Else
                        Exp.Item(Exp.ItemIndex, "CORRECT") = Exp.Item(Exp.ItemIndex, "CORRECT") & " 1"
                    End If

                    szResp = Split(Exp.Item(Exp.ItemIndex, "CORRECT"), " ")

                    ' lResponse is reused as the counter once scoring is done: it runs from
                    ' -UBound to 0 so szResp(-lResponse) reads CORRECT backwards, counting
                    ' trailing "1" entries; the comparison with "1" is numeric.
                    For lResponse = -UBound(szResp) To LBound(szResp)
                        If Val(szResp(-lResponse)) = "1" Then
                            sngCorrectRun = sngCorrectRun + 1
                        Else
                            Exit For
                        End If
                    Next lResponse

                    ' With N = gconstExp(13).varValue, a correct answer is a turnaround when the
                    ' trailing run of correct answers is a multiple of N and the entry N places
                    ' before the end is "0". Example with N = 2: "0 1 1" is a turnaround, "1 1 1"
                    ' is not.
                    j = sngCorrectRun Mod gconstExp(13).varValue

                    If j = 0 Then
                        ' At least N + 1 entries are needed so that the entry N places before the
                        ' end exists; with fewer, no turnaround is possible.
                        If UBound(szResp) >= gconstExp(13).varValue Then
                            ' Turnaround
                            If CDbl(szResp(UBound(szResp) - gconstExp(13).varValue)) = "0" Then
                                Console.WriteLine("TURNAROUND")

                                ' ALL ITDS is cut to one entry per CORRECT entry, joined through
                                ' szError as a scratch buffer, and its last entry becomes the
                                ' turnaround ITD. szError keeps that joined text until its next
                                ' assignment, which always comes before it is tested.
                                szResp = Split(Exp.Item(Exp.ItemIndex, "ALL ITDS"), " ")
                                szResp2 = Split(Exp.Item(Exp.ItemIndex, "CORRECT"), " ")
                                If UBound(szResp) > UBound(szResp2) Then
                                    ReDim Preserve szResp(UBound(szResp2))

                                    szError = szResp(0)
                                    If UBound(szResp) > 0 Then
                                        For i = 1 To UBound(szResp)
                                            szError = szError & " " & szResp(i)
                                        Next i
                                    End If
                                    Exp.Item(Exp.ItemIndex, "ALL ITDS") = szError
                                End If
                                szITD = szResp(UBound(szResp))
                                If Len(Exp.Item(Exp.ItemIndex, "TURNAROUNDS")) = 0 Then
                                    Exp.Item(Exp.ItemIndex, "TURNAROUNDS") = szITD
                                Else
                                    Exp.Item(Exp.ItemIndex, "TURNAROUNDS") = Exp.Item(Exp.ItemIndex, "TURNAROUNDS") & " " & szITD
                                End If

                                ' Here TURNAROUNDS is split on single spaces, so its count is the
                                ' number of stored ITD values.
                                szResp2 = Split(Exp.Item(Exp.ItemIndex, "TURNAROUNDS"), " ")

                                Call frmMain.SetStatus("** Item: " & TStr(Exp.ItemIndex + 1) & " Correct! #" & gconstExp(13).varValue & _
                                                       "/" & gconstExp(13).varValue & "; Number of Turnarounds: " & _
                                                       TStr(UBound(szResp2) + 1) & "/" & TStr(glNta))

                                ' Reaching glNta turnarounds runs CalcThrStdForItemDA, and only
                                ' without error text is the row marked FinishedOK.
                                If UBound(szResp2) + 1 >= glNta Then
                                    szError = CalcThrStdForItemDA(Exp.ItemIndex)
                                    If Len(szError) Then GoTo LError
                                    Exp.ItemStatus(Exp.ItemIndex) = clsItemList.Status.FinishedOK
                                End If
                            Else
                                Call frmMain.SetStatus("** Item: " & TStr(Exp.ItemIndex + 1) & " Correct! #" & gconstExp(13).varValue & _
                                                       "/" & gconstExp(13).varValue)
                            End If
                        Else
                            Call frmMain.SetStatus("** Item: " & TStr(Exp.ItemIndex + 1) & " Correct! #" & gconstExp(13).varValue & _
                                                   "/" & gconstExp(13).varValue)
                        End If
                    Else
                        Call frmMain.SetStatus("** Item: " & TStr(Exp.ItemIndex + 1) & " Correct! #" & TStr(j) & "/" & gconstExp(13).varValue)
                    End If
                Else

                    Call frmExp.ShowNextScreen("Nicht Richtig", System.Drawing.Color.Red)

                    If Len(Exp.Item(Exp.ItemIndex, "CORRECT")) = 0 Then
                        Exp.Item(Exp.ItemIndex, "CORRECT") = "0"
                    Else
                        Exp.Item(Exp.ItemIndex, "CORRECT") = Exp.Item(Exp.ItemIndex, "CORRECT") & " 0"
                    End If

                    szResp = Split(Exp.Item(Exp.ItemIndex, "CORRECT"), " ")

                    ' After a wrong answer, the N entries before it are summed; a sum of N means
                    ' all were correct, so this wrong answer is a turnaround. Example with N = 2:
                    ' "1 1 0" sums 2 and turns around, "0 1 0" sums 1 and does not.
                    If UBound(szResp) >= gconstExp(13).varValue Then
                        lCorrectSum = 0
                        For i = 1 To gconstExp(13).varValue
                            lCorrectSum += Val(szResp(UBound(szResp) - i))
                        Next i

                        If lCorrectSum = gconstExp(13).varValue Then
                            Console.WriteLine("TURNAROUND")

                            szResp = Split(Exp.Item(Exp.ItemIndex, "ALL ITDS"), " ")
                            szResp2 = Split(Exp.Item(Exp.ItemIndex, "CORRECT"), " ")
                            If UBound(szResp) > UBound(szResp2) Then
                                ReDim Preserve szResp(UBound(szResp2))

                                szError = szResp(0)
                                If UBound(szResp) > 0 Then
                                    For i = 1 To UBound(szResp)
                                        szError = szError & " " & szResp(i)
                                    Next i
                                End If
                                Exp.Item(Exp.ItemIndex, "ALL ITDS") = szError
                            End If
                            szITD = szResp(UBound(szResp))
                            If Len(Exp.Item(Exp.ItemIndex, "TURNAROUNDS")) = 0 Then
                                Exp.Item(Exp.ItemIndex, "TURNAROUNDS") = szITD
                            Else
                                Exp.Item(Exp.ItemIndex, "TURNAROUNDS") = Exp.Item(Exp.ItemIndex, "TURNAROUNDS") & " " & szITD
                            End If

                            szResp2 = Split(Exp.Item(Exp.ItemIndex, "TURNAROUNDS"), " ")

                            If UBound(szResp2) + 1 >= glNta Then
                                ' As in type 1, FinishedOK comes before the calculation here, and
                                ' a calculation error is turned into FinishedError by LError.
                                Exp.ItemStatus(Exp.ItemIndex) = clsItemList.Status.FinishedOK
                                szError = CalcThrStdForItemDA(Exp.ItemIndex)
                                If Len(szError) Then GoTo LError
                            End If

                            Call frmMain.SetStatus("** Item: " & TStr(Exp.ItemIndex + 1) & " Wrong! Number of Turnarounds: " & _
                                                    TStr(UBound(szResp2) + 1) & "/" & TStr(glNta))
                        Else
                            Call frmMain.SetStatus("** Item: " & TStr(Exp.ItemIndex + 1) & " Wrong!")
                        End If
                    Else
                        Call frmMain.SetStatus("** Item: " & TStr(Exp.ItemIndex + 1) & " Wrong!")
                    End If
                End If

LNextPart2:
                Call Exp.SetOptimalColWidth()

                Loop While Not Exp.NextItem(glNumberInterleaved)

                Exp = Nothing

            End Select
            ' A glExpType outside 0 to 2 runs no trial and reaches this status at once, returning
            ' "".
            Call frmMain.SetStatus("Experiment finished.")
        End With
        szError2 = ""
        GoTo LExit
LCancel:
        szError2 = "Experiment canceled."
        GoTo LExit
LError:
        ' Marks whichever row ItemIndex points at, so a parameter check failing before the first
        ' trial also marks that row FinishedError.
        ItemList.ItemStatus(ItemList.ItemIndex) = clsItemList.Status.FinishedError
        szError2 = "Experiment Error: " & szError
LExit:
        OnStartExperiment = szError2
    End Function
#End Region

    Public Sub OnSnapshot()
    End Sub
    ''' <summary>
    ''' Sets both connection flags and gives constant 0 the same flags as OnLoad plus vfStatic. When
    ''' gblnSettingsForm is True the settings form is told to reload its constants so the change
    ''' shows at once.
    ''' </summary>
    Public Sub OnConnect()
        gblnConnectLeft = True
        gblnConnectRight = True

        gconstExp(0).Flags = VariableFlags.vfEnabled Or VariableFlags.vfNumeric Or VariableFlags.vfIntegerValue Or VariableFlags.vfNonExpValue Or VariableFlags.vfPositive Or VariableFlags.vfStatic

        If gblnSettingsForm Then
            Call frmSettings.UpdateConstants()
        End If
    End Sub
    ''' <summary>
    ''' Restores constant 0's flags to exactly the OnLoad combination, without vfStatic, and
    ''' refreshes the settings form when gblnSettingsForm is True; the connection flags set by
    ''' OnConnect are left unchanged.
    ''' </summary>
    Public Sub OnDisconnect()
        gconstExp(0).Flags = VariableFlags.vfEnabled Or VariableFlags.vfNumeric Or VariableFlags.vfIntegerValue Or VariableFlags.vfNonExpValue Or VariableFlags.vfPositive

        If gblnSettingsForm Then
            Call frmSettings.UpdateConstants()
        End If
    End Sub

    Public Sub OnOutputResponse(ByRef szCmd As String, ByRef varArgs() As Object)
    End Sub
End Module
