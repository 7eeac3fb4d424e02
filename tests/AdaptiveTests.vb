Public Class AdaptiveTests

    Private Function Row(ByVal lExpType As Integer, ByVal ParamArray szColumns() As String) As clsItemList
        StartProgram()
        gszDataDirectory = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "ExpSuiteAdaptive")).FullName
        glExpType = lExpType
        ' Pair B's reference amplitude (constant 5) of 0 has no say in the adaptive rule.
        gconstExp(5).varValue = "0"
        ItemList.Clear()
        ItemList.ItemCount = 1
        For i As Integer = 0 To UBound(szColumns) Step 2
            ItemList.Item(0, szColumns(i)) = szColumns(i + 1)
        Next
        Return ItemList
    End Function

    ''' <summary>One step of CreateStimSequence after the given answers; returns its result.</summary>
    Private Function StepAfter(ByVal szColumn As String, ByVal szAnswers As String) As String
        Dim szLeft As String = "", szRight As String = "", szLeftRef As String = "", szRightRef As String = ""
        ItemList.Item(0, szColumn) = szAnswers
        Return Create.CreateStimSequence(0, szLeft, szRight, szLeftRef, szRightRef)
    End Function

    <Fact>
    Public Sub LoudnessBalancingSteps()
        ' Step 6 % of the dynamic range 20..120 is 6; the rule's N is constant 13 (2).
        With Row(1, "REF. CONDITION", "A", "TARGET CONDITION", "A", "IP OFFSET", "0", "A START AMP L", "80", "A START AMP R", "80", "B START AMP L", "80", "B START AMP R", "80", "DEC. RULE", "0")
            Assert.Equal("", StepAfter("RESPONSES", ""))
            Assert.Equal("[80 80 80 80]", .Item(0, "AMPS"))
            Assert.Equal("", StepAfter("RESPONSES", "0"))
            Assert.EndsWith("] [80 80 80 80]", .Item(0, "AMPS"))
            ' Rule 0: a run of N rule answers lowers, a wrong answer raises.
            Assert.Equal("", StepAfter("RESPONSES", "0 0"))
            Assert.EndsWith("] [74 74 74 74]", .Item(0, "AMPS"))
            Assert.Equal("", StepAfter("RESPONSES", "0 0 0"))
            Assert.EndsWith("] [74 74 74 74]", .Item(0, "AMPS"))
            .Item(0, "TURNAROUNDS") = "[74 74 74 74]"
            Assert.Equal("", StepAfter("RESPONSES", "0 0 0 1"))
            Assert.EndsWith("] [78 78 78 78]", .Item(0, "AMPS"))
            Assert.Equal(5, Split(.Item(0, "AMPS"), "] [").Length)
            ' More amplitude vectors than answers: the unanswered ones are dropped, the rest kept apart.
            .Item(0, "AMPS") = "[80 80 80 80] [74 74 74 74] [68 68 68 68]"
            Assert.Equal("", StepAfter("RESPONSES", "0 1"))
            Assert.Equal("[80 80 80 80] [74 74 74 74] [78 78 78 78]", .Item(0, "AMPS"))
            ' Rule 1 raises after its run; leaving THR..MCL ends the item.
            .Item(0, "DEC. RULE") = "1"
            .Item(0, "AMPS") = "[116 80 80 80] [116 80 80 80]"
            .Item(0, "TURNAROUNDS") = ""
            Assert.Equal("SkipItem", StepAfter("RESPONSES", "1 1"))
            Assert.StartsWith("!!! WARNING: Level(s) out of Range!!!", .Item(0, "DESCRIPTION"))
            Assert.Equal(clsItemList.Status.FinishedError, .ItemStatus(0))
        End With
    End Sub

    <Fact>
    Public Sub AdaptiveDiscriminationSteps()
        With Row(2, "TARGET CONDITION", "A", "IP OFFSET", "0", "A AMP L", "80", "A AMP R", "80", "B AMP L", "80", "B AMP R", "80")
            Assert.Equal("", StepAfter("CORRECT", ""))
            Assert.Equal("400", .Item(0, "ALL ITDS"))
            Assert.Equal("", StepAfter("CORRECT", "1"))
            Assert.Equal("400 400", .Item(0, "ALL ITDS"))
            ' Down after N correct, up after a wrong answer.
            Assert.Equal("", StepAfter("CORRECT", "1 1"))
            Assert.Equal("400 400 394", .Item(0, "ALL ITDS"))
            ' After a turnaround the step is 6 * 0.7.
            .Item(0, "TURNAROUNDS") = "400"
            Assert.Equal("", StepAfter("CORRECT", "1 1 0"))
            Assert.Equal("400 400 394 398.2", .Item(0, "ALL ITDS"))
            ' Clamped at 0.
            .Item(0, "ALL ITDS") = "3 3"
            Assert.Equal("", StepAfter("CORRECT", "1 1"))
            Assert.Equal("3 3 0", .Item(0, "ALL ITDS"))
            ' Above "Terminate above" the item ends.
            .Item(0, "ALL ITDS") = "998"
            Assert.Equal("SkipItem", StepAfter("CORRECT", "0"))
            Assert.StartsWith("!!! WARNING: ITD out of Range!!!", .Item(0, "DESCRIPTION"))
            Assert.Equal("", .Item(0, "THR"))
        End With
    End Sub

End Class
