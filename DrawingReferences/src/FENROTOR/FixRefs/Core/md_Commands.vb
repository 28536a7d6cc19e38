Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports DrawingReferences

Namespace FENROTOR.FixRefs.Core
    ''' <summary>The command that lists the references of the drawings in a folder.</summary>
    Public Module md_Commands
        Public Const CommandName As String = "FIXREFS"
        ''' <summary>Nothing sets these, so OK stops after 10 drawings.</summary>
        Public GetPrompt As Boolean
        Public igoredrop As Boolean

        ''' <summary>
        ''' Asks for a folder, finds its drawings and data extraction settings files, reads the
        ''' references of each and shows them in the drawing references dialog. An empty answer, or
        ''' Cancel during the search, ends the command.
        ''' </summary>
        <CommandMethod(CommandName)>
        Public Sub FixReferences()
            Dim editor As Editor = JTBW_AutoCAD.Commons1.ThisEditor
            Dim answer As PromptResult = editor.GetString(New PromptStringOptions(vbLf & "Folder of the drawings: ") With {.AllowSpaces = True})
            Dim folder As String = answer.StringResult.Trim()
            If answer.Status <> PromptStatus.OK OrElse folder = "" Then Return

            Toolbox.MessageBoxX.mProgBar = New Toolbox.ProgressionBarX(Nothing)
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModelessDialog(Toolbox.MessageBoxX.mProgBar.DisplayForm)
            Dim search As New FileSearchClass()
            Try
                search.Search(folder, "*.dwg;*.dxe")
            Finally
                Toolbox.MessageBoxX.mProgBar.Close()
            End Try
            If Toolbox.MessageBoxX.mProgBar.CancelClicked Then
                editor.WriteMessage(vbLf & "Search cancelled." & vbLf)
                Return
            End If

            Dim drawings As New List(Of ReferenceRepairer)
            For Each file As IO.FileInfo In search.Files
                If file.Extension.ToLower() = ".dxe" Then
                    drawings.Add(New ReferenceRepairer(file.FullName, SettingsAccess.Settings.RetainDate))
                Else
                    drawings.Add(New ReferenceRepairer(file.FullName))
                End If
            Next
            Dim form As New DrawingReferenceForm()
            form.LoadDrawings(drawings)
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(form)
        End Sub
    End Module
End Namespace
