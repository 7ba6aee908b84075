<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Frm_SignPdf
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
        Me.webViewer = New System.Windows.Forms.WebBrowser()
        Me.PanelBottom = New System.Windows.Forms.Panel()
        Me.txtSignIcon = New System.Windows.Forms.TextBox()
        Me.numHeight = New System.Windows.Forms.NumericUpDown()
        Me.numWidth = New System.Windows.Forms.NumericUpDown()
        Me.txtScale = New System.Windows.Forms.TextBox()
        Me.btnSign_Ex1 = New System.Windows.Forms.Button()
        Me.numFontSize = New System.Windows.Forms.NumericUpDown()
        Me.txtPosition = New System.Windows.Forms.TextBox()
        Me.btnSign = New System.Windows.Forms.Button()
        Me.btnOpenFile = New System.Windows.Forms.Button()
        Me.chkReuseSignedFile = New System.Windows.Forms.CheckBox()
        Me.txtSignName = New System.Windows.Forms.TextBox()
        Me.PanelBottom.SuspendLayout()
        CType(Me.numHeight, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numWidth, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numFontSize, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'webViewer
        '
        Me.webViewer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webViewer.Location = New System.Drawing.Point(0, 0)
        Me.webViewer.MinimumSize = New System.Drawing.Size(20, 20)
        Me.webViewer.Name = "webViewer"
        Me.webViewer.Size = New System.Drawing.Size(898, 359)
        Me.webViewer.TabIndex = 0
        '
        'PanelBottom
        '
        Me.PanelBottom.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.PanelBottom.Controls.Add(Me.txtSignName)
        Me.PanelBottom.Controls.Add(Me.chkReuseSignedFile)
        Me.PanelBottom.Controls.Add(Me.txtSignIcon)
        Me.PanelBottom.Controls.Add(Me.numHeight)
        Me.PanelBottom.Controls.Add(Me.numWidth)
        Me.PanelBottom.Controls.Add(Me.txtScale)
        Me.PanelBottom.Controls.Add(Me.btnSign_Ex1)
        Me.PanelBottom.Controls.Add(Me.numFontSize)
        Me.PanelBottom.Controls.Add(Me.txtPosition)
        Me.PanelBottom.Controls.Add(Me.btnSign)
        Me.PanelBottom.Controls.Add(Me.btnOpenFile)
        Me.PanelBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PanelBottom.Location = New System.Drawing.Point(0, 359)
        Me.PanelBottom.Name = "PanelBottom"
        Me.PanelBottom.Size = New System.Drawing.Size(898, 113)
        Me.PanelBottom.TabIndex = 1
        '
        'txtSignIcon
        '
        Me.txtSignIcon.Location = New System.Drawing.Point(426, 37)
        Me.txtSignIcon.Name = "txtSignIcon"
        Me.txtSignIcon.Size = New System.Drawing.Size(409, 20)
        Me.txtSignIcon.TabIndex = 8
        '
        'numHeight
        '
        Me.numHeight.Location = New System.Drawing.Point(795, 10)
        Me.numHeight.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.numHeight.Minimum = New Decimal(New Integer() {100, 0, 0, -2147483648})
        Me.numHeight.Name = "numHeight"
        Me.numHeight.Size = New System.Drawing.Size(40, 20)
        Me.numHeight.TabIndex = 7
        Me.numHeight.Value = New Decimal(New Integer() {12, 0, 0, 0})
        '
        'numWidth
        '
        Me.numWidth.Location = New System.Drawing.Point(749, 10)
        Me.numWidth.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.numWidth.Minimum = New Decimal(New Integer() {100, 0, 0, -2147483648})
        Me.numWidth.Name = "numWidth"
        Me.numWidth.Size = New System.Drawing.Size(40, 20)
        Me.numWidth.TabIndex = 6
        Me.numWidth.Value = New Decimal(New Integer() {12, 0, 0, 0})
        '
        'txtScale
        '
        Me.txtScale.Location = New System.Drawing.Point(689, 10)
        Me.txtScale.Name = "txtScale"
        Me.txtScale.Size = New System.Drawing.Size(54, 20)
        Me.txtScale.TabIndex = 5
        Me.txtScale.Text = "0"
        '
        'btnSign_Ex1
        '
        Me.btnSign_Ex1.Location = New System.Drawing.Point(248, 9)
        Me.btnSign_Ex1.Name = "btnSign_Ex1"
        Me.btnSign_Ex1.Size = New System.Drawing.Size(107, 23)
        Me.btnSign_Ex1.TabIndex = 4
        Me.btnSign_Ex1.Text = "Ký số Ex1"
        Me.btnSign_Ex1.UseVisualStyleBackColor = True
        '
        'numFontSize
        '
        Me.numFontSize.Location = New System.Drawing.Point(426, 10)
        Me.numFontSize.Minimum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.numFontSize.Name = "numFontSize"
        Me.numFontSize.Size = New System.Drawing.Size(80, 20)
        Me.numFontSize.TabIndex = 3
        Me.numFontSize.Value = New Decimal(New Integer() {12, 0, 0, 0})
        '
        'txtPosition
        '
        Me.txtPosition.Location = New System.Drawing.Point(512, 10)
        Me.txtPosition.Name = "txtPosition"
        Me.txtPosition.Size = New System.Drawing.Size(171, 20)
        Me.txtPosition.TabIndex = 2
        '
        'btnSign
        '
        Me.btnSign.Location = New System.Drawing.Point(135, 8)
        Me.btnSign.Name = "btnSign"
        Me.btnSign.Size = New System.Drawing.Size(107, 23)
        Me.btnSign.TabIndex = 1
        Me.btnSign.Text = "Ký số"
        Me.btnSign.UseVisualStyleBackColor = True
        '
        'btnOpenFile
        '
        Me.btnOpenFile.Location = New System.Drawing.Point(12, 8)
        Me.btnOpenFile.Name = "btnOpenFile"
        Me.btnOpenFile.Size = New System.Drawing.Size(107, 23)
        Me.btnOpenFile.TabIndex = 0
        Me.btnOpenFile.Text = "Chọn File PDF"
        Me.btnOpenFile.UseVisualStyleBackColor = True
        '
        'chkReuseSignedFile
        '
        Me.chkReuseSignedFile.AutoSize = True
        Me.chkReuseSignedFile.Checked = True
        Me.chkReuseSignedFile.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkReuseSignedFile.ForeColor = System.Drawing.Color.White
        Me.chkReuseSignedFile.Location = New System.Drawing.Point(135, 39)
        Me.chkReuseSignedFile.Name = "chkReuseSignedFile"
        Me.chkReuseSignedFile.Size = New System.Drawing.Size(112, 17)
        Me.chkReuseSignedFile.TabIndex = 9
        Me.chkReuseSignedFile.Text = "Sử dụng file đã ký"
        Me.chkReuseSignedFile.UseVisualStyleBackColor = True
        '
        'txtSignName
        '
        Me.txtSignName.Location = New System.Drawing.Point(426, 63)
        Me.txtSignName.Name = "txtSignName"
        Me.txtSignName.Size = New System.Drawing.Size(409, 20)
        Me.txtSignName.TabIndex = 11
        '
        'Frm_SignPdf
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(898, 472)
        Me.Controls.Add(Me.webViewer)
        Me.Controls.Add(Me.PanelBottom)
        Me.Name = "Frm_SignPdf"
        Me.Text = "Frm_SignPdf"
        Me.PanelBottom.ResumeLayout(False)
        Me.PanelBottom.PerformLayout()
        CType(Me.numHeight, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numWidth, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numFontSize, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents webViewer As WebBrowser
    Friend WithEvents PanelBottom As Panel
    Friend WithEvents btnOpenFile As Button
    Friend WithEvents btnSign As Button
    Friend WithEvents txtPosition As TextBox
    Friend WithEvents numFontSize As NumericUpDown
    Friend WithEvents btnSign_Ex1 As Button
    Friend WithEvents txtScale As TextBox
    Friend WithEvents numHeight As NumericUpDown
    Friend WithEvents numWidth As NumericUpDown
    Friend WithEvents txtSignIcon As TextBox
    Friend WithEvents chkReuseSignedFile As CheckBox
    Friend WithEvents txtSignName As TextBox
End Class
