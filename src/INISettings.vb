Imports System.IO

''' <summary>
''' The settings file ExpSuite.ini beside the exe: [Experiment], [Constants], [Variables],
''' [Library], [Fitting Left] and [Fitting Right]. Read at start, written when the settings form
''' is confirmed.
''' </summary>
Module INISettings

    ''' <summary>
    ''' The path is built from the application's base directory rather than the working directory,
    ''' so the same file is found however the program is started.
    ''' </summary>
    Public ReadOnly gszINIFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ExpSuite.ini")

    ''' <summary>
    ''' This is keyed by signal index, and SignalDefault replaces an earlier entry with the same
    ''' index instead of adding a second one.
    ''' </summary>
    Private msngSignalDefault As New Dictionary(Of Integer, Object())

    ''' <summary>Keeps the defaults of signal lIndex.</summary>
    Public Sub SignalDefault(ByVal lIndex As Integer, ByVal s1 As Single, ByVal s2 As Single, ByVal s3 As Single, ByVal s4 As Single, ByVal s5 As Single, ByVal s6 As Single, ByVal lValue As Integer)
        msngSignalDefault(lIndex) = New Object() {s1, s2, s3, s4, s5, s6, lValue}
    End Sub

    ''' <summary>Reads the settings file into the globals. Returns "" or error text.</summary>
    Public Function ReadSettings(ByVal szFile As String) As String
        ' Section and key names compare case-insensitively, so "[library]" and "aell" find the
        ' values written as "[Library]" and "AElL".
        Dim ini As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        Dim szSection As String = ""
        Dim szLine As String
        Dim lPos As Integer
        Dim i As Integer
        ' A missing file returns before any global is changed, so the values set up by OnLoad stay
        ' in place; Main shows this text and still applies the settings.
        If Not File.Exists(szFile) Then Return "Settings file not found: " & szFile
        For Each szLine In File.ReadAllLines(szFile)
            szLine = Trim(szLine)
            ' "[Fitting Left]" opens section "Fitting Left", because Mid from position 2 with
            ' length Len-2 drops both brackets; a repeated header adds keys to the existing
            ' section instead of replacing it.
            If szLine.StartsWith("[") And szLine.EndsWith("]") Then
                szSection = Mid(szLine, 2, Len(szLine) - 2)
                If Not ini.ContainsKey(szSection) Then ini(szSection) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ElseIf Len(szSection) > 0 And Not szLine.StartsWith(";") Then
                ' Lines before the first header and lines starting with ";" never get here. Only
                ' the first "=" splits, and lPos > 1 demands a non-empty key, so "=5" and lines
                ' without "=" are dropped. "A = 5" stores key "A" with value "5", and a later
                ' duplicate key overwrites the earlier one.
                lPos = InStr(szLine, "=")
                If lPos > 1 Then ini(szSection)(Trim(Left(szLine, lPos - 1))) = Trim(Mid(szLine, lPos + 1))
            End If
        Next
        ' Val gives 0 for text that does not start with a number, so an unreadable ExpType falls
        ' back to type 0.
        glExpType = CInt(Val(GetValue(ini, "Experiment", "ExpType", "0")))
        ' The default argument is evaluated even when the key exists, so at least one directory
        ' must have been added through AddDir before this runs.
        gszDataDirectory = GetValue(ini, "Experiment", "DataDirectory", FWintern.DataDirectory.gszDirPaths(0))
        ' gconstExp must already be dimensioned, by OnLoad, for UBound to work; values stay text
        ' here and OnSet converts them with Val later.
        For i = 0 To UBound(gconstExp)
            gconstExp(i).varValue = GetValue(ini, "Constants", gconstExp(i).szName, CStr(gconstExp(i).varDefault))
        Next
        For i = 0 To UBound(gvarExp)
            gvarExp(i).szValue = GetValue(ini, "Variables", gvarExp(i).szName, gvarExp(i).szDefault)
        Next
        ' With blnWrite False, each library key missing from the file keeps the global's current
        ' value, because Exchange passes that value as the default.
        Call ExchangeLibrary(ini, False)
        gfreqParL = ReadFitting(ini, "Fitting Left")
        gfreqParR = ReadFitting(ini, "Fitting Right")
        ' Once the file exists the result is always "", since missing or malformed keys fall back
        ' to defaults without a message.
        Return ""
    End Function

    ''' <summary>Writes the globals to the settings file. Returns "" or error text.</summary>
    Public Function WriteSettings(ByVal szFile As String) As String
        Dim ini As New Dictionary(Of String, Dictionary(Of String, String))
        Dim sb As New System.Text.StringBuilder
        Dim i As Integer
        ini("Experiment") = New Dictionary(Of String, String)
        ' TStr goes through Str, which always writes a dot as the decimal separator, so Val reads
        ' the value back the same way in any locale.
        ini("Experiment")("ExpType") = TStr(glExpType)
        ini("Experiment")("DataDirectory") = gszDataDirectory
        ini("Constants") = New Dictionary(Of String, String)
        For i = 0 To UBound(gconstExp)
            ini("Constants")(gconstExp(i).szName) = CStr(gconstExp(i).varValue)
        Next
        ini("Variables") = New Dictionary(Of String, String)
        For i = 0 To UBound(gvarExp)
            ini("Variables")(gvarExp(i).szName) = gvarExp(i).szValue
        Next
        ' The [Library] section must exist before ExchangeLibrary runs, since Exchange writes
        ' straight into ini("Library").
        ini("Library") = New Dictionary(Of String, String)
        Call ExchangeLibrary(ini, True)
        ini("Fitting Left") = WriteFitting(gfreqParL)
        ini("Fitting Right") = WriteFitting(gfreqParR)
        ' The file is rebuilt from these dictionaries alone, so comment lines and unknown keys in
        ' the old file are not kept; each section ends with a blank line.
        For Each kvSection In ini
            sb.AppendLine("[" & kvSection.Key & "]")
            For Each kv In kvSection.Value
                sb.AppendLine(kv.Key & "=" & kv.Value)
            Next
            sb.AppendLine()
        Next
        Try
            File.WriteAllText(szFile, sb.ToString)
        Catch ex As Exception
            Return "Settings file not written: " & ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>Reads (blnWrite False) or writes the library settings of section [Library].</summary>
    Private Sub ExchangeLibrary(ByVal ini As Dictionary(Of String, Dictionary(Of String, String)), ByVal blnWrite As Boolean)
        ' Each global is passed ByRef to an Object parameter, so VB hands Exchange a boxed copy
        ' and converts the result back to the global's own type on return; the Double from Val
        ' becomes an Integer again for the gl fields.
        Call Exchange(ini, "AElL", glAElL, blnWrite)
        Call Exchange(ini, "AElR", glAElR, blnWrite)
        Call Exchange(ini, "ArefAmpL", glArefAmpL, blnWrite)
        Call Exchange(ini, "ArefAmpR", glArefAmpR, blnWrite)
        Call Exchange(ini, "StartITD", gsStartITD, blnWrite)
        Call Exchange(ini, "OffsetL", glOffsetL, blnWrite)
        Call Exchange(ini, "OffsetR", glOffsetR, blnWrite)
        Call Exchange(ini, "FadeIn", gsFadeIn, blnWrite)
        Call Exchange(ini, "FadeOut", gsFadeOut, blnWrite)
        Call Exchange(ini, "PreStimBreak", glPreStimBreak, blnWrite)
        Call Exchange(ini, "PreStimVisu", glPreStimVisu, blnWrite)
        Call Exchange(ini, "InterStimBreak", glInterStimBreak, blnWrite)
        Call Exchange(ini, "PostStimVisu", glPostStimVisu, blnWrite)
        ' Boolean globals are written as "True" or "False" and read back with CBool.
        Call Exchange(ini, "ShowStimulus", gblnShowStimulus, blnWrite)
        Call Exchange(ini, "ExpOnTop", gblnExpOnTop, blnWrite)
        Call Exchange(ini, "TimeBaseL", gstLeft.sTimeBase, blnWrite)
        Call Exchange(ini, "TimeBaseR", gstRight.sTimeBase, blnWrite)
    End Sub

    Private Sub Exchange(ByVal ini As Dictionary(Of String, Dictionary(Of String, String)), ByVal szKey As String, ByRef varValue As Object, ByVal blnWrite As Boolean)
        If blnWrite Then
            ini("Library")(szKey) = If(TypeOf varValue Is Boolean, CStr(varValue), TStr(varValue))
        ElseIf TypeOf varValue Is Boolean Then
            ' CBool accepts "True", "False" or a number; any other text in the file raises an
            ' exception that ReadSettings does not catch.
            varValue = CBool(GetValue(ini, "Library", szKey, CStr(varValue)))
        Else
            ' Val reads only the leading number, so "12ms" gives 12 and "abc" gives 0.
            varValue = Val(GetValue(ini, "Library", szKey, TStr(varValue)))
        End If
    End Sub

    ''' <summary>
    ''' The default is used when either the section or the key is missing; a key present with an
    ''' empty value returns "".
    ''' </summary>
    Private Function GetValue(ByVal ini As Dictionary(Of String, Dictionary(Of String, String)), ByVal szSection As String, ByVal szKey As String, ByVal szDefault As String) As String
        If ini.ContainsKey(szSection) AndAlso ini(szSection).ContainsKey(szKey) Then Return ini(szSection)(szKey)
        Return szDefault
    End Function

    ''' <summary>One key per electrode 1..N: range;phase duration (us);THR;MCL.</summary>
    Private Function ReadFitting(ByVal ini As Dictionary(Of String, Dictionary(Of String, String)), ByVal szSection As String) As FreqParameter()
        Dim freqPar() As FreqParameter = New FreqParameter() {}
        Dim szParts() As String
        ' Keys "1", "2", "3" and so on are read in order until the first missing or empty one, so
        ' with keys 1, 2 and 4 only two electrodes are loaded.
        Do While Len(GetValue(ini, szSection, TStr(freqPar.Length + 1), "")) > 0
            ' The appended ";;;" guarantees four parts: "3" becomes "3;;;", which splits to
            ' {"3","","",""}, and the empty fields read as 0.
            szParts = Split(GetValue(ini, szSection, TStr(freqPar.Length + 1), "") & ";;;", ";")
            ' The array grows by one element while keeping the existing entries, and the new
            ' electrode is filled at UBound.
            ReDim Preserve freqPar(freqPar.Length)
            With freqPar(UBound(freqPar))
                .lRange = CInt(Val(szParts(0)))
                .lPhDur = CInt(Val(szParts(1)))
                .sTHR = CSng(Val(szParts(2)))
                .sMCL = CSng(Val(szParts(3)))
            End With
        Loop
        Return freqPar
    End Function

    Private Function WriteFitting(ByVal freqPar() As FreqParameter) As Dictionary(Of String, String)
        Dim section As New Dictionary(Of String, String)
        Dim i As Integer
        For i = 0 To UBound(freqPar)
            ' This mirrors ReadFitting, numbering keys from 1: range 2, phase duration 25, THR 100
            ' and MCL 150.5 give "1=2;25;100;150.5".
            section(TStr(i + 1)) = TStr(freqPar(i).lRange) & ";" & TStr(freqPar(i).lPhDur) & ";" & TStr(freqPar(i).sTHR) & ";" & TStr(freqPar(i).sMCL)
        Next
        Return section
    End Function

End Module
