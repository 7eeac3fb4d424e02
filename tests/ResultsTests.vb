''' <summary>
''' Checks the result texts built from the item list. For the adaptive types these are means and n-1
''' standard deviations over the last glNtaCalc turnarounds; for discrimination they are percent
''' correct per condition, plus counts of each answer value.
''' </summary>
Public Class ResultsTests

    Private Sub NewList(ByVal lExpType As Integer, ByVal lCount As Integer)
        StartProgram()
        glExpType = lExpType
        ItemList.Clear()
        ItemList.ItemCount = lCount
    End Sub

    <Fact>
    Public Sub ThresholdsFromTheLastTurnarounds()
        NewList(1, 1)
        ItemList.Item(0, "TURNAROUNDS") = "[80 80 80 80] [74 70 74 74] [80 76 80 80] [70 74 72 74]"
        glNtaCalc = 2
        Assert.Equal("", Results.CalcThrStdForItem(0))
        ' The last two vectors [80 76 80 80] and [70 74 72 74] average element by element to [75
        ' 75 76 77]; the first STD is 10/sqrt(2) = 7.07, shown as 7.1, which is the n-1 deviation.
        Assert.Equal("[75 75 76 77]", ItemList.Item(0, "THR"))
        Assert.Equal("[7.1 1.4 5.7 4.2]", ItemList.Item(0, "STD"))
        glNtaCalc = 5
        ' Asking for five turnarounds when only four are present gives error text.
        Assert.NotEqual("", Results.CalcThrStdForItem(0))
        ItemList.Item(0, "TURNAROUNDS") = "100 50 80 60"
        glNtaCalc = 3
        Assert.Equal("", Results.CalcThrStdForItemDA(0))
        ' The last three values, 50 80 60, give a mean of 63.3 and an n-1 deviation of
        ' sqrt(466.7/2) = 15.3.
        Assert.Equal("63.3", ItemList.Item(0, "THR"))
        Assert.Equal("15.3", ItemList.Item(0, "STD"))
        glNtaCalc = 1
        Assert.Equal("", Results.CalcThrStdForItemDA(0))
        Assert.Equal("60", ItemList.Item(0, "THR"))
        Assert.Equal("0", ItemList.Item(0, "STD"))
    End Sub

    <Fact>
    Public Sub ResultsOfDiscrimination()
        NewList(0, 4)
        Dim szRows(,) As String = {{"A", "0", "1"}, {"A", "1", "0"}, {"AB", "1", "1"}, {"AB", "", ""}}
        For i As Integer = 0 To 3
            ItemList.Item(i, "CONDITION") = szRows(i, 0)
            ItemList.Item(i, "RESPONSE") = szRows(i, 1)
            ItemList.Item(i, "CORRECT") = szRows(i, 2)
        Next
        ' The AB row with an empty CORRECT is left out of its count, so AB is 1/1.
        Assert.Equal("A: 1/2 correct (50 %)" & vbCrLf & "AB: 1/1 correct (100 %)" & vbCrLf, Results.GetAverageResults())
        Assert.Equal("RESPONSE 0: 1" & vbCrLf & "RESPONSE 1: 2" & vbCrLf, Results.GetResponseDistribution())
    End Sub

    <Fact>
    Public Sub ResultsOfAdaptiveTypesAreRecalculated()
        NewList(1, 2)
        ItemList.Item(0, "INDEX") = "1"
        ItemList.Item(0, "REF. CONDITION") = "A"
        ItemList.Item(0, "TARGET CONDITION") = "AB"
        ItemList.Item(0, "IP OFFSET") = "2500"
        ItemList.Item(0, "TURNAROUNDS") = "[80 80 80 80] [70 70 70 70] [76 76 76 76]"
        ItemList.Item(0, "RESPONSES") = "0 0 1 1 0"
        ItemList.Item(1, "RESPONSES") = "1"
        ItemList.ItemStatus(0) = clsItemList.Status.FinishedOK
        glNtaCalc = 2
        ' Only the finished row is reported; its last two turnarounds, 70 and 76, give 73 ± 4.2.
        Assert.Equal("INDEX 1 (A / AB, IP OFFSET 2500): [73 73 73 73] ± [4.2 4.2 4.2 4.2]" & vbCrLf, Results.GetAverageResults())
        glNtaCalc = 3
        Assert.Contains("[75.3 75.3 75.3 75.3]", Results.GetAverageResults())
        ' Answers of every row are counted, unfinished row 1 included: three 0s and three 1s.
        Assert.Equal("RESPONSES 0: 3" & vbCrLf & "RESPONSES 1: 3" & vbCrLf, Results.GetResponseDistribution())
        NewList(2, 1)
        ItemList.Item(0, "TARGET CONDITION") = "A"
        ItemList.Item(0, "TURNAROUNDS") = "300 200"
        ItemList.Item(0, "CORRECT") = "1 1 0"
        Assert.Equal("No results.", Results.GetAverageResults())
        ItemList.ItemStatus(0) = clsItemList.Status.FinishedOK
        ' NewList ran StartProgram, which set glNtaCalc back to 2, so 300 and 200 give 250 ± 70.7;
        ' the empty IP OFFSET stays empty in the label.
        Assert.Contains("(A, IP OFFSET ): 250 ± 70.7", Results.GetAverageResults())
        Assert.Equal("CORRECT 0: 1" & vbCrLf & "CORRECT 1: 2" & vbCrLf, Results.GetResponseDistribution())
    End Sub

End Class
