Imports System.Globalization
Imports System.IO

''' <summary>
''' Stimulus files: one pulse a line (tick, electrode, amplitude, range, phase duration), computed
''' by MATLAB through its automation server and written to the data directory.
''' </summary>
Module Stimulus

    Private mobjMatlab As Object        ' MATLAB's automation server, created once
    Private mstEar As EarStimulus       ' the ear of the current stimulus
    Private mPulses As New List(Of Double())    ' its pulses: tick, electrode, amplitude, range, phase duration

    ''' <summary>The path of stimulus file szName: in the data directory (relative to the exe), extension ".stim".</summary>
    Public Function StimulusFilePath(ByVal szName As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, gszDataDirectory, szName & ".stim")
    End Function

    ''' <summary>Starts an empty stimulus for the ear stEar.</summary>
    Public Function NewStimulus(ByRef stEar As EarStimulus) As String
        mstEar = stEar
        mPulses = New List(Of Double())
        Return ""
    End Function

    ''' <summary>
    ''' Calls szFunction(M, args...) in MATLAB, M holding one row "electrode amplitude range phase
    ''' duration" per electrode that is not Nothing, and appends the pulses MATLAB prints.
    ''' </summary>
    Public Function MatlabStimulus(ByVal szFunction As String, ByVal astimParams() As clsSTIMULUS, ByVal ParamArray args() As Object) As String
        Dim szCmd As String, szOut As String
        Dim szRows As New List(Of String)
        For Each st In astimParams
            If st IsNot Nothing Then szRows.Add(Proc.TStr(st.lElectrode) & " " & Proc.TStr(st.sAmp) & " " & Proc.TStr(st.lRange) & " " & Proc.TStr(st.lPhDur))
        Next
        szCmd = szFunction & "([" & Join(szRows.ToArray(), "; ") & "]"
        For Each arg In args
            If Not TypeOf arg Is String Then
                szCmd = szCmd & ", " & Proc.TStr(arg)
            ElseIf Left(arg, 1) = "[" Then
                szCmd = szCmd & ", " & arg
            Else
                szCmd = szCmd & ", '" & arg & "'"
            End If
        Next
        szCmd = szCmd & ")"
        If mobjMatlab Is Nothing Then mobjMatlab = CreateObject("Matlab.Application")
        szOut = mobjMatlab.Execute(szCmd)
        ' One pulse a line; anything else is MATLAB's error message.
        Dim pulses As New List(Of Double())
        For Each szLine In Split(Replace(szOut, vbCr, ""), vbLf)
            If Trim(szLine) = "" Then Continue For
            Dim szNums() As String = szLine.Split(New Char() {" "c, vbTab}, StringSplitOptions.RemoveEmptyEntries)
            Dim pulse(4) As Double
            If szNums.Length <> 5 Then Return szOut.Trim()
            For i As Integer = 0 To 4
                If Not Double.TryParse(szNums(i), NumberStyles.Float, CultureInfo.InvariantCulture, pulse(i)) Then Return szOut.Trim()
            Next
            pulses.Add(pulse)
        Next
        mPulses.AddRange(pulses)
        Return ""
    End Function

    ''' <summary>
    ''' Applies the ear's fades (linear amplitude ramps over the first lFadeIn and the last lFadeOut
    ''' ticks from the first to the last pulse) and writes the stimulus to StimulusFilePath(szStimFile).
    ''' blnShow also prints it to the console.
    ''' </summary>
    Public Function AssembleStimulus(ByVal blnShow As Boolean) As String
        Dim szFile As String = StimulusFilePath(mstEar.szStimFile)
        If Not Directory.Exists(Path.GetDirectoryName(szFile)) Then Return "The data directory " & Path.GetDirectoryName(szFile) & " does not exist."
        Dim szLines As New List(Of String)
        If mPulses.Count > 0 Then
            Dim dFirst As Double = mPulses.Min(Function(p) p(0))
            Dim dLast As Double = mPulses.Max(Function(p) p(0))
            For Each p In mPulses
                Dim dGain As Double = 1
                If mstEar.lFadeIn > 0 Then dGain = Math.Min(dGain, (p(0) - dFirst) / mstEar.lFadeIn)
                If mstEar.lFadeOut > 0 Then dGain = Math.Min(dGain, (dLast - p(0)) / mstEar.lFadeOut)
                szLines.Add(Proc.TStr(p(0)) & " " & Proc.TStr(p(1)) & " " & Proc.TStr(Math.Round(p(2) * dGain, 2)) & " " & Proc.TStr(p(3)) & " " & Proc.TStr(p(4)))
            Next
        End If
        File.WriteAllLines(szFile, szLines)
        If blnShow Then
            Console.WriteLine(mstEar.szStimFile)
            For Each szLine In szLines
                Console.WriteLine(szLine)
            Next
        End If
        Return ""
    End Function

    ''' <summary>Drops the current stimulus.</summary>
    Public Sub CloseStimulus()
        mPulses = New List(Of Double())
    End Sub

    ''' <summary>True when the stimulus file szName exists.</summary>
    Public Function CheckStimulationFile(ByVal szName As String) As Boolean
        Return File.Exists(StimulusFilePath(szName))
    End Function

End Module
