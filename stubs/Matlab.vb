' Stand-in for MATLAB's automation server (MATLAB is a host program that cannot be had here).
Imports System.Globalization
Imports System.Text.RegularExpressions

<System.Runtime.InteropServices.ProgId("Matlab.Application")>
Public Class Matlab

    ''' <summary>Runs one command and returns what MATLAB prints. Only AppendMultiPulseTrain is known.</summary>
    Public Function Execute(ByVal szCommand As String) As String
        ' Only a single call of the form name(arguments) is understood in this stub; MATLAB would
        ' also run statements, assignments and several commands in one string.
        Dim mCall As Match = Regex.Match(szCommand.Trim(), "^(\w+)\((.*)\);?$")
        If Not mCall.Success Then Return "??? Error: Unbalanced or unexpected parenthesis or bracket." & vbLf
        ' Any other function gives an undefined-function message here, whereas MATLAB's automation
        ' server runs whatever command it is sent and returns what it prints.
        If mCall.Groups(1).Value <> "AppendMultiPulseTrain" Then Return "??? Undefined function or variable '" & mCall.Groups(1).Value & "'." & vbLf
        Dim szErr As String = "??? Error using ==> AppendMultiPulseTrain" & vbLf
        ' The arguments: split at the commas outside brackets.
        Dim args As New List(Of String), lDepth As Integer, lStart As Integer
        Dim s As String = mCall.Groups(2).Value
        For i As Integer = 0 To s.Length
            If i = s.Length OrElse (s(i) = ","c And lDepth = 0) Then
                args.Add(s.Substring(lStart, i - lStart).Trim())
                lStart = i + 1
            ElseIf s(i) = "["c Then
                lDepth += 1
            ElseIf s(i) = "]"c Then
                lDepth -= 1
            End If
        Next
        If args.Count <> 7 Then Return szErr & If(args.Count > 7, "Too many", "Not enough") & " input arguments." & vbLf
        ' M: rows electrode, amplitude, range, phase duration; row 1 = pair A, row 2 = pair B.
        Dim M As Double()() = Nothing, itd As Double()() = Nothing
        Dim periods, period, offset, ipOffset As Double
        If Not (ParseMatrix(args(0), M) AndAlso M.Length = 2 AndAlso M.All(Function(r) r.Length = 4) AndAlso
                ParseMatrix(args(3), itd) AndAlso itd.Length = 1 AndAlso itd(0).Length = 2 AndAlso
                ParseNumber(args(1), periods) AndAlso ParseNumber(args(2), period) AndAlso
                ParseNumber(args(4), offset) AndAlso ParseNumber(args(6), ipOffset)) Then
            Return szErr & "Invalid electrode matrix, ITDs or times." & vbLf
        End If
        Dim szCond As String = args(5)
        If Not (szCond = "'A'" Or szCond = "'B'" Or szCond = "'AB'") Then Return szErr & "Unknown condition " & szCond & "." & vbLf
        ' In every period: A at offset + p*period + itdA, B at offset + p*period + ipOffset + itdB.
        Dim pulses As New List(Of Double())
        For p As Integer = 0 To CInt(periods) - 1
            If szCond.Contains("A") Then pulses.Add({offset + p * period + itd(0)(0), M(0)(0), M(0)(1), M(0)(2), M(0)(3)})
            If szCond.Contains("B") Then pulses.Add({offset + p * period + ipOffset + itd(0)(1), M(1)(0), M(1)(1), M(1)(2), M(1)(3)})
        Next
        Dim sb As New System.Text.StringBuilder
        For Each pulse In pulses.OrderBy(Function(x) x(0))
            sb.Append(String.Join(" ", pulse.Select(Function(x) x.ToString(CultureInfo.InvariantCulture)))).Append(vbLf)
        Next
        Return sb.ToString()
    End Function

    Private Function ParseNumber(ByVal sz As String, ByRef d As Double) As Boolean
        Return Double.TryParse(sz, NumberStyles.Float, CultureInfo.InvariantCulture, d)
    End Function

    ''' <summary>"[a b; c d]" (or "[a, b]") into rows of numbers.</summary>
    Private Function ParseMatrix(ByVal sz As String, ByRef rows As Double()()) As Boolean
        If Not (sz.StartsWith("[") And sz.EndsWith("]")) Then Return False
        Dim lst As New List(Of Double())
        For Each szRow In sz.Substring(1, sz.Length - 2).Split(";"c)
            Dim row As New List(Of Double), d As Double
            For Each szNum In szRow.Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                If Not ParseNumber(szNum, d) Then Return False
                row.Add(d)
            Next
            lst.Add(row.ToArray())
        Next
        rows = lst.ToArray()
        Return True
    End Function

End Class
