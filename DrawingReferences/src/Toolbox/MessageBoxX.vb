Namespace Toolbox
    ''' <summary>
    ''' Message boxes under one title. Between Lock and Release the texts are collected and Release
    ''' shows them together. It also holds the progress bar that long work reports to.
    ''' </summary>
    Public NotInheritable Class MessageBoxX
        Public Shared Title As String
        Public Shared mProgBar As ProgressionBarX
        Private Shared Collected As List(Of String)

        Public Shared Sub Show(text As String, option1 As Boolean, option2 As Boolean, option3 As Boolean)
            If Collected IsNot Nothing Then
                Collected.Add(text)
            Else
                MessageBox.Show(text, Title)
            End If
        End Sub

        Public Shared Sub Lock(option1 As Boolean)
            Collected = New List(Of String)
        End Sub

        Public Shared Sub Release(options As Object)
            Dim texts As List(Of String) = Collected
            Collected = Nothing
            If texts IsNot Nothing AndAlso texts.Count > 0 Then MessageBox.Show(String.Join(vbLf, texts), Title)
        End Sub

        ''' <summary>Moves the progress bar on; past its end it starts again.</summary>
        Public Shared Sub NextStepForward(steps As Integer, options As Object)
            If mProgBar Is Nothing Then Return
            Dim bar As ProgressBar = mProgBar.Bar
            bar.Value = (bar.Value + steps) Mod (bar.Maximum + 1)
        End Sub
    End Class
End Namespace
