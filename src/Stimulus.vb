Imports System.IO

''' <summary>
''' Stimulus files: one pulse a line (tick, electrode, amplitude, range, phase duration), computed
''' by MATLAB through its automation server and written to the data directory.
''' </summary>
Module Stimulus

    ''' <summary>The path of stimulus file szName: in the data directory (relative to the exe), extension ".stim".</summary>
    Public Function StimulusFilePath(ByVal szName As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, gszDataDirectory, szName & ".stim")
    End Function

    Public Function NewStimulus(ByRef stEar As EarStimulus) As String
        Return ""
    End Function

    Public Function MatlabStimulus(ByVal szFunction As String, ByVal astimParams() As clsSTIMULUS, ByVal ParamArray args() As Object) As String
        Return ""
    End Function

    Public Function AssembleStimulus(ByVal blnShow As Boolean) As String
        Return ""
    End Function

    Public Sub CloseStimulus()
    End Sub

    Public Function CheckStimulationFile(ByVal szName As String) As Boolean
        Return False
    End Function

End Module
