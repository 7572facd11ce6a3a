Namespace AlviRio
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmActivateApps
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
        Me.components = New System.ComponentModel.Container()
        Me.lvApps = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colUpdate = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdActivate = New System.Windows.Forms.Button()
        Me.cmdOpen = New System.Windows.Forms.Button()
        Me.lbLogo = New System.Windows.Forms.LinkLabel()
        Me.picLogo = New System.Windows.Forms.PictureBox()
        Me.cmdElevate = New System.Windows.Forms.Button()
        Me.pbUpdate = New System.Windows.Forms.PictureBox()
        Me.popupmenuOptions = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ShowUpdateAvailableOnlyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UpdateNotificationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.lbNote = New System.Windows.Forms.LinkLabel()
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbUpdate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.popupmenuOptions.SuspendLayout()
        Me.SuspendLayout()
        '
        'lvApps
        '
        Me.lvApps.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvApps.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader4, Me.colUpdate})
        Me.lvApps.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvApps.FullRowSelect = True
        Me.lvApps.GridLines = True
        Me.lvApps.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lvApps.HideSelection = False
        Me.lvApps.Location = New System.Drawing.Point(12, 66)
        Me.lvApps.MultiSelect = False
        Me.lvApps.Name = "lvApps"
        Me.lvApps.Size = New System.Drawing.Size(860, 449)
        Me.lvApps.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lvApps.TabIndex = 8
        Me.lvApps.UseCompatibleStateImageBehavior = False
        Me.lvApps.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Application"
        Me.ColumnHeader1.Width = 180
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Version"
        Me.ColumnHeader2.Width = 100
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "License Status"
        Me.ColumnHeader3.Width = 300
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "License Type"
        Me.ColumnHeader4.Width = 150
        '
        'colUpdate
        '
        Me.colUpdate.Text = "Update"
        Me.colUpdate.Width = 175
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(754, 521)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(118, 28)
        Me.cmdCancel.TabIndex = 7
        Me.cmdCancel.Text = "Close"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdActivate
        '
        Me.cmdActivate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdActivate.Location = New System.Drawing.Point(609, 521)
        Me.cmdActivate.Name = "cmdActivate"
        Me.cmdActivate.Size = New System.Drawing.Size(130, 28)
        Me.cmdActivate.TabIndex = 6
        Me.cmdActivate.Text = "Activate/Deactivate"
        Me.cmdActivate.UseVisualStyleBackColor = True
        '
        'cmdOpen
        '
        Me.cmdOpen.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOpen.Location = New System.Drawing.Point(462, 521)
        Me.cmdOpen.Name = "cmdOpen"
        Me.cmdOpen.Size = New System.Drawing.Size(130, 28)
        Me.cmdOpen.TabIndex = 9
        Me.cmdOpen.Text = "Open Folder"
        Me.cmdOpen.UseVisualStyleBackColor = True
        '
        'lbLogo
        '
        Me.lbLogo.LinkArea = New System.Windows.Forms.LinkArea(56, 10)
        Me.lbLogo.Location = New System.Drawing.Point(66, 12)
        Me.lbLogo.Name = "lbLogo"
        Me.lbLogo.Size = New System.Drawing.Size(606, 48)
        Me.lbLogo.TabIndex = 12
        Me.lbLogo.Text = "FENROTOR World" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "https://apps.example" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "support@apps.example"
        Me.lbLogo.UseCompatibleTextRendering = True
        '
        'picLogo
        '
        Me.picLogo.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picLogo.InitialImage = Nothing
        Me.picLogo.Location = New System.Drawing.Point(12, 12)
        Me.picLogo.Name = "picLogo"
        Me.picLogo.Size = New System.Drawing.Size(48, 48)
        Me.picLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picLogo.TabIndex = 11
        Me.picLogo.TabStop = False
        '
        'cmdElevate
        '
        Me.cmdElevate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdElevate.Image = My.Resources.Resources.Admin
        Me.cmdElevate.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdElevate.Location = New System.Drawing.Point(179, 521)
        Me.cmdElevate.Name = "cmdElevate"
        Me.cmdElevate.Size = New System.Drawing.Size(268, 28)
        Me.cmdElevate.TabIndex = 9
        Me.cmdElevate.Text = "Admin - Elevate Licenses To All Users"
        Me.cmdElevate.UseVisualStyleBackColor = True
        '
        'pbUpdate
        '
        Me.pbUpdate.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbUpdate.Image = My.Resources.Resources.Gear
        Me.pbUpdate.Location = New System.Drawing.Point(843, 12)
        Me.pbUpdate.Name = "pbUpdate"
        Me.pbUpdate.Size = New System.Drawing.Size(29, 26)
        Me.pbUpdate.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.pbUpdate.TabIndex = 14
        Me.pbUpdate.TabStop = False
        '
        'popupmenuOptions
        '
        Me.popupmenuOptions.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ShowUpdateAvailableOnlyToolStripMenuItem, Me.UpdateNotificationToolStripMenuItem})
        Me.popupmenuOptions.Name = "popupmenuOptions"
        Me.popupmenuOptions.Size = New System.Drawing.Size(224, 48)
        '
        'ShowUpdateAvailableOnlyToolStripMenuItem
        '
        Me.ShowUpdateAvailableOnlyToolStripMenuItem.Name = "ShowUpdateAvailableOnlyToolStripMenuItem"
        Me.ShowUpdateAvailableOnlyToolStripMenuItem.Size = New System.Drawing.Size(223, 22)
        Me.ShowUpdateAvailableOnlyToolStripMenuItem.Text = "Show Update Available Only"
        '
        'UpdateNotificationToolStripMenuItem
        '
        Me.UpdateNotificationToolStripMenuItem.Name = "UpdateNotificationToolStripMenuItem"
        Me.UpdateNotificationToolStripMenuItem.Size = New System.Drawing.Size(223, 22)
        Me.UpdateNotificationToolStripMenuItem.Text = "Enable Update Notification"
        '
        'lbNote
        '
        Me.lbNote.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lbNote.AutoSize = True
        Me.lbNote.LinkArea = New System.Windows.Forms.LinkArea(0, 0)
        Me.lbNote.Location = New System.Drawing.Point(15, 530)
        Me.lbNote.Name = "lbNote"
        Me.lbNote.Size = New System.Drawing.Size(16, 13)
        Me.lbNote.TabIndex = 15
        Me.lbNote.Text = "..."
        '
        'frmActivateApps
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(884, 561)
        Me.Controls.Add(Me.lbNote)
        Me.Controls.Add(Me.pbUpdate)
        Me.Controls.Add(Me.lbLogo)
        Me.Controls.Add(Me.picLogo)
        Me.Controls.Add(Me.cmdOpen)
        Me.Controls.Add(Me.lvApps)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdActivate)
        Me.Controls.Add(Me.cmdElevate)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(900, 600)
        Me.Name = "frmActivateApps"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "FENROTOR World Apps"
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbUpdate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.popupmenuOptions.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lvApps As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdActivate As System.Windows.Forms.Button
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents cmdOpen As System.Windows.Forms.Button
    Friend WithEvents picLogo As System.Windows.Forms.PictureBox
    Friend WithEvents lbLogo As System.Windows.Forms.LinkLabel
    Friend WithEvents colUpdate As System.Windows.Forms.ColumnHeader
    Friend WithEvents cmdElevate As System.Windows.Forms.Button
    Friend WithEvents pbUpdate As System.Windows.Forms.PictureBox
    Friend WithEvents popupmenuOptions As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents UpdateNotificationToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ShowUpdateAvailableOnlyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lbNote As System.Windows.Forms.LinkLabel
End Class
End Namespace
