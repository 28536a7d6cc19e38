Namespace Toolbox
    ''' <summary>A small form with a line of text, a progress bar and a Cancel button.</summary>
    Public Class ProgressionBarX
        Public ReadOnly DisplayForm As New Form With {.Text = "Progress", .ClientSize = New Size(420, 90),
            .FormBorderStyle = FormBorderStyle.FixedToolWindow, .StartPosition = FormStartPosition.CenterScreen, .ShowInTaskbar = False}
        Friend ReadOnly Bar As New ProgressBar With {.Bounds = New Rectangle(10, 30, 400, 20), .Maximum = 100}
        Private ReadOnly TextLine As New Label With {.Bounds = New Rectangle(10, 8, 400, 18), .AutoEllipsis = True}
        Private ReadOnly CancelButton As New Button With {.Bounds = New Rectangle(330, 58, 80, 26), .Text = "Cancel"}
        Private mCancelClicked As Boolean

        Public Sub New(options As Object)
            AddHandler CancelButton.Click, Sub(sender, e) mCancelClicked = True
            DisplayForm.Controls.AddRange(New Control() {TextLine, Bar, CancelButton})
        End Sub

        Public ReadOnly Property CancelClicked As Boolean
            Get
                Return mCancelClicked
            End Get
        End Property

        ''' <summary>Shows the text and the percentage done, and lets the form take a click on Cancel.</summary>
        Public Sub Running(text As String, percent As Integer)
            TextLine.Text = text
            Bar.Value = Math.Max(0, Math.Min(100, percent))
            Application.DoEvents()
        End Sub

        Public Sub Close()
            DisplayForm.Dispose()
        End Sub
    End Class
End Namespace
