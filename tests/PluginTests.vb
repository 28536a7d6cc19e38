Imports App.Strings
Imports Autodesk.AutoCAD.ApplicationServices
Imports DrawingReferences
Imports FENROTOR.FixRefs.Core

''' <summary>One test for each task of the plug-in, through the classes as the program joins them.</summary>
Public Class PluginTests
    ''' <summary>
    ''' Shared drawing model that holds one reference of each kind: an xref named Base with a layer
    ''' carrying its "Base|" prefix, an image, a pdf underlay and a data link, next to the plain
    ''' layer "0". With the files that PlanFolder writes, these give the Base, Photo, Survey and
    ''' Sheet rows that the tests look up by name.
    ''' </summary>
    Private Shared ReadOnly Plan As XElement =
        <drawing version="AC1015">
            <layer name="0"/>
            <layer name="Base|Walls"/>
            <xref name="Base" path="base.dwg" overlay="false" unloaded="false" nested="false" inserts="1"/>
            <image name="Photo" path="photo.png" loaded="true" images="1"/>
            <pdf name="Survey" path="survey.pdf" loaded="true" references="1"/>
            <datalink name="Sheet" connection="book.xlsx!Sheet1" adapter="Excel" targets="1"/>
        </drawing>

    ''' <summary>
    ''' Writes plan.dwg from Plan and creates the targets base.dwg, photo.png and book.xlsx.
    ''' survey.pdf is not created, so only the Survey reference points at a missing file, and the
    ''' status assertions in the paths tab test rely on that. The caller owns the returned Folder
    ''' and disposes it in a Using block.
    ''' </summary>
    Private Shared Function PlanFolder() As Folder
        Dim f As New Folder()
        f.Save("plan.dwg", Plan)
        f.Save("base.dwg", <drawing version="AC1027"><layer name="Walls"/></drawing>)
        f.File("photo.png")
        f.File("book.xlsx")
        Return f
    End Function

    ''' <summary>Selects the Photo and Survey rows and replaces the text in them in the Edit dialog.</summary>
    Private Shared Sub ReplaceInPhotoAndSurvey(form As DrawingReferenceForm, find As String, replacement As String)
        ' Both rows are selected before Edit is clicked, because the find and replace applies to
        ' the selected rows only.
        Ui.SelectRows(form, "Photo", "Survey")
        Ui.Answering(Sub() form.EditButton.PerformClick(),
            Sub(edit)
                ' CType rather than TryCast, so any dialog other than frmEdit reaching this
                ' handler throws and fails the test at once.
                Dim dialog = CType(edit, frmEdit)
                dialog.FindTextBox.Text = find
                dialog.ReplaceTextBox.Text = replacement
                dialog.FindAndReplaceButton.PerformClick()
            End Sub)
    End Sub

    <Fact>
    Public Sub HostLoadsThePluginFromItsFolderRunsItsCommandAndUnloadsIt()
        ' The two assemblies are copied into a fresh folder, so the host loads the plug-in from a
        ' folder other than the test output folder.
        Using f As New Folder()
            Dim bin As String = IO.Path.GetDirectoryName(GetType(PluginTests).Assembly.Location)
            For Each name In {"App.dll", "Xrefs.dll"}
                IO.File.Copy(IO.Path.Combine(bin, name), IO.Path.Combine(f.Path, name))
            Next
            ' Each path is wrapped in quotes so that spaces in it survive as one argument; input
            ' and output are redirected so the test can act as the command line.
            Dim start As New ProcessStartInfo("mono", """" & IO.Path.Combine(bin, "Host.exe") & """ """ & IO.Path.Combine(f.Path, "App.dll") & """") With {
                .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
            Using host As Process = Process.Start(start)
                ' The command name runs the command, and the empty line that follows is the answer
                ' to the folder prompt. Closing the input then gives the host end of input, so it
                ' can exit.
                host.StandardInput.Write(md_Commands.CommandName & vbLf & vbLf)
                host.StandardInput.Close()
                ' The whole output is read before WaitForExit, because waiting first can deadlock
                ' once the host fills the redirected output buffer.
                Dim output As String = host.StandardOutput.ReadToEnd()
                host.WaitForExit()
                Assert.Equal(0, host.ExitCode)
                Assert.Contains("type " & md_Commands.CommandName, output)
                Assert.Contains("Folder of the drawings: ", output)
                ' Splitting on the prompt gives three parts only when "Command: " appears exactly
                ' twice in the output.
                Assert.Equal(3, output.Split({"Command: "}, StringSplitOptions.None).Length)
            End Using
        End Using
        ' The current value is kept so it can be restored, because these settings persist beyond
        ' this test.
        Dim replace As String = SettingsAccess.Settings.EditReplace
        SettingsAccess.Settings.EditReplace = "kept on unload"
        ' Terminate runs on an in-memory change and Reload then re-reads the stored settings, so
        ' the assertion passes only if unloading stored the changed value.
        Call New StartUp_Class_0().Terminate()
        SettingsAccess.Settings.Reload()
        Assert.Equal("kept on unload", SettingsAccess.Settings.EditReplace)
        ' Restoring and saving the earlier value keeps later runs from seeing the test's value.
        SettingsAccess.Settings.EditReplace = replace
        SettingsAccess.Settings.Save()
    End Sub

    <Fact>
    Public Sub CommandSearchesTheFolderAndShowsItsDrawingsAndSettingsFiles()
        ' sub/base.dwg should be found through the subfolder, while old.dwg under the recycle
        ' folder and notes.txt should not be listed, which leaves three expected entries.
        Using f As New Folder()
            f.Save("plan.dwg", Plan)
            f.Save("sub/base.dwg", <drawing version="AC1027"/>)
            f.Save("list.dxe", <dataextraction><file path="plan.dwg"/></dataextraction>)
            f.Save("$RECYCLE.BIN/old.dwg", <drawing version="AC1015"/>)
            f.File("notes.txt")
            Dim listed As New List(Of String)
            ' The folder path plus a line feed answers the command's folder prompt. The real
            ' console input is restored in Finally, so other tests keep it even when an assertion
            ' throws.
            Dim input As TextReader = Console.In
            Console.SetIn(New StringReader(f.Path & vbLf))
            Try
                Ui.Answering(AddressOf md_Commands.FixReferences,
                    Sub(form)
                        ' The handler ignores any form that is not the reference dialog.
                        Dim dialog = TryCast(form, DrawingReferenceForm)
                        If dialog Is Nothing Then Return
                        For Each row As DataGridViewRow In dialog.DrawingsGrid.Rows
                            ' Each entry is the file name, a space and the version cell. A
                            ' settings file has no version, so it gives "list.dxe " with a
                            ' trailing space.
                            listed.Add(IO.Path.GetFileName(CStr(row.Cells(0).Value)) & " " & CStr(row.Cells(dialog.DwgVerColumn.Index).Value))
                        Next
                        ' The dialog is closed once it has been read, so the command call can
                        ' finish.
                        dialog.Close()
                    End Sub)
            Finally
                Console.SetIn(input)
            End Try
            ' Sorting makes the comparison independent of the order in which the search returned
            ' the files.
            listed.Sort()
            Assert.Equal({"base.dwg " & StringTable.GetString47(), "list.dxe ", "plan.dwg " & StringTable.GetString43()}, listed)
        End Using
    End Sub

    <Fact>
    Public Sub DrawingsTabShowsOpenStatusAndVersion()
        Using f As New Folder()
            ' broken.dwg holds plain text, so opening it should fail. empty.dwg holds one layer
            ' and no references, while plan.dwg has references; the test expects these two to get
            ' different statuses.
            Dim broken As String = f.File("broken.dwg", "not a drawing")
            Dim empty As String = f.Save("empty.dwg", <drawing version="AC1027"><layer name="0"/></drawing>)
            Dim planFile As String = f.Save("plan.dwg", Plan)
            ' The indexes used below assume that the grid rows follow the order of the files
            ' passed in.
            Dim form = Ui.Dialog(broken, empty, planFile)
            Dim status = form.DrawingsGrid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(form.DwgOpenStatusColumn.Index).Value)).ToList()
            Dim version = form.DrawingsGrid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(form.DwgVerColumn.Index).Value)).ToList()
            ' Only the start of the failed drawing's status is checked, so whatever follows that
            ' prefix is not pinned.
            Assert.StartsWith(StringTable.GetString155(), status(0))
            Assert.Equal({StringTable.GetString156(), StringTable.GetString157()}, status.Skip(1))
            Assert.Equal({StringTable.GetString47(), StringTable.GetString43()}, version.Skip(1))
            ' Before OK is pressed, no drawing has a save status.
            Assert.Null(form.DrawingsGrid.Rows(2).Cells(form.DwgSaveStatusColumn.Index).Value)
            form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub PathsTabListsEachReferenceUnderAFilterRowWithNumbersZebraAndLockedCells()
        Using f = PlanFolder()
            ' The folder entry and the file entry in the settings file give the "data" and "a.dwg"
            ' rows after the drawing's four references.
            Dim dxe As String = f.Save("list.dxe", <dataextraction><folder path="/data"/><file path="/data/a.dwg"/></dataextraction>)
            Dim form = Ui.Dialog(IO.Path.Combine(f.Path, "plan.dwg"), dxe)
            Dim grid As DataGridView = form.FilePathsGrid
            Dim rows = Ui.PathRows(form)
            ' The first untagged row must be Rows(0), which places the filter row at the top,
            ' ahead of the reference rows.
            Assert.Same(grid.Rows(0), form.FilePathsGrid.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Tag Is Nothing))
            ' Each row becomes its type, name, existing path, fixed path and attach cells joined
            ' by "|", so the whole table is compared in one assertion.
            Dim texts = rows.Select(Function(r) String.Join("|", {form.ObjectTypeColumn, form.ObjectNameColumn, form.ExistingPathColumn, form.FixedPathColumn, form.AttachColumn}.Select(Function(c) CStr(r.Cells(c.Index).Value)))).ToList()
            ' Existing and fixed paths start out equal. Only the xref row gets a different attach
            ' text from the other five rows.
            Assert.Equal({
                StringTable.GetString13() & "|Sheet|book.xlsx!Sheet1|book.xlsx!Sheet1|" & StringTable.GetString163(),
                StringTable.GetString14() & "|Base|base.dwg|base.dwg|" & StringTable.GetString159(),
                StringTable.GetString17() & "|Photo|photo.png|photo.png|" & StringTable.GetString163(),
                StringTable.GetString15() & "|Survey|survey.pdf|survey.pdf|" & StringTable.GetString163(),
                StringTable.GetString20() & "|data|/data|/data|" & StringTable.GetString163(),
                StringTable.GetString19() & "|a.dwg|/data/a.dwg|/data/a.dwg|" & StringTable.GetString163()}, texts)
            ' Photo's file exists. Survey's file was never written, so its status gets an extra
            ' suffix.
            Assert.Equal(StringTable.GetString172(), Ui.PathRow(form, "Photo").Cells(form.StatusColumn.Index).Value)
            Assert.Equal(StringTable.GetString172() & StringTable.GetString175(), Ui.PathRow(form, "Survey").Cells(form.StatusColumn.Index).Value)
            ' Row headers number the six reference rows from 1, and the filter row is not counted.
            Assert.Equal({"1", "2", "3", "4", "5", "6"}, rows.Select(Function(r) CStr(r.HeaderCell.Value)))
            Assert.NotEqual(Drawing.Color.Empty, grid.AlternatingRowsDefaultCellStyle.BackColor)
            ' The existing-path cell has its own back color that differs from the fixed-path cell
            ' beside it, which marks the existing path as the one that cannot be edited.
            Dim locked As Drawing.Color = rows(0).Cells(form.ExistingPathColumn.Index).Style.BackColor
            Assert.NotEqual(Drawing.Color.Empty, locked)
            Assert.NotEqual(locked, rows(0).Cells(form.FixedPathColumn.Index).Style.BackColor)

            ' Writing "pdf" into the filter row's type cell should leave only the underlay row
            ' visible.
            grid.Rows(0).Cells(form.ObjectTypeColumn.Index).Value = "pdf"
            Assert.Equal({"Survey"}, rows.Where(Function(r) r.Visible).Select(Function(r) CStr(r.Cells(form.ObjectNameColumn.Index).Value)))
            form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub EditingACellReevaluatesTheRowsAndUndoBringsItBack()
        Using f = PlanFolder()
            Dim form = Ui.Dialog(IO.Path.Combine(f.Path, "plan.dwg"))
            Dim row = Ui.PathRow(form, "Photo")
            Dim fixedPath = row.Cells(form.FixedPathColumn.Index)
            ' gone.png does not exist in the folder, so the cell should turn yellow and the row
            ' status should change.
            Ui.TypeInto(fixedPath, "gone.png")
            Assert.Equal(Drawing.Color.Yellow, fixedPath.Style.BackColor)
            Assert.Equal(StringTable.GetString174(), row.Cells(form.StatusColumn.Index).Value)

            ' The first item of the grid's context menu is used as undo throughout this test.
            Dim undo = form.FilePathsGrid.ContextMenuStrip.Items(0)
            undo.PerformClick()
            ' A single undo restores both the value and the look of the row, so the earlier state
            ' comes back whole.
            Assert.Equal("photo.png", fixedPath.Value)
            Assert.NotEqual(Drawing.Color.Yellow, fixedPath.Style.BackColor)
            Assert.Equal(StringTable.GetString172(), row.Cells(form.StatusColumn.Index).Value)

            ' Each row that the Edit dialog changes undoes on its own, the last one first.
            ReplaceInPhotoAndSurvey(form, ".p", ".old.p")
            ' Replacing ".p" with ".old.p" turns photo.png into photo.old.png and survey.pdf into
            ' survey.old.pdf. The first undo then brings back only survey.pdf, and the second
            ' brings back photo.png.
            Dim survey = Ui.PathRow(form, "Survey").Cells(form.FixedPathColumn.Index)
            undo.PerformClick()
            Assert.Equal({"photo.old.png", "survey.pdf"}, {fixedPath.Value, survey.Value})
            undo.PerformClick()
            Assert.Equal("photo.png", fixedPath.Value)
            form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub ToRelativeAndToAbsoluteConvertTheSelectedRowsButNotSettingsFiles()
        Using f = PlanFolder()
            ' The folder entry of the settings file gives the "data" row, which is selected below
            ' together with the two references.
            Dim dxe As String = f.Save("list.dxe", <dataextraction><folder path="/data"/></dataextraction>)
            Dim form = Ui.Dialog(IO.Path.Combine(f.Path, "plan.dwg"), dxe)
            Dim fixedPath = Ui.PathRow(form, "Photo").Cells(form.FixedPathColumn.Index)
            Dim emptied = Ui.PathRow(form, "Survey").Cells(form.FixedPathColumn.Index)
            ' Emptying Survey's fixed path checks that a blank path stays blank through both
            ' conversions.
            Ui.TypeInto(emptied, "")
            Ui.SelectRows(form, "Survey", "Photo", "data")
            ' Making the paths absolute joins photo.png to the drawing's folder and should raise
            ' no message.
            Dim messages = Ui.Answering(Sub() form.ToAbsButton.PerformClick())
            Assert.Equal(IO.Path.Combine(f.Path, "photo.png"), fixedPath.Value)
            Assert.Equal("", emptied.FormattedValue)
            Assert.Empty(messages)
            ' Converting back should give photo.png again and one message. The settings file row
            ' keeps "/data" through both conversions.
            messages = Ui.Answering(Sub() form.ToRelativeButton.PerformClick())
            Assert.Equal("photo.png", fixedPath.Value)
            Assert.Equal({StringTable.GetString170()}, messages)
            Assert.Equal("/data", Ui.PathRow(form, "data").Cells(form.FixedPathColumn.Index).Value)
            form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub EditDialogReplacesInTheSelectedRowsRemembersItsFieldsAndRefusesBothFixedOptions()
        Using f = PlanFolder()
            Dim form = Ui.Dialog(IO.Path.Combine(f.Path, "plan.dwg"))
            ' "p" becomes "P" at each occurrence: photo.png turns into Photo.Png and survey.pdf
            ' into survey.Pdf.
            ReplaceInPhotoAndSurvey(form, "p", "P")
            Assert.Equal("Photo.Png", Ui.PathRow(form, "Photo").Cells(form.FixedPathColumn.Index).Value)
            Assert.Equal("survey.Pdf", Ui.PathRow(form, "Survey").Cells(form.FixedPathColumn.Index).Value)

            ' Opening the dialog again should show the last find and replace text, "p>P".
            Dim remembered As String = Nothing
            Dim messages = Ui.Answering(Sub() form.EditButton.PerformClick(),
                Sub(edit)
                    Dim dialog = CType(edit, frmEdit)
                    remembered = dialog.FindTextBox.Text & ">" & dialog.ReplaceTextBox.Text
                    ' Choosing both fixed options together should be refused with one text that
                    ' holds the message twice, once for each selected row, and Photo's path should
                    ' stay unchanged.
                    dialog.FixedPathRadio.Checked = True
                    dialog.FixedFileNameRadio.Checked = True
                    dialog.CopyFileNameButton.PerformClick()
                End Sub)
            Assert.Equal("p>P", remembered)
            Assert.Equal({StringTable.GetString192() & vbLf & StringTable.GetString192()}, messages)
            Assert.Equal("Photo.Png", Ui.PathRow(form, "Photo").Cells(form.FixedPathColumn.Index).Value)
            form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub OkSavesClosedDrawingsReloadsOpenOnesAndRewritesSettingsFiles()
        Using f = PlanFolder()
            ' photo2.png exists, so the new image path should count as a valid target.
            f.File("photo2.png")
            Dim closed As String = IO.Path.Combine(f.Path, "plan.dwg")
            ' A second copy of Plan is opened writable in the document manager; False is the
            ' read-only argument, which the read-only test passes as True.
            Dim open As String = f.Save("open/plan.dwg", Plan)
            ' The settings file lists the closed drawing by its absolute path, so that path
            ' appears as a row that can be moved.
            Dim dxe As String = f.Save("list.dxe", <dataextraction><file path=<%= closed %>/></dataextraction>)
            Dim doc As Document = DocumentCollectionExtension.Open(Core.Application.DocumentManager, open, False)
            ' The text of the open drawing is kept so the test can check that OK leaves its file
            ' alone and changes only its database in memory.
            Dim openText As String = IO.File.ReadAllText(open)
            Dim form = Ui.Dialog(closed, open, dxe)
            ' Both drawings have a Photo row, and each of them gets the new path.
            For Each row In Ui.PathRows(form).Where(Function(r) CStr(r.Cells(form.ObjectNameColumn.Index).Value) = "Photo")
                row.Cells(form.FixedPathColumn.Index).Value = "photo2.png"
            Next
            ' The settings file row named after the drawing is given a new location, which OK
            ' should write into list.dxe.
            Ui.PathRow(form, "plan.dwg").Cells(form.FixedPathColumn.Index).Value = IO.Path.Combine(f.Path, "moved.dwg")
            Ui.Answering(Sub() form.OkButton.PerformClick())
            ' The closed drawing started at version AC1015 and should be saved as AC1021.
            Assert.Equal("AC1021", f.Read("plan.dwg").@version)
            Assert.Equal("photo2.png", Ui.Element(f.Read("plan.dwg"), "image", "Photo").@path)
            Assert.Equal(openText, IO.File.ReadAllText(open))
            Assert.Equal("photo2.png", FENROTOR.FixRefs.Core.AllXPaths.AllRasterImageDefs(doc.Database).Values.Single().SourceFileName)
            Assert.Equal(IO.Path.Combine(f.Path, "moved.dwg"), f.Read("list.dxe").Element("file").@path)
            Dim saveStatus = form.DrawingsGrid.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells(form.DwgSaveStatusColumn.Index).Value)
            ' Save statuses are checked per row: the closed drawing and the settings file share
            ' one status, and the open drawing gets another.
            Assert.Equal({StringTable.GetString61(), StringTable.GetString59(), StringTable.GetString61()}, saveStatus)
            form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub OpenDrawingActivatesOrOpensItAndOpenFolderStartsExplorer()
        Using f = PlanFolder()
            Dim planFile As String = IO.Path.Combine(f.Path, "plan.dwg")
            Dim shown As String = IO.Path.Combine(f.Path, "shown.txt")
            ' A shell script named explorer.exe writes its arguments to shown.txt. It is made
            ' executable and its folder is put first on PATH, so the form launches it; PATH is
            ' restored in Finally.
            f.File("bin/explorer.exe", "#!/bin/sh" & vbLf & "echo ""$*"" > '" & shown & "'" & vbLf)
            Process.Start("chmod", "+x " & IO.Path.Combine(f.Path, "bin/explorer.exe")).WaitForExit()
            Dim path As String = Environment.GetEnvironmentVariable("PATH")
            Environment.SetEnvironmentVariable("PATH", IO.Path.Combine(f.Path, "bin") & ":" & path)
            Try
                Dim form = Ui.Dialog(planFile)
                form.DrawingsGrid.Rows(0).Cells(0).Selected = True
                ' The second click should bring up the same document rather than open it again, so
                ' exactly one document with that name should exist and be the active one.
                form.OpenDrawingButton.PerformClick()
                form.OpenDrawingButton.PerformClick()
                Dim docs = Core.Application.DocumentManager.Where(Function(d) d.Name = planFile).ToList()
                Assert.Single(docs)
                Assert.Same(docs(0), Core.Application.DocumentManager.MdiActiveDocument)

                form.OpenFolderButton.PerformClick()
                ' The script runs apart from the test, so the test polls for its output for up to
                ' 100 × 50 ms, which is five seconds.
                Dim waited As Integer = 0
                While Not IO.File.Exists(shown) AndAlso waited < 100
                    Threading.Thread.Sleep(50)
                    waited += 1
                End While
                ' Explorer is expected to receive "/select," followed by the drawing path, so the
                ' file is shown selected in its folder.
                Assert.Equal("/select," & planFile, IO.File.ReadAllText(shown).Trim())
                form.Close()
            Finally
                Environment.SetEnvironmentVariable("PATH", path)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub DrawingHeldByAnotherProcessOrOpenReadOnlyShowsTheReadOnlyError()
        Using f = PlanFolder()
            Dim held As String = IO.Path.Combine(f.Path, "plan.dwg")
            Dim readOnlyDoc As String = f.Save("ro/plan.dwg", Plan)
            ' True opens the copy read-only in the document manager.
            DocumentCollectionExtension.Open(Core.Application.DocumentManager, readOnlyDoc, True)
            ' Opening with FileShare.Read lets others read but not write plan.dwg while the dialog
            ' loads it. Both rows should show the same read-only status, and neither drawing
            ' should contribute a path row.
            Using IO.File.Open(held, FileMode.Open, FileAccess.Read, FileShare.Read)
                Dim form = Ui.Dialog(held, readOnlyDoc)
                For Each row As DataGridViewRow In form.DrawingsGrid.Rows
                    Assert.Equal(StringTable.GetString155() & StringTable.GetString50(), row.Cells(form.DwgOpenStatusColumn.Index).Value)
                Next
                Assert.Empty(Ui.PathRows(form))
                form.Close()
            End Using
        End Using
    End Sub
End Class
