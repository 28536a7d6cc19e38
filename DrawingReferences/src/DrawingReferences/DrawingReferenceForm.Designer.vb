Imports App.Strings

Namespace DrawingReferences
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DrawingReferenceForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.OkButton = New System.Windows.Forms.Button
        Me.CancelButton = New System.Windows.Forms.Button
        Me.MainTabs = New System.Windows.Forms.TabControl
        Me.DrawingsTab = New System.Windows.Forms.TabPage
        Me.DrawingsGrid = New System.Windows.Forms.DataGridView
        Me.DrawingsColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DwgOpenStatusColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DwgSaveStatusColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DwgVerColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.FilePathsTab = New System.Windows.Forms.TabPage
        Me.FilePathsGrid = New System.Windows.Forms.DataGridView
        Me.ParentDrawingsColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.ObjectTypeColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.ObjectNameColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.ExistingPathColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.FixedPathColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.FixedNameColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.StatusColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.AttachColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.ToRelativeButton = New System.Windows.Forms.Button
        Me.ToAbsButton = New System.Windows.Forms.Button
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.EditButton = New System.Windows.Forms.Button
        Me.OpenDrawingButton = New System.Windows.Forms.Button
        Me.OpenFolderButton = New System.Windows.Forms.Button
        Me.MainTabs.SuspendLayout()
        Me.DrawingsTab.SuspendLayout()
        CType(Me.DrawingsGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.FilePathsTab.SuspendLayout()
        CType(Me.FilePathsGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'OkButton
        '
        Me.OkButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OkButton.Location = New System.Drawing.Point(1115, 515)
        Me.OkButton.Name = StringTable.GetString109()
        Me.OkButton.Size = New System.Drawing.Size(123, 34)
        Me.OkButton.TabIndex = 0
        Me.OkButton.Text = StringTable.GetString110()
        Me.ToolTip.SetToolTip(Me.OkButton, StringTable.GetString111())
        Me.OkButton.UseVisualStyleBackColor = True
        '
        'CancelButton
        '
        Me.CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelButton.Location = New System.Drawing.Point(1244, 515)
        Me.CancelButton.Name = StringTable.GetString62()
        Me.CancelButton.Size = New System.Drawing.Size(109, 34)
        Me.CancelButton.TabIndex = 1
        Me.CancelButton.Text = StringTable.GetString63()
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'MainTabs
        '
        Me.MainTabs.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MainTabs.Controls.Add(Me.DrawingsTab)
        Me.MainTabs.Controls.Add(Me.FilePathsTab)
        Me.MainTabs.Location = New System.Drawing.Point(12, 12)
        Me.MainTabs.Name = StringTable.GetString112()
        Me.MainTabs.SelectedIndex = 0
        Me.MainTabs.Size = New System.Drawing.Size(1341, 497)
        Me.MainTabs.TabIndex = 2
        '
        'DrawingsTab
        '
        Me.DrawingsTab.Controls.Add(Me.DrawingsGrid)
        Me.DrawingsTab.Location = New System.Drawing.Point(4, 22)
        Me.DrawingsTab.Name = StringTable.GetString113()
        Me.DrawingsTab.Padding = New System.Windows.Forms.Padding(3)
        Me.DrawingsTab.Size = New System.Drawing.Size(1333, 471)
        Me.DrawingsTab.TabIndex = 0
        Me.DrawingsTab.Text = StringTable.GetString114()
        Me.DrawingsTab.UseVisualStyleBackColor = True
        '
        'DrawingsGrid
        '
        Me.DrawingsGrid.AllowUserToAddRows = False
        Me.DrawingsGrid.AllowUserToDeleteRows = False
        Me.DrawingsGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DrawingsGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DrawingsColumn, Me.DwgOpenStatusColumn, Me.DwgSaveStatusColumn, Me.DwgVerColumn})
        Me.DrawingsGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DrawingsGrid.Location = New System.Drawing.Point(3, 3)
        Me.DrawingsGrid.Name = StringTable.GetString115()
        Me.DrawingsGrid.RowHeadersVisible = False
        Me.DrawingsGrid.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.DrawingsGrid.Size = New System.Drawing.Size(1327, 465)
        Me.DrawingsGrid.TabIndex = 0
        '
        'DrawingsColumn
        '
        Me.DrawingsColumn.HeaderText = StringTable.GetString116()
        Me.DrawingsColumn.Name = StringTable.GetString117()
        Me.DrawingsColumn.ReadOnly = True
        Me.DrawingsColumn.Width = 450
        '
        'DwgOpenStatusColumn
        '
        Me.DwgOpenStatusColumn.HeaderText = StringTable.GetString118()
        Me.DwgOpenStatusColumn.Name = StringTable.GetString119()
        Me.DwgOpenStatusColumn.ReadOnly = True
        '
        'DwgSaveStatusColumn
        '
        Me.DwgSaveStatusColumn.HeaderText = StringTable.GetString120()
        Me.DwgSaveStatusColumn.Name = StringTable.GetString121()
        Me.DwgSaveStatusColumn.ReadOnly = True
        '
        'DwgVerColumn
        '
        Me.DwgVerColumn.HeaderText = StringTable.GetString122()
        Me.DwgVerColumn.Name = StringTable.GetString123()
        Me.DwgVerColumn.ReadOnly = True
        '
        'FilePathsTab
        '
        Me.FilePathsTab.Controls.Add(Me.FilePathsGrid)
        Me.FilePathsTab.Location = New System.Drawing.Point(4, 22)
        Me.FilePathsTab.Name = StringTable.GetString124()
        Me.FilePathsTab.Padding = New System.Windows.Forms.Padding(3)
        Me.FilePathsTab.Size = New System.Drawing.Size(1333, 471)
        Me.FilePathsTab.TabIndex = 1
        Me.FilePathsTab.Text = StringTable.GetString125()
        Me.FilePathsTab.UseVisualStyleBackColor = True
        '
        'FilePathsGrid
        '
        Me.FilePathsGrid.AllowUserToAddRows = False
        Me.FilePathsGrid.AllowUserToDeleteRows = False
        Me.FilePathsGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.FilePathsGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ParentDrawingsColumn, Me.ObjectTypeColumn, Me.ObjectNameColumn, Me.ExistingPathColumn, Me.FixedPathColumn, Me.FixedNameColumn, Me.StatusColumn, Me.AttachColumn})
        Me.FilePathsGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FilePathsGrid.Location = New System.Drawing.Point(3, 3)
        Me.FilePathsGrid.Name = StringTable.GetString126()
        Me.FilePathsGrid.RowHeadersVisible = False
        Me.FilePathsGrid.RowHeadersWidth = 30
        Me.FilePathsGrid.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.FilePathsGrid.Size = New System.Drawing.Size(1327, 465)
        Me.FilePathsGrid.TabIndex = 1
        '
        'ParentDrawingsColumn
        '
        Me.ParentDrawingsColumn.Frozen = True
        Me.ParentDrawingsColumn.HeaderText = StringTable.GetString127()
        Me.ParentDrawingsColumn.Name = StringTable.GetString128()
        Me.ParentDrawingsColumn.ReadOnly = True
        '
        'ObjectTypeColumn
        '
        Me.ObjectTypeColumn.Frozen = True
        Me.ObjectTypeColumn.HeaderText = StringTable.GetString129()
        Me.ObjectTypeColumn.Name = StringTable.GetString130()
        Me.ObjectTypeColumn.ReadOnly = True
        '
        'ObjectNameColumn
        '
        Me.ObjectNameColumn.HeaderText = StringTable.GetString131()
        Me.ObjectNameColumn.Name = StringTable.GetString132()
        '
        'ExistingPathColumn
        '
        Me.ExistingPathColumn.HeaderText = StringTable.GetString133()
        Me.ExistingPathColumn.Name = StringTable.GetString134()
        Me.ExistingPathColumn.ReadOnly = True
        Me.ExistingPathColumn.Width = 250
        '
        'FixedPathColumn
        '
        Me.FixedPathColumn.HeaderText = StringTable.GetString135()
        Me.FixedPathColumn.Name = StringTable.GetString136()
        Me.FixedPathColumn.Width = 250
        '
        'FixedNameColumn
        '
        Me.FixedNameColumn.HeaderText = StringTable.GetString74()
        Me.FixedNameColumn.Name = StringTable.GetString137()
        Me.FixedNameColumn.Width = 200
        '
        'StatusColumn
        '
        Me.StatusColumn.HeaderText = StringTable.GetString138()
        Me.StatusColumn.Name = StringTable.GetString139()
        Me.StatusColumn.ReadOnly = True
        Me.StatusColumn.Width = 200
        '
        'AttachColumn
        '
        Me.AttachColumn.HeaderText = StringTable.GetString140()
        Me.AttachColumn.Name = StringTable.GetString141()
        Me.AttachColumn.ReadOnly = True
        Me.AttachColumn.Width = 200
        '
        'ToRelativeButton
        '
        Me.ToRelativeButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ToRelativeButton.Location = New System.Drawing.Point(831, 515)
        Me.ToRelativeButton.Name = StringTable.GetString142()
        Me.ToRelativeButton.Size = New System.Drawing.Size(123, 34)
        Me.ToRelativeButton.TabIndex = 3
        Me.ToRelativeButton.Text = StringTable.GetString143()
        Me.ToolTip.SetToolTip(Me.ToRelativeButton, StringTable.GetString144())
        Me.ToRelativeButton.UseVisualStyleBackColor = True
        '
        'ToAbsButton
        '
        Me.ToAbsButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ToAbsButton.Location = New System.Drawing.Point(702, 515)
        Me.ToAbsButton.Name = StringTable.GetString145()
        Me.ToAbsButton.Size = New System.Drawing.Size(123, 34)
        Me.ToAbsButton.TabIndex = 4
        Me.ToAbsButton.Text = StringTable.GetString146()
        Me.ToolTip.SetToolTip(Me.ToAbsButton, StringTable.GetString147())
        Me.ToAbsButton.UseVisualStyleBackColor = True
        '
        'EditButton
        '
        Me.EditButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.EditButton.Location = New System.Drawing.Point(960, 515)
        Me.EditButton.Name = StringTable.GetString148()
        Me.EditButton.Size = New System.Drawing.Size(149, 34)
        Me.EditButton.TabIndex = 6
        Me.EditButton.Text = StringTable.GetString108()
        Me.EditButton.UseVisualStyleBackColor = True
        '
        'OpenDrawingButton
        '
        Me.OpenDrawingButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.OpenDrawingButton.Location = New System.Drawing.Point(12, 515)
        Me.OpenDrawingButton.Name = StringTable.GetString149()
        Me.OpenDrawingButton.Size = New System.Drawing.Size(147, 34)
        Me.OpenDrawingButton.TabIndex = 5
        Me.OpenDrawingButton.Text = StringTable.GetString150()
        Me.OpenDrawingButton.UseVisualStyleBackColor = True
        '
        'OpenFolderButton
        '
        Me.OpenFolderButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.OpenFolderButton.Location = New System.Drawing.Point(165, 515)
        Me.OpenFolderButton.Name = StringTable.GetString151()
        Me.OpenFolderButton.Size = New System.Drawing.Size(147, 34)
        Me.OpenFolderButton.TabIndex = 5
        Me.OpenFolderButton.Text = StringTable.GetString152()
        Me.OpenFolderButton.UseVisualStyleBackColor = True
        '
        'DrawingReferenceForm
        '
        Me.AcceptButton = Me.OkButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1365, 561)
        Me.Controls.Add(Me.EditButton)
        Me.Controls.Add(Me.OpenFolderButton)
        Me.Controls.Add(Me.OpenDrawingButton)
        Me.Controls.Add(Me.ToAbsButton)
        Me.Controls.Add(Me.ToRelativeButton)
        Me.Controls.Add(Me.MainTabs)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.OkButton)
        Me.MinimumSize = New System.Drawing.Size(1200, 600)
        Me.Name = StringTable.GetString153()
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = StringTable.GetString154()
        Me.MainTabs.ResumeLayout(False)
        Me.DrawingsTab.ResumeLayout(False)
        CType(Me.DrawingsGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.FilePathsTab.ResumeLayout(False)
        CType(Me.FilePathsGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend Shadows WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents MainTabs As System.Windows.Forms.TabControl
    Friend WithEvents DrawingsTab As System.Windows.Forms.TabPage
    Friend WithEvents FilePathsTab As System.Windows.Forms.TabPage
    Friend WithEvents DrawingsGrid As System.Windows.Forms.DataGridView
    Friend WithEvents FilePathsGrid As System.Windows.Forms.DataGridView
    Friend WithEvents ToRelativeButton As System.Windows.Forms.Button
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents ToAbsButton As System.Windows.Forms.Button
    Friend WithEvents OpenDrawingButton As System.Windows.Forms.Button
    Friend WithEvents EditButton As System.Windows.Forms.Button
    Friend WithEvents DrawingsColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DwgOpenStatusColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DwgSaveStatusColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DwgVerColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents OpenFolderButton As System.Windows.Forms.Button
    Friend WithEvents ParentDrawingsColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ObjectTypeColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ObjectNameColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ExistingPathColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FixedPathColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FixedNameColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents StatusColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents AttachColumn As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
End Namespace
