Imports System.IO

Public Class StimulusTests

    ''' <summary>Pulses of a stimulus file: tick, electrode, amplitude, range, phase duration.</summary>
    Private Function ReadPulses(ByVal szName As String) As Double()()
        Return File.ReadAllLines(StimulusFilePath(szName)).Select(Function(l) l.Split(" "c).Select(Function(x) Val(x)).ToArray()).ToArray()
    End Function

    <Fact>
    Public Sub CreateStimSequenceWritesFadedPulseTrainsOnce()
        StartProgram()
        Dim szDir = Path.Combine(Path.GetTempPath(), "stimtest" & Guid.NewGuid().ToString("N"))
        gszDataDirectory = Directory.CreateDirectory(szDir).FullName
        Try
            Events.OnCreateItemList()
            ' Row 8: first AB item, IP offset 2500 µs, ITDs 100 µs, amplitudes 80, channel 0.
            Assert.Equal("AB", ItemList.Item(8, "CONDITION"))
            Dim szL = "", szR = "", szLref = "", szRref = ""
            Assert.Equal("", CreateStimSequence(8, szL, szR, szLref, szRref))
            Assert.Equal(szRref, szR)
            Assert.Equal(3, Directory.GetFiles(gszDataDirectory).Length)
            ' 5 µs a tick: offset 200, period 2000, IP offset 500, ITD 20; 25 periods; fades 2000 ticks;
            ' electrodes A 5, B 8, range 0, phase 5 ticks.
            Dim p = ReadPulses(szL)
            Assert.Equal(50, p.Length)
            Assert.Equal({220, 5, 0, 0, 5}, p(0))          ' A first: faded to 0
            Assert.Equal({720, 8, 20, 0, 5}, p(1))         ' B first: 500/2000 of 80
            Assert.Equal({2220, 5, 80, 0, 5}, p(2))
            Assert.Equal({48220, 5, 20, 0, 5}, p(48))      ' fade-out
            Assert.Equal({48720, 8, 0, 0, 5}, p(49))
            Assert.Equal({200, 5, 0, 0, 5}, ReadPulses(szLref)(0))
            Assert.Equal({700, 8, 20, 0, 5}, ReadPulses(szRref)(1))
            ' An existing file is reused, not rewritten.
            File.WriteAllText(StimulusFilePath(szL), "kept")
            Assert.Equal("", CreateStimSequence(8, szL, szR, szLref, szRref))
            Assert.Equal("kept", File.ReadAllText(StimulusFilePath(szL)))
            ' A missing data directory gives error text and is not created.
            gszDataDirectory = Path.Combine(szDir, "missing")
            Assert.Contains("does not exist", CreateStimSequence(8, szL, szR, szLref, szRref))
            Assert.False(Directory.Exists(gszDataDirectory))
        Finally
            Directory.Delete(szDir, True)
        End Try
    End Sub

    <Fact>
    Public Sub UnknownMatlabFunctionGivesErrorText()
        NewStimulus(gstLeft)
        Dim st As New clsSTIMULUS With {.lElectrode = 5, .sAmp = 80, .lPhDur = 5}
        Assert.Equal("??? Undefined function or variable 'Foo'.", MatlabStimulus("Foo", {st}, 3, "[1, 2]", "AB"))
        CloseStimulus()
    End Sub

End Class
