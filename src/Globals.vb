''' <summary>
''' Types and global variables of the experiment. OnLoad describes the experiment types and its
''' constants and variables, the settings file fills the library settings and the fitting, and
''' EventsSettings.OnSet maps the constants and variables to the globals below.
''' </summary>
Module Globals

    <Flags()> Public Enum VariableFlags
        vfEnabled = 1
        vfNumeric = 2
        vfIntegerValue = 4
        vfExpValue = 8
        vfNonExpValue = 16
        vfPositive = 32
        vfDynrange = 64
        vfUpperCase = 128
        vfElectrodeL = 256
        vfElectrodeR = 512
        vfUnit = 1024
        vfStatic = 2048
    End Enum

    ''' <summary>An experimental constant: one value.</summary>
    Public Structure ExpConstant
        Dim szName As String
        Dim szDescription As String
        Dim szUnit As String
        Dim Flags As VariableFlags
        Dim varDefault As Object
        Dim dMin As Double
        Dim dMax As Double
        Dim varValue As Object
    End Structure

    ''' <summary>An experimental variable: a ";" list of values.</summary>
    Public Structure ExpVariable
        Dim szName As String
        Dim szDescription As String
        Dim szUnit As String
        Dim Flags As VariableFlags
        Dim szDefault As String
        Dim dMin As Double
        Dim dMax As Double
        Dim szValue As String
    End Structure

    ''' <summary>Fitting of one electrode.</summary>
    Public Structure FreqParameter
        Dim lRange As Integer
        Dim lPhDur As Integer
        Dim sTHR As Single
        Dim sMCL As Single
    End Structure

    ''' <summary>Stimulus of one ear.</summary>
    Public Structure EarStimulus
        Dim szStimFile As String
        Dim freqPar() As FreqParameter
        Dim lOffset As Integer
        Dim sTimeBase As Single
        Dim lFadeIn As Integer
        Dim lFadeOut As Integer
    End Structure

    Public Structure RECT
        Dim Left As Integer
        Dim Top As Integer
        Dim Width As Integer
        Dim Height As Integer
    End Structure

    ' Experiment description
    Public gszExpTypeNames(2) As String
    Public glExpAFC(2) As Integer
    Public glExpIFC(2) As Integer
    Public glExpMode(2) As Integer
    Public gszExpResponseNames(2) As String
    Public gszExpRequestText(2) As String
    Public gconstExp() As ExpConstant
    Public gvarExp() As ExpVariable

    ' Mapped by EventsSettings.OnSet
    Public glExpType As Integer
    Public gsIPI As Single
    Public glStimLength As Integer
    Public glBElL As Integer
    Public glBElR As Integer
    Public glBrefAmpL As Integer
    Public glBrefAmpR As Integer
    Public glNumberInterleaved As Integer
    Public glNta As Integer
    Public glNtaCalc As Integer
    Public glStepSizeBegin As Integer
    Public glStepSizeEnd As Integer
    Public gsStepSizeFactor As Double
    Public gsTerminateITD As Single
    Public gConditionRef() As String
    Public gCondition() As String
    Public gIPOff() As String
    Public gAITD() As String
    Public gBITD() As String
    Public gAAmpL() As String
    Public gAAmpR() As String
    Public gBAmpL() As String
    Public gBAmpR() As String
    Public gDecRule() As String

    ' Library settings ([Library] of the settings file)
    Public glAElL As Integer
    Public glAElR As Integer
    Public glArefAmpL As Integer
    Public glArefAmpR As Integer
    Public gsStartITD As Single
    Public glOffsetL As Integer
    Public glOffsetR As Integer
    Public gsFadeIn As Single
    Public gsFadeOut As Single
    Public glPreStimBreak As Integer
    Public glPreStimVisu As Integer
    Public glInterStimBreak As Integer
    Public glPostStimVisu As Integer
    Public gblnShowStimulus As Boolean
    Public gblnExpOnTop As Boolean
    Public gstLeft As EarStimulus
    Public gstRight As EarStimulus
    Public gfreqParL() As FreqParameter
    Public gfreqParR() As FreqParameter
    ' The chosen data directory; it holds the stimulus files.
    Public gszDataDirectory As String

    ' State
    Public ItemList As clsItemList
    Public gblnCancel As Boolean
    Public gblnSettingsForm As Boolean
    Public gblnConnectLeft As Boolean
    Public gblnConnectRight As Boolean

End Module

''' <summary>One electrode of a stimulus: amplitude, electrode number, range and phase duration in ticks.</summary>
Public Class clsSTIMULUS
    Public sAmp As Single
    Public lElectrode As Integer
    Public lRange As Integer
    Public lPhDur As Integer
End Class
