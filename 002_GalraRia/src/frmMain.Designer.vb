<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Me.picLogo = New System.Windows.Forms.PictureBox()
        Me.btnAddFiles = New System.Windows.Forms.Button()
        Me.btnRemoteUpload = New System.Windows.Forms.Button()
        Me.btnStartUpload = New System.Windows.Forms.Button()
        Me.btnClearList = New System.Windows.Forms.Button()
        Me.btnExportLinks = New System.Windows.Forms.Button()
        Me.lvUpload = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader5 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'picLogo
        '
        Me.picLogo.Image = Global.GalraRia.My.Resources.Resources.Logo_in_app
        Me.picLogo.Location = New System.Drawing.Point(12, 12)
        Me.picLogo.Name = "picLogo"
        Me.picLogo.Size = New System.Drawing.Size(200, 60)
        Me.picLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picLogo.TabIndex = 0
        Me.picLogo.TabStop = False
        '
        'btnAddFiles
        '
        Me.btnAddFiles.Image = Global.GalraRia.My.Resources.Resources.Add_Files
        Me.btnAddFiles.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnAddFiles.Location = New System.Drawing.Point(12, 82)
        Me.btnAddFiles.Name = "btnAddFiles"
        Me.btnAddFiles.Size = New System.Drawing.Size(130, 32)
        Me.btnAddFiles.TabIndex = 1
        Me.btnAddFiles.Text = "Add Files"
        Me.btnAddFiles.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnAddFiles.UseVisualStyleBackColor = True
        '
        'btnRemoteUpload
        '
        Me.btnRemoteUpload.Image = Global.GalraRia.My.Resources.Resources.Remote_Upload
        Me.btnRemoteUpload.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnRemoteUpload.Location = New System.Drawing.Point(148, 82)
        Me.btnRemoteUpload.Name = "btnRemoteUpload"
        Me.btnRemoteUpload.Size = New System.Drawing.Size(130, 32)
        Me.btnRemoteUpload.TabIndex = 2
        Me.btnRemoteUpload.Text = "Remote Upload"
        Me.btnRemoteUpload.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnRemoteUpload.UseVisualStyleBackColor = True
        '
        'btnStartUpload
        '
        Me.btnStartUpload.Image = Global.GalraRia.My.Resources.Resources.Start_Upload
        Me.btnStartUpload.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnStartUpload.Location = New System.Drawing.Point(284, 82)
        Me.btnStartUpload.Name = "btnStartUpload"
        Me.btnStartUpload.Size = New System.Drawing.Size(130, 32)
        Me.btnStartUpload.TabIndex = 3
        Me.btnStartUpload.Text = "Start Upload"
        Me.btnStartUpload.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnStartUpload.UseVisualStyleBackColor = True
        '
        'btnClearList
        '
        Me.btnClearList.Image = Global.GalraRia.My.Resources.Resources.Clear_Upload_List
        Me.btnClearList.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnClearList.Location = New System.Drawing.Point(420, 82)
        Me.btnClearList.Name = "btnClearList"
        Me.btnClearList.Size = New System.Drawing.Size(150, 32)
        Me.btnClearList.TabIndex = 4
        Me.btnClearList.Text = "Clear Upload List"
        Me.btnClearList.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnClearList.UseVisualStyleBackColor = True
        '
        'btnExportLinks
        '
        Me.btnExportLinks.Image = Global.GalraRia.My.Resources.Resources.Export_Links
        Me.btnExportLinks.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnExportLinks.Location = New System.Drawing.Point(576, 82)
        Me.btnExportLinks.Name = "btnExportLinks"
        Me.btnExportLinks.Size = New System.Drawing.Size(130, 32)
        Me.btnExportLinks.TabIndex = 5
        Me.btnExportLinks.Text = "Export Links"
        Me.btnExportLinks.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnExportLinks.UseVisualStyleBackColor = True
        '
        'lvUpload
        '
        Me.lvUpload.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvUpload.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader4, Me.ColumnHeader5})
        Me.lvUpload.FullRowSelect = True
        Me.lvUpload.GridLines = True
        Me.lvUpload.Location = New System.Drawing.Point(12, 120)
        Me.lvUpload.Name = "lvUpload"
        Me.lvUpload.Size = New System.Drawing.Size(694, 260)
        Me.lvUpload.TabIndex = 6
        Me.lvUpload.UseCompatibleStateImageBehavior = False
        Me.lvUpload.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "File"
        Me.ColumnHeader1.Width = 220
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Status"
        Me.ColumnHeader2.Width = 170
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Progress"
        Me.ColumnHeader3.Width = 60
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "Speed"
        Me.ColumnHeader4.Width = 80
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Text = "Link"
        Me.ColumnHeader5.Width = 160
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(718, 392)
        Me.Controls.Add(Me.lvUpload)
        Me.Controls.Add(Me.btnExportLinks)
        Me.Controls.Add(Me.btnClearList)
        Me.Controls.Add(Me.btnStartUpload)
        Me.Controls.Add(Me.btnRemoteUpload)
        Me.Controls.Add(Me.btnAddFiles)
        Me.Controls.Add(Me.picLogo)
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Uploader"
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picLogo As System.Windows.Forms.PictureBox
    Friend WithEvents btnAddFiles As System.Windows.Forms.Button
    Friend WithEvents btnRemoteUpload As System.Windows.Forms.Button
    Friend WithEvents btnStartUpload As System.Windows.Forms.Button
    Friend WithEvents btnClearList As System.Windows.Forms.Button
    Friend WithEvents btnExportLinks As System.Windows.Forms.Button
    Friend WithEvents lvUpload As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
End Class
