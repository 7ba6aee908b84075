<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Norvaria_DownloadInvFiles_T3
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
        Me.bgwDownloadFiles = New System.ComponentModel.BackgroundWorker()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.lblTh1 = New System.Windows.Forms.Label()
        Me.lblTh2 = New System.Windows.Forms.Label()
        Me.ProgressBar2 = New System.Windows.Forms.ProgressBar()
        Me.lblTh3 = New System.Windows.Forms.Label()
        Me.ProgressBar3 = New System.Windows.Forms.ProgressBar()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'bgwDownloadFiles
        '
        Me.bgwDownloadFiles.WorkerReportsProgress = True
        Me.bgwDownloadFiles.WorkerSupportsCancellation = True
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.Location = New System.Drawing.Point(12, 17)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(338, 16)
        Me.lblTitle.TabIndex = 3
        Me.lblTitle.Text = "HÓA ĐƠN ĐANG ĐƯỢC TẢI XUỐNG, VUI LÒNG CHỜ ..."
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(11, 59)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(411, 10)
        Me.ProgressBar1.TabIndex = 4
        '
        'lblTh1
        '
        Me.lblTh1.AutoSize = True
        Me.lblTh1.Location = New System.Drawing.Point(11, 74)
        Me.lblTh1.Name = "lblTh1"
        Me.lblTh1.Size = New System.Drawing.Size(162, 13)
        Me.lblTh1.TabIndex = 5
        Me.lblTh1.Text = "Đang tải hóa đơn --  (còn lại --/--)"
        '
        'lblTh2
        '
        Me.lblTh2.AutoSize = True
        Me.lblTh2.Location = New System.Drawing.Point(11, 118)
        Me.lblTh2.Name = "lblTh2"
        Me.lblTh2.Size = New System.Drawing.Size(162, 13)
        Me.lblTh2.TabIndex = 7
        Me.lblTh2.Text = "Đang tải hóa đơn --  (còn lại --/--)"
        '
        'ProgressBar2
        '
        Me.ProgressBar2.Location = New System.Drawing.Point(11, 103)
        Me.ProgressBar2.Name = "ProgressBar2"
        Me.ProgressBar2.Size = New System.Drawing.Size(411, 10)
        Me.ProgressBar2.TabIndex = 6
        '
        'lblTh3
        '
        Me.lblTh3.AutoSize = True
        Me.lblTh3.Location = New System.Drawing.Point(11, 164)
        Me.lblTh3.Name = "lblTh3"
        Me.lblTh3.Size = New System.Drawing.Size(162, 13)
        Me.lblTh3.TabIndex = 9
        Me.lblTh3.Text = "Đang tải hóa đơn --  (còn lại --/--)"
        '
        'ProgressBar3
        '
        Me.ProgressBar3.Location = New System.Drawing.Point(11, 149)
        Me.ProgressBar3.Name = "ProgressBar3"
        Me.ProgressBar3.Size = New System.Drawing.Size(411, 10)
        Me.ProgressBar3.TabIndex = 8
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(369, 17)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(52, 23)
        Me.Button1.TabIndex = 10
        Me.Button1.Text = "Button1"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Norvaria_DownloadInvFiles_T3
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(438, 204)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.lblTh3)
        Me.Controls.Add(Me.ProgressBar3)
        Me.Controls.Add(Me.lblTh2)
        Me.Controls.Add(Me.ProgressBar2)
        Me.Controls.Add(Me.lblTh1)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.lblTitle)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "Norvaria_DownloadInvFiles_T3"
        Me.Text = "DOWNLOAD INVOICE FILES"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents bgwDownloadFiles As System.ComponentModel.BackgroundWorker
    Friend WithEvents lblTitle As Label
    Friend WithEvents ProgressBar1 As ProgressBar
    Friend WithEvents lblTh1 As Label
    Friend WithEvents lblTh2 As Label
    Friend WithEvents ProgressBar2 As ProgressBar
    Friend WithEvents lblTh3 As Label
    Friend WithEvents ProgressBar3 As ProgressBar
    Friend WithEvents Button1 As Button
End Class
