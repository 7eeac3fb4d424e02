''' <summary>
''' Checks that ApplySettings maps constants and variables into the globals, and that CheckValue
''' refuses values by the flags, range and list each entry declares.
''' </summary>
Public Class SettingsTests

    <Fact>
    Public Sub OnSetMapsConstantsAndVariables()
        StartProgram()
        gconstExp(7).varValue = "6"
        gvarExp(1).szValue = "a;b"
        gvarExp(2).szValue = ""
        Forms.frmSettings.ApplySettings()
        Assert.Equal(6, glNta)
        ' List values are split at semicolons and upper-cased; an empty variable leaves its global
        ' Nothing.
        Assert.Equal(New String() {"A", "B"}, gCondition)
        Assert.Null(gIPOff)
    End Sub

    ''' <summary>One value checked as OK checks it, with the flags and range given in OnLoad.</summary>
    Private Function Check(ByVal blnVariable As Boolean, ByVal lIndex As Integer, ByVal szValue As String) As String
        If blnVariable Then
            With gvarExp(lIndex)
                ' A unit containing a semicolon is passed as the list of allowed values; any other
                ' unit is not.
                Return Forms.frmSettings.CheckValue(.szName, szValue, .Flags, .dMin, .dMax, If(InStr(.szUnit, ";") > 0, .szUnit, ""))
            End With
        End If
        With gconstExp(lIndex)
            Return Forms.frmSettings.CheckValue(.szName, szValue, .Flags, .dMin, .dMax, "")
        End With
    End Function

    <Fact>
    Public Sub CheckValueRefusesWhatTheFlagsForbid()
        StartProgram()
        Assert.Equal("Stimulus Duration: ""abc"" is not a number", Check(False, 1, "abc"))
        Assert.Contains("whole number", Check(False, 1, "2.5"))
        Assert.Contains("exponent", Check(False, 0, "1e3"))
        ' Constant 6 accepts an exponent that constant 0 refuses.
        Assert.Equal("", Check(False, 6, "1e9"))
        Assert.Contains("negative", Check(False, 7, "-1"))
        ' The range includes its ends, so 127 passes below.
        Assert.Equal("Pair A Amplitude Left: 200 is outside 0..127", Check(True, 5, "200"))
        Assert.Equal("", Check(True, 6, "127"))
        Assert.Contains("1..12", Check(False, 2, "13"))
        Assert.Equal("", Check(False, 3, "12"))
        Assert.Contains("not one of A;B;AB", Check(True, 1, "C"))
        Assert.Contains("not one of 0;1", Check(True, 9, "0.5"))
        Assert.Equal("", Check(True, 1, "AB"))
        ' Constant 12 takes any text, with no number check.
        Assert.Equal("", Check(False, 12, "abc"))
    End Sub

End Class
