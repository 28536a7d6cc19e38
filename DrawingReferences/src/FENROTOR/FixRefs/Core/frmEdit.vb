' A dialog that restores the find and replace text and the from and to column choices from saved
' settings when it loads. When one of the ten action buttons is pressed, it writes those values
' back, saves them, records the pressed button in clicked, sets OK and hides.
Imports DrawingReferences
Imports System.Windows.Forms
Namespace FENROTOR.FixRefs.Core
Public Class frmEdit
    ''' <summary>
    ''' Only an action button sets this; Cancel leaves the earlier value.
    ''' </summary>
    Public clicked As Button
    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        ' Hides without saving the edited text and without setting OK.
        Me.Hide()
    End Sub
    Private Sub ActionButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyFileNameButton.Click, FindAndReplaceButton.Click, DetachButton.Click, ChangeToOverlayButton.Click, ChangeToAttachedButton.Click, UnloadButton.Click, ReloadButton.Click, BindInsertButton.Click, BindButton.Click, ClearButton.Click

        SettingsAccess.Settings.EditFind = FindTextBox.Text
        SettingsAccess.Settings.EditReplace = ReplaceTextBox.Text
        ' If neither radio is checked, the old EditFromCol value stays.
        If Me.SavedPathRadio.Checked Then SettingsAccess.Settings.EditFromCol = 2
        If Me.FixedPathRadio.Checked Then SettingsAccess.Settings.EditFromCol = 3
        If Me.RenameRadio.Checked Then SettingsAccess.Settings.EditToCol = 1 Else SettingsAccess.Settings.EditToCol = 2
        SettingsAccess.Settings.Save()

        clicked = sender
        Me.DialogResult = Windows.Forms.DialogResult.OK

        Me.Hide()
    End Sub
    Private Sub frmEdit_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        FindTextBox.Text = SettingsAccess.Settings.EditFind
        ReplaceTextBox.Text = SettingsAccess.Settings.EditReplace
        ' Any value other than 2 selects the fixed-path radio, just as any EditToCol other than 1
        ' selects the fixed file name.
        If SettingsAccess.Settings.EditFromCol = 2 Then
            Me.SavedPathRadio.Checked = True
        Else
            Me.FixedPathRadio.Checked = True
        End If
        If SettingsAccess.Settings.EditToCol = 1 Then
            Me.RenameRadio.Checked = True
        Else
            Me.FixedFileNameRadio.Checked = True
        End If

    End Sub

    Public Sub New()

        ' This call is required by the designer.
        Me.InitializeComponent()

    End Sub

End Class
End Namespace
