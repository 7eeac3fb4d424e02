''' <summary>
''' Checks that StartProgram, by reading the settings file and applying it, leaves each global below
''' holding the file's value.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub SettingsFileIsAppliedThroughOnSet()
        StartProgram()
        Assert.Equal(10000.0!, gsIPI)
        Assert.Equal(250, glStimLength)
        Assert.Equal(4, glNta)
        Assert.Equal(2, glNtaCalc)
        Assert.Equal(0.7, gsStepSizeFactor)
        Assert.Equal(1000.0!, gsTerminateITD)
        Assert.Equal(New String() {"A", "AB"}, gCondition)
        Assert.Equal(New String() {"2500", "5000"}, gIPOff)
        Assert.Equal(5, glAElL)
        Assert.Equal(5.0!, gstLeft.sTimeBase)
        Assert.Equal(12, gfreqParR.Length)
        Assert.Equal(120.0!, gfreqParL(11).sMCL)
        ' The data directory stays relative; tests that write files replace it with a temporary
        ' folder.
        Assert.Equal("Data", gszDataDirectory)
    End Sub

End Class
