''' <summary>
''' The experiment's side of the settings form: OnSet maps the constants and variables to the
''' globals; the other callbacks have nothing to do in this experiment.
''' </summary>
Module EventsSettings

    Public Sub OnSet()
        gsIPI = CSng(Val(gconstExp(0).varValue))
        glStimLength = CInt(Val(gconstExp(1).varValue))
        glBElL = CInt(Val(gconstExp(2).varValue))
        glBElR = CInt(Val(gconstExp(3).varValue))
        glBrefAmpL = CInt(Val(gconstExp(4).varValue))
        glBrefAmpR = CInt(Val(gconstExp(5).varValue))
        glNumberInterleaved = CInt(Val(gconstExp(6).varValue))
        glNta = CInt(Val(gconstExp(7).varValue))
        glNtaCalc = CInt(Val(gconstExp(8).varValue))
        glStepSizeBegin = CInt(Val(gconstExp(9).varValue))
        glStepSizeEnd = CInt(Val(gconstExp(10).varValue))
        gsStepSizeFactor = Val(gconstExp(11).varValue)
        gsTerminateITD = CSng(Val(gconstExp(12).varValue))
        gConditionRef = VariableList(0)
        gCondition = VariableList(1)
        gIPOff = VariableList(2)
        gAITD = VariableList(3)
        gBITD = VariableList(4)
        gAAmpL = VariableList(5)
        gAAmpR = VariableList(6)
        gBAmpL = VariableList(7)
        gBAmpR = VariableList(8)
        gDecRule = VariableList(9)
    End Sub

    ''' <summary>The entries of variable lIndex; Nothing when it is empty.</summary>
    Private Function VariableList(ByVal lIndex As Integer) As String()
        Dim szValue As String = Trim(gvarExp(lIndex).szValue)
        If Len(szValue) = 0 Then Return Nothing
        If gvarExp(lIndex).Flags And VariableFlags.vfUpperCase Then szValue = UCase(szValue)
        Return Split(szValue, ";")
    End Function

    Public Sub OnLoad()
    End Sub

    Public Sub OnChange()
    End Sub

    Public Sub OnExpTypeChange()
    End Sub

End Module
