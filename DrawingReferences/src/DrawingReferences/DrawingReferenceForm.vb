' Shows the loaded drawings in one grid and every path reference of those drawings in a second
' grid, lets the user edit target paths, names and pending actions, then applies the fixes.
' LoadDrawings fills both grids and attaches the spreadsheet helper. Each path row keeps its
' XrefReference in Tag, and UpdateRow recomputes that row's highlights and status text from the
' cells and the reference flags. UpdateRow runs on each Modified event, guarded by IgnoreModified
' so a pass is not re-entered. OkButton_Click must call CopyRowsToReferences before ApplyFixes on
' each drawing; it then reloads the same list in validated mode. TransferPath and EditPath change
' cells or flags and call UpdateRow per row themselves.
Imports App.Strings
Imports FENROTOR.FixRefs.Core

Namespace DrawingReferences
''' <summary>
''' Lists drawings and their path rows. Each FilePathsGrid row's Tag holds the XrefReference it was
''' built from; UpdateRow, CopyRowsToReferences, TransferPath and EditPath all read it back, so
''' every data row must keep that Tag.
''' </summary>
Friend Class DrawingReferenceForm
    ''' <summary>
    ''' The list given to LoadDrawings, kept so OkButton_Click can fix each drawing and reload the
    ''' grids from the same objects.
    ''' </summary>
    Dim LoadedDrawings As List(Of ReferenceRepairer)
    ''' <summary>
    ''' Created on the first LoadDrawings call for FilePathsGrid and reused on later reloads. It
    ''' supplies the filter row, the locked cell style, highlighting, selection, undo grouping and
    ''' the Modified event.
    ''' </summary>
    Dim datagridSpreadsheet As Toolbox.datagridSpreadsheet
    ''' <summary>
    ''' Rebuilt on every load as a copy of the helper's locked style with red text. It marks missing
    ''' paths in the status cell and pending removals in the attach cell.
    ''' </summary>
    Dim WarningCellStyle As DataGridViewCellStyle
    ''' <summary>
    ''' While True, OnModified does nothing. It is held during grid filling and during OnModified's
    ''' own pass so cell writes made by UpdateRow do not start another pass.
    ''' </summary>
    Dim IgnoreModified As Boolean
    Public Sub New()
        InitializeComponent()
    End Sub
    Private Sub Settings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = My.Application.Info.ProductName
    End Sub

    ''' <summary>
    ''' Rebuilds both grids from scratch on every call. With validated False, the filter is on and
    ''' every row is updated once. With validated True, the filter is off, rows of drawings whose
    ''' StatusMessage equals the GetString21 value are hidden, and a message appears when no row
    ''' stays visible.
    ''' </summary>
    Public Sub LoadDrawings(ByVal drawings As List(Of ReferenceRepairer), Optional ByVal validated As Boolean = False)

        ObjectNameColumn.ReadOnly = True
        ObjectTypeColumn.ReadOnly = True

        Me.LoadedDrawings = drawings

        ' On a reload, the old undo list is closed and the handler detached before the rows are
        ' cleared. Detaching first also keeps the later AddHandler from attaching OnModified
        ' twice.
        If Not IsNothing(datagridSpreadsheet) Then
            datagridSpreadsheet.EndUndoList()
            RemoveHandler datagridSpreadsheet.Modified, AddressOf OnModified
        End If

        Me.DrawingsGrid.Rows.Clear()
        Me.FilePathsGrid.Rows.Clear()


        IgnoreModified = True
        For Each dwg In Me.LoadedDrawings

            Dim dwgRow As DataGridViewRow
            Dim index As Integer = Me.DrawingsGrid.Rows.Add()
            dwgRow = Me.DrawingsGrid.Rows.Item(index)
            dwgRow.Cells(Me.DrawingsColumn.Index).Value = dwg.FilePath
            ' A non-matching ErrorMessage takes precedence over the reference count, so a drawing
            ' that failed to open shows the error even if it lists references.
            If dwg.ErrorMessage <> StringTable.GetString21() Then
                dwgRow.Cells(DwgOpenStatusColumn.Index).Value = StringTable.GetString155() & dwg.ErrorMessage
            ElseIf dwg.CountReferences = 0 Then
                dwgRow.Cells(DwgOpenStatusColumn.Index).Value = StringTable.GetString156()
            Else
                dwgRow.Cells(DwgOpenStatusColumn.Index).Value = StringTable.GetString157()
            End If

            If dwg.StatusMessage <> StringTable.GetString21() Then
                dwgRow.Cells(DwgSaveStatusColumn.Index).Value = dwg.StatusMessage
            End If

            ' A failed version lookup leaves the version cell blank instead of stopping the load.
            ' Settings files never get a version.
            Try
                If Not dwg.IsSettingsFile Then
                    dwgRow.Cells(DwgVerColumn.Index).Value = ReferenceRepairer.GetVersionName(dwg.OriginalVersion)
                End If
            Catch : End Try

            ' CreatPathRow already adds each row to FilePathsGrid. This list only collects the
            ' current drawing's rows so they can be hidden together. Rows appear grouped by kind:
            ' data links, xrefs, raster images, underlays, files, then others.
            Dim pathlist As New List(Of DataGridViewRow)
            For Each path In dwg.DataLinkEntries.Values
                pathlist.Add(CreatPathRow(path))
            Next
            For Each path In dwg.XrefEntries.Values
                pathlist.Add(CreatPathRow(path))
            Next
            For Each path In dwg.RasterImageEntries.Values
                pathlist.Add(CreatPathRow(path))
            Next
            For Each path In dwg.UnderlayEntries.Values
                pathlist.Add(CreatPathRow(path))
            Next
            For Each path In dwg.FileEntries.Values
                pathlist.Add(CreatPathRow(path))
            Next
            For Each path In dwg.OtherEntries.Values
                pathlist.Add(CreatPathRow(path))
            Next

            'XrefFix hide fixed.
            If validated AndAlso dwg.StatusMessage = StringTable.GetString21() Then
                ' Hidden rows are later treated by CopyRowsToReferences as excluded, and their
                ' references are reset to the original path.
                For Each path In pathlist
                    path.Visible = False
                Next
            End If
        Next

        ' The helper is built once, with its context menu and row numbers. Later loads reuse it
        ' and only refresh the filter, styles and undo list.
        If IsNothing(datagridSpreadsheet) Then
            datagridSpreadsheet = New Toolbox.datagridSpreadsheet(Me.FilePathsGrid)
            datagridSpreadsheet.AddContextMenu()

            Me.FilePathsGrid.RowHeadersVisible = True
            datagridSpreadsheet.EnableRowNumbers()
        End If

        ' Must come after the helper exists, because the warning style copies the helper's locked
        ' style.
        WarningCellStyle = New DataGridViewCellStyle(datagridSpreadsheet.cellstyleLocked)
        WarningCellStyle.ForeColor = Drawing.Color.Red


        If validated = False Then
            datagridSpreadsheet.SetFilter(True)
        Else
            datagridSpreadsheet.SetFilter(False)
        End If
        ' Runs after all rows exist, so each read-only cell set by CreatPathRow gets the locked
        ' look.
        SetColBackColour()
        ' Undo recording starts only once the rows are in place, and the Modified handler is
        ' attached afterwards.
        datagridSpreadsheet.StartUndoList()
        AddHandler datagridSpreadsheet.Modified, AddressOf OnModified

        ' The path column is auto-sized to its content once, and the width is captured. Lines at
        ' the end switch sizing off and restore that width so the column can be resized again.
        FixedPathColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells

        Dim colWidth As Single = FixedPathColumn.Width
        ' Cleared before the first update pass, so edits made after loading reach OnModified.
        IgnoreModified = False

        If validated = False Then
            ' In edit mode, every row's highlights and status are computed once, wrapped as a
            ' single group action.
            RowChanged(True)
        Else
            Dim hiddenRows As Integer
            Dim visibleRows As Integer
            ' FilterStatus fills both counts through its arguments. Only visibleRows is checked.
            datagridSpreadsheet.FilterStatus(visibleRows, hiddenRows)
            If visibleRows = 0 Then
                Toolbox.MessageBoxX.Show(StringTable.GetString158(), False, False, False)
            End If
        End If

        ' Called directly so the path-only buttons match the tab that is selected after loading.
        MainTabs_SelectedIndexChanged(Nothing, Nothing)

        datagridSpreadsheet.ZebraThis(True)
        FixedPathColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.NotSet
        FixedPathColumn.Width = CInt(colWidth)

    End Sub
    ''' <summary>
    ''' Gives every read-only cell of a data row the locked style, skipping the filter row and the
    ''' new row. It also makes the locked style the default for the whole drawings grid.
    ''' </summary>
    Private Sub SetColBackColour()
        For Each row As DataGridViewRow In Me.FilePathsGrid.Rows
            If row Is datagridSpreadsheet.filterrow Then
                'the filter row
            Else
                If row.IsNewRow Then
                    ' do nothing
                Else
                    For Each cell As DataGridViewCell In row.Cells
                        If cell.ReadOnly Then
                            cell.Style = datagridSpreadsheet.cellstyleLocked
                        End If
                    Next
                End If
            End If
        Next
        DrawingsGrid.DefaultCellStyle = datagridSpreadsheet.cellstyleLocked

    End Sub
    ''' <summary>
    ''' Runs UpdateRow over every data row of the helper's grid. With groupAction True, the pass is
    ''' bracketed by StartGroupActions and EndGroupActions. OnModified passes False.
    ''' </summary>
    Private Sub RowChanged(Optional ByVal groupAction As Boolean = True)
        If groupAction Then
            datagridSpreadsheet.StartGroupActions()
        End If

        For Each row As DataGridViewRow In datagridSpreadsheet.DataGridView.Rows
            If row Is datagridSpreadsheet.filterrow Then
                'the filter row
            Else
                If row.IsNewRow Then
                    ' do nothing
                Else

                    Me.UpdateRow(row)

                End If
            End If
        Next

        If groupAction Then
            datagridSpreadsheet.EndGroupActions()
        End If
    End Sub

    ''' <summary>
    ''' Re-entrancy guard around a full RowChanged pass. UpdateRow writes status and attach cells,
    ''' and any Modified event raised by those writes is ignored because the flag is already set.
    ''' </summary>
    Private Sub OnModified(ByVal sender As Object, ByVal e As EventArgs)
        If IgnoreModified Then
            'wait
        Else
            IgnoreModified = True
            RowChanged(False)
            IgnoreModified = False
        End If
    End Sub

    ''' <summary>
    ''' Adds the row to FilePathsGrid and returns it. The reference's Owner must be set. Name-locked
    ''' references get a locked name cell, and references using their original path get a locked
    ''' path cell.
    ''' </summary>
    Private Function CreatPathRow(ByVal reference As XrefReference) As DataGridViewRow
        ' The grid shows only the owner's file name. The full owner path goes into the tooltip,
        ' and OpenSelectionWith reads it back from there.
        Dim FileName As String = System.IO.Path.GetFileName(reference.Owner.FilePath)
        Dim index As Integer = Me.FilePathsGrid.Rows.Add()
        Dim pathRow As DataGridViewRow = Me.FilePathsGrid.Rows.Item(index)

        pathRow.Cells(ParentDrawingsColumn.Index).Value = FileName
        pathRow.Cells(ParentDrawingsColumn.Index).ToolTipText = reference.Owner.FilePath

        ' The existing path and name columns keep the original values. UpdateRow compares the
        ' fixed columns against them to decide what changed.
        pathRow.Cells(ExistingPathColumn.Index).Value = reference.OriginalPath
        pathRow.Cells(FixedPathColumn.Index).Value = reference.ResolvedPath
        pathRow.Cells(StatusColumn.Index).Value = reference.StatusMessage
        pathRow.Cells(ObjectTypeColumn.Index).Value = reference.DescribeAction
        pathRow.Cells(ObjectNameColumn.Index).Value = reference.OriginalName
        pathRow.Cells(FixedNameColumn.Index).Value = reference.TargetName

        ' The two-argument overload writes only the attach-state text. UpdateRow later adds the
        ' action suffixes.
        Me.SetRowStatus(pathRow, reference)

        If reference.IsNameLocked = True Then
            pathRow.Cells(FixedNameColumn.Index).ReadOnly = True
        End If
        If reference.UsesOriginalPath = True Then
            pathRow.Cells(FixedPathColumn.Index).ReadOnly = True
        End If

        ' Set last, after all cells are filled. CopyRowsToReferences, TransferPath, UpdateRow and
        ' EditPath all cast this Tag back to XrefReference.
        pathRow.Tag = reference
        Return pathRow
    End Function
    ''' <summary>
    ''' For the Attach action, the text depends on IsAttached, with a suffix when unloaded. For any
    ''' other action, it depends on IsUnloaded alone.
    ''' </summary>
    Private Sub SetRowStatus(ByVal path_row As DataGridViewRow, ByVal file As XrefReference)
        If file.Action = XrefReference.ReferenceAction.Attach Then
            ' IIf evaluates both branches and returns Object, so the += on the next line
            ' concatenates onto an Object-typed cell value.
            path_row.Cells.Item(AttachColumn.Index).Value = IIf(file.IsAttached, StringTable.GetString159(), StringTable.GetString160())
            If file.IsUnloaded Then
                path_row.Cells.Item(AttachColumn.Index).Value += StringTable.GetString161()
            End If
        Else
            If file.IsUnloaded Then
                path_row.Cells.Item(AttachColumn.Index).Value = StringTable.GetString162()
            Else
                path_row.Cells.Item(AttachColumn.Index).Value = StringTable.GetString163()
            End If
        End If
    End Sub

    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Cell edits are first copied into the references (CopyRowsToReferences), then each drawing is
    ''' fixed. The grid is then reloaded in validated mode with editing disabled.
    ''' </summary>
    Private Sub OkButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OkButton.Click
        Toolbox.MessageBoxX.Title = My.Application.Info.ProductName
        Toolbox.MessageBoxX.Lock(False)

        Dim count As Integer = 0

        Dim bar As New Toolbox.ProgressionBarX(Nothing)
        Autodesk.AutoCAD.ApplicationServices.Application.ShowModelessDialog(bar.DisplayForm)
        ' With igoredrop False and GetPrompt False, the loop stops when count reaches 11, after a
        ' message. At most ten drawings are processed.
        Dim noprompt As Boolean = FENROTOR.FixRefs.Core.md_Commands.GetPrompt
        ' Must run before any ApplyFixes call, so every reference carries the grid's edits. Hidden
        ' rows are reset here as well.
        Me.CopyRowsToReferences()
        ' Reset before the loop, so after the loop it reflects only fixes made in this run.
        ReferenceRepairer.UnderlayRenamed = False

        For Each drawing As ReferenceRepairer In LoadedDrawings
            count += 1
            If drawing.IsSettingsFile Then
                ' Progress is the share of drawings started. For example, the 3rd of 12 gives
                ' CInt(3 / 12 * 100) = 25, because / yields a Double in VB.
                bar.Running(StringTable.GetString164() & drawing.FilePath, CInt(count / LoadedDrawings.Count * 100))
            Else
                bar.Running(StringTable.GetString165() & drawing.FilePath, CInt(count / LoadedDrawings.Count * 100))
            End If

            If Not FENROTOR.FixRefs.Core.md_Commands.igoredrop AndAlso noprompt = False AndAlso count > 10 Then
                System.Windows.Forms.MessageBox.Show(StringTable.GetString166())
                Exit For
            End If
            ' A failure in one drawing is written to the editor, and the loop moves on to the next
            ' drawing.
            Try
                ' Drawings with no references are skipped but still counted toward progress.
                If drawing.CountReferences > 0 Then
                    Me.FixDrawing(drawing)
                End If
            Catch ex As Exception
                JTBW_AutoCAD.Commons1.ThisEditor.WriteMessage(StringTable.GetString167() & ex.Message & StringTable.GetString12())
            End Try

            ' Cancel is checked only after the current drawing has finished.
            If bar.CancelClicked Then
                Exit For
            End If
        Next
        bar.Close()

        ' After fixing, every editing button is disabled, so the reloaded grid can only be viewed
        ' and closed.
        OkButton.Enabled = False
        ToAbsButton.Enabled = False
        ToRelativeButton.Enabled = False
        EditButton.Enabled = False
        CancelButton.Text = StringTable.GetString168()

        LoadDrawings(LoadedDrawings, True)

        ' Read after the reload, so the message appears over the validated view.
        If ReferenceRepairer.UnderlayRenamed Then

            Toolbox.MessageBoxX.Show(StringTable.GetString169(), False, False, False)
        End If

        Toolbox.MessageBoxX.Release(Nothing)
        Me.Enabled = True
    End Sub

    Private Sub FixDrawing(ByVal drawing As ReferenceRepairer)
        drawing.ApplyFixes()
    End Sub


    ''' <summary>
    ''' Writes the grid's edits into the references held in each row's Tag. Visible rows copy the
    ''' fixed path and name cells. Hidden rows are reset to their original state.
    ''' </summary>
    Private Sub CopyRowsToReferences()
        Dim path As XrefReference
        For Each row As DataGridViewRow In Me.FilePathsGrid.Rows
            If row Is datagridSpreadsheet.filterrow Then
            Else
                ' Rows hidden by the filter or by a validated reload lose every pending action.
                ' IsAttachMode is set back to IsAttached so no attach-type switch remains.
                If row.Visible = False Then
                    path = CType(row.Tag, XrefReference)
                    path.ResolvedPath = path.OriginalPath
                    path.IsBindMode = False
                    path.IsReloadMode = False
                    path.IsBindInsertMode = False
                    path.IsUnloadMode = False
                    path.IsRemoval = False
                    path.IsAttachMode = path.IsAttached
                Else
                    path = CType(row.Tag, XrefReference)
                    ' The path cell is read only for references that do not use their original
                    ' path, matching the read-only cell set in CreatPathRow. A Nothing cell leaves
                    ' iFullPath as Nothing, which VB string comparison treats as an empty string.
                    If path.UsesOriginalPath = False Then
                        Dim iFullPath As String = Nothing
                        If Not row.Cells.Item(FixedPathColumn.Index).Value Is Nothing Then
                            iFullPath = row.Cells.Item(FixedPathColumn.Index).Value.ToString
                        End If
                        If iFullPath <> StringTable.GetString21() Then
                            path.ResolvedPath = iFullPath
                        End If
                    End If
                    ' The name is copied only for references that are not name-locked. A cell
                    ' equal to the GetString21 value leaves TargetName as it was.
                    If path.IsNameLocked = False Then
                        Dim iFileName As String = Nothing
                        If Not row.Cells.Item(FixedNameColumn.Index).Value Is Nothing Then
                            iFileName = row.Cells.Item(FixedNameColumn.Index).Value.ToString
                        End If
                        If iFileName <> StringTable.GetString21() Then
                            path.TargetName = iFileName
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Shared by both buttons. The Xor converts only paths that are not already in the requested
    ''' form; an empty fixed path stays empty. Settings-file references are never converted; asking
    ''' to make them relative shows one warning after the loop.
    ''' </summary>
    Private Sub TransferPath(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToAbsButton.Click, ToRelativeButton.Click
        ' Works on the helper's selected rows, which can include the filter row and the new row.
        ' Both are skipped below.
        Dim list As List(Of DataGridViewRow) = datagridSpreadsheet.SelectedRows(Nothing)

        Dim toRelative As Boolean = (sender Is Me.ToRelativeButton)
        Dim promptWarn As Boolean

        For Each row In list
            If row Is datagridSpreadsheet.filterrow Then
            ElseIf row.IsNewRow Then
            Else
                Dim path As XrefReference = TryCast(row.Tag, XrefReference)
                If path.Owner.IsSettingsFile = False Then
                    ' If() turns a Nothing cell into the GetString21 value before ToString, so a
                    ' blank cell cannot throw.
                    Dim cellValue As String = If(row.Cells(FixedPathColumn.Index).Value, StringTable.GetString21()).ToString
                    ' For example, asking for relative on an absolute path gives True Xor False =
                    ' True, so it is converted. Asking for relative on a relative path gives True
                    ' Xor True = False, so it is skipped.
                    If cellValue <> StringTable.GetString21() AndAlso (toRelative Xor FilePathTool.PathIsRelative(cellValue)) Then
                        If toRelative Then
                            ' Relative conversion uses the reference's own SourceDirectory and
                            ' PathFormat. Absolute conversion needs only SourceDirectory.
                            cellValue = FilePathTool.FixPath2Relative(cellValue, CStr(path.SourceDirectory), path.PathFormat)
                        Else
                            cellValue = FilePathTool.FixPath2Abs(cellValue, CStr(path.SourceDirectory))
                        End If
                        row.Cells(FixedPathColumn.Index).Value = cellValue
                        ' Called directly after the cell write, so the highlight and status are
                        ' refreshed even without a Modified event.
                        Me.UpdateRow(row)
                    End If
                Else
                    If toRelative Then
                        promptWarn = True
                    End If
                End If
            End If
        Next

        If promptWarn Then
            MessageBox.Show(StringTable.GetString170(), My.Application.Info.CompanyName)
        End If
    End Sub
    ''' <summary>
    ''' Recomputes one row from its cells and its Tag reference. It highlights changed path and name
    ''' cells, builds the status text from unused, no-change and missing states, and highlights the
    ''' attach cell. Rows without an XrefReference Tag are left alone.
    ''' </summary>
    Private Sub UpdateRow(ByVal row As DataGridViewRow)
        Dim path As XrefReference = TryCast(row.Tag, XrefReference)
        Dim PathMissing As Boolean
        If path IsNot Nothing Then

            Dim FixedPath As String = StringTable.GetString21()
            Dim ExistingPath As String = StringTable.GetString21()
            Dim FixedName As String = StringTable.GetString21()
            Dim ExistingName As String = StringTable.GetString21()

            ' The existing cells are always filled by CreatPathRow. The fixed cells may hold
            ' Nothing, so they are read inside Try blocks that keep the default on failure.
            ExistingPath = row.Cells.Item(ExistingPathColumn.Index).Value.ToString
            ExistingName = row.Cells.Item(ObjectNameColumn.Index).Value.ToString

            Try
                FixedPath = row.Cells.Item(FixedPathColumn.Index).Value.ToString
            Catch : End Try
            Try
                FixedName = row.Cells.Item(FixedNameColumn.Index).Value.ToString
            Catch : End Try

            ' A blank fixed value falls back to the existing one, so it counts as unchanged and is
            ' checked for existence as the original path.
            If FixedPath = StringTable.GetString21() Then
                FixedPath = ExistingPath
            End If
            If FixedName = StringTable.GetString21() Then
                FixedName = ExistingName
            End If

            Dim NoChange As Boolean = True
            row.Cells.Item(StatusColumn.Index).Style = datagridSpreadsheet.cellstyleLocked

            ' Both comparisons ignore case. For example, a fixed path that differs from the
            ' existing one only in letter case is not highlighted and does not clear NoChange.
            If FixedPath.ToLower <> ExistingPath.ToLower Then
                NoChange = False
                datagridSpreadsheet.HighlightThis(row.Cells(FixedPathColumn.Index), True)
            Else
                datagridSpreadsheet.HighlightThis(row.Cells(FixedPathColumn.Index), False)
            End If
            If ExistingName.ToUpper = FixedName.ToUpper Then
                datagridSpreadsheet.HighlightThis(row.Cells(FixedNameColumn.Index), False)
            Else
                NoChange = False
                datagridSpreadsheet.HighlightThis(row.Cells(FixedNameColumn.Index), True)
            End If

            'test if file or path exist
            If Not path.UsesOriginalPath Then
                ' Before the existence test, a relative path is resolved against SourceDirectory,
                ' and any text from the first GetString23 occurrence onward is cut off.
                If FilePathTool.PathIsRelative(FixedPath) Then
                    FixedPath = FilePathTool.FixRelativePath2Abs(FixedPath, CStr(path.SourceDirectory), FENROTOR.FixRefs.Core.FilePathTool.RelativePathFormat.Dot)
                End If
                Dim test_index As Integer = FixedPath.IndexOf(StringTable.GetString23())
                If test_index >= 0 Then
                    FixedPath = FixedPath.Substring(0, test_index)
                End If
                ' A path counts as missing only when it is neither an existing file nor an
                ' existing directory. References using their original path are never marked
                ' missing.
                PathMissing = Not FileIO.FileSystem.FileExists(FixedPath) AndAlso Not FileIO.FileSystem.DirectoryExists(FixedPath)
            End If

            ' The status is built in order: unused text, then the no-change text (alone or
            ' appended), then the missing text (alone or appended). For example, an unused,
            ' unchanged, missing row gets GetString171, GetString173 and GetString175 joined, in
            ' warning style.
            Dim statusText As String = StringTable.GetString21()
            If path.IsUnused Then
                statusText = StringTable.GetString171()
            End If
            ' Any pending action clears NoChange through the ByRef argument.
            SetRowStatus(row, path, NoChange)


            If NoChange = True Then
                If statusText = StringTable.GetString21() Then
                    statusText = StringTable.GetString172()
                Else
                    statusText += StringTable.GetString173()
                End If
            End If
            If PathMissing Then
                If statusText = StringTable.GetString21() Then
                    statusText = StringTable.GetString174()
                Else
                    statusText += StringTable.GetString175()
                End If
                row.Cells(StatusColumn.Index).Style = WarningCellStyle
            End If

            row.Cells.Item(StatusColumn.Index).Value = statusText

            ' The attach cell is highlighted whenever its text, after SetRowStatus has added its
            ' suffixes, contains GetString176.
            datagridSpreadsheet.HighlightThis(row.Cells(AttachColumn.Index), row.Cells(AttachColumn.Index).Value.ToString.Contains(StringTable.GetString176()))
        End If
    End Sub
    ''' <summary>
    ''' Keep, Overlay, Ignore and None return early, leaving the attach text from CreatPathRow and
    ''' NoChange as they are. A removal replaces the whole text and returns. Otherwise the base text
    ''' is rewritten, and each pending attach switch, bind, bind-insert, reload or unload appends a
    ''' suffix and clears NoChange.
    ''' </summary>
    Private Sub SetRowStatus(ByVal row As DataGridViewRow, ByVal path As XrefReference, ByRef NoChange As Boolean)
        row.Cells.Item(AttachColumn.Index).Style = datagridSpreadsheet.cellstyleLocked

        If path.Action = XrefReference.ReferenceAction.Keep OrElse path.Action = XrefReference.ReferenceAction.Overlay OrElse path.Action = XrefReference.ReferenceAction.Ignore OrElse path.Action = XrefReference.ReferenceAction.None Then
            Exit Sub
        End If

        If path.IsRemoval = True Then
            NoChange = False
            row.Cells.Item(AttachColumn.Index).Value = StringTable.GetString177()
            row.Cells.Item(AttachColumn.Index).Style = WarningCellStyle
            Exit Sub
        End If

        ' Rewrites the base attach text before suffixes are added, so repeated UpdateRow calls do
        ' not stack suffixes.
        Me.SetRowStatus(row, path)

        If path.Action = XrefReference.ReferenceAction.Attach Then
            ' A difference between IsAttachMode and IsAttached means the attach type is to be
            ' switched.
            If path.IsAttached <> path.IsAttachMode Then
                NoChange = False
                Dim rText As String
                If path.IsAttachMode Then
                    rText = StringTable.GetString178()
                Else
                    rText = StringTable.GetString179()
                End If

                row.Cells.Item(AttachColumn.Index).Value = row.Cells.Item(AttachColumn.Index).Value.ToString + rText
            End If

            If path.IsBindMode Then
                NoChange = False
                row.Cells.Item(AttachColumn.Index).Value = row.Cells.Item(AttachColumn.Index).Value.ToString + StringTable.GetString180()
            ElseIf path.IsBindInsertMode Then
                NoChange = False
                row.Cells.Item(AttachColumn.Index).Value = row.Cells.Item(AttachColumn.Index).Value.ToString + StringTable.GetString181()
            End If
        End If

        ' Reload returns at once, so a pending unload adds no suffix alongside it.
        If path.IsReloadMode Then
            NoChange = False
            row.Cells.Item(AttachColumn.Index).Value = row.Cells.Item(AttachColumn.Index).Value.ToString + StringTable.GetString182()
            Exit Sub
        Else
            ' An unload is shown only for references that are not already unloaded.
            If Not path.IsUnloaded AndAlso path.IsUnloadMode Then
                NoChange = False
                row.Cells.Item(AttachColumn.Index).Value = row.Cells.Item(AttachColumn.Index).Value.ToString + StringTable.GetString183()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Takes the drawing from the first selected cell of the active tab. The path tab reads the
    ''' owner's full path from the tooltip. With no selection, the Try leaves DrawToOpen as Nothing.
    ''' </summary>
    Private Sub OpenSelectionWith(ByVal Sender As Object, ByVal e As EventArgs) Handles OpenDrawingButton.Click, OpenFolderButton.Click
        Dim DrawToOpen As String = Nothing
        If Me.MainTabs.SelectedIndex = Me.DrawingsTab.TabIndex Then
            Try
                DrawToOpen = Me.DrawingsGrid.SelectedCells.Item(0).OwningRow.Cells(DrawingsColumn.Index).Value.ToString
            Catch ex As Exception
            End Try
        Else
            Try
                DrawToOpen = Me.FilePathsGrid.SelectedCells.Item(0).OwningRow.Cells(ParentDrawingsColumn.Index).ToolTipText
            Catch ex As Exception
            End Try
        End If

        If DrawToOpen <> StringTable.GetString21() Then
            ' Settings files, identified by comparing the lower-cased extension with GetString184,
            ' always take the process-start branch, just like the folder button.
            Dim isSettingsFile As Boolean = System.IO.Path.GetExtension(DrawToOpen).ToLower = StringTable.GetString184()
            If Sender Is Me.OpenFolderButton OrElse isSettingsFile Then
                Process.Start(New ProcessStartInfo With {.FileName = StringTable.GetString185(), .Arguments = StringTable.GetString186() & DrawToOpen & StringTable.GetString187()})
            Else
                If Not isSettingsFile Then
                    ' A drawing already open in AutoCAD is activated by matching its Name.
                    ' Otherwise it is opened with the read-only argument False and made active,
                    ' and any failure is reported in a message.
                    For Each doc As Autodesk.AutoCAD.ApplicationServices.Document In Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager
                        If doc.Name = DrawToOpen Then
                            Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument = doc
                            Return
                        End If
                    Next
                    Try
                        Dim newDwg As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.DocumentCollectionExtension.Open(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager, DrawToOpen, False)
                        Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument = newDwg
                    Catch ex As Exception
                        System.Windows.Forms.MessageBox.Show(StringTable.GetString188() & DrawToOpen & StringTable.GetString189() & ex.Message, My.Application.Info.CompanyName)
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The conversion and edit buttons are shown only while the file-paths tab is selected.
    ''' </summary>
    Private Sub MainTabs_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MainTabs.SelectedIndexChanged
        Me.ToAbsButton.Visible = Me.MainTabs.SelectedIndex = Me.FilePathsTab.TabIndex
        Me.ToRelativeButton.Visible = Me.ToAbsButton.Visible
        Me.EditButton.Visible = Me.ToAbsButton.Visible
    End Sub

    ''' <summary>
    ''' Minimizing the form is undone at once: it returns to normal state at its minimum size.
    ''' </summary>
    Private Sub Sizeback(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize

        If Me.WindowState = FormWindowState.Minimized Then
            Me.WindowState = FormWindowState.Normal
            Me.Size = Me.MinimumSize
        End If

    End Sub

    ''' <summary>
    ''' Shows the edit dialog once and applies the chosen action to every selected data row. Each
    ''' row's failure is reported separately, and the loop continues.
    ''' </summary>
    Private Sub EditButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EditButton.Click
        Dim edit As New FENROTOR.FixRefs.Core.frmEdit
        Dim rows As List(Of DataGridViewRow) = datagridSpreadsheet.SelectedRows(Nothing)
        ' An empty selection shows a message and returns before the dialog is shown or layout is
        ' suspended.
        If rows.Count = 0 Then
            Toolbox.MessageBoxX.Show(StringTable.GetString190(), False, False, False)
            Exit Sub
        End If
        Dim row As DataGridViewRow = rows.Item(0)

        Me.SuspendLayout()
        Me.FilePathsGrid.SuspendLayout()

        If edit.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
            Toolbox.MessageBoxX.Lock(False)

            For Each row In rows
                Try
                    If row Is datagridSpreadsheet.filterrow Then
                    ElseIf row.IsNewRow Then
                    Else
                        Me.EditPath(row, edit)
                        Me.UpdateRow(row)
                    End If
                Catch ex As Exception
                    Toolbox.MessageBoxX.Show(StringTable.GetString191() & ex.Message, False, False, False)
                End Try
            Next

            Toolbox.MessageBoxX.Release(Nothing)
        End If

        Me.FilePathsGrid.ResumeLayout()
        Me.ResumeLayout()
    End Sub
    ''' <summary>
    ''' The button that closed the dialog decides the change. Bind, bind-insert, unload and reload
    ''' each clear the conflicting flags. Clear and the bind actions set IsAttachMode back to
    ''' IsAttached.
    ''' </summary>
    Private Sub EditPath(ByVal row As DataGridViewRow, ByVal edit As FENROTOR.FixRefs.Core.frmEdit)
        ' Flag-only actions change the reference and leave the cells alone. The UpdateRow call
        ' that follows shows the result in the attach cell.
        Dim path As XrefReference = TryCast(row.Tag, XrefReference)
        If edit.clicked Is edit.ClearButton Then
            path.IsRemoval = False
            path.IsBindMode = False
            path.IsBindInsertMode = False
            path.IsReloadMode = False
            path.IsUnloadMode = False
            path.IsAttachMode = path.IsAttached

        ElseIf edit.clicked Is edit.FindAndReplaceButton Then
            Dim textToReplace As String = edit.FindTextBox.Text
            Dim textToReplaceWith As String = edit.ReplaceTextBox.Text
            If edit.FindTextBox.Text <> StringTable.GetString21() Then
                ' String.Replace is case-sensitive and replaces every occurrence. For example,
                ' finding old and replacing with new in P:\old\a.dwg gives P:\new\a.dwg. A Nothing
                ' path cell throws, and EditButton_Click reports it.
                Dim iPath As String = row.Cells(FixedPathColumn.Index).Value.ToString
                iPath = iPath.Replace(textToReplace, textToReplaceWith)
                row.Cells(FixedPathColumn.Index).Value = iPath
            End If

        ElseIf edit.clicked Is edit.ChangeToAttachedButton Then
            path.IsAttachMode = True
            path.IsRemoval = False

        ElseIf edit.clicked Is edit.ChangeToOverlayButton Then
            path.IsAttachMode = False
            path.IsRemoval = False

        ElseIf edit.clicked Is edit.DetachButton Then
            path.IsRemoval = True

        ElseIf edit.clicked Is edit.BindButton Then
            path.IsBindMode = True
            path.IsBindInsertMode = False
            path.IsRemoval = False
            path.IsUnloadMode = False
            path.IsReloadMode = False
            path.IsAttachMode = path.IsAttached

        ElseIf edit.clicked Is edit.BindInsertButton Then
            path.IsBindInsertMode = True
            path.IsBindMode = False
            path.IsRemoval = False
            path.IsUnloadMode = False
            path.IsReloadMode = False
            path.IsAttachMode = path.IsAttached

        ElseIf edit.clicked Is edit.UnloadButton Then
            path.IsUnloadMode = True
            path.IsReloadMode = False
            path.IsBindInsertMode = False
            path.IsBindMode = False
            path.IsRemoval = False
        ElseIf edit.clicked Is edit.ReloadButton Then
            path.IsUnloadMode = False
            path.IsReloadMode = True
            path.IsBindInsertMode = False
            path.IsBindMode = False
            path.IsRemoval = False
        Else
            ' The remaining branch renames or re-paths using the dialog's radio buttons. Checking
            ' FixedFileNameRadio and FixedPathRadio together is refused with a message.
            If edit.FixedFileNameRadio.Checked AndAlso edit.FixedPathRadio.Checked Then
                Toolbox.MessageBoxX.Show(StringTable.GetString192(), False, False, False)
                Exit Sub
            End If

            Dim FullPath As String = path.OriginalPath
            'compute path before change
            Dim rangeStart As Integer = FullPath.IndexOf(StringTable.GetString23())
            If rangeStart > 0 Then
                FullPath = FullPath.Substring(0, rangeStart)
            End If
            If FENROTOR.FixRefs.Core.FilePathTool.PathIsRelative(FullPath) Then
                FullPath = FilePathTool.FixRelativePath2Abs(FullPath, CStr(path.SourceDirectory), FENROTOR.FixRefs.Core.FilePathTool.RelativePathFormat.Dot)
            End If
            Dim FileName As String = System.IO.Path.GetFileName(FullPath)
            Dim FileNameNoExtension As String = System.IO.Path.GetFileNameWithoutExtension(FullPath)

            'repath file or folder
            Dim TargetPath As String
            Dim TargetName As String = Nothing
            Dim targetExt As String

            ' When the original path yields no file name, OriginalName is used for both the name
            ' and the name without extension.
            If FileName = StringTable.GetString21() Then
                FileName = path.OriginalName
                FileNameNoExtension = path.OriginalName
            End If

            ' Rename combined with SavedPathRadio puts the original name without extension into
            ' the name cell and leaves the path cell untouched.
            If edit.RenameRadio.Checked AndAlso edit.SavedPathRadio.Checked Then
                row.Cells(FixedNameColumn.Index).Value = FileNameNoExtension
                Return
            End If

            Dim exPath As String

            ' The current target is the fixed path cell. If that cell equals the GetString21
            ' value, the original full path is used instead. It gets the same cut and absolute
            ' conversion as the original path.
            Dim currentPath As String = CStr(row.Cells.Item(FixedPathColumn.Index).Value)
            If currentPath = StringTable.GetString21() Then
                currentPath = FullPath
            Else
                rangeStart = currentPath.IndexOf(StringTable.GetString23())
                If rangeStart > 0 Then
                    currentPath = currentPath.Substring(0, rangeStart)
                End If
                If FENROTOR.FixRefs.Core.FilePathTool.PathIsRelative(currentPath) Then
                    currentPath = FilePathTool.FixRelativePath2Abs(currentPath, CStr(path.SourceDirectory), FENROTOR.FixRefs.Core.FilePathTool.RelativePathFormat.Dot)
                End If
            End If

            ' If the current target is a directory, the name stays blank. Otherwise the text from
            ' the last GetString193 value onward is removed when FileExtension is Nothing or
            ' matches it ignoring case. A separator at index 0, or none at all, keeps the name
            ' whole.
            If FileIO.FileSystem.DirectoryExists(currentPath) Then
                exPath = currentPath
                TargetName = StringTable.GetString21()
                targetExt = StringTable.GetString21()
            Else
                exPath = System.IO.Path.GetDirectoryName(currentPath)
                TargetName = System.IO.Path.GetFileName(currentPath)
                targetExt = path.FileExtension

                Dim i As Integer = TargetName.LastIndexOf(StringTable.GetString193())

                ' With the separator at index 4 of a nine-character name, for example, only the
                ' first four characters are kept when the extension matches.
                If i > 0 Then
                    If targetExt Is Nothing Then
                        TargetName = TargetName.Substring(0, i)
                    ElseIf TargetName.Substring(i + 1).ToUpper = targetExt.ToUpper Then
                        TargetName = TargetName.Substring(0, i) 'we remove ext and remaining txt
                    End If
                End If
            End If

            ' Rename writes the target name, or the original name without extension when the
            ' target was a directory. Re-path keeps the original file name and moves it into the
            ' current target directory. For example, original plan.dwg with current
            ' D:\new\other.dwg gives D:\new\plan.dwg.
            If edit.RenameRadio.Checked Then
                If TargetName = StringTable.GetString21() Then
                    row.Cells(FixedNameColumn.Index).Value = FileNameNoExtension
                Else
                    row.Cells(FixedNameColumn.Index).Value = TargetName
                End If
            Else

                TargetPath = System.IO.Path.Combine(exPath, FileName)
                row.Cells(FixedPathColumn.Index).Value = TargetPath
            End If
        End If
    End Sub
End Class
End Namespace
