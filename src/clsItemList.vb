''' <summary>
''' The item list on frmMain's grid: one row per item, one column per name (upper-cased, created
''' when first written), and a status per item shown as the row's colour.
''' </summary>
Public Class clsItemList

    ''' <summary>
    ''' The order of these values indexes the colour array in ShowStatus (white, light yellow, light
    ''' green, light salmon), so both must stay aligned.
    ''' </summary>
    Public Enum Status
        Fresh
        Processing
        FinishedOK
        FinishedError
    End Enum

    Private ReadOnly mGrid As DataGridView
    Private mlCount As Integer
    Private mlIndex As Integer
    ''' <summary>
    ''' There is one status per item, and the ItemCount setter keeps this list at exactly mlCount
    ''' entries.
    ''' </summary>
    Private ReadOnly mStatus As New List(Of Status)

    Public Sub New(ByVal grid As DataGridView)
        mGrid = grid
        mGrid.AllowUserToAddRows = False
        ' Clicking a cell makes its row the current item, while header clicks (RowIndex -1) are
        ' ignored.
        AddHandler mGrid.CellClick, Sub(sender As Object, e As DataGridViewCellEventArgs) If e.RowIndex >= 0 Then mlIndex = e.RowIndex
    End Sub

    Public Property Item(ByVal lRow As Integer, ByVal szColumn As String) As String
        Get
            szColumn = UCase(szColumn)
            ' Reading an unknown column returns "" without creating it, and appending "" turns an
            ' empty cell's Nothing into "".
            If Not mGrid.Columns.Contains(szColumn) Then Return ""
            Return CStr(mGrid.Rows(lRow).Cells(szColumn).Value) & ""
        End Get
        Set(ByVal value As String)
            szColumn = UCase(szColumn)
            If Not mGrid.Columns.Contains(szColumn) Then
                ' The first write to a name creates its column, made non-sortable so row order
                ' stays item order; SetRowCount follows because the first column is what allows
                ' rows.
                mGrid.Columns(mGrid.Columns.Add(szColumn, szColumn)).SortMode = DataGridViewColumnSortMode.NotSortable
                SetRowCount()
            End If
            mGrid.Rows(lRow).Cells(szColumn).Value = value
        End Set
    End Property

    Public Property ItemCount() As Integer
        Get
            Return mlCount
        End Get
        Set(ByVal value As Integer)
            mlCount = value
            ' Growing the count appends Fresh statuses, and shrinking drops statuses from the end.
            Do While mStatus.Count < value
                mStatus.Add(Status.Fresh)
            Loop
            If mStatus.Count > value Then mStatus.RemoveRange(value, mStatus.Count - value)
            SetRowCount()
        End Set
    End Property

    Public Property ItemIndex() As Integer
        Get
            Return mlIndex
        End Get
        Set(ByVal value As Integer)
            mlIndex = value
            ' If the row does not exist yet, for example before any column, only the index is
            ' stored.
            If value < mGrid.RowCount Then
                mGrid.ClearSelection()
                mGrid.CurrentCell = mGrid.Rows(value).Cells(0)
                mGrid.Rows(value).Selected = True
            End If
        End Set
    End Property

    Public Property ItemStatus(ByVal lRow As Integer, Optional ByVal szColumn As String = "") As Status
        Get
            Return mStatus(lRow)
        End Get
        Set(ByVal value As Status)
            mStatus(lRow) = value
            ShowStatus(lRow)
        End Set
    End Property

    ''' <summary>The grid holds rows only once it has a column.</summary>
    Private Sub SetRowCount()
        Dim lOld As Integer = mGrid.RowCount
        If mGrid.ColumnCount = 0 Then Exit Sub
        mGrid.RowCount = mlCount
        ' Only the rows added by this call get their colour painted here.
        For i As Integer = lOld To mlCount - 1
            ShowStatus(i)
        Next
    End Sub

    Private Sub ShowStatus(ByVal lRow As Integer)
        If lRow >= mGrid.RowCount Then Exit Sub
        mGrid.Rows(lRow).DefaultCellStyle.BackColor = New Color() {Color.White, Color.LightYellow, Color.LightGreen, Color.LightSalmon}(mStatus(lRow))
        mGrid.Rows(lRow).HeaderCell.Value = mStatus(lRow).ToString
    End Sub

    Public Sub Clear()
        mGrid.Rows.Clear()
        mGrid.Columns.Clear()
        mStatus.Clear()
        mlCount = 0
        mlIndex = 0
    End Sub

    Public Sub SetOptimalColWidth()
        mGrid.AutoResizeColumns()
    End Sub

    ''' <summary>
    ''' Moves ItemIndex to the next unfinished item, taking turns among the first lInterleaved
    ''' unfinished items. Returns True when every item is finished.
    ''' </summary>
    Public Function NextItem(Optional ByVal lInterleaved As Integer = 1) As Boolean
        Dim lOpen As New List(Of Integer)
        Dim i As Integer
        For i = 0 To mlCount - 1
            ' Only the first lInterleaved Fresh or Processing items are collected. With open items
            ' 2, 5 and 7 and mlIndex 5, the next is 7; with mlIndex 7, FindIndex gives -1 and the
            ' choice wraps to 2.
            If mStatus(i) = Status.Fresh Or mStatus(i) = Status.Processing Then lOpen.Add(i)
            If lOpen.Count >= lInterleaved Then Exit For
        Next
        If lOpen.Count = 0 Then Return True
        i = lOpen.FindIndex(Function(l) l > mlIndex)
        ItemIndex = lOpen(Math.Max(i, 0))
        Return False
    End Function

End Class
