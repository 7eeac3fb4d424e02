''' <summary>
''' The main window: the item list, a menu with every command, the results box and the status
''' bar (status text, output status of each ear, progress).
''' </summary>
Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' SetOutputStatus shows the member name through ToString, so renaming a member changes the
    ''' status bar text; Preload on ear 1 reads "Right: Preload".
    ''' </summary>
    Public Enum OUTPUTSTATUS
        Off = 0
        Calculating = 1
        Preload = 2
    End Enum

    ''' <summary>
    ''' Read-only and public, unlike the other controls of the window; one whole row can be selected
    ''' at a time.
    ''' </summary>
    Public ReadOnly grdItems As New DataGridView
    Private ReadOnly cmbResults As New ComboBox
    Private ReadOnly lblStatus As New ToolStripStatusLabel
    ''' <summary>
    ''' Index 0 is the left ear and 1 the right; SetOutputStatus picks the label by that index.
    ''' </summary>
    Private ReadOnly lblOutput() As ToolStripStatusLabel = {New ToolStripStatusLabel("Left: Off"), New ToolStripStatusLabel("Right: Off")}
    Private ReadOnly prgProgress As New ToolStripProgressBar

    Public Sub New()
        Dim mnuMain As New MenuStrip
        Dim stsMain As New StatusStrip
        Dim pnlResults As New FlowLayoutPanel
        Me.Text = "ExpSuite"
        Me.Size = New Size(900, 600)
        Me.KeyPreview = True
        With grdItems
            .Dock = DockStyle.Fill
            .ReadOnly = True
            .AllowUserToDeleteRows = False
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .MultiSelect = False
            .RowHeadersWidth = 110
        End With
        mnuMain.Items.Add(NewMenu("&File", NewCommand("&Settings...", AddressOf OnSettings), NewCommand("E&xit", Sub() Me.Close())))
        ' Cancel is built directly rather than through NewCommand, so it sets gblnCancel without
        ' first clearing it; the Esc text only labels the item, and the key itself is caught in
        ' OnKeyDown.
        mnuMain.Items.Add(NewMenu("&Experiment", NewCommand("Create &Item List", Sub() ExpSuite.Events.OnCreateItemList()), _
            NewCommand("Create All &Stimuli", AddressOf ExpSuite.Events.OnCreateAllStimuli), _
            NewCommand("Stimulate S&elected", AddressOf OnStimulateSelected), _
            NewCommand("Stimulate &All", AddressOf ExpSuite.Events.OnStimulateAll), _
            NewCommand("Start E&xperiment", AddressOf OnStartExperiment), _
            New ToolStripMenuItem("&Cancel", Nothing, Sub() gblnCancel = True) With {.ShortcutKeyDisplayString = "Esc"}))
        mnuMain.Items.Add(NewMenu("&Implant", NewCommand("&Connect", AddressOf OnConnectImplant), NewCommand("&Disconnect", AddressOf OnDisconnectImplant)))
        cmbResults.DropDownStyle = ComboBoxStyle.DropDownList
        cmbResults.Width = 250
        AddHandler cmbResults.SelectedIndexChanged, AddressOf OnResultSelected
        pnlResults.Controls.Add(New Label With {.Text = "Results:", .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)})
        pnlResults.Controls.Add(cmbResults)
        pnlResults.Dock = DockStyle.Top
        pnlResults.Height = 32
        lblStatus.Spring = True
        lblStatus.TextAlign = ContentAlignment.MiddleLeft
        stsMain.Items.AddRange(New ToolStripItem() {lblStatus, lblOutput(0), lblOutput(1), prgProgress})
        ' Docking lays out the last-added control first, so the status strip and menu take their
        ' edges, the results panel goes under the menu and the Fill grid gets what remains.
        Me.Controls.Add(grdItems)
        Me.Controls.Add(pnlResults)
        Me.Controls.Add(mnuMain)
        Me.Controls.Add(stsMain)
        Me.MainMenuStrip = mnuMain
    End Sub

    Private Function NewMenu(ByVal szText As String, ByVal ParamArray items() As ToolStripItem) As ToolStripMenuItem
        NewMenu = New ToolStripMenuItem(szText)
        NewMenu.DropDownItems.AddRange(items)
    End Function

    ''' <summary>A menu command: clears gblnCancel, then runs the handler.</summary>
    Private Function NewCommand(ByVal szText As String, ByVal handler As Action) As ToolStripMenuItem
        ' Clearing the flag first keeps an Escape left over from an earlier command from stopping
        ' the new one at once.
        Return New ToolStripMenuItem(szText, Nothing, Sub()
                                                          gblnCancel = False
                                                          handler()
                                                      End Sub)
    End Function

    Private Sub ShowError(ByVal szError As String)
        ' Empty text means success, so callers hand any returned result straight in and only
        ' errors raise a box.
        If Len(szError) Then MsgBox(szError, vbCritical, Me.Text)
    End Sub

    Private Sub OnSettings()
        frmSettings.Show()
        frmSettings.Activate()
    End Sub

    Private Sub OnStimulateSelected()
        If ItemList.ItemCount = 0 Then Return
        ShowError(ExpSuite.Events.OnStimulateSelected(ItemList.ItemIndex, 0, "", ""))
    End Sub

    Private Sub OnStartExperiment()
        Dim rectPos As RECT
        Dim szError As String
        If ItemList.ItemCount = 0 Then Return
        ' The last screen's working area, which leaves out the taskbar; with one monitor this is
        ' the only screen.
        With Screen.AllScreens(UBound(Screen.AllScreens)).WorkingArea
            rectPos.Left = .Left
            rectPos.Top = .Top
            rectPos.Width = .Width
            rectPos.Height = .Height
        End With
        Call ExpSuite.Events.OnExpShow(glExpType, rectPos)
        szError = ExpSuite.Events.OnStartExperiment(ItemList.ItemIndex)
        ' An error goes both to the status bar and to a message box, and the experiment window is
        ' hidden either way.
        If Len(szError) Then SetStatus(szError)
        ShowError(szError)
        frmExp.Hide()
    End Sub

    Private Sub OnConnectImplant()
        ShowError(Implant.Connect())
        ' Events and status are only updated when the Connected property reports success after
        ' Connect.
        If Not Implant.Connected Then Return
        Call ExpSuite.Events.OnConnect()
        SetStatus("Implant connected: left and right ear.")
    End Sub

    Private Sub OnDisconnectImplant()
        Implant.Disconnect()
        gblnConnectLeft = False
        gblnConnectRight = False
        Call ExpSuite.Events.OnDisconnect()
        SetStatus("Implant disconnected.")
    End Sub

    Private Sub OnResultSelected(ByVal sender As Object, ByVal e As EventArgs)
        Select Case cmbResults.SelectedIndex
            Case 0
                MsgBox(Results.GetAverageResults(), vbInformation, cmbResults.Text)
            Case 1
                MsgBox(Results.GetResponseDistribution(), vbInformation, cmbResults.Text)
        End Select
        ' Resetting to -1 lets the same entry be chosen again; the change event it raises matches
        ' no Case, so nothing is shown twice.
        cmbResults.SelectedIndex = -1
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        ' KeyPreview is on, so Escape sets the cancel flag whichever control has the focus.
        If e.KeyCode = Keys.Escape Then gblnCancel = True
        MyBase.OnKeyDown(e)
    End Sub

    Public Sub SetStatus(ByVal szText As String)
        lblStatus.Text = szText
    End Sub

    Public Sub SetOutputStatus(ByVal lEar As Integer, ByVal lStatus As OUTPUTSTATUS)
        lblOutput(lEar).Text = If(lEar = 0, "Left: ", "Right: ") & lStatus.ToString
    End Sub

    Public Sub SetProgressbar(ByVal sPercent As Single)
        ' Clamped to 0..100 before rounding, since a progress bar throws outside its range; 150
        ' gives 100, 42.6 gives 43.
        prgProgress.Value = CInt(Math.Max(0, Math.Min(100, sPercent)))
    End Sub

    Public Function GetFirstItemOfExp() As Integer
        Return 0
    End Function

    Public Function GetLastItemOfExp() As Integer
        ' The experiment spans the whole list; with no items this gives -1, below
        ' GetFirstItemOfExp.
        Return ItemList.ItemCount - 1
    End Function

    Public Sub SetResultList(ByVal szList As String)
        cmbResults.Items.Clear()
        ' Entries keep the order of the list, and OnResultSelected acts on index 0 and 1 only:
        ' "Average;Distribution" gives two entries.
        cmbResults.Items.AddRange(Split(szList, ";"))
    End Sub

End Class
