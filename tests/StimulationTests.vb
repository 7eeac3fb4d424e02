Imports System.IO

Public Class StimulationTests

    ''' <summary>Writes stimulus file szName into the data directory: lPulses pulses, 100 ticks apart.</summary>
    Private Shared Sub WriteStim(ByVal szName As String, ByVal lPulses As Integer)
        ' Pulse i sits at tick i*100, so n pulses end at tick (n-1)*100; every pulse has the same
        ' other four fields.
        File.WriteAllLines(StimulusFilePath(szName), Enumerable.Range(0, lPulses).Select(Function(i) TStr(i * 100) & " 5 80 0 5"))
    End Sub

    Private Shared Sub UseTempData()
        StartProgram()
        gszDataDirectory = Path.Combine(Path.GetTempPath(), "ExpSuiteStimTests")
        ' Creating a folder that already exists does nothing, so repeated runs share it.
        Directory.CreateDirectory(gszDataDirectory)
    End Sub

    <Fact>
    Public Sub OnStimulateSelectedStartsReferenceThenItemPair()
        Dim szOut As New StringWriter
        Dim lTO As Integer
        UseTempData()
        glPreStimBreak = 1 : glPreStimVisu = 1 : glInterStimBreak = 1 : glPostStimVisu = 1 : glStimLength = 20
        ItemList.Clear()
        ItemList.ItemCount = 1
        For Each kv In {"CONDITION=A", "IP OFFSET=0", "A ITD=100", "B ITD=200", "A AMP L=80", "A AMP R=81", "B AMP L=82", "B AMP R=83", "CHANNEL=0"}
            ItemList.Item(0, Split(kv, "=")(0)) = Split(kv, "=")(1)
        Next
        ' The reference uses ITDs of 0 with the item's amplitudes; channel arguments 0 and 1 give
        ' the left and right names.
        Dim szRefL = Create.CreateStimFileName(0, "A", 0, 0, 0, 80, 81, 82, 83)
        Dim szRefR = Create.CreateStimFileName(1, "A", 0, 0, 0, 80, 81, 82, 83)
        Dim szItemL = Create.CreateStimFileName(0, "A", 0, 100, 200, 80, 81, 82, 83)
        ' Distinct pulse counts 3, 4 and 5 let the log lines show which file was loaded on which
        ' side. No right file with the item's ITDs is written, because the item pair is expected
        ' to reuse the reference's right file.
        WriteStim(szRefL, 3) : WriteStim(szRefR, 4) : WriteStim(szItemL, 5)
        Assert.Equal("", Implant.Connect())
        Dim oldOut = Console.Out
        Console.SetOut(szOut)
        Try
            Assert.Equal("", ExpSuite.Events.OnStimulateSelected(0, lTO, "", ""))
        Finally
            ' Console output and the connection are restored even when the call fails, because all
            ' tests share these globals.
            Console.SetOut(oldOut)
            Implant.Disconnect()
        End Try
        ' Only the Implant lines are compared: the reference pair first, then the item pair.
        Assert.Equal({"Implant: start left=" & szRefL & " (3 pulses), right=" & szRefR & " (4 pulses)",
                      "Implant: start left=" & szItemL & " (5 pulses), right=" & szRefR & " (4 pulses)"},
                     Split(szOut.ToString.Trim, Environment.NewLine).Where(Function(s) s.StartsWith("Implant:")).ToArray)
    End Sub

    <Fact>
    Public Sub LoadingAndStartingNeedConnectionAndFiles()
        UseTempData()
        WriteStim("ok", 1)
        Implant.Disconnect()
        Assert.Contains("not connected", LoadStimulationFile("ok", "ok"))
        Assert.Contains("not connected", StartStimulation())
        Implant.Connect()
        Try
            Assert.Contains("missing", LoadStimulationFile("ok", "missing"))
            ' After the failed load, no stimulus counts as loaded.
            Assert.Equal("No stimulus loaded.", StartStimulation())
        Finally
            Implant.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub WaitForReadyTimesOutAndWaitHPEndsOnCancel()
        Dim sngTime As Decimal
        Dim swWait As New Stopwatch
        UseTempData()
        WriteStim("long", 1001) ' 100000 ticks of 5 µs: 500 ms
        Implant.Connect()
        Try
            Assert.Equal("", LoadStimulationFile("long", "long"))
            swWait.Start()
            Assert.Equal("", StartStimulation())
            ' A wait of 50 ends while the 500 ms stimulus is still running.
            Assert.Contains("busy", WaitForReady(50))
            Assert.Equal("", WaitForReady(2000))
            Assert.InRange(swWait.ElapsedMilliseconds, 500, 1500)
        Finally
            Implant.Disconnect()
        End Try
        Assert.False(WaitHP(sngTime, 0))
        Assert.False(WaitHP(sngTime, 20))
        gblnCancel = True
        swWait.Restart()
        ' With gblnCancel set, WaitHP returns True far short of the 10000 asked; the flag is reset
        ' afterwards for the tests that follow.
        Assert.True(WaitHP(sngTime, 10000))
        Assert.InRange(swWait.ElapsedMilliseconds, 0, 1000)
        gblnCancel = False
    End Sub

End Class
