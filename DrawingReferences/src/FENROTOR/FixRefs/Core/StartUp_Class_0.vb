' Runs when AutoCAD loads and unloads this extension, attaching the assembly resolver before
' starting the plugin lifecycle on load, and stopping that lifecycle on unload.
Option Strict On
Option Explicit On
Imports Autodesk.AutoCAD.Runtime
Imports DrawingReferences

Namespace FENROTOR.FixRefs.Core
    Public Class StartUp_Class_0
        Implements Autodesk.AutoCAD.Runtime.IExtensionApplication

        Public Sub Initialize() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Initialize
            ' Attached first, so the resolver is in place before any lifecycle startup runs.
            AssemblyResolver.Attach(Nothing, Nothing)
            PluginLifecycle.Start()
        End Sub

        Public Sub Terminate() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Terminate
            PluginLifecycle.Stop()
        End Sub

    End Class
End Namespace
