Imports App.Strings
Imports DrawingReferences
Imports FENROTOR.FixRefs.Core
Imports Format = FENROTOR.FixRefs.Core.FilePathTool.RelativePathFormat

''' <summary>The rules that the tasks rest on: paths, what needs fixing, and what OK writes.</summary>
Public Class RuleTests
    ''' <summary>
    ''' Builds a repairer for the drawing, lets the caller change its entries, then calls ApplyFixes
    ''' to write them. The repairer is returned so tests can read the statuses it set.
    ''' </summary>
    Private Shared Function Repair(file As String, change As Action(Of ReferenceRepairer)) As ReferenceRepairer
        Dim repairer As New ReferenceRepairer(file)
        change(repairer)
        repairer.ApplyFixes()
        Return repairer
    End Function

    ''' <summary>
    ''' Selects the named rows, clicks Edit and passes the dialog on to the answer as a frmEdit. It
    ''' returns the list from Ui.Answering, which the tests compare with message texts.
    ''' </summary>
    Private Shared Function Edit(form As DrawingReferenceForm, answer As Action(Of frmEdit), ParamArray names As String()) As List(Of String)
        Ui.SelectRows(form, names)
        Return Ui.Answering(Sub() form.EditButton.PerformClick(), Sub(dialog) answer(CType(dialog, frmEdit)))
    End Function

    ''' <summary>
    ''' Sets both radio pairs explicitly, saved or fixed path as the source and rename or fixed file
    ''' name, then clicks the chosen button. Setting each pair both ways keeps the outcome
    ''' independent of whatever the dialog showed before.
    ''' </summary>
    Private Shared Function Choose(fromSaved As Boolean, rename As Boolean, button As Func(Of frmEdit, Button)) As Action(Of frmEdit)
        Return Sub(edit)
                   edit.SavedPathRadio.Checked = fromSaved
                   edit.FixedPathRadio.Checked = Not fromSaved
                   edit.RenameRadio.Checked = rename
                   edit.FixedFileNameRadio.Checked = Not rename
                   button(edit).PerformClick()
               End Sub
    End Function

    <Fact>
    Public Sub FilePathTool_ConvertsBothWays()
        ' A path counts as relative only when it has neither a drive letter nor a leading "\\".
        Assert.True(FilePathTool.PathIsRelative("sub\a.dwg"))
        Assert.False(FilePathTool.PathIsRelative("C:\a.dwg"))
        Assert.False(FilePathTool.PathIsRelative("\\server\a.dwg"))
        ' From /p/dwg, ".." goes up to /p, then "lib" is entered and "." is dropped, which gives
        ' /p/lib/a.dwg with forward slashes. An absolute path comes back unchanged.
        Assert.Equal("/p/lib/a.dwg", FilePathTool.FixPath2Abs("..\lib\.\a.dwg", "/p/dwg"))
        Assert.Equal("C:\a.dwg", FilePathTool.FixPath2Abs("C:\a.dwg", "/p/dwg"))
        ' Format.Dot prefixes "./", and a trailing slash on the base does not change the result.
        ' With DotDotSlash, a path under the base gets no prefix at all.
        Assert.Equal("./sub/a.dwg", FilePathTool.FixPath2Relative("/p/dwg/sub/a.dwg", "/p/dwg/", Format.Dot))
        Assert.Equal("sub/a.dwg", FilePathTool.FixPath2Relative("/p/dwg/sub/a.dwg", "/p/dwg", Format.DotDotSlash))
        ' Comparison ignores case: /P and /p match. The base has two more levels, dwg and x, which
        ' gives "../../", and the target keeps its own casing, "Lib".
        Assert.Equal("../../Lib/a.dwg", FilePathTool.FixPath2Relative("/P/Lib/a.dwg", "/p/dwg/x", Format.DotDotSlash))
        ' A drive path that shares no root with the base is returned as given.
        Assert.Equal("C:\lib\a.dwg", FilePathTool.FixPath2Relative("C:\lib\a.dwg", "/p/dwg", Format.DotDotSlash))
    End Sub

    <Fact>
    Public Sub XrefReference_ConvertsThePathBeforeADataLinkRangeAndTellsWhatNeedsFixing()
        Using f As New Folder()
            ' The owner drawing's folder is the base that the references below resolve against.
            Dim owner As New ReferenceRepairer(f.Save("plan.dwg", <drawing version="AC1027"/>))
            ' Only the part before the first "!" is converted: "./data/../book.xlsx" becomes
            ' "book.xlsx", and "!Sheet1!A1:B2" is kept.
            Dim link As New XrefReference("./data/../book.xlsx!Sheet1!A1:B2", "Sheet", False, False, "1", XrefReference.ReferenceAction.Keep, owner, Format.DotDotSlash)
            Assert.Equal("book.xlsx!Sheet1!A1:B2", link.ResolvedPath)
            ' Without a format argument, an absolute path with a "!" part stays as it is.
            Assert.Equal("/d/book.xlsx!S", New XrefReference("/d/book.xlsx!S", "S", False, False, "2", XrefReference.ReferenceAction.Keep, owner).ResolvedPath)
            ' With the extra True argument, the path is kept exactly as given, dots included.
            Assert.Equal("./x/../y", New XrefReference("./x/../y", "Y", False, False, "3", XrefReference.ReferenceAction.Keep, owner, Format.Dot, True).ResolvedPath)
            link.IsReloadMode = True
            Assert.True(link.NeedsFixing())
            ' Once the paths match, reload mode alone does not count for this data link, while
            ' removal does.
            link.ResolvedPath = link.OriginalPath
            Assert.False(link.NeedsFixing())
            link.IsRemoval = True
            Assert.True(link.NeedsFixing())

            ' For an xref, a path change in case only, BASE.DWG, does not count. An empty target
            ' name falls back to the original name. A case-only rename to "base" does count, and
            ' so do changes to attach or unload mode.
            Dim xref As New XrefReference("base.dwg", "Base", False, False, "4", XrefReference.ReferenceAction.Attach, owner, Format.DotDotSlash, False, True, False)
            xref.ResolvedPath = "BASE.DWG"
            xref.TargetName = ""
            Assert.False(xref.NeedsFixing())
            Assert.Equal("Base", xref.TargetName)
            xref.TargetName = "base"
            Assert.True(xref.NeedsFixing())
            xref.TargetName = "Base"
            xref.IsAttachMode = False
            Assert.True(xref.NeedsFixing())
            xref.IsAttachMode = True
            xref.IsUnloadMode = True
            Assert.True(xref.NeedsFixing())
        End Using
    End Sub

    <Fact>
    Public Sub ApplyFixes_SavesAtLeastAC1021AndLeavesUnchangedDrawingsAlone()
        Using f As New Folder()
            ' Each drawing gets a changed image path, so each of them is saved.
            For Each version In {"AC1015", "AC1027", "AC1032"}
                f.Save(version & ".dwg", <drawing version=<%= version %>><image name="Photo" path="photo.png" images="1"/></drawing>)
                Repair(IO.Path.Combine(f.Path, version & ".dwg"), Sub(r) r.RasterImageEntries.Values.Single().ResolvedPath = "p2.png")
            Next
            ' AC1015 is raised to AC1021 on save, while the two later versions are kept.
            Assert.Equal({"AC1021", "AC1027", "AC1032"}, {"AC1015", "AC1027", "AC1032"}.Select(Function(v) f.Read(v & ".dwg").@version))
            Dim text As String = IO.File.ReadAllText(IO.Path.Combine(f.Path, "AC1032.dwg"))
            ' Setting reload mode to False is expected to leave nothing to write, so the file text
            ' stays the same and the status stays Nothing.
            Dim unchanged = Repair(IO.Path.Combine(f.Path, "AC1032.dwg"), Sub(r) r.RasterImageEntries.Values.Single().IsReloadMode = False)
            Assert.Equal(text, IO.File.ReadAllText(IO.Path.Combine(f.Path, "AC1032.dwg")))
            Assert.Null(unchanged.StatusMessage)
        End Using
    End Sub

    <Fact>
    Public Sub ApplyFixes_KeepsTheFileDateOnlyUnderRetainDate()
        Using f As New Folder()
            Dim old As New DateTime(2001, 2, 3)
            ' Both settings are tried on separate files. RetainDate is reset in Finally, so a
            ' failed assertion does not leave the shared setting on for other tests.
            For Each retain In {True, False}
                Dim file As String = f.Save(retain & ".dwg", <drawing version="AC1021"><image name="Photo" path="photo.png" images="1"/></drawing>)
                IO.File.SetLastWriteTime(file, old)
                SettingsAccess.Settings.RetainDate = retain
                Try
                    Dim r = Repair(file, Sub(x) x.RasterImageEntries.Values.Single().ResolvedPath = "p2.png")
                    Assert.Equal(StringTable.GetString61(), r.StatusMessage)
                Finally
                    SettingsAccess.Settings.RetainDate = False
                End Try
                ' The write time should stay at the old value only when RetainDate was on.
                Assert.Equal(retain, IO.File.GetLastWriteTime(file) = old)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ApplyFixes_RemovalDetachesEveryKindOfReference()
        Using f As New Folder()
            Dim file As String = f.Save("plan.dwg",
                <drawing version="AC1021"><layer name="0"/>
                    <xref name="Base" path="base.dwg" inserts="2"/><image name="Photo" path="photo.png" images="1"/>
                    <dwf name="Markup" path="m.dwf" references="1"/><datalink name="Sheet" connection="b.xlsx" targets="1"/>
                </drawing>)
            ' Every entry of all four kinds is marked for removal.
            Dim r = Repair(file, Sub(x) x.XrefEntries.Values.Concat(x.RasterImageEntries.Values).Concat(x.UnderlayEntries.Values).Concat(x.DataLinkEntries.Values).ToList().ForEach(Sub(e) e.IsRemoval = True))
            ' Only layer "0" should remain, with every reference element gone; the xref and data
            ' link entries share one status text.
            Assert.Equal({"layer"}, f.Read("plan.dwg").Elements().Select(Function(e) e.Name.LocalName))
            Assert.All(r.XrefEntries.Values.Concat(r.DataLinkEntries.Values), Sub(e) Assert.Equal(StringTable.GetString24(), e.StatusMessage))
        End Using
    End Sub

    <Fact>
    Public Sub ApplyFixes_RenamesAnXrefWithItsLayersAndRelinksRenamedImagesAndUnderlays()
        Using f As New Folder()
            Dim file As String = f.Save("plan.dwg",
                <drawing version="AC1021">
                    <layer name="Base|Walls"/><layer name="Base|Doors"/><layer name="Other|Walls"/>
                    <xref name="Base" path="base.dwg" inserts="1"/>
                    <image name="Photo" path="photo.png" images="2"/><pdf name="Survey" path="survey.pdf" item="2" references="1"/>
                </drawing>)
            ' UnderlayRenamed is a shared flag, so it is cleared before the test and again after
            ' it, keeping other tests from seeing a leftover value.
            ReferenceRepairer.UnderlayRenamed = False
            ' Renaming the xref and the image should leave the flag clear; renaming the underlay
            ' in the second pass sets it.
            Repair(file, Sub(r)
                             r.XrefEntries.Values.Single().TargetName = "Site"
                             r.RasterImageEntries.Values.Single().TargetName = "Picture"
                         End Sub)
            Assert.False(ReferenceRepairer.UnderlayRenamed)
            Repair(file, Sub(r) r.UnderlayEntries.Values.Single().TargetName = "Plan")
            Assert.True(ReferenceRepairer.UnderlayRenamed)
            ReferenceRepairer.UnderlayRenamed = False
            Dim saved = f.Read("plan.dwg")
            ' Layers prefixed "Base|" take the new prefix "Site|", and "Other|Walls" is left
            ' alone.
            Assert.Equal({"Site|Walls", "Site|Doors", "Other|Walls"}, saved.Elements("layer").Select(Function(e) e.@name))
            Assert.Equal("base.dwg", Ui.Element(saved, "xref", "Site").@path)
            ' Counts and the pdf item stay the same under the new names, and the three path
            ' elements show that nothing was duplicated.
            Assert.Equal("2", Ui.Element(saved, "image", "Picture").@images)
            Assert.Equal("1 2", Ui.Element(saved, "pdf", "Plan").@references & " " & Ui.Element(saved, "pdf", "Plan").@item)
            Assert.Equal(3, saved.Elements().Count(Function(e) e.@path IsNot Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub ApplyFixes_ReloadsAnUnderlayOfAClosedDrawingUnderItsOwnName()
        Using f As New Folder()
            f.File("site.dgn")
            ' site.dgn exists, so reloading the unloaded underlay should succeed.
            Dim file As String = f.Save("plan.dwg", <drawing version="AC1021"><dgn name="Site" path="site.dgn" loaded="false" references="1"/></drawing>)
            ReferenceRepairer.UnderlayRenamed = False
            Repair(file, Sub(r) r.UnderlayEntries.Values.Single().IsReloadMode = True)
            Assert.False(ReferenceRepairer.UnderlayRenamed)
            Dim dgn = f.Read("plan.dwg").Element("dgn")
            ' The underlay keeps its name and reference count and becomes loaded, and the shared
            ' flag stays clear.
            Assert.Equal({"Site", "true", "1"}, {dgn.@name, dgn.@loaded, dgn.@references})
        End Using
    End Sub

    <Fact>
    Public Sub ApplyFixes_WritesTheXrefModes()
        Using f As New Folder()
            ' d, e and f exist as drawings for binding; a, b and c are not needed on disk.
            f.File("d.dwg", "<drawing version=""AC1027"" />")
            f.File("e.dwg", "<drawing version=""AC1027"" />")
            f.File("f.dwg", "<drawing version=""AC1027"" />")
            Dim file As String = f.Save("plan.dwg",
                <drawing version="AC1021">
                    <layer name="L"/><layer name="D|L"/><layer name="E|L"/><layer name="E|M"/>
                    <xref name="A" path="a.dwg" inserts="1"/><xref name="B" path="b.dwg" inserts="1"/>
                    <xref name="C" path="c.dwg" overlay="true" unloaded="true" inserts="1"/>
                    <xref name="D" path="d.dwg" inserts="1"/><xref name="E" path="e.dwg" inserts="1"/><xref name="F" path="lost/f.dwg" inserts="1"/>
                </drawing>)
            ' A switches to overlay and B is unloaded. C goes from unloaded overlay back to loaded
            ' attach. D is bound, E bound as insert, and F is bound after its lost path is pointed
            ' at f.dwg.
            Repair(file, Sub(r)
                             Dim x = r.XrefEntries.Values.ToDictionary(Function(e) e.OriginalName)
                             x("A").IsAttachMode = False
                             x("B").IsUnloadMode = True
                             x("C").IsAttachMode = True
                             x("C").IsReloadMode = True
                             x("D").IsBindMode = True
                             x("E").IsBindInsertMode = True
                             x("F").ResolvedPath = "f.dwg"
                             x("F").IsBindMode = True
                         End Sub)
            Dim saved = f.Read("plan.dwg")
            ' Only A, B and C remain as xrefs, and their overlay and unloaded attributes read as
            ' listed.
            Assert.Equal({"A true false", "B false true", "C false false"}, saved.Elements("xref").Select(Function(e) e.@name & " " & e.@overlay & " " & e.@unloaded))
            Assert.Equal({"D", "E", "F"}, saved.Elements("block").Select(Function(e) e.@name))
            ' Binding renames "D|L" to "D$0$L". Insert drops the "E|" prefix, so "E|L" folds into
            ' the existing "L" and "E|M" becomes "M", which leaves three layers.
            Assert.Equal({"L", "D$0$L", "M"}, saved.Elements("layer").Select(Function(e) e.@name))
        End Using
    End Sub

    <Fact>
    Public Sub FileSearch_MatchesEachMaskSkipsRecycledFoldersAndStopsOnCancel()
        Using f As New Folder()
            For Each name In {"a.dwg", "b.dxe", "c.txt", "sub/d.dwg", "$RECYCLE.BIN/e.dwg", "sub/$Recycle.Bin/f.dwg"}
                f.File(name)
            Next
            ' A progress bar is set before searching; its button is used later in this test to
            ' cancel.
            Toolbox.MessageBoxX.mProgBar = New Toolbox.ProgressionBarX(Nothing)
            Dim search As New FileSearchClass()
            Dim found = Function() search.Files.Cast(Of FileInfo)().Select(Function(i) i.Name).OrderBy(Function(n) n).ToList()
            ' Empty parts between the semicolons are ignored. Both recycle folders are skipped
            ' whatever their casing, so c.txt, e.dwg and f.dwg are left out.
            search.Search(f.Path, ";*.dwg;*.dxe;")
            Assert.Equal({"a.dwg", "b.dxe", "d.dwg"}, found())
            ' False limits the search to the top folder, which leaves d.dwg out.
            search.Search(f.Path, "*.dwg", Nothing, False)
            Assert.Equal({"a.dwg"}, found())
            ' With no mask, every file outside the recycle folders is found, c.txt included.
            search.Search(f.Path)
            Assert.Equal({"a.dwg", "b.dxe", "c.txt", "d.dwg"}, found())
            Toolbox.MessageBoxX.mProgBar.DisplayForm.Show()
            ' The progress form has a single button. The search after the click finds nothing, so
            ' the cancel still holds for the next search.
            Ui.Find(Of Button)(Toolbox.MessageBoxX.mProgBar.DisplayForm).Single().PerformClick()
            search.Search(f.Path, "*.dwg")
            Assert.Empty(found())
            Toolbox.MessageBoxX.mProgBar.Close()
        End Using
    End Sub

    <Fact>
    Public Sub EditDialog_RepathsRenamesAndSetsTheActions()
        Using f As New Folder()
            Directory.CreateDirectory(IO.Path.Combine(f.Path, "other"))
            Dim form = Ui.Dialog(f.Save("plan.dwg", <drawing version="AC1021"><xref name="Base" path="base.dwg" inserts="1"/><image name="Photo" path="img/photo.png" images="1"/></drawing>))
            Dim cell = Function(name As String, column As DataGridViewColumn) Ui.PathRow(form, name).Cells(column.Index)
            Dim repath = Function(edit As frmEdit) edit.CopyFileNameButton

            ' Saved path as the source with a fixed file name: the folder typed into the cell is
            ' joined with photo.png, the name from the saved path img/photo.png.
            cell("Photo", form.FixedPathColumn).Value = IO.Path.Combine(f.Path, "other")
            Edit(form, Choose(True, False, repath), "Photo")
            Assert.Equal(IO.Path.Combine(f.Path, "other", "photo.png"), cell("Photo", form.FixedPathColumn).Value)
            cell("Base", form.FixedPathColumn).Value = "other/site.DWG"
            ' Renaming from the fixed path "other/site.DWG" gives "site", without its extension.
            ' Renaming from the saved path base.dwg then gives "base".
            Edit(form, Choose(False, True, repath), "Base")
            Assert.Equal("site", cell("Base", form.FixedNameColumn).Value)
            Edit(form, Choose(True, True, repath), "Base")
            Assert.Equal("base", cell("Base", form.FixedNameColumn).Value)

            ' Bind appends its mark to the attach text, and Clear brings back the xref's default
            ' text.
            Edit(form, Choose(True, False, Function(e) e.BindButton), "Base")
            Assert.EndsWith(StringTable.GetString180(), CStr(cell("Base", form.AttachColumn).Value))
            Edit(form, Choose(True, False, Function(e) e.ClearButton), "Base")
            Assert.Equal(StringTable.GetString159(), cell("Base", form.AttachColumn).Value)
            ' Detach is applied to both selected rows, and the image row is checked.
            Edit(form, Choose(True, False, Function(e) e.DetachButton), "Base", "Photo")
            Assert.Equal(StringTable.GetString177(), cell("Photo", form.AttachColumn).Value)
            form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub Ok_LeavesRowsHiddenByTheFilterAsTheyWere()
        Using f As New Folder()
            Dim form = Ui.Dialog(f.Save("plan.dwg", <drawing version="AC1021"><xref name="Base" path="base.dwg" inserts="1"/><image name="Photo" path="photo.png" images="1"/></drawing>))
            Ui.PathRow(form, "Base").Cells(form.FixedPathColumn.Index).Value = "moved.dwg"
            Ui.PathRow(form, "Photo").Cells(form.FixedPathColumn.Index).Value = "p2.png"
            ' "photo" in the filter row's name cell hides Base, so OK should write Photo's new
            ' path and leave the hidden Base row's moved.dwg unwritten.
            form.FilePathsGrid.Rows(0).Cells(form.ObjectNameColumn.Index).Value = "photo"
            Ui.Answering(Sub() form.OkButton.PerformClick())
            Dim saved = f.Read("plan.dwg")
            Assert.Equal("p2.png", Ui.Element(saved, "image", "Photo").@path)
            Assert.Equal("base.dwg false", Ui.Element(saved, "xref", "Base").@path & " " & Ui.Element(saved, "xref", "Base").@overlay)
            form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub Ok_TakesItsProgressWindowAwayWhileTheDialogIsModal()
        Using f As New Folder()
            Dim form As New DrawingReferenceForm()
            ' The form is built and loaded directly so that it can be shown modal, unlike the
            ' dialogs built in the other tests.
            form.LoadDrawings(New List(Of ReferenceRepairer) From {New ReferenceRepairer(f.Save("plan.dwg", <drawing version="AC1021"><image name="Photo" path="photo.png" images="1"/></drawing>))})
            Dim shown As List(Of String) = Nothing
            Ui.Answering(Sub() form.ShowDialog(),
                Sub(dialog)
                    ' The handler acts only on the reference dialog itself and ignores any other
                    ' form.
                    If dialog IsNot form Then Return
                    Ui.Focus(form)
                    Ui.PathRows(form).Single().Cells(form.FixedPathColumn.Index).Value = "p2.png"
                    form.OkButton.PerformClick()
                    ' The visible forms are listed right after OK, and the assertion expects the
                    ' dialog alone, so no progress window may remain shown.
                    shown = Application.OpenForms.Cast(Of Form)().Where(Function(o) o.Visible).Select(Function(o) o.Text).ToList()
                    form.Close()
                End Sub)
            Assert.Equal({form.Text}, shown)
        End Using
    End Sub

    ''' <summary>
    ''' Writes count drawings, each holding layers layers and one image, sets every path row to
    ''' p2.png and presses OK with answer as the handler. It returns the list from Ui.Answering, so
    ''' callers can count the drawings saved with the new path.
    ''' </summary>
    Private Shared Function RunOk(f As Folder, count As Integer, layers As Integer, answer As Action(Of Form)) As List(Of String)
        Dim files = Enumerable.Range(1, count).Select(Function(i) f.Save(i & ".dwg",
            <drawing version="AC1021"><%= Enumerable.Range(1, layers).Select(Function(l) <layer name=<%= "L" & l %>/>) %>
                <image name="Photo" path="photo.png" images="1"/></drawing>)).ToArray()
        Dim form = Ui.Dialog(files)
        Ui.PathRows(form).ForEach(Sub(r) r.Cells(form.FixedPathColumn.Index).Value = "p2.png")
        Dim messages = Ui.Answering(Sub() form.OkButton.PerformClick(), answer)
        form.Close()
        Return messages
    End Function

    ''' <summary>
    ''' Counts the top-level files whose text holds p2.png, which is the number of drawings OK has
    ''' written.
    ''' </summary>
    Private Shared Function Changed(f As Folder) As Integer
        Return Directory.GetFiles(f.Path).Count(Function(file) IO.File.ReadAllText(file).Contains("p2.png"))
    End Function

    <Fact>
    Public Sub Ok_StopsAfterTenDrawingsAndCancelStopsAfterTheCurrentOne()
        Using f As New Folder()
            ' With eleven drawings, one message is expected and only ten files should change.
            Assert.Equal({StringTable.GetString166()}, RunOk(f, 11, 0, Nothing))
            Assert.Equal(10, Changed(f))
        End Using
        Using f As New Folder()
            Dim changedAtCancel As Integer = -1
            ' Six drawings with 3000 layers each; when the progress form appears, the handler
            ' records how many have been written and clicks its only button.
            RunOk(f, 6, 3000, Sub(bar)
                                  changedAtCancel = Changed(f)
                                  Ui.Find(Of Button)(bar).Single().PerformClick()
                              End Sub)
            ' The drawing being written at the click is still finished, so exactly one more file
            ' changes after the cancel.
            Assert.InRange(changedAtCancel, 0, 4)
            Assert.Equal(changedAtCancel + 1, Changed(f))
        End Using
    End Sub
End Class
