<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Frm_SignXML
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
        Me.txtXmlContent = New System.Windows.Forms.TextBox()
        Me.PanelBottom = New System.Windows.Forms.Panel()
        Me.lblRefId = New System.Windows.Forms.Label()
        Me.lblDataNode = New System.Windows.Forms.Label()
        Me.lblSignNode = New System.Windows.Forms.Label()
        Me.txtRefId = New System.Windows.Forms.TextBox()
        Me.txtDataNode = New System.Windows.Forms.TextBox()
        Me.txtSignNode = New System.Windows.Forms.TextBox()
        Me.chkBuyer = New System.Windows.Forms.CheckBox()
        Me.btnSign = New System.Windows.Forms.Button()
        Me.btnOpenFile = New System.Windows.Forms.Button()
        Me.PanelBottom.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtXmlContent
        '
        Me.txtXmlContent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtXmlContent.Location = New System.Drawing.Point(0, 0)
        Me.txtXmlContent.Multiline = True
        Me.txtXmlContent.Name = "txtXmlContent"
        Me.txtXmlContent.ReadOnly = True
        Me.txtXmlContent.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtXmlContent.Size = New System.Drawing.Size(898, 359)
        Me.txtXmlContent.TabIndex = 0
        Me.txtXmlContent.WordWrap = False
        '
        'PanelBottom
        '
        Me.PanelBottom.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.PanelBottom.Controls.Add(Me.lblRefId)
        Me.PanelBottom.Controls.Add(Me.lblDataNode)
        Me.PanelBottom.Controls.Add(Me.lblSignNode)
        Me.PanelBottom.Controls.Add(Me.txtRefId)
        Me.PanelBottom.Controls.Add(Me.txtDataNode)
        Me.PanelBottom.Controls.Add(Me.txtSignNode)
        Me.PanelBottom.Controls.Add(Me.chkBuyer)
        Me.PanelBottom.Controls.Add(Me.btnSign)
        Me.PanelBottom.Controls.Add(Me.btnOpenFile)
        Me.PanelBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PanelBottom.Location = New System.Drawing.Point(0, 359)
        Me.PanelBottom.Name = "PanelBottom"
        Me.PanelBottom.Size = New System.Drawing.Size(898, 113)
        Me.PanelBottom.TabIndex = 1
        '
        'lblRefId
        '
        Me.lblRefId.AutoSize = True
        Me.lblRefId.ForeColor = System.Drawing.Color.White
        Me.lblRefId.Location = New System.Drawing.Point(300, 66)
        Me.lblRefId.Name = "lblRefId"
        Me.lblRefId.Size = New System.Drawing.Size(70, 13)
        Me.lblRefId.TabIndex = 8
        Me.lblRefId.Text = "Id dữ liệu ký:"
        '
        'lblDataNode
        '
        Me.lblDataNode.AutoSize = True
        Me.lblDataNode.ForeColor = System.Drawing.Color.White
        Me.lblDataNode.Location = New System.Drawing.Point(300, 40)
        Me.lblDataNode.Name = "lblDataNode"
        Me.lblDataNode.Size = New System.Drawing.Size(95, 13)
        Me.lblDataNode.TabIndex = 7
        Me.lblDataNode.Text = "XPath dữ liệu ký:"
        '
        'lblSignNode
        '
        Me.lblSignNode.AutoSize = True
        Me.lblSignNode.ForeColor = System.Drawing.Color.White
        Me.lblSignNode.Location = New System.Drawing.Point(300, 13)
        Me.lblSignNode.Name = "lblSignNode"
        Me.lblSignNode.Size = New System.Drawing.Size(105, 13)
        Me.lblSignNode.TabIndex = 6
        Me.lblSignNode.Text = "XPath nơi đặt chữ ký:"
        '
        'txtRefId
        '
        Me.txtRefId.Location = New System.Drawing.Point(426, 63)
        Me.txtRefId.Name = "txtRefId"
        Me.txtRefId.Size = New System.Drawing.Size(409, 20)
        Me.txtRefId.TabIndex = 5
        '
        'txtDataNode
        '
        Me.txtDataNode.Location = New System.Drawing.Point(426, 37)
        Me.txtDataNode.Name = "txtDataNode"
        Me.txtDataNode.Size = New System.Drawing.Size(409, 20)
        Me.txtDataNode.TabIndex = 4
        '
        'txtSignNode
        '
        Me.txtSignNode.Location = New System.Drawing.Point(426, 10)
        Me.txtSignNode.Name = "txtSignNode"
        Me.txtSignNode.Size = New System.Drawing.Size(409, 20)
        Me.txtSignNode.TabIndex = 3
        '
        'chkBuyer
        '
        Me.chkBuyer.AutoSize = True
        Me.chkBuyer.ForeColor = System.Drawing.Color.White
        Me.chkBuyer.Location = New System.Drawing.Point(135, 39)
        Me.chkBuyer.Name = "chkBuyer"
        Me.chkBuyer.Size = New System.Drawing.Size(141, 17)
        Me.chkBuyer.TabIndex = 2
        Me.chkBuyer.Text = "Hóa đơn: ký người mua"
        Me.chkBuyer.UseVisualStyleBackColor = True
        '
        'btnSign
        '
        Me.btnSign.Location = New System.Drawing.Point(135, 8)
        Me.btnSign.Name = "btnSign"
        Me.btnSign.Size = New System.Drawing.Size(107, 23)
        Me.btnSign.TabIndex = 1
        Me.btnSign.Text = "Ký số"
        Me.btnSign.BackColor = System.Drawing.SystemColors.Control
        '
        'btnOpenFile
        '
        Me.btnOpenFile.Location = New System.Drawing.Point(12, 8)
        Me.btnOpenFile.Name = "btnOpenFile"
        Me.btnOpenFile.Size = New System.Drawing.Size(107, 23)
        Me.btnOpenFile.TabIndex = 0
        Me.btnOpenFile.Text = "Chọn File XML"
        Me.btnOpenFile.BackColor = System.Drawing.SystemColors.Control
        '
        'Frm_SignXML
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(898, 472)
        Me.Controls.Add(Me.txtXmlContent)
        Me.Controls.Add(Me.PanelBottom)
        Me.Name = "Frm_SignXML"
        Me.Text = "Frm_SignXML"
        Me.PanelBottom.ResumeLayout(False)
        Me.PanelBottom.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtXmlContent As TextBox
    Friend WithEvents PanelBottom As Panel
    Friend WithEvents btnOpenFile As Button
    Friend WithEvents btnSign As Button
    Friend WithEvents chkBuyer As CheckBox
    Friend WithEvents txtSignNode As TextBox
    Friend WithEvents txtDataNode As TextBox
    Friend WithEvents txtRefId As TextBox
    Friend WithEvents lblSignNode As Label
    Friend WithEvents lblDataNode As Label
    Friend WithEvents lblRefId As Label
End Class
