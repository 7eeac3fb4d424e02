''' <summary>
''' Thresholds of the adaptive experiments and the entries of the results box on frmMain.
''' </summary>
Module Results

    ''' <summary>
    ''' Type 1: THR and STD of the item in lRow from the last glNtaCalc amplitude vectors of
    ''' TURNAROUNDS, as vectors "[aL aR bL bR]". Returns "" or error text.
    ''' </summary>
    Public Function CalcThrStdForItem(ByVal lRow As Integer) As String
        ' "[1 2 3 4] [5 6 7 8]" splits into "[1 2 3 4" and "[5 6 7 8]"; the remaining brackets are
        ' stripped later, so both forms parse.
        Dim szEntries() As String = Split(ItemList.Item(lRow, "TURNAROUNDS"), "] ")
        Dim sValues()() As Double
        Dim szThr As String = ""
        Dim szStd As String = ""
        Dim i As Integer
        ' The Len check is needed because splitting an empty text still yields one element, which
        ' would otherwise count as a turnaround.
        If Len(ItemList.Item(lRow, "TURNAROUNDS")) = 0 Or UBound(szEntries) + 1 < glNtaCalc Then Return "Item " & TStr(lRow + 1) & ": fewer turnarounds than Turnarounds for Calculation (" & TStr(glNtaCalc) & ")"
        ' sValues(i) holds the i-th vector counted back from the end, so i = 0 is the latest
        ' turnaround.
        ReDim sValues(glNtaCalc - 1)
        For i = 0 To glNtaCalc - 1
            ' Fields are split on single spaces, so a double space yields an empty field; Val
            ' reads it as 0 and it raises the count, which makes the four-value check below fail.
            sValues(i) = Array.ConvertAll(Split(Trim(Replace(Replace(szEntries(UBound(szEntries) - i), "[", ""), "]", "")), " "), Function(sz) Val(sz))
            If UBound(sValues(i)) <> 3 Then Return "Item " & TStr(lRow + 1) & ": turnaround " & szEntries(UBound(szEntries) - i) & " is not a vector of four amplitudes"
        Next
        ' For each position (aL, aR, bL, bR) the mean and spread are taken across the selected
        ' vectors, and each result is rounded to one decimal, for example THR "[12.3 10 11.5
        ' 9.8]".
        For i = 0 To 3
            Dim lAmp As Integer = i
            Dim sMean As Double, sStd As Double
            Call MeanStd(Array.ConvertAll(sValues, Function(v) v(lAmp)), sMean, sStd)
            szThr = szThr & " " & TStr(Math.Round(sMean, 1))
            szStd = szStd & " " & TStr(Math.Round(sStd, 1))
        Next
        ItemList.Item(lRow, "THR") = "[" & Trim(szThr) & "]"
        ItemList.Item(lRow, "STD") = "[" & Trim(szStd) & "]"
        Return ""
    End Function

    ''' <summary>Type 2: THR and STD of the item in lRow from the last glNtaCalc ITDs of TURNAROUNDS.</summary>
    Public Function CalcThrStdForItemDA(ByVal lRow As Integer) As String
        Dim szEntries() As String = Split(ItemList.Item(lRow, "TURNAROUNDS"), " ")
        Dim sMean As Double, sStd As Double
        If Len(ItemList.Item(lRow, "TURNAROUNDS")) = 0 Or UBound(szEntries) + 1 < glNtaCalc Then Return "Item " & TStr(lRow + 1) & ": fewer turnarounds than Turnarounds for Calculation (" & TStr(glNtaCalc) & ")"
        ' Skip keeps only the last glNtaCalc values: with 8 ITDs and glNtaCalc 6 it skips 2 and
        ' averages entries 3 to 8.
        Call MeanStd(Array.ConvertAll(szEntries, Function(sz) Val(sz)).Skip(szEntries.Length - glNtaCalc).ToArray, sMean, sStd)
        ItemList.Item(lRow, "THR") = TStr(Math.Round(sMean, 1))
        ItemList.Item(lRow, "STD") = TStr(Math.Round(sStd, 1))
        Return ""
    End Function

    ''' <summary>Mean and standard deviation (n-1; 0 for one value).</summary>
    Private Sub MeanStd(ByVal sValues() As Double, ByRef sMean As Double, ByRef sStd As Double)
        ' This is a sample deviation: for 2, 4 and 6 the mean is 4, the squared deviations sum to
        ' 8, and 8/2 = 4 gives a deviation of 2.
        Dim sSum As Double = 0
        sMean = sValues.Average
        For Each s As Double In sValues
            sSum = sSum + (s - sMean) ^ 2
        Next
        sStd = If(sValues.Length > 1, Math.Sqrt(sSum / (sValues.Length - 1)), 0)
    End Sub

    ''' <summary>
    ''' "Show Average Results": types 1 and 2 recalculate THR and STD of every FinishedOK item and
    ''' list them; type 0 gives the share of correct answers per condition.
    ''' </summary>
    Public Function GetAverageResults() As String
        Dim szResult As String = ""
        Dim szError As String
        Dim i As Integer
        With ItemList
            ' Type 0 counts, per CONDITION, the items with a non-empty CORRECT; only "1" counts as
            ' correct and any other value counts as wrong.
            If glExpType = 0 Then
                Dim lAnswered As New Dictionary(Of String, Integer)
                Dim lCorrect As New Dictionary(Of String, Integer)
                For i = 0 To .ItemCount - 1
                    If Len(.Item(i, "CORRECT")) Then
                        Dim szCondition As String = .Item(i, "CONDITION")
                        lAnswered(szCondition) = If(lAnswered.ContainsKey(szCondition), lAnswered(szCondition), 0) + 1
                        lCorrect(szCondition) = If(lCorrect.ContainsKey(szCondition), lCorrect(szCondition), 0) + If(.Item(i, "CORRECT") = "1", 1, 0)
                    End If
                Next
                For Each szCondition As String In lAnswered.Keys
                    ' For example, 7 correct out of 10 answered gives "7/10 correct (70 %)".
                    szResult = szResult & szCondition & ": " & TStr(lCorrect(szCondition)) & "/" & TStr(lAnswered(szCondition)) & " correct (" & TStr(Math.Round(100 * lCorrect(szCondition) / lAnswered(szCondition), 1)) & " %)" & vbCrLf
                Next
            Else
                For i = 0 To .ItemCount - 1
                    If .ItemStatus(i) = clsItemList.Status.FinishedOK Then
                        ' Every type other than 0 and 1 takes the ITD path; the recalculation
                        ' overwrites the THR and STD columns of the item.
                        szError = If(glExpType = 1, CalcThrStdForItem(i), CalcThrStdForItemDA(i))
                        If Len(szError) Then
                            szResult = szResult & szError & vbCrLf
                        Else
                            szResult = szResult & "INDEX " & .Item(i, "INDEX") & " (" & If(glExpType = 1, .Item(i, "REF. CONDITION") & " / ", "") & .Item(i, "TARGET CONDITION") & ", IP OFFSET " & .Item(i, "IP OFFSET") & "): " & .Item(i, "THR") & " ± " & .Item(i, "STD") & vbCrLf
                        End If
                    End If
                Next
            End If
        End With
        Return If(Len(szResult), szResult, "No results.")
    End Function

    ''' <summary>"Show Response Distribution": how often each answer was given.</summary>
    Public Function GetResponseDistribution() As String
        ' The column is picked by position: 0 RESPONSE, 1 RESPONSES, 2 CORRECT, so glExpType must
        ' lie in 0 to 2.
        Dim szColumn As String = New String() {"RESPONSE", "RESPONSES", "CORRECT"}(glExpType)
        ' The sorted dictionary lists answers in string order, so "10" comes before "2".
        Dim lCount As New SortedDictionary(Of String, Integer)
        Dim szResult As String = ""
        Dim i As Integer
        For i = 0 To ItemList.ItemCount - 1
            ' A cell may hold several answers separated by spaces, each counted on its own, while
            ' the empty pieces from double spaces are skipped.
            For Each szAnswer As String In Split(ItemList.Item(i, szColumn), " ")
                If Len(szAnswer) Then lCount(szAnswer) = If(lCount.ContainsKey(szAnswer), lCount(szAnswer), 0) + 1
            Next
        Next
        For Each kv In lCount
            szResult = szResult & szColumn & " " & kv.Key & ": " & TStr(kv.Value) & vbCrLf
        Next
        Return If(Len(szResult), szResult, "No responses.")
    End Function

End Module
