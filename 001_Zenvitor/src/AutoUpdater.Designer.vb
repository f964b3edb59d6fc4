<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AutoUpdater
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.progressbarDownloading = New System.Windows.Forms.ProgressBar()
        Me.lblDownloading = New System.Windows.Forms.Label()
        Me.picImage = New System.Windows.Forms.PictureBox()
        Me.buttonCancel = New System.Windows.Forms.Button()
        Me.lblDownloadStatus = New System.Windows.Forms.Label()
        Me.webBrowser = New System.Windows.Forms.WebBrowser()
        CType(Me.picImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'progressbarDownloading
        '
        Me.progressbarDownloading.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.progressbarDownloading.Location = New System.Drawing.Point(20, 94)
        Me.progressbarDownloading.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.progressbarDownloading.MarqueeAnimationSpeed = 5
        Me.progressbarDownloading.Name = "progressbarDownloading"
        Me.progressbarDownloading.Size = New System.Drawing.Size(546, 23)
        Me.progressbarDownloading.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.progressbarDownloading.TabIndex = 14
        '
        'lblDownloading
        '
        Me.lblDownloading.AutoSize = True
        Me.lblDownloading.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lblDownloading.Location = New System.Drawing.Point(86, 35)
        Me.lblDownloading.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblDownloading.Name = "lblDownloading"
        Me.lblDownloading.Size = New System.Drawing.Size(188, 20)
        Me.lblDownloading.TabIndex = 13
        Me.lblDownloading.Text = "Downloading update..."
        '
        'picImage
        '
        Me.picImage.Image = Global.Zenvitor.My.Resources.Resources.update
        Me.picImage.Location = New System.Drawing.Point(20, 14)
        Me.picImage.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.picImage.Name = "picImage"
        Me.picImage.Size = New System.Drawing.Size(60, 64)
        Me.picImage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picImage.TabIndex = 16
        Me.picImage.TabStop = False
        '
        'buttonCancel
        '
        Me.buttonCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.buttonCancel.AutoSize = True
        Me.buttonCancel.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.buttonCancel.Location = New System.Drawing.Point(462, 136)
        Me.buttonCancel.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.buttonCancel.Name = "buttonCancel"
        Me.buttonCancel.Size = New System.Drawing.Size(112, 28)
        Me.buttonCancel.TabIndex = 15
        Me.buttonCancel.Text = "Cancel"
        Me.buttonCancel.UseVisualStyleBackColor = True
        '
        'lblDownloadStatus
        '
        Me.lblDownloadStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblDownloadStatus.AutoSize = True
        Me.lblDownloadStatus.BackColor = System.Drawing.Color.Transparent
        Me.lblDownloadStatus.Location = New System.Drawing.Point(20, 136)
        Me.lblDownloadStatus.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblDownloadStatus.Name = "lblDownloadStatus"
        Me.lblDownloadStatus.Size = New System.Drawing.Size(136, 13)
        Me.lblDownloadStatus.TabIndex = 17
        Me.lblDownloadStatus.Text = "1.1 MB / 24.3 MB (10.22%)"
        '
        'webBrowser
        '
        Me.webBrowser.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.webBrowser.IsWebBrowserContextMenuEnabled = False
        Me.webBrowser.Location = New System.Drawing.Point(22, 128)
        Me.webBrowser.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.webBrowser.MinimumSize = New System.Drawing.Size(22, 23)
        Me.webBrowser.Name = "webBrowser"
        Me.webBrowser.ScriptErrorsSuppressed = True
        Me.webBrowser.Size = New System.Drawing.Size(546, 23)
        Me.webBrowser.TabIndex = 18
        Me.webBrowser.WebBrowserShortcutsEnabled = False
        '
        'AutoUpdater
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(586, 174)
        Me.Controls.Add(Me.lblDownloadStatus)
        Me.Controls.Add(Me.buttonCancel)
        Me.Controls.Add(Me.webBrowser)
        Me.Controls.Add(Me.picImage)
        Me.Controls.Add(Me.progressbarDownloading)
        Me.Controls.Add(Me.lblDownloading)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Software Update"
        Me.TopMost = True
        CType(Me.picImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents buttonCancel As System.Windows.Forms.Button
    Friend WithEvents progressbarDownloading As System.Windows.Forms.ProgressBar
    Friend WithEvents lblDownloading As System.Windows.Forms.Label
    Friend WithEvents picImage As PictureBox
    Friend WithEvents lblDownloadStatus As Label
    Private WithEvents webBrowser As WebBrowser
End Class
