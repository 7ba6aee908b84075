<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Norvaria_Check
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Norvaria_Check))
        Me.PanelLeft = New System.Windows.Forms.Panel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnPDF = New System.Windows.Forms.Button()
        Me.btnView = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.lblSellerSignInfo = New System.Windows.Forms.Label()
        Me.lblSellerSignRaw = New System.Windows.Forms.LinkLabel()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblSignSellerStatus = New System.Windows.Forms.Label()
        Me.GroupBoxBuyerSign2 = New System.Windows.Forms.GroupBox()
        Me.lblBuyerSignInfo = New System.Windows.Forms.Label()
        Me.lblBuyerSignRaw = New System.Windows.Forms.LinkLabel()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.lblSignBuyerStatus = New System.Windows.Forms.Label()
        Me.GroupBoxBuyerSign1 = New System.Windows.Forms.GroupBox()
        Me.PanelBuyerSignCtn = New System.Windows.Forms.Panel()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.PanelTitle = New System.Windows.Forms.Panel()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.LblSystemName = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.PanelMidFull = New System.Windows.Forms.Panel()
        Me.webViewer = New System.Windows.Forms.WebBrowser()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.PanelLeft.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBoxBuyerSign2.SuspendLayout()
        Me.GroupBoxBuyerSign1.SuspendLayout()
        Me.PanelBuyerSignCtn.SuspendLayout()
        Me.PanelTitle.SuspendLayout()
        Me.PanelMidFull.SuspendLayout()
        Me.SuspendLayout()
        '
        'PanelLeft
        '
        Me.PanelLeft.BackColor = System.Drawing.SystemColors.InactiveBorder
        Me.PanelLeft.Controls.Add(Me.Panel1)
        Me.PanelLeft.Controls.Add(Me.GroupBox2)
        Me.PanelLeft.Controls.Add(Me.GroupBoxBuyerSign2)
        Me.PanelLeft.Controls.Add(Me.GroupBoxBuyerSign1)
        Me.PanelLeft.Dock = System.Windows.Forms.DockStyle.Left
        Me.PanelLeft.Location = New System.Drawing.Point(0, 70)
        Me.PanelLeft.Name = "PanelLeft"
        Me.PanelLeft.Size = New System.Drawing.Size(298, 631)
        Me.PanelLeft.TabIndex = 0
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.InactiveBorder
        Me.Panel1.Controls.Add(Me.btnCancel)
        Me.Panel1.Controls.Add(Me.btnPDF)
        Me.Panel1.Controls.Add(Me.btnView)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 579)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(298, 52)
        Me.Panel1.TabIndex = 18
        '
        'btnCancel
        '
        Me.btnCancel.BackColor = System.Drawing.Color.DarkCyan
        Me.btnCancel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnCancel.Dock = System.Windows.Forms.DockStyle.Left
        Me.btnCancel.FlatAppearance.BorderColor = System.Drawing.SystemColors.InactiveBorder
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.btnCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCancel.Location = New System.Drawing.Point(220, 0)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(78, 52)
        Me.btnCancel.TabIndex = 16
        Me.btnCancel.Text = "ĐÓNG"
        Me.btnCancel.UseVisualStyleBackColor = False
        '
        'btnPDF
        '
        Me.btnPDF.BackColor = System.Drawing.Color.DarkCyan
        Me.btnPDF.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnPDF.Dock = System.Windows.Forms.DockStyle.Left
        Me.btnPDF.FlatAppearance.BorderColor = System.Drawing.SystemColors.InactiveBorder
        Me.btnPDF.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnPDF.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPDF.ForeColor = System.Drawing.Color.White
        Me.btnPDF.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnPDF.Location = New System.Drawing.Point(120, 0)
        Me.btnPDF.Name = "btnPDF"
        Me.btnPDF.Size = New System.Drawing.Size(100, 52)
        Me.btnPDF.TabIndex = 19
        Me.btnPDF.Text = "PDF"
        Me.ToolTip1.SetToolTip(Me.btnPDF, "Lưu file PDF")
        Me.btnPDF.UseVisualStyleBackColor = False
        '
        'btnView
        '
        Me.btnView.BackColor = System.Drawing.Color.DarkCyan
        Me.btnView.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnView.Dock = System.Windows.Forms.DockStyle.Left
        Me.btnView.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnView.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnView.ForeColor = System.Drawing.Color.White
        Me.btnView.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnView.Location = New System.Drawing.Point(0, 0)
        Me.btnView.Name = "btnView"
        Me.btnView.Size = New System.Drawing.Size(120, 52)
        Me.btnView.TabIndex = 7
        Me.btnView.Text = "CHỌN FILE"
        Me.btnView.UseVisualStyleBackColor = False
        '
        'GroupBox2
        '
        Me.GroupBox2.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox2.Controls.Add(Me.lblSellerSignInfo)
        Me.GroupBox2.Controls.Add(Me.lblSellerSignRaw)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.lblSignSellerStatus)
        Me.GroupBox2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.25!, System.Drawing.FontStyle.Bold)
        Me.GroupBox2.Location = New System.Drawing.Point(16, 5)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(264, 255)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Chữ ký số BÊN BÁN"
        '
        'lblSellerSignInfo
        '
        Me.lblSellerSignInfo.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSellerSignInfo.BackColor = System.Drawing.Color.White
        Me.lblSellerSignInfo.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblSellerSignInfo.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.lblSellerSignInfo.Location = New System.Drawing.Point(15, 76)
        Me.lblSellerSignInfo.Name = "lblSellerSignInfo"
        Me.lblSellerSignInfo.Size = New System.Drawing.Size(234, 162)
        Me.lblSellerSignInfo.TabIndex = 4
        Me.lblSellerSignInfo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblSellerSignRaw
        '
        Me.lblSellerSignRaw.AutoSize = True
        Me.lblSellerSignRaw.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblSellerSignRaw.Location = New System.Drawing.Point(210, 59)
        Me.lblSellerSignRaw.Name = "lblSellerSignRaw"
        Me.lblSellerSignRaw.Size = New System.Drawing.Size(39, 13)
        Me.lblSellerSignRaw.TabIndex = 3
        Me.lblSellerSignRaw.TabStop = True
        Me.lblSellerSignRaw.Text = "Chi tiết"
        Me.lblSellerSignRaw.Visible = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Label3.Location = New System.Drawing.Point(13, 56)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(55, 16)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Ký bởi:"
        '
        'lblSignSellerStatus
        '
        Me.lblSignSellerStatus.BackColor = System.Drawing.Color.White
        Me.lblSignSellerStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblSignSellerStatus.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.lblSignSellerStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.25!, System.Drawing.FontStyle.Bold)
        Me.lblSignSellerStatus.Location = New System.Drawing.Point(15, 22)
        Me.lblSignSellerStatus.Name = "lblSignSellerStatus"
        Me.lblSignSellerStatus.Size = New System.Drawing.Size(234, 25)
        Me.lblSignSellerStatus.TabIndex = 0
        Me.lblSignSellerStatus.Text = "---"
        Me.lblSignSellerStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'GroupBoxBuyerSign2
        '
        Me.GroupBoxBuyerSign2.BackColor = System.Drawing.SystemColors.InactiveBorder
        Me.GroupBoxBuyerSign2.Controls.Add(Me.lblBuyerSignInfo)
        Me.GroupBoxBuyerSign2.Controls.Add(Me.lblBuyerSignRaw)
        Me.GroupBoxBuyerSign2.Controls.Add(Me.Label7)
        Me.GroupBoxBuyerSign2.Controls.Add(Me.lblSignBuyerStatus)
        Me.GroupBoxBuyerSign2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.25!, System.Drawing.FontStyle.Bold)
        Me.GroupBoxBuyerSign2.Location = New System.Drawing.Point(16, 265)
        Me.GroupBoxBuyerSign2.Name = "GroupBoxBuyerSign2"
        Me.GroupBoxBuyerSign2.Size = New System.Drawing.Size(264, 301)
        Me.GroupBoxBuyerSign2.TabIndex = 5
        Me.GroupBoxBuyerSign2.TabStop = False
        Me.GroupBoxBuyerSign2.Text = "Chữ ký số BÊN MUA"
        '
        'lblBuyerSignInfo
        '
        Me.lblBuyerSignInfo.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblBuyerSignInfo.BackColor = System.Drawing.Color.White
        Me.lblBuyerSignInfo.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblBuyerSignInfo.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.lblBuyerSignInfo.Location = New System.Drawing.Point(12, 76)
        Me.lblBuyerSignInfo.Name = "lblBuyerSignInfo"
        Me.lblBuyerSignInfo.Size = New System.Drawing.Size(234, 207)
        Me.lblBuyerSignInfo.TabIndex = 4
        Me.lblBuyerSignInfo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblBuyerSignRaw
        '
        Me.lblBuyerSignRaw.AutoSize = True
        Me.lblBuyerSignRaw.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblBuyerSignRaw.Location = New System.Drawing.Point(207, 60)
        Me.lblBuyerSignRaw.Name = "lblBuyerSignRaw"
        Me.lblBuyerSignRaw.Size = New System.Drawing.Size(39, 13)
        Me.lblBuyerSignRaw.TabIndex = 3
        Me.lblBuyerSignRaw.TabStop = True
        Me.lblBuyerSignRaw.Text = "Chi tiết"
        Me.lblBuyerSignRaw.Visible = False
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Label7.Location = New System.Drawing.Point(10, 56)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(55, 16)
        Me.Label7.TabIndex = 1
        Me.Label7.Text = "Ký bởi:"
        '
        'lblSignBuyerStatus
        '
        Me.lblSignBuyerStatus.BackColor = System.Drawing.Color.White
        Me.lblSignBuyerStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblSignBuyerStatus.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.lblSignBuyerStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.25!, System.Drawing.FontStyle.Bold)
        Me.lblSignBuyerStatus.Location = New System.Drawing.Point(12, 22)
        Me.lblSignBuyerStatus.Name = "lblSignBuyerStatus"
        Me.lblSignBuyerStatus.Size = New System.Drawing.Size(234, 25)
        Me.lblSignBuyerStatus.TabIndex = 0
        Me.lblSignBuyerStatus.Text = "---"
        Me.lblSignBuyerStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'GroupBoxBuyerSign1
        '
        Me.GroupBoxBuyerSign1.BackColor = System.Drawing.SystemColors.InactiveBorder
        Me.GroupBoxBuyerSign1.Controls.Add(Me.PanelBuyerSignCtn)
        Me.GroupBoxBuyerSign1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.25!, System.Drawing.FontStyle.Bold)
        Me.GroupBoxBuyerSign1.Location = New System.Drawing.Point(16, 265)
        Me.GroupBoxBuyerSign1.Name = "GroupBoxBuyerSign1"
        Me.GroupBoxBuyerSign1.Size = New System.Drawing.Size(264, 253)
        Me.GroupBoxBuyerSign1.TabIndex = 0
        Me.GroupBoxBuyerSign1.TabStop = False
        Me.GroupBoxBuyerSign1.Text = "Chữ ký số BÊN MUA"
        '
        'PanelBuyerSignCtn
        '
        Me.PanelBuyerSignCtn.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PanelBuyerSignCtn.BackColor = System.Drawing.Color.White
        Me.PanelBuyerSignCtn.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.PanelBuyerSignCtn.Controls.Add(Me.Label4)
        Me.PanelBuyerSignCtn.Location = New System.Drawing.Point(15, 29)
        Me.PanelBuyerSignCtn.Name = "PanelBuyerSignCtn"
        Me.PanelBuyerSignCtn.Size = New System.Drawing.Size(234, 196)
        Me.PanelBuyerSignCtn.TabIndex = 0
        '
        'Label4
        '
        Me.Label4.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label4.AutoSize = True
        Me.Label4.ForeColor = System.Drawing.Color.Brown
        Me.Label4.Location = New System.Drawing.Point(40, 94)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(145, 16)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "CHƯA KÝ HÓA ĐƠN"
        '
        'PanelTitle
        '
        Me.PanelTitle.BackColor = System.Drawing.SystemColors.InactiveBorder
        Me.PanelTitle.Controls.Add(Me.Label5)
        Me.PanelTitle.Controls.Add(Me.LblSystemName)
        Me.PanelTitle.Controls.Add(Me.Label1)
        Me.PanelTitle.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelTitle.Location = New System.Drawing.Point(0, 0)
        Me.PanelTitle.Name = "PanelTitle"
        Me.PanelTitle.Size = New System.Drawing.Size(998, 70)
        Me.PanelTitle.TabIndex = 0
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.25!)
        Me.Label5.ForeColor = System.Drawing.Color.Navy
        Me.Label5.Location = New System.Drawing.Point(15, 39)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(99, 17)
        Me.Label5.TabIndex = 4
        Me.Label5.Text = "Cung cấp bởi: "
        '
        'LblSystemName
        '
        Me.LblSystemName.AutoSize = True
        Me.LblSystemName.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.25!, System.Drawing.FontStyle.Bold)
        Me.LblSystemName.ForeColor = System.Drawing.Color.Navy
        Me.LblSystemName.Location = New System.Drawing.Point(111, 39)
        Me.LblSystemName.Name = "LblSystemName"
        Me.LblSystemName.Size = New System.Drawing.Size(643, 17)
        Me.LblSystemName.TabIndex = 1
        Me.LblSystemName.Text = "Hệ thống Phát hành HĐĐT WELMENO BOSEVAT - Công ty TNHH TMDV trực tuyến WELMENO"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Label1.ForeColor = System.Drawing.Color.Navy
        Me.Label1.Location = New System.Drawing.Point(12, 11)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(475, 20)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "TIỆN ÍCH XEM HÓA ĐƠN ĐIỆN TỬ / HỢP ĐỒNG ĐIỆN TỬ"
        '
        'PanelMidFull
        '
        Me.PanelMidFull.BackColor = System.Drawing.Color.White
        Me.PanelMidFull.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.PanelMidFull.Controls.Add(Me.webViewer)
        Me.PanelMidFull.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelMidFull.Location = New System.Drawing.Point(298, 70)
        Me.PanelMidFull.Name = "PanelMidFull"
        Me.PanelMidFull.Size = New System.Drawing.Size(700, 631)
        Me.PanelMidFull.TabIndex = 1
        '
        'webViewer
        '
        Me.webViewer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webViewer.Location = New System.Drawing.Point(0, 0)
        Me.webViewer.Margin = New System.Windows.Forms.Padding(10)
        Me.webViewer.MinimumSize = New System.Drawing.Size(20, 20)
        Me.webViewer.Name = "webViewer"
        Me.webViewer.Size = New System.Drawing.Size(696, 627)
        Me.webViewer.TabIndex = 0
        '
        'Norvaria_Check
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(998, 701)
        Me.Controls.Add(Me.PanelMidFull)
        Me.Controls.Add(Me.PanelLeft)
        Me.Controls.Add(Me.PanelTitle)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.25!)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Norvaria_Check"
        Me.Text = "Welmeno Invoice Viewer"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.PanelLeft.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBoxBuyerSign2.ResumeLayout(False)
        Me.GroupBoxBuyerSign2.PerformLayout()
        Me.GroupBoxBuyerSign1.ResumeLayout(False)
        Me.PanelBuyerSignCtn.ResumeLayout(False)
        Me.PanelBuyerSignCtn.PerformLayout()
        Me.PanelTitle.ResumeLayout(False)
        Me.PanelTitle.PerformLayout()
        Me.PanelMidFull.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PanelLeft As System.Windows.Forms.Panel
    Friend WithEvents PanelMidFull As System.Windows.Forms.Panel
    Friend WithEvents PanelTitle As System.Windows.Forms.Panel
    Friend WithEvents LblSystemName As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents btnView As System.Windows.Forms.Button
    Friend WithEvents webViewer As System.Windows.Forms.WebBrowser
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBoxBuyerSign1 As System.Windows.Forms.GroupBox
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblSignSellerStatus As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents PanelBuyerSignCtn As System.Windows.Forms.Panel
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents btnPDF As System.Windows.Forms.Button
    Friend WithEvents lblSellerSignInfo As System.Windows.Forms.Label
    Friend WithEvents GroupBoxBuyerSign2 As System.Windows.Forms.GroupBox
    Friend WithEvents lblBuyerSignInfo As System.Windows.Forms.Label
    Friend WithEvents lblBuyerSignRaw As System.Windows.Forms.LinkLabel
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents lblSignBuyerStatus As System.Windows.Forms.Label
    Friend WithEvents lblSellerSignRaw As System.Windows.Forms.LinkLabel
End Class
