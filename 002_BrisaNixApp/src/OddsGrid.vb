Imports System.Globalization
Imports BrisaNix.Core.Monitoring

''' <summary>
''' オッズ表。人気・組番・オッズと変化率を並べ、下落 TOP の行を色で目立たせる。
''' Ctrl・Shift で何行でも選べ、行を入れ替えても選んだ組番は選んだまま残る。
''' </summary>
Friend NotInheritable Class OddsGrid : Inherits DataGridView

    ''' <summary>
    ''' Index of the 下落TOP column, the last of the seven columns added in New. OnCellValueNeeded and
    ''' OnCellFormatting both switch on it, so it must follow the order of that list.
    ''' </summary>
    Private Const TopColumn As Integer = 6
    ''' <summary>
    ''' Columns 3, 4 and 5 hold PrevPct, FiveMinPct and StartPct in that order, and OnCellFormatting
    ''' maps each index back to its value the same way.
    ''' </summary>
    Private Shared ReadOnly PctColumns As Integer() = {3, 4, 5}
    Private Shared ReadOnly TopBackColor As Color = Theme.Blend(Theme.PanelColor, Theme.AccentColor, 0.18)

    ''' <summary>
    ''' The virtual cells read this list by row index. SetRows replaces it and never stores Nothing,
    ''' so the callbacks can index it without a null check.
    ''' </summary>
    Private _rows As New List(Of OddsRow)()
    ''' <summary>
    ''' At the default of zero no row is highlighted, because IsTop needs a rank between 1 and this
    ''' count.
    ''' </summary>
    Private _topCount As Integer

    Public Sub New()
        Theme.StyleGrid(Me)
        ' Virtual mode: the cells read _rows when drawn, so replacing the rows costs no cell objects.
        VirtualMode = True
        Me.ReadOnly = True
        AllowUserToAddRows = False
        AllowUserToDeleteRows = False
        AllowUserToResizeRows = False
        AllowUserToOrderColumns = False
        RowHeadersVisible = False
        SelectionMode = DataGridViewSelectionMode.FullRowSelect
        MultiSelect = True
        AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        ColumnHeadersHeight = 28
        RowTemplate.Height = 26
        ' FillWeight shares the width in proportion under Fill mode, so the combination column
        ' gets 80 parts out of 560.
        For Each c In {("人気", 50), ("組番", 80), ("オッズ", 90), ("前回比", 80), ("5分前比", 80), ("開始比", 80), ("下落TOP", 100)}
            Dim col As New DataGridViewTextBoxColumn() With {
                .HeaderText = c.Item1, .FillWeight = c.Item2, .SortMode = DataGridViewColumnSortMode.NotSortable}
            ' The combination (the second column) is centred, the numbers right-aligned.
            col.DefaultCellStyle.Alignment = If(Columns.Count = 1, DataGridViewContentAlignment.MiddleCenter, DataGridViewContentAlignment.MiddleRight)
            Columns.Add(col)
        Next
    End Sub

    ''' <summary>行を入れ替える。選んでいた組番と、今いる行は組番で探して選び直す。</summary>
    Public Sub SetRows(items As List(Of OddsRow))
        ' The selection and the current combination are read through the old list's indexes, so
        ' they must be captured before _rows is replaced.
        Dim keep As New HashSet(Of String)(SelectedCombinations())
        Dim current As String = If(CurrentCell IsNot Nothing AndAlso CurrentCell.RowIndex < _rows.Count, _rows(CurrentCell.RowIndex).Combination, Nothing)
        Dim firstShown = FirstDisplayedScrollingRowIndex

        ' A Nothing argument becomes an empty list, which gives a RowCount of zero.
        _rows = If(items, New List(Of OddsRow)())
        ' Cleared first, so that a shorter list cannot move it to its last row and scroll there (Mono does).
        SetCurrentCellAddressCore(-1, -1, True, False, False)
        RowCount = _rows.Count
        ' Moving the current cell can change the selection, so it goes first and the selection after.
        Dim currentIndex = _rows.FindIndex(Function(r) r.Combination = current)
        ' Set without scrolling it into view: Mono cannot scroll back through FirstDisplayedScrollingRowIndex.
        If currentIndex >= 0 Then SetCurrentCellAddressCore(1, currentIndex, True, False, False)
        ' Rows are selected again by combination, not by index. A combination that moved from row
        ' 2 to row 5 stays selected at row 5, and one that is no longer in the list is dropped.
        ClearSelection()
        For i = 0 To _rows.Count - 1
            If keep.Contains(_rows(i).Combination) Then Rows(i).Selected = True
        Next
        ' The old scroll position is clamped to the new length. If row 20 was at the top and only
        ' 8 rows remain, row 7 becomes the top. When no row was shown, firstShown is -1 and the
        ' scroll is left alone.
        If firstShown >= 0 AndAlso _rows.Count > 0 Then FirstDisplayedScrollingRowIndex = Math.Min(firstShown, _rows.Count - 1)
        Invalidate()
    End Sub

    ''' <summary>下落 TOP の順位が count 以内の行を目立たせる。</summary>
    Public Sub SetTopCount(count As Integer)
        ' An unchanged count returns early, so no redraw happens.
        If _topCount = count Then Return
        _topCount = count
        Invalidate()
    End Sub

    ''' <summary>選んでいる行の組番（表の上から順）。</summary>
    Public Function SelectedCombinations() As IReadOnlyList(Of String)
        ' GetRowState reads the selection without turning shared rows into real ones.
        Return Enumerable.Range(0, Math.Min(RowCount, _rows.Count)).
            Where(Function(i) (Rows.GetRowState(i) And DataGridViewElementStates.Selected) <> 0).
            Select(Function(i) _rows(i).Combination).ToList()
    End Function

    Private Function IsTop(row As OddsRow) As Boolean
        ' With a count of 3, ranks 1 to 3 are highlighted and rank 4 is not. A rank of zero or
        ' less is never highlighted.
        Return row.TopRank >= 1 AndAlso row.TopRank <= _topCount
    End Function

    Private Shared Function FormatPct(pct As Double?) As String
        If Not pct.HasValue OrElse Double.IsNaN(pct.Value) Then Return ""
        ' The three sections give "+1.5%", "-2.0%" and "0.0%". A value that rounds to zero, such
        ' as -0.04, uses the zero section. Invariant culture keeps the decimal point a dot in
        ' every locale.
        Return pct.Value.ToString("+0.0;-0.0;0.0", CultureInfo.InvariantCulture) & "%"
    End Function

    Protected Overrides Sub OnCellValueNeeded(e As DataGridViewCellValueEventArgs)
        MyBase.OnCellValueNeeded(e)
        If e.RowIndex < 0 OrElse e.RowIndex >= _rows.Count Then Return
        Dim r = _rows(e.RowIndex)
        Select Case e.ColumnIndex
            ' A popularity of zero or less shows "-".
            Case 0 : e.Value = If(r.Popularity > 0, r.Popularity.ToString(), "-")
            Case 1 : e.Value = r.Combination
            Case 2 : e.Value = r.Odds.ToString()
            Case 3 : e.Value = FormatPct(r.PrevPct)
            Case 4 : e.Value = FormatPct(r.FiveMinPct)
            Case 5 : e.Value = FormatPct(r.StartPct)
            ' Only highlighted rows get text here. Rank 2 with a TopPct of -12.3 shows "2位
            ' -12.3%".
            Case TopColumn : e.Value = If(IsTop(r), $"{r.TopRank}位 {FormatPct(r.TopPct)}", "")
        End Select
    End Sub

    Protected Overrides Sub OnCellFormatting(e As DataGridViewCellFormattingEventArgs)
        MyBase.OnCellFormatting(e)
        If e.RowIndex < 0 OrElse e.RowIndex >= _rows.Count Then Return
        Dim r = _rows(e.RowIndex)
        ' Each cell of a top row is formatted on its own, so the background covers the whole row.
        If IsTop(r) Then e.CellStyle.BackColor = TopBackColor
        If e.ColumnIndex = TopColumn Then
            e.CellStyle.ForeColor = Theme.AccentColor
            e.CellStyle.Font = Theme.UiFontBold
        ElseIf PctColumns.Contains(e.ColumnIndex) Then
            Dim pct = If(e.ColumnIndex = 3, r.PrevPct, If(e.ColumnIndex = 4, r.FiveMinPct, r.StartPct))
            ' Falling odds (money coming in) are red, rising ones blue.
            If pct.HasValue AndAlso pct.Value < 0 Then
                e.CellStyle.ForeColor = Theme.RedColor
            ElseIf pct.HasValue AndAlso pct.Value > 0 Then
                e.CellStyle.ForeColor = Theme.BlueColor
            Else
                ' Nothing and exactly zero both get the dim colour.
                e.CellStyle.ForeColor = Theme.DimColor
            End If
        End If
    End Sub

    ''' <summary>右クリックした行が選ばれていなければ、その行だけを選んでからメニューを出す。</summary>
    Protected Overrides Sub OnCellMouseDown(e As DataGridViewCellMouseEventArgs)
        MyBase.OnCellMouseDown(e)
        If e.Button <> MouseButtons.Right OrElse e.RowIndex < 0 OrElse e.RowIndex >= _rows.Count Then Return
        ' An already selected row returns early, so a multi-row selection is kept for the menu.
        If Rows(e.RowIndex).Selected Then Return
        ' A negative column index falls back to the first cell. Setting the current cell comes
        ' before the selection, because moving it can change the selection.
        CurrentCell = Rows(e.RowIndex).Cells(Math.Max(0, e.ColumnIndex))
        ClearSelection()
        Rows(e.RowIndex).Selected = True
    End Sub

End Class
