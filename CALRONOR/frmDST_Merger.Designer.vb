<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDST_Merger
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDST_Merger))
        Me.lvFiles = New System.Windows.Forms.ListView()
        Me.colPath = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colFileName = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colFilesize = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colOldFilesize = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdPurge = New System.Windows.Forms.Button()
        Me.cmdOpen = New System.Windows.Forms.Button()
        Me.cmdMerge = New System.Windows.Forms.Button()
        Me.cmdMergeCopy = New System.Windows.Forms.Button()
        Me.cmdDST2XML = New System.Windows.Forms.Button()
        Me.mToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdActivate = New System.Windows.Forms.Button()
        Me.cmdRemove = New System.Windows.Forms.Button()
        Me.cmdXML2DST = New System.Windows.Forms.Button()
        Me.cmdReassociate = New System.Windows.Forms.Button()
        Me.cmdBrowseFolder = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lvFiles
        '
        Me.lvFiles.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvFiles.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colPath, Me.colFileName, Me.colFilesize, Me.colOldFilesize})
        Me.lvFiles.FullRowSelect = True
        Me.lvFiles.GridLines = True
        Me.lvFiles.HideSelection = False
        Me.lvFiles.Location = New System.Drawing.Point(12, 12)
        Me.lvFiles.Name = "lvFiles"
        Me.lvFiles.Size = New System.Drawing.Size(609, 457)
        Me.lvFiles.TabIndex = 0
        Me.mToolTip.SetToolTip(Me.lvFiles, "Double click to open selected file's folder")
        Me.lvFiles.UseCompatibleStateImageBehavior = False
        Me.lvFiles.View = System.Windows.Forms.View.Details
        '
        'colPath
        '
        Me.colPath.Text = "Path"
        Me.colPath.Width = 120
        '
        'colFileName
        '
        Me.colFileName.Text = "File Name"
        Me.colFileName.Width = 250
        '
        'colFilesize
        '
        Me.colFilesize.Text = "File Size (KB)"
        Me.colFilesize.Width = 100
        '
        'colOldFilesize
        '
        Me.colOldFilesize.Text = "Old File Size (KB)"
        Me.colOldFilesize.Width = 100
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(627, 445)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(112, 24)
        Me.cmdCancel.TabIndex = 0
        Me.cmdCancel.Text = "Close"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdPurge
        '
        Me.cmdPurge.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdPurge.Location = New System.Drawing.Point(627, 130)
        Me.cmdPurge.Name = "cmdPurge"
        Me.cmdPurge.Size = New System.Drawing.Size(112, 24)
        Me.cmdPurge.TabIndex = 4
        Me.cmdPurge.Text = "Purge"
        Me.cmdPurge.UseVisualStyleBackColor = True
        '
        'cmdOpen
        '
        Me.cmdOpen.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOpen.Location = New System.Drawing.Point(627, 12)
        Me.cmdOpen.Name = "cmdOpen"
        Me.cmdOpen.Size = New System.Drawing.Size(112, 24)
        Me.cmdOpen.TabIndex = 1
        Me.cmdOpen.Text = "Browse"
        Me.cmdOpen.UseVisualStyleBackColor = True
        '
        'cmdMerge
        '
        Me.cmdMerge.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdMerge.Location = New System.Drawing.Point(627, 160)
        Me.cmdMerge.Name = "cmdMerge"
        Me.cmdMerge.Size = New System.Drawing.Size(112, 24)
        Me.cmdMerge.TabIndex = 5
        Me.cmdMerge.Text = "Merge"
        Me.cmdMerge.UseVisualStyleBackColor = True
        '
        'cmdMergeCopy
        '
        Me.cmdMergeCopy.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdMergeCopy.Enabled = False
        Me.cmdMergeCopy.Location = New System.Drawing.Point(627, 190)
        Me.cmdMergeCopy.Name = "cmdMergeCopy"
        Me.cmdMergeCopy.Size = New System.Drawing.Size(112, 24)
        Me.cmdMergeCopy.TabIndex = 6
        Me.cmdMergeCopy.Text = "Merge copy"
        Me.mToolTip.SetToolTip(Me.cmdMergeCopy, "Merge 2 DST files by copying all subsets and sheets regardless duplication")
        Me.cmdMergeCopy.UseVisualStyleBackColor = True
        Me.cmdMergeCopy.Visible = False
        '
        'cmdDST2XML
        '
        Me.cmdDST2XML.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDST2XML.Location = New System.Drawing.Point(627, 237)
        Me.cmdDST2XML.Name = "cmdDST2XML"
        Me.cmdDST2XML.Size = New System.Drawing.Size(112, 24)
        Me.cmdDST2XML.TabIndex = 7
        Me.cmdDST2XML.Text = "Convert to XML"
        Me.cmdDST2XML.UseVisualStyleBackColor = True
        '
        'cmdActivate
        '
        Me.cmdActivate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdActivate.Location = New System.Drawing.Point(627, 415)
        Me.cmdActivate.Name = "cmdActivate"
        Me.cmdActivate.Size = New System.Drawing.Size(112, 24)
        Me.cmdActivate.TabIndex = 10
        Me.cmdActivate.Text = "Activate"
        Me.cmdActivate.UseVisualStyleBackColor = True
        Me.cmdActivate.Visible = False
        '
        'cmdRemove
        '
        Me.cmdRemove.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdRemove.Location = New System.Drawing.Point(627, 73)
        Me.cmdRemove.Name = "cmdRemove"
        Me.cmdRemove.Size = New System.Drawing.Size(112, 24)
        Me.cmdRemove.TabIndex = 3
        Me.cmdRemove.Text = "Remove"
        Me.cmdRemove.UseVisualStyleBackColor = True
        '
        'cmdXML2DST
        '
        Me.cmdXML2DST.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdXML2DST.Location = New System.Drawing.Point(627, 267)
        Me.cmdXML2DST.Name = "cmdXML2DST"
        Me.cmdXML2DST.Size = New System.Drawing.Size(112, 38)
        Me.cmdXML2DST.TabIndex = 8
        Me.cmdXML2DST.Text = "Convert" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "XML to DST"
        Me.cmdXML2DST.UseVisualStyleBackColor = True
        '
        'cmdReassociate
        '
        Me.cmdReassociate.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdReassociate.Location = New System.Drawing.Point(627, 335)
        Me.cmdReassociate.Name = "cmdReassociate"
        Me.cmdReassociate.Size = New System.Drawing.Size(112, 38)
        Me.cmdReassociate.TabIndex = 9
        Me.cmdReassociate.Text = "Fix File Paths"
        Me.cmdReassociate.UseVisualStyleBackColor = True
        '
        'cmdBrowseFolder
        '
        Me.cmdBrowseFolder.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdBrowseFolder.Location = New System.Drawing.Point(627, 43)
        Me.cmdBrowseFolder.Name = "cmdBrowseFolder"
        Me.cmdBrowseFolder.Size = New System.Drawing.Size(112, 24)
        Me.cmdBrowseFolder.TabIndex = 2
        Me.cmdBrowseFolder.Text = "Browse Folder"
        Me.cmdBrowseFolder.UseVisualStyleBackColor = True
        '
        'frmDST_Merger
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(751, 481)
        Me.Controls.Add(Me.cmdBrowseFolder)
        Me.Controls.Add(Me.cmdReassociate)
        Me.Controls.Add(Me.cmdXML2DST)
        Me.Controls.Add(Me.cmdRemove)
        Me.Controls.Add(Me.cmdActivate)
        Me.Controls.Add(Me.cmdDST2XML)
        Me.Controls.Add(Me.cmdMergeCopy)
        Me.Controls.Add(Me.cmdMerge)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdPurge)
        Me.Controls.Add(Me.cmdOpen)
        Me.Controls.Add(Me.lvFiles)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(600, 520)
        Me.Name = "frmDST_Merger"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "FENROTOR DST Tool"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lvFiles As System.Windows.Forms.ListView
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdPurge As System.Windows.Forms.Button
    Friend WithEvents cmdOpen As System.Windows.Forms.Button
    Friend WithEvents colPath As System.Windows.Forms.ColumnHeader
    Friend WithEvents colFilesize As System.Windows.Forms.ColumnHeader
    Friend WithEvents colOldFilesize As System.Windows.Forms.ColumnHeader
    Friend WithEvents colFileName As System.Windows.Forms.ColumnHeader
    Friend WithEvents cmdMerge As System.Windows.Forms.Button
    Friend WithEvents cmdMergeCopy As System.Windows.Forms.Button
    Friend WithEvents mToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents cmdDST2XML As System.Windows.Forms.Button
    Friend WithEvents cmdActivate As System.Windows.Forms.Button
    Friend WithEvents cmdRemove As System.Windows.Forms.Button
    Friend WithEvents cmdXML2DST As System.Windows.Forms.Button
    Friend WithEvents cmdReassociate As System.Windows.Forms.Button
    Friend WithEvents cmdBrowseFolder As System.Windows.Forms.Button

End Class
