' The program's globals and default forms are shared: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The start as Sub Main does it, without the main window's message loop.</summary>
Module TestSetup

    ''' <summary>The program's default instances of its forms.</summary>
    Public ReadOnly Property Forms As ExpSuite.My.MyProject.MyForms
        Get
            Return ExpSuite.My.MyProject.Forms
        End Get
    End Property

    Public Sub StartProgram()
        ItemList = New clsItemList(Forms.frmMain.grdItems)
        Call Events.OnLoad()
        Assert.Equal("", INISettings.ReadSettings(gszINIFile))
        Call Forms.frmSettings.ApplySettings()
        gblnCancel = False
    End Sub

End Module
