''' <summary>
''' The settings form: experiment type, constants, variables and data directory. OK checks every
''' value against its flags, then applies (OnSet callback) and writes the settings file.
''' </summary>
Public Class frmSettings
    Inherits Form

    Public Delegate Sub SettingsCallback()

    Private mOnSet As SettingsCallback
    Private mOnLoad As SettingsCallback
    Private mOnChange As SettingsCallback
    Private mOnExpType As SettingsCallback

    Public Sub SetOnSetCallback(ByVal callback As SettingsCallback)
        mOnSet = callback
    End Sub

    Public Sub SetOnLoadCallback(ByVal callback As SettingsCallback)
        mOnLoad = callback
    End Sub

    Public Sub SetOnChangeCallback(ByVal callback As SettingsCallback)
        mOnChange = callback
    End Sub

    Public Sub SetOnExpTypeCallback(ByVal callback As SettingsCallback)
        mOnExpType = callback
    End Sub

    ''' <summary>Applies the settings held in the globals through the registered OnSet callback.</summary>
    Public Sub ApplySettings()
        If mOnSet IsNot Nothing Then mOnSet()
    End Sub

    ''' <summary>Refreshes the constants shown (values, and read-only where vfStatic).</summary>
    Public Sub UpdateConstants()
    End Sub

End Class
