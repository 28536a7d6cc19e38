Namespace FENROTOR.FixRefs.Core
    ''' <summary>
    ''' Lets the app domain find an assembly that the plug-in needs (Xrefs.dll) in the plug-in's own
    ''' folder, where the host does not look.
    ''' </summary>
    Public NotInheritable Class AssemblyResolver
        Public Shared Sub Attach(sender As Object, e As EventArgs)
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf Resolve
        End Sub

        Private Shared Function Resolve(sender As Object, args As ResolveEventArgs) As Reflection.Assembly
            Dim folder As String = IO.Path.GetDirectoryName(GetType(AssemblyResolver).Assembly.Location)
            Dim file As String = IO.Path.Combine(folder, New Reflection.AssemblyName(args.Name).Name & ".dll")
            If IO.File.Exists(file) Then Return Reflection.Assembly.LoadFrom(file)
            Return Nothing
        End Function
    End Class
End Namespace
