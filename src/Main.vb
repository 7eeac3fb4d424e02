Module Main

    ''' <summary>
    ''' The start: the item list on frmMain's grid, the experiment's OnLoad, the settings file
    ''' applied through the registered OnSet callback, then the main window.
    ''' </summary>
    Sub Main()
        Dim szError As String
        Application.EnableVisualStyles()
        ItemList = New clsItemList(frmMain.grdItems)
        Call Events.OnLoad()
        szError = INISettings.ReadSettings(gszINIFile)
        If Len(szError) Then MsgBox(szError, vbCritical)
        Call frmSettings.ApplySettings()
        Application.Run(frmMain)
    End Sub

End Module
