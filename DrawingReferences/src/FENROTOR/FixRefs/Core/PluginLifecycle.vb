Namespace FENROTOR.FixRefs.Core
    ''' <summary>Joins the plug-in to the host when it is loaded, and leaves when it is unloaded.</summary>
    Public NotInheritable Class PluginLifecycle
        Public Shared Sub Start()
            JTBW_AutoCAD.Commons1.ThisEditor.WriteMessage(vbLf & "Drawing references loaded: type " & md_Commands.CommandName & " to check the references of the drawings in a folder." & vbLf)
        End Sub

        Public Shared Sub [Stop]()
            DrawingReferences.SettingsAccess.Settings.Save()
        End Sub
    End Class
End Namespace
