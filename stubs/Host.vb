' Stand-in for the CAD host: the host program. It loads the plug-in named on its command line, calls
' its IExtensionApplication.Initialize, then runs the command typed at each Command: prompt on
' standard input. At end of input it calls Terminate and exits.
Imports Autodesk.AutoCAD.Runtime

Module Host
    <STAThread>
    Function Main(args As String()) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("usage: mono Host.exe PLUGIN.dll")
            Return 2
        End If
        Dim plugin As Assembly = Assembly.LoadFrom(args(0))
        Dim apps As New List(Of IExtensionApplication)
        Dim commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
        For Each t In plugin.GetTypes()
            If GetType(IExtensionApplication).IsAssignableFrom(t) AndAlso Not t.IsAbstract Then apps.Add(CType(Activator.CreateInstance(t), IExtensionApplication))
            For Each m In t.GetMethods()
                Dim command = m.GetCustomAttribute(Of CommandMethodAttribute)()
                If command IsNot Nothing Then commands(command.GlobalName) = m
            Next
        Next
        ' The host starts with one new empty document, made when the document manager is first used.
        Console.WriteLine("Document: " & Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Name)
        For Each app In apps
            app.Initialize()
        Next
        Do
            Console.Write(vbLf & "Command: ")
            Dim line As String = Console.ReadLine()
            If line Is Nothing Then Exit Do
            line = line.Trim()
            Dim method As MethodInfo = Nothing
            If line = "" Then
            ElseIf commands.TryGetValue(line, method) Then
                Try
                    method.Invoke(If(method.IsStatic, Nothing, Activator.CreateInstance(method.DeclaringType)), Nothing)
                Catch ex As TargetInvocationException
                    Console.WriteLine(vbLf & "Command failed: " & ex.InnerException.ToString())
                End Try
                ' Like the host, handle the window messages that the command left, so closed windows go.
                Windows.Forms.Application.DoEvents()
            Else
                Console.WriteLine("Unknown command """ & line & """.")
            End If
        Loop
        Console.WriteLine()
        For Each app In apps
            app.Terminate()
        Next
        Return 0
    End Function
End Module
