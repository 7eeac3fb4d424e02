''' <summary>
''' Builds the item list from the experiment variables through OnCreateItemList and checks its size
''' and row order for each experiment type. It then checks how NextItem picks the current item among
''' the unfinished ones.
''' </summary>
Public Class ItemListTests

    Private Sub SetVariables(ByVal lExpType As Integer, ByVal ParamArray szValues() As String)
        StartProgram()
        glExpType = lExpType
        For i As Integer = 0 To UBound(szValues)
            ' Value i goes to variable i, so the order of szValues follows the variable table;
            ' ApplySettings then turns the strings into the globals that OnCreateItemList reads.
            gvarExp(i).szValue = szValues(i)
        Next
        Call Forms.frmSettings.ApplySettings()
        Assert.Equal(0, Events.OnCreateItemList())
    End Sub

    <Fact>
    Public Sub CreateItemListDiscrimination()
        ' Eight A rows come from 4 ITDs x 1 amplitude x 2 channels, and sixteen AB rows come from
        ' 1 amplitude x 4 ITDs x 2 offsets x 2 channels, giving 24.
        SetVariables(0, "a", "a;ab", "2500;5000", "100;200;400;800", "10;20;40;80", "80", "81", "82", "83")
        With ItemList
            Assert.Equal(24, .ItemCount)
            ' A: ITD x amplitude x channel; AB: amplitude x ITD x offset x channel.
            Assert.Equal("A", .Item(0, "CONDITION"))
            Assert.Equal("0", .Item(0, "IP OFFSET"))
            Assert.Equal("1", .Item(1, "CHANNEL"))
            ' A and B ITDs go by position: row 2 pairs the second A value 200 with the second B
            ' value 20.
            Assert.Equal("200", .Item(2, "A ITD"))
            Assert.Equal("20", .Item(2, "B ITD"))
            Assert.Equal("AB", .Item(8, "CONDITION"))
            Assert.Equal("5000", .Item(10, "IP OFFSET"))
            Assert.Equal("100", .Item(10, "A ITD"))
            Assert.Equal("800", .Item(23, "A ITD"))
            Assert.Equal("83", .Item(23, "b amp r"))
            ' INDEX counts from 1, so the last of 24 rows has INDEX 24.
            Assert.Equal("24", .Item(23, "INDEX"))
        End With
    End Sub

    <Fact>
    Public Sub CreateItemListAdaptiveTypes()
        SetVariables(1, "A;B", "A;AB", "2500;5000", "", "", "80;90", "81;91", "82;92", "83;93", "0;1")
        With ItemList
            ' Reference conditions x (A: rules, AB: offsets x rules).
            Assert.Equal(2 * (2 + 2 * 2), .ItemCount)
            Assert.Equal("B", .Item(6, "REF. CONDITION"))
            Assert.Equal("AB", .Item(4, "TARGET CONDITION"))
            Assert.Equal("5000", .Item(4, "IP OFFSET"))
            Assert.Equal("80", .Item(4, "A START AMP L"))
            Assert.Equal("91", .Item(5, "A START AMP R"))
            ' The start amplitudes go with the rule at the same position: row 4 with rule 0 takes
            ' 80, and row 5 with rule 1 takes 91.
            Assert.Equal("1", .Item(5, "DEC. RULE"))
        End With
        ' Type 2 has no reference condition and no rules: one A row plus one AB row per offset.
        SetVariables(2, "", "A;AB", "2500;5000", "", "", "80", "81", "82", "83")
        With ItemList
            Assert.Equal(3, .ItemCount)
            Assert.Equal("0", .Item(0, "IP OFFSET"))
            Assert.Equal("5000", .Item(2, "IP OFFSET"))
            Assert.Equal("83", .Item(2, "B AMP R"))
            Assert.Equal("", .Item(2, "DEC. RULE"))
        End With
    End Sub

    <Fact>
    Public Sub NextItemTakesTurnsAmongUnfinishedItems()
        StartProgram()
        With ItemList
            .Clear()
            .ItemCount = 5
            .Item(4, "INDEX") = "5"
            ' Without interleaving the first unfinished item stays current.
            .ItemIndex = 0
            Assert.False(.NextItem())
            Assert.Equal(0, .ItemIndex)
            .ItemStatus(0) = clsItemList.Status.FinishedOK
            Assert.False(.NextItem())
            Assert.Equal(1, .ItemIndex)
            ' Three interleaved: 1, 2, 3 in turn, then back to 1; finished items leave the group.
            Assert.False(.NextItem(3))
            Assert.Equal(2, .ItemIndex)
            Assert.False(.NextItem(3))
            Assert.Equal(3, .ItemIndex)
            Assert.False(.NextItem(3))
            Assert.Equal(1, .ItemIndex)
            .ItemStatus(2, "") = clsItemList.Status.FinishedError
            Assert.False(.NextItem(3))
            Assert.Equal(3, .ItemIndex)
            Assert.False(.NextItem(3))
            Assert.Equal(4, .ItemIndex)
            For i As Integer = 0 To 4
                .ItemStatus(i) = clsItemList.Status.FinishedOK
            Next
            ' NextItem returns True only once no item is left unfinished.
            Assert.True(.NextItem(3))
        End With
    End Sub

End Class
