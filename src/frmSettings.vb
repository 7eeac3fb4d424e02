''' <summary>
''' The settings form: experiment type, constants, variables and data directory. OK checks every
''' value against its flags, then applies (OnSet callback) and writes the settings file.
''' Shown non-modally; closing it only hides it, since the callbacks are registered once.
''' </summary>
Public Class frmSettings
    Inherits Form

    ''' <summary>
    ''' All four callbacks take no arguments and return nothing; each may stay Nothing, and every
    ''' call site checks for that first.
    ''' </summary>
    Public Delegate Sub SettingsCallback()

    Private mOnSet As SettingsCallback
    Private mOnLoad As SettingsCallback
    Private mOnChange As SettingsCallback
    Private mOnExpType As SettingsCallback

    Private ReadOnly cmbType As New ComboBox
    Private ReadOnly cmbDir As New ComboBox
    Private ReadOnly lblDirName As New Label
    ''' <summary>
    ''' NewGrid is Shared so it can run in these field initializers, before the constructor body.
    ''' </summary>
    Private ReadOnly grdConst As DataGridView = NewGrid()
    Private ReadOnly grdVar As DataGridView = NewGrid()
    ' True while the controls are filled from the globals: no OnChange/OnExpType then.
    Private mblnFilling As Boolean

    Public Sub New()
        Dim tbl As New TableLayoutPanel
        Dim pnlTop As New FlowLayoutPanel
        Dim pnlButtons As New FlowLayoutPanel
        Dim cmdOK As New Button With {.Text = "OK"}
        Dim cmdCancel As New Button With {.Text = "Cancel"}
        Me.Text = "Settings"
        Me.Size = New Size(1100, 720)
        cmbType.DropDownStyle = ComboBoxStyle.DropDownList
        cmbType.Width = 250
        cmbDir.Width = 300
        lblDirName.AutoSize = True
        lblDirName.Padding = New Padding(0, 6, 0, 0)
        ' Setting SelectedIndex while filling raises this event too, so mblnFilling keeps it from
        ' reaching the callback.
        AddHandler cmbType.SelectedIndexChanged, Sub() If Not mblnFilling AndAlso mOnExpType IsNot Nothing Then mOnExpType()
        ' Shows the name that belongs to a listed path; a typed path not in the list clears the
        ' label.
        AddHandler cmbDir.TextChanged, Sub() lblDirName.Text = DirName(cmbDir.Text)
        AddHandler grdConst.CellValueChanged, AddressOf OnValueChanged
        AddHandler grdVar.CellValueChanged, AddressOf OnValueChanged
        AddHandler cmdOK.Click, AddressOf OnOK
        AddHandler cmdCancel.Click, Sub() Me.Hide()
        pnlTop.AutoSize = True
        pnlTop.Dock = DockStyle.Fill
        pnlTop.Controls.AddRange(New Control() {NewLabel("Experiment type:"), cmbType, NewLabel("Data directory:"), cmbDir, lblDirName})
        pnlButtons.AutoSize = True
        pnlButtons.Dock = DockStyle.Fill
        pnlButtons.FlowDirection = FlowDirection.RightToLeft
        pnlButtons.Controls.AddRange(New Control() {cmdCancel, cmdOK})
        tbl.Dock = DockStyle.Fill
        tbl.ColumnCount = 1
        tbl.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tbl.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        tbl.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ' The two grids share the free height 55 to 45; the label, top and button rows take only
        ' what their content needs.
        tbl.RowStyles.Add(New RowStyle(SizeType.Percent, 55))
        tbl.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        tbl.RowStyles.Add(New RowStyle(SizeType.Percent, 45))
        tbl.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        tbl.Controls.Add(pnlTop, 0, 0)
        tbl.Controls.Add(NewLabel("Constants:"), 0, 1)
        tbl.Controls.Add(grdConst, 0, 2)
        tbl.Controls.Add(NewLabel("Variables (a list separated by "";"", empty for none):"), 0, 3)
        tbl.Controls.Add(grdVar, 0, 4)
        tbl.Controls.Add(pnlButtons, 0, 5)
        Me.Controls.Add(tbl)
    End Sub

    Private Shared Function NewLabel(ByVal szText As String) As Label
        Return New Label With {.Text = szText, .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)}
    End Function

    ''' <summary>A grid of name, value, unit and description; only the value can be edited.</summary>
    Private Shared Function NewGrid() As DataGridView
        Dim grd As New DataGridView
        Dim szCol As String
        grd.Dock = DockStyle.Fill
        grd.AllowUserToAddRows = False
        grd.AllowUserToDeleteRows = False
        grd.RowHeadersVisible = False
        For Each szCol In New String() {"Name", "Value", "Unit", "Description"}
            grd.Columns.Add(szCol, szCol)
            ' Only the Value column is editable, and sorting is off so that row i stays
            ' gconstExp(i) or gvarExp(i), which OnOK and UpdateConstants rely on.
            grd.Columns(szCol).ReadOnly = (szCol <> "Value")
            grd.Columns(szCol).SortMode = DataGridViewColumnSortMode.NotSortable
        Next
        grd.Columns("Name").Width = 230
        grd.Columns("Value").Width = 160
        grd.Columns("Unit").Width = 90
        grd.Columns("Description").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Return grd
    End Function

    Private Function DirName(ByVal szPath As String) As String
        ' gszDirPaths and gszDirNames are matched by index; IndexOf needs the exact path string.
        Dim lIndex As Integer = FWintern.DataDirectory.gszDirPaths.IndexOf(szPath)
        If lIndex < 0 Then Return ""
        Return FWintern.DataDirectory.gszDirNames(lIndex)
    End Function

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
        Dim i As Integer
        Dim blnStatic As Boolean
        mblnFilling = True
        ' CancelEdit drops an edit in progress so it is not committed into rows about to be
        ' removed.
        grdConst.CancelEdit()
        grdConst.Rows.Clear()
        For i = 0 To UBound(gconstExp)
            With gconstExp(i)
                grdConst.Rows.Add(.szName, CStr(.varValue), .szUnit, .szDescription)
                blnStatic = (.Flags And VariableFlags.vfStatic) <> 0
            End With
            ' Rows were just added in order after Clear, so row i is gconstExp(i); static
            ' constants are greyed and locked.
            grdConst.Rows(i).Cells(1).ReadOnly = blnStatic
            grdConst.Rows(i).Cells(1).Style.BackColor = If(blnStatic, SystemColors.Control, SystemColors.Window)
        Next
        mblnFilling = False
    End Sub

    ''' <summary>Shown: the controls get the values of the globals, then the OnLoad callback.</summary>
    Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
        Dim i As Integer
        MyBase.OnVisibleChanged(e)
        ' The global follows both showing and hiding, so it is set before the early return.
        gblnSettingsForm = Me.Visible
        If Not Me.Visible Then Return
        mblnFilling = True
        cmbType.Items.Clear()
        cmbType.Items.AddRange(gszExpTypeNames)
        ' glExpType must be a valid index into gszExpTypeNames, or -1; a larger value makes the
        ' ComboBox throw.
        cmbType.SelectedIndex = glExpType
        cmbDir.Items.Clear()
        cmbDir.Items.AddRange(FWintern.DataDirectory.gszDirPaths.ToArray)
        ' Text is taken even when the directory is not among the listed paths.
        cmbDir.Text = gszDataDirectory
        Call UpdateConstants()
        ' UpdateConstants clears the flag on its way out, so it is set again before the variables
        ' are filled.
        mblnFilling = True
        grdVar.Rows.Clear()
        For i = 0 To UBound(gvarExp)
            With gvarExp(i)
                grdVar.Rows.Add(.szName, .szValue, .szUnit, .szDescription)
            End With
        Next
        mblnFilling = False
        ' OnLoad runs last, with the controls already filled and change events live again.
        If mOnLoad IsNot Nothing Then mOnLoad()
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)
        ' Other close reasons, such as the application shutting down, are let through.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub

    Private Sub OnValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        If Not mblnFilling AndAlso mOnChange IsNot Nothing Then mOnChange()
    End Sub

    ''' <summary>
    ''' Checks one value (a constant, or one entry of a variable) against its flags and, when
    ''' szAllowed is not empty, against the allowed entries (";" list). Returns "" or error text.
    ''' </summary>
    Friend Function CheckValue(ByVal szName As String, ByVal szValue As String, ByVal Flags As VariableFlags, ByVal dMin As Double, ByVal dMax As Double, ByVal szAllowed As String) As String
        ' Any of these flags makes the value a number; vfNonExpValue alone does not.
        Const NUMBERFLAGS As VariableFlags = VariableFlags.vfNumeric Or VariableFlags.vfIntegerValue Or VariableFlags.vfPositive Or VariableFlags.vfDynrange Or VariableFlags.vfElectrodeL Or VariableFlags.vfElectrodeR
        Dim dValue As Double
        Dim lCount As Integer
        ' Only the low 16 bits of the flags are checked; higher bits are ignored here.
        Flags = Flags And &HFFFF
        If Flags And VariableFlags.vfStatic Then Return ""
        ' The allowed list is matched exactly, case included: with "L;R", "l" is rejected unless
        ' vfUpperCase raised it in OnOK.
        If Len(szAllowed) > 0 AndAlso Array.IndexOf(Split(szAllowed, ";"), szValue) < 0 Then Return szName & ": """ & szValue & """ is not one of " & szAllowed
        If (Flags And NUMBERFLAGS) = 0 Then Return ""
        If Not IsNumeric(szValue) Then Return szName & ": """ & szValue & """ is not a number"
        ' Text comparison finds both "e" and "E", so "1e3" and "1E3" are rejected.
        If (Flags And VariableFlags.vfNonExpValue) <> 0 AndAlso InStr(1, szValue, "e", CompareMethod.Text) > 0 Then Return szName & ": " & szValue & " must be written without an exponent"
        dValue = Val(szValue)
        ' Electrode flags imply whole numbers, so 3.5 fails here even without vfIntegerValue.
        If (Flags And (VariableFlags.vfIntegerValue Or VariableFlags.vfElectrodeL Or VariableFlags.vfElectrodeR)) <> 0 AndAlso dValue <> Int(dValue) Then Return szName & ": " & szValue & " is not a whole number"
        If (Flags And VariableFlags.vfPositive) <> 0 AndAlso dValue < 0 Then Return szName & ": " & szValue & " is negative"
        ' The bounds are inclusive: with 0..100, both 0 and 100 pass and 100.5 fails.
        If (Flags And VariableFlags.vfDynrange) <> 0 AndAlso (dValue < dMin Or dValue > dMax) Then Return szName & ": " & szValue & " is outside " & TStr(dMin) & ".." & TStr(dMax)
        If Flags And (VariableFlags.vfElectrodeL Or VariableFlags.vfElectrodeR) Then
            ' The electrode count is the upper bound plus one; vfElectrodeL wins when both ear
            ' flags are set. With UBound(gfreqParL) = 11, values 1..12 pass and 13 fails.
            lCount = If((Flags And VariableFlags.vfElectrodeL) <> 0, UBound(gfreqParL), UBound(gfreqParR)) + 1
            If dValue < 1 Or dValue > lCount Then Return szName & ": " & szValue & " is outside the fitted electrodes 1.." & TStr(lCount)
        End If
        Return ""
    End Function

    ''' <summary>Checks every value; if all are fine, stores, applies, writes the settings file and hides.</summary>
    Private Sub OnOK()
        Dim szConst(UBound(gconstExp)) As String
        Dim szVar(UBound(gvarExp)) As String
        Dim szErrors As New List(Of String)
        Dim szEntry As String
        Dim szError As String
        Dim i As Integer
        ' EndEdit commits a cell still being edited, so its text is what gets checked.
        grdConst.EndEdit()
        grdVar.EndEdit()
        For i = 0 To UBound(gconstExp)
            With gconstExp(i)
                ' Appending "" turns a cell Value of Nothing into an empty string before trimming.
                szConst(i) = Trim(grdConst.Rows(i).Cells(1).Value & "")
                If .Flags And VariableFlags.vfUpperCase Then szConst(i) = UCase(szConst(i))
                szErrors.Add(CheckValue(.szName, szConst(i), .Flags, .dMin, .dMax, ""))
            End With
        Next
        For i = 0 To UBound(gvarExp)
            With gvarExp(i)
                szVar(i) = Trim(grdVar.Rows(i).Cells(1).Value & "")
                If .Flags And VariableFlags.vfUpperCase Then szVar(i) = UCase(szVar(i))
                ' An empty variable means none and is not checked; otherwise each ";" entry is
                ' checked on its own, so "1;2;x" gives one error for "x".
                If Len(szVar(i)) Then
                    For Each szEntry In Split(szVar(i), ";")
                        ' A unit that contains ";" doubles as the list of allowed entries; a plain
                        ' unit allows any value.
                        szErrors.Add(CheckValue(.szName, szEntry, .Flags, .dMin, .dMax, If(InStr(.szUnit, ";") > 0, .szUnit, "")))
                    Next
                End If
            End With
        Next
        ' CheckValue returns "" for a good value, so after this only real errors remain, and all
        ' of them are shown together.
        szErrors.RemoveAll(Function(sz) Len(sz) = 0)
        If szErrors.Count > 0 Then
            MsgBox(Join(szErrors.ToArray, vbCrLf), vbExclamation, Me.Text)
            ' Nothing has been stored yet, so the globals stay as they were and the form stays
            ' open for correction.
            Return
        End If
        ' Stored only after every check passed, so the globals never hold a mix of old and new
        ' values.
        For i = 0 To UBound(gconstExp)
            gconstExp(i).varValue = szConst(i)
        Next
        For i = 0 To UBound(gvarExp)
            gvarExp(i).szValue = szVar(i)
        Next
        glExpType = cmbType.SelectedIndex
        gszDataDirectory = Trim(cmbDir.Text)
        ' Settings are applied before the file is written; a write error is reported, but the
        ' applied settings stay and the form still hides.
        Call ApplySettings()
        szError = INISettings.WriteSettings(gszINIFile)
        If Len(szError) Then MsgBox(szError, vbCritical, Me.Text)
        Me.Hide()
    End Sub

End Class
