' Stand-in for the CAD host: the command line (Autodesk.AutoCAD.EditorInput), with only the members
' that the plug-in calls. Prompts read standard input; messages go to standard output.
Namespace Autodesk.AutoCAD.EditorInput

    Public Enum PromptStatus
        OK
        Cancel
    End Enum

    Public Class PromptStringOptions
        Public Sub New(message As String)
            Me.Message = message
        End Sub

        Public Property Message As String
        Public Property AllowSpaces As Boolean
    End Class

    Public Class PromptResult
        Friend Sub New(status As PromptStatus, text As String)
            Me.Status = status
            StringResult = text
        End Sub

        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property StringResult As String
    End Class

    Public Class Editor
        Public Sub WriteMessage(message As String, ParamArray parameter As Object())
            Console.Write(If(parameter.Length = 0, message, String.Format(message, parameter)))
        End Sub

        ''' <summary>The stand-in draws nothing, so there is nothing to regenerate.</summary>
        Public Sub Regen()
        End Sub

        ''' <summary>Reads one line; without AllowSpaces a space ends the answer. End of input cancels.</summary>
        Public Function GetString(options As PromptStringOptions) As PromptResult
            Console.Write(options.Message)
            Dim line As String = Console.ReadLine()
            If line Is Nothing Then Return New PromptResult(PromptStatus.Cancel, "")
            If Not options.AllowSpaces AndAlso line.Contains(" ") Then line = line.Substring(0, line.IndexOf(" "c))
            Return New PromptResult(PromptStatus.OK, line)
        End Function
    End Class

End Namespace
