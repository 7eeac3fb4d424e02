''' <summary>
''' The subject's window: request text, interval lamps, response buttons and keys.
''' Answer codes: 0..AFC-1 the answers, 256 the start key or button, 257 the next key, 258 Escape.
''' Presses wait in a queue until GetResponse reads them; the callers poll it with DoEvents.
''' </summary>
Public Class frmExp
    Inherits Form

    Public Enum EXPFLAGS
        efNone = 0
    End Enum

    ' The most response buttons or interval lamps the window shows.
    Private Const MAXCOUNT As Integer = 8
    ' Pixels per unit of the spacings given to SetResponseButtons.
    Private Const SPACINGUNIT As Integer = 8

    Private lMode As Integer    ' kept from Init; no screen depends on it
    Private cmdResponse() As Button = {}
    Private pnlLamp() As Panel = {}
    Private lSpacing() As Integer = {}
    Private lResponseKey() As Integer = {}
    Private lStartKey As Integer = Keys.Add
    Private lNextKey As Integer = Keys.Add
    Private blnEnabled As Boolean
    Private blnAnswers As Boolean
    Private ReadOnly qPressed As New Queue(Of Integer)
    Private ReadOnly lblRequest As New Label With {.TextAlign = ContentAlignment.MiddleCenter, .Font = New Font(FontFamily.GenericSansSerif, 20)}
    Private ReadOnly lblText As New Label With {.TextAlign = ContentAlignment.MiddleCenter, .Font = New Font(FontFamily.GenericSansSerif, 24, FontStyle.Bold)}
    Private ReadOnly cmdStart As New Button With {.Text = "Start", .Font = New Font(FontFamily.GenericSansSerif, 16)}
    Private ReadOnly lblHint As New Label With {.TextAlign = ContentAlignment.MiddleCenter, .Font = New Font(FontFamily.GenericSansSerif, 12)}
    Private ReadOnly prgProgress As New ProgressBar

    Public Sub New()
        Me.Text = "Experiment"
        Me.KeyPreview = True
        Me.StartPosition = FormStartPosition.Manual
        Me.Size = New Size(800, 600)
        AddHandler cmdStart.Click, Sub() Record(256)
        Me.Controls.AddRange(New Control() {lblRequest, lblText, cmdStart, lblHint, prgProgress})
        ShowBlankScreen(False)
    End Sub

    ''' <summary>Builds lAFC response buttons and lIFC interval lamps; error text if it cannot.</summary>
    Public Function Init(ByVal lMode As Integer, ByVal lAFC As Integer, ByVal lIFC As Integer, Optional ByVal lFlags As EXPFLAGS = EXPFLAGS.efNone) As String
        If lAFC < 1 Or lAFC > MAXCOUNT Then Return "The experiment screen cannot show " & lAFC & " response buttons (1 to " & MAXCOUNT & ")."
        If lIFC < 1 Or lIFC > MAXCOUNT Then Return "The experiment screen cannot show " & lIFC & " intervals (1 to " & MAXCOUNT & ")."
        Me.lMode = lMode
        For Each ctl As Control In cmdResponse.Cast(Of Control).Concat(pnlLamp)
            ctl.Dispose()
        Next
        ReDim cmdResponse(lAFC - 1)
        ReDim lSpacing(lAFC - 1)
        For i As Integer = 0 To lAFC - 1
            Dim lIndex As Integer = i
            cmdResponse(i) = New Button With {.Text = CStr(i + 1), .Font = cmdStart.Font}
            AddHandler cmdResponse(i).Click, Sub() Record(lIndex)
        Next
        ReDim pnlLamp(lIFC - 1)
        For i As Integer = 0 To lIFC - 1
            pnlLamp(i) = New Panel With {.BorderStyle = BorderStyle.FixedSingle}
        Next
        Me.Controls.AddRange(cmdResponse)
        Me.Controls.AddRange(pnlLamp)
        DisableResponse()
        ShowParts(False, False, False, "", Color.Empty)
        ArrangeControls()
        Return ""
    End Function

    Public Sub SetResponseNames(ByVal szNames() As String)
        For i As Integer = 0 To Math.Min(UBound(szNames), UBound(cmdResponse))
            cmdResponse(i).Text = szNames(i)
        Next
    End Sub

    ''' <summary>The space before each response button, in units of SPACINGUNIT pixels.</summary>
    Public Sub SetResponseButtons(ByVal lSpacings() As Integer)
        lSpacing = lSpacings
        ArrangeControls()
    End Sub

    Public Sub SetResponseKeys(ByVal lKeys() As Integer, ByVal lStartKey As Integer, ByVal lNextKey As Integer)
        lResponseKey = lKeys
        Me.lStartKey = lStartKey
        Me.lNextKey = lNextKey
        lblHint.Text = "Zum Starten Start oder die Taste " & If(lStartKey = Keys.Add, "+", CType(lStartKey, Keys).ToString) & " drücken"
    End Sub

    ''' <summary>Color.Empty gives the default colour.</summary>
    Public Sub SetRequestText(ByVal szText As String, ByVal clr As Color)
        lblRequest.Text = szText
        lblRequest.ForeColor = clr
    End Sub

    Public Sub SetSize(ByVal lLeft As Integer, ByVal lWidth As Integer, ByVal lTop As Integer, ByVal lHeight As Integer)
        Me.SetBounds(lLeft, lTop, lWidth, lHeight)
    End Sub

    Public Sub SetProgress(ByVal sPercent As Single)
        prgProgress.Value = CInt(Math.Max(0, Math.Min(100, sPercent)))
    End Sub

    ''' <summary>Only the request text and the progress stay; TopMost = blnOnTop.</summary>
    Public Sub ShowBlankScreen(ByVal blnOnTop As Boolean)
        Me.TopMost = blnOnTop
        ShowParts(False, False, False, "", Color.Empty)
    End Sub

    Public Sub ShowStartScreen()
        ShowParts(False, False, True, "", Color.Empty)
    End Sub

    ''' <summary>Lights interval lamp lInterval; 256 lights none.</summary>
    Public Sub ShowStimScreen(ByVal lInterval As Integer)
        ShowParts(True, True, False, "", Color.Empty)
        For i As Integer = 0 To UBound(pnlLamp)
            pnlLamp(i).BackColor = If(i = lInterval, Color.Yellow, Color.Gray)
        Next
    End Sub

    ''' <summary>Feedback text, with the Start button for the next item.</summary>
    Public Sub ShowNextScreen(ByVal szText As String, ByVal clr As Color)
        ShowParts(False, True, True, szText, clr)
    End Sub

    ''' <summary>False: only the start (and next) key and button; True: the answers too.</summary>
    Public Sub EnableResponse(ByVal blnAnswers As Boolean)
        blnEnabled = True
        Me.blnAnswers = blnAnswers
        EnableButtons()
    End Sub

    ''' <summary>Only Escape is taken; presses not yet read are dropped.</summary>
    Public Sub DisableResponse()
        blnEnabled = False
        blnAnswers = False
        qPressed.Clear()
        EnableButtons()
    End Sub

    ''' <summary>Gives the code of the oldest press not yet read; else lCode stays.</summary>
    Public Sub GetResponse(ByRef lCode As Integer)
        If qPressed.Count Then lCode = qPressed.Dequeue()
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        Dim lIndex As Integer = Array.IndexOf(lResponseKey, CInt(e.KeyCode))
        If e.KeyCode = Keys.Escape Then
            Record(258)
        ElseIf e.KeyCode = lStartKey Then
            Record(256)
        ElseIf e.KeyCode = lNextKey Then
            Record(257)
        ElseIf lIndex >= 0 Then
            Record(lIndex)
        End If
        MyBase.OnKeyDown(e)
    End Sub

    ''' <summary>Closing the window by hand cancels like Escape; the window stays.</summary>
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            qPressed.Enqueue(258)
        End If
        MyBase.OnFormClosing(e)
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        ArrangeControls()
    End Sub

    ''' <summary>Escape always; start and next key while enabled; answers while enabled with answers.</summary>
    Private Sub Record(ByVal lCode As Integer)
        If lCode = 258 Or (lCode >= 256 And blnEnabled) Or (lCode < 256 And blnAnswers) Then qPressed.Enqueue(lCode)
    End Sub

    Private Sub EnableButtons()
        cmdStart.Enabled = blnEnabled
        For Each cmd As Button In cmdResponse
            cmd.Enabled = blnAnswers
        Next
    End Sub

    Private Sub ShowParts(ByVal blnLamps As Boolean, ByVal blnButtons As Boolean, ByVal blnStart As Boolean, ByVal szText As String, ByVal clr As Color)
        For Each pnl As Panel In pnlLamp
            pnl.Visible = blnLamps
            pnl.BackColor = Color.Gray
        Next
        For Each cmd As Button In cmdResponse
            cmd.Visible = blnButtons
        Next
        cmdStart.Visible = blnStart
        lblHint.Visible = blnStart
        lblText.Text = szText
        lblText.ForeColor = clr
    End Sub

    ''' <summary>Rows from the top: request text, lamps, text, response buttons, Start and hint.</summary>
    Private Sub ArrangeControls()
        Dim w As Integer = ClientSize.Width
        Dim h As Integer = ClientSize.Height
        Dim x As Integer
        lblRequest.SetBounds(0, 0, w, h * 20 \ 100)
        x = (w - pnlLamp.Length * 100 + 20) \ 2
        For i As Integer = 0 To UBound(pnlLamp)
            pnlLamp(i).SetBounds(x + i * 100, h * 25 \ 100, 80, 80)
        Next
        lblText.SetBounds(0, h * 25 \ 100 + 100, w, 60)
        x = (w - cmdResponse.Length * 180 - lSpacing.Sum() * SPACINGUNIT) \ 2
        For i As Integer = 0 To UBound(cmdResponse)
            If i <= UBound(lSpacing) Then x += lSpacing(i) * SPACINGUNIT
            cmdResponse(i).SetBounds(x, h * 25 \ 100 + 180, 180, 60)
            x += 180
        Next
        cmdStart.SetBounds((w - 180) \ 2, h * 25 \ 100 + 280, 180, 60)
        lblHint.SetBounds(0, h * 25 \ 100 + 350, w, 30)
        prgProgress.SetBounds(10, h - 30, 200, 20)
    End Sub

End Class
