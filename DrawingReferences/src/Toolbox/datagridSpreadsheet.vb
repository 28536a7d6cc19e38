Namespace Toolbox
    ''' <summary>
    ''' Spreadsheet ways for a grid: a filter row at the top, row numbers, zebra rows, highlighted
    ''' cells and an undo list of the cell values. Rows other than the filter row are data rows.
    ''' </summary>
    Public Class datagridSpreadsheet
        Public ReadOnly DataGridView As DataGridView
        ''' <summary>The style of read-only cells: the grid's own, greyed.</summary>
        Public ReadOnly cellstyleLocked As DataGridViewCellStyle
        ''' <summary>
        ''' The row in which a text typed under a column hides the data rows whose cell there does
        ''' not contain it, ignoring case. It is in the grid only while the filter is on.
        ''' </summary>
        Public filterrow As DataGridViewRow
        ''' <summary>Raised after the user changes a cell, and after an undo.</summary>
        Public Event Modified As EventHandler

        Private ReadOnly HighlightColor As Color = Color.Yellow
        Private Recording As Boolean
        Private Undoing As Boolean
        Private GroupDepth As Integer
        Private CurrentGroup As List(Of KeyValuePair(Of DataGridViewCell, Object))
        Private ReadOnly UndoList As New Stack(Of List(Of KeyValuePair(Of DataGridViewCell, Object)))
        Private ReadOnly KnownValues As New Dictionary(Of DataGridViewCell, Object)

        Public Sub New(grid As DataGridView)
            DataGridView = grid
            cellstyleLocked = New DataGridViewCellStyle(grid.DefaultCellStyle) With {.BackColor = Color.Gainsboro}
            AddHandler grid.CellValueChanged, AddressOf Grid_CellValueChanged
            AddHandler grid.CellBeginEdit, AddressOf Grid_CellBeginEdit
            AddHandler grid.CellEndEdit, AddressOf Grid_CellEndEdit
            AddHandler grid.KeyPress, AddressOf Grid_KeyPress
        End Sub

        Private ReadOnly Property FilterIsOn As Boolean
            Get
                Return filterrow IsNot Nothing AndAlso DataGridView.Rows.Contains(filterrow)
            End Get
        End Property

        Private Function DataRows() As IEnumerable(Of DataGridViewRow)
            Return DataGridView.Rows.Cast(Of DataGridViewRow)().Where(Function(r) r IsNot filterrow AndAlso Not r.IsNewRow)
        End Function

        Public Sub SetFilter(filterOn As Boolean)
            If filterOn AndAlso Not FilterIsOn Then
                filterrow = New DataGridViewRow()
                filterrow.CreateCells(DataGridView)
                filterrow.DefaultCellStyle.BackColor = Color.LightYellow
                DataGridView.Rows.Insert(0, filterrow)
            ElseIf Not filterOn AndAlso FilterIsOn Then
                DataGridView.Rows.Remove(filterrow)
            End If
        End Sub

        Private Sub ApplyFilter()
            For Each row In DataRows()
                row.Visible = filterrow.Cells.Cast(Of DataGridViewCell)().All(
                    Function(f) (CStr(row.Cells(f.ColumnIndex).Value) & "").IndexOf(CStr(f.Value) & "", StringComparison.OrdinalIgnoreCase) >= 0)
            Next
        End Sub

        ''' <summary>Counts the data rows that are shown and those that are hidden.</summary>
        Public Sub FilterStatus(ByRef visible As Integer, ByRef hidden As Integer)
            visible = DataRows().Count(Function(r) r.Visible)
            hidden = DataRows().Count(Function(r) Not r.Visible)
        End Sub

        ''' <summary>Typing in a read-only cell of the filter row writes into it.</summary>
        Private Sub Grid_KeyPress(sender As Object, e As KeyPressEventArgs)
            Dim cell As DataGridViewCell = DataGridView.CurrentCell
            If cell Is Nothing OrElse cell.OwningRow IsNot filterrow OrElse Not cell.ReadOnly Then Return
            Dim text As String = CStr(cell.Value) & ""
            If e.KeyChar = ControlChars.Back Then
                If text <> "" Then cell.Value = text.Substring(0, text.Length - 1)
            ElseIf Not Char.IsControl(e.KeyChar) Then
                cell.Value = text & e.KeyChar
            End If
            e.Handled = True
        End Sub

        Public Sub AddContextMenu()
            Dim menu As New ContextMenuStrip()
            menu.Items.Add("Undo", Nothing, Sub(sender, e) Undo())
            DataGridView.ContextMenuStrip = menu
        End Sub

        ''' <summary>Numbers the data rows in the row headers, and keeps them numbered.</summary>
        Public Sub EnableRowNumbers()
            AddHandler DataGridView.RowsAdded, Sub(sender, e) NumberRows()
            AddHandler DataGridView.RowsRemoved, Sub(sender, e) NumberRows()
            NumberRows()
        End Sub

        Private Sub NumberRows()
            Dim number As Integer = 0
            For Each row As DataGridViewRow In DataGridView.Rows
                If row Is filterrow Then
                    row.HeaderCell.Value = Nothing
                Else
                    number += 1
                    row.HeaderCell.Value = number.ToString()
                End If
            Next
        End Sub

        Public Sub ZebraThis(zebraOn As Boolean)
            DataGridView.AlternatingRowsDefaultCellStyle.BackColor = If(zebraOn, Color.AliceBlue, Color.Empty)
        End Sub

        ''' <summary>Gives the cell the highlight colour, or takes it away.</summary>
        Public Sub HighlightThis(cell As DataGridViewCell, highlightOn As Boolean)
            If highlightOn = (cell.Style.BackColor = HighlightColor) Then Return
            Dim style As New DataGridViewCellStyle(cell.Style)
            style.BackColor = If(highlightOn, HighlightColor, If(cell.ReadOnly, cellstyleLocked.BackColor, Color.Empty))
            cell.Style = style
        End Sub

        ''' <summary>From here on the changes of the cell values are recorded.</summary>
        Public Sub StartUndoList()
            UndoList.Clear()
            KnownValues.Clear()
            For Each row In DataRows()
                For Each cell As DataGridViewCell In row.Cells
                    KnownValues(cell) = cell.Value
                Next
            Next
            Recording = True
        End Sub

        Public Sub EndUndoList()
            Recording = False
            UndoList.Clear()
            KnownValues.Clear()
        End Sub

        ''' <summary>The changes until the matching EndGroupActions undo as one.</summary>
        Public Sub StartGroupActions()
            If GroupDepth = 0 Then CurrentGroup = New List(Of KeyValuePair(Of DataGridViewCell, Object))
            GroupDepth += 1
        End Sub

        Public Sub EndGroupActions()
            GroupDepth -= 1
            If GroupDepth = 0 AndAlso CurrentGroup.Count > 0 Then UndoList.Push(CurrentGroup)
        End Sub

        Private Sub Grid_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs)
            If e.RowIndex < 0 Then Return
            Dim cell As DataGridViewCell = DataGridView.Rows(e.RowIndex).Cells(e.ColumnIndex)
            If cell.OwningRow Is filterrow Then
                ApplyFilter()
                Return
            End If
            If Not Recording Then Return
            Dim oldValue As Object = Nothing
            KnownValues.TryGetValue(cell, oldValue)
            KnownValues(cell) = cell.Value
            If Undoing OrElse cell.ReadOnly OrElse Equals(oldValue, cell.Value) Then Return
            Dim change As New KeyValuePair(Of DataGridViewCell, Object)(cell, oldValue)
            If GroupDepth > 0 Then
                CurrentGroup.Add(change)
            Else
                UndoList.Push(New List(Of KeyValuePair(Of DataGridViewCell, Object)) From {change})
            End If
        End Sub

        ''' <summary>A user's edit and what Modified then changes undo as one.</summary>
        Private Sub Grid_CellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs)
            If DataGridView.Rows(e.RowIndex) IsNot filterrow Then StartGroupActions()
        End Sub

        Private Sub Grid_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs)
            If DataGridView.Rows(e.RowIndex) Is filterrow Then Return
            RaiseEvent Modified(Me, EventArgs.Empty)
            EndGroupActions()
        End Sub

        Private Sub Undo()
            If UndoList.Count = 0 Then Return
            Dim group = UndoList.Pop()
            Undoing = True
            Try
                For i As Integer = group.Count - 1 To 0 Step -1
                    group(i).Key.Value = group(i).Value
                Next
                RaiseEvent Modified(Me, EventArgs.Empty)
            Finally
                Undoing = False
            End Try
        End Sub

        ''' <summary>The rows of the selected cells, each once, in the order of the grid.</summary>
        Public Function SelectedRows(options As Object) As List(Of DataGridViewRow)
            Return DataGridView.SelectedCells.Cast(Of DataGridViewCell)().Select(Function(c) c.OwningRow).Distinct().OrderBy(Function(r) r.Index).ToList()
        End Function
    End Class
End Namespace
