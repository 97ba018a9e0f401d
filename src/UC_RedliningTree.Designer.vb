<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UC_RedliningTree
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UC_RedliningTree))
        Me.uc_Markup = New Markup.Core.ucMarkupTree()
        Me.cmdReload = New System.Windows.Forms.Button()
        Me.CMD_Erase_Markups = New System.Windows.Forms.Button()
        Me.chk_ZoomOnSelect = New System.Windows.Forms.CheckBox()
        Me.cmdSchoCloudDocs = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'uc_Markup
        '
        Me.uc_Markup.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.uc_Markup.ElementChangeNodeContextMenu = Nothing
        Me.uc_Markup.ElementNewItemNodeContextMenu = Nothing
        Me.uc_Markup.ElementNodeContextMenu = Nothing
        Me.uc_Markup.FolderChangeNodeContextMenu = Nothing
        Me.uc_Markup.FolderNodeContextMenu = Nothing
        Me.uc_Markup.HeaderNodeContextMenu = Nothing
        Me.uc_Markup.LayerNodeContextMenu = Nothing
        Me.uc_Markup.Location = New System.Drawing.Point(3, 3)
        Me.uc_Markup.Name = "uc_Markup"
        Me.uc_Markup.ShowCloudSyncButton = False
        Me.uc_Markup.Size = New System.Drawing.Size(351, 419)
        Me.uc_Markup.TabIndex = 0
        '
        'cmdReload
        '
        Me.cmdReload.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdReload.Location = New System.Drawing.Point(279, 428)
        Me.cmdReload.Name = "cmdReload"
        Me.cmdReload.Size = New System.Drawing.Size(75, 23)
        Me.cmdReload.TabIndex = 1
        Me.cmdReload.Text = "Aktualisieren"
        Me.cmdReload.UseVisualStyleBackColor = True
        '
        'CMD_Erase_Markups
        '
        Me.CMD_Erase_Markups.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CMD_Erase_Markups.BackColor = System.Drawing.SystemColors.Control
        Me.CMD_Erase_Markups.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_Erase_Markups.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_Erase_Markups.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_Erase_Markups.Image = CType(resources.GetObject("CMD_Erase_Markups.Image"), System.Drawing.Image)
        Me.CMD_Erase_Markups.Location = New System.Drawing.Point(3, 426)
        Me.CMD_Erase_Markups.Margin = New System.Windows.Forms.Padding(1)
        Me.CMD_Erase_Markups.Name = "CMD_Erase_Markups"
        Me.CMD_Erase_Markups.Size = New System.Drawing.Size(24, 22)
        Me.CMD_Erase_Markups.TabIndex = 26
        Me.CMD_Erase_Markups.UseVisualStyleBackColor = False
        '
        'chk_ZoomOnSelect
        '
        Me.chk_ZoomOnSelect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chk_ZoomOnSelect.AutoSize = True
        Me.chk_ZoomOnSelect.Checked = My.MySettings.Default.as_ZoomOnSelect
        Me.chk_ZoomOnSelect.DataBindings.Add(New System.Windows.Forms.Binding("Checked", My.MySettings.Default, "as_ZoomOnSelect", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.chk_ZoomOnSelect.Location = New System.Drawing.Point(32, 429)
        Me.chk_ZoomOnSelect.Name = "chk_ZoomOnSelect"
        Me.chk_ZoomOnSelect.Size = New System.Drawing.Size(123, 17)
        Me.chk_ZoomOnSelect.TabIndex = 27
        Me.chk_ZoomOnSelect.Text = "Automatischer Zoom"
        Me.chk_ZoomOnSelect.UseVisualStyleBackColor = True
        '
        'cmdSchoCloudDocs
        '
        Me.cmdSchoCloudDocs.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSchoCloudDocs.BackgroundImage = CType(resources.GetObject("cmdSchoCloudDocs.BackgroundImage"), System.Drawing.Image)
        Me.cmdSchoCloudDocs.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.cmdSchoCloudDocs.Location = New System.Drawing.Point(279, 5)
        Me.cmdSchoCloudDocs.Name = "cmdSchoCloudDocs"
        Me.cmdSchoCloudDocs.Size = New System.Drawing.Size(30, 30)
        Me.cmdSchoCloudDocs.TabIndex = 28
        Me.cmdSchoCloudDocs.UseVisualStyleBackColor = True
        '
        'UC_RedliningTree
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.cmdSchoCloudDocs)
        Me.Controls.Add(Me.chk_ZoomOnSelect)
        Me.Controls.Add(Me.CMD_Erase_Markups)
        Me.Controls.Add(Me.cmdReload)
        Me.Controls.Add(Me.uc_Markup)
        Me.Name = "UC_RedliningTree"
        Me.Size = New System.Drawing.Size(357, 462)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents uc_Markup As Markup.Core.ucMarkupTree
    Friend WithEvents cmdReload As Button
    Friend WithEvents CMD_Erase_Markups As Button
    Friend WithEvents chk_ZoomOnSelect As CheckBox
    Friend WithEvents cmdSchoCloudDocs As Button
End Class
