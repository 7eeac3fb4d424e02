' Stand-in for the implant research interface (a device that cannot be had here).
Imports System.IO

''' <summary>
''' Connects, loads one stimulus file per ear (one pulse a line: tick, electrode, amplitude, range,
''' phase duration), starts both ears and is ready once the loaded pulses' time has passed.
''' </summary>
Public Class Implant

    Public Enum EARTYPE
        LEFT = 0
        RIGHT = 1
    End Enum

    Private Shared mblnConnected As Boolean
    Private Shared mszFile(1) As String
    Private Shared mlPulses(1) As Integer
    Private Shared mdDuration(1) As Double  ' ms
    Private Shared mdRunTime As Double      ' ms of the running stimulation
    Private Shared ReadOnly mswStart As New Stopwatch

    Public Shared Function Connect() As String
        mblnConnected = True
        Return ""
    End Function

    Public Shared Sub Disconnect()
        mblnConnected = False
        mszFile = New String(1) {}
    End Sub

    Public Shared ReadOnly Property Connected As Boolean
        Get
            Return mblnConnected
        End Get
    End Property

    ''' <summary>Loads the stimulus file szFile for ear; its ticks are sTimeBase µs long.</summary>
    Public Shared Function Load(ByVal ear As EARTYPE, ByVal szFile As String, ByVal sTimeBase As Single) As String
        Dim szPulse() As String
        Dim dEnd As Double
        If Not mblnConnected Then Return "Implant not connected."
        If Not File.Exists(szFile) Then Return "Stimulus file not found: " & szFile
        mlPulses(ear) = 0
        For Each szLine As String In File.ReadAllLines(szFile)
            szPulse = Split(Trim(szLine))
            If UBound(szPulse) < 4 Then Continue For
            mlPulses(ear) += 1
            dEnd = Math.Max(dEnd, Val(szPulse(0)) + 2 * Val(szPulse(4)))
        Next
        mdDuration(ear) = dEnd * sTimeBase / 1000
        mszFile(ear) = Path.GetFileNameWithoutExtension(szFile)
        Return ""
    End Function

    ''' <summary>Starts the loaded stimuli of both ears.</summary>
    Public Shared Function Start() As String
        If Not mblnConnected Then Return "Implant not connected."
        If mszFile(0) Is Nothing Or mszFile(1) Is Nothing Then Return "No stimulus loaded."
        Console.WriteLine("Implant: start left=" & mszFile(0) & " (" & mlPulses(0) & " pulses), right=" & mszFile(1) & " (" & mlPulses(1) & " pulses)")
        mdRunTime = Math.Max(mdDuration(0), mdDuration(1))
        mswStart.Restart()
        Return ""
    End Function

    ''' <summary>True once the started pulses' time has passed.</summary>
    Public Shared ReadOnly Property Ready As Boolean
        Get
            Return mswStart.Elapsed.TotalMilliseconds >= mdRunTime
        End Get
    End Property

End Class
