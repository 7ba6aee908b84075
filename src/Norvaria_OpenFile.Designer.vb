Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Norvaria_OpenFile
    Inherits Form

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
        Me.txtXsltFile = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtXMLFile = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.PanelTitle = New System.Windows.Forms.Panel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnSelectTemplate = New System.Windows.Forms.Button()
        Me.btnSelectXML = New System.Windows.Forms.Button()
        Me.PanelSelectXslt = New System.Windows.Forms.Panel()
        Me.chck_EmptyXslt = New System.Windows.Forms.CheckBox()
        Me.PanelTitle.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.PanelSelectXslt.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtXsltFile
        '
        Me.txtXsltFile.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.txtXsltFile.Location = New System.Drawing.Point(15, 22)
        Me.txtXsltFile.Name = "txtXsltFile"
        Me.txtXsltFile.Size = New System.Drawing.Size(432, 21)
        Me.txtXsltFile.TabIndex = 10
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold)
        Me.Label4.Location = New System.Drawing.Point(12, 3)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(272, 15)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "Chọn file mẫu hóa đơn/ hợp đồng (.XSLT)"
        '
        'txtXMLFile
        '
        Me.txtXMLFile.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.txtXMLFile.Location = New System.Drawing.Point(27, 114)
        Me.txtXMLFile.Name = "txtXMLFile"
        Me.txtXMLFile.Size = New System.Drawing.Size(432, 21)
        Me.txtXMLFile.TabIndex = 8
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold)
        Me.Label3.Location = New System.Drawing.Point(24, 93)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(159, 15)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Chọn file dữ liệu (.XML)"
        '
        'PanelTitle
        '
        Me.PanelTitle.BackColor = System.Drawing.Color.White
        Me.PanelTitle.Controls.Add(Me.Label2)
        Me.PanelTitle.Controls.Add(Me.Label1)
        Me.PanelTitle.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelTitle.Location = New System.Drawing.Point(0, 0)
        Me.PanelTitle.Name = "PanelTitle"
        Me.PanelTitle.Size = New System.Drawing.Size(525, 81)
        Me.PanelTitle.TabIndex = 13
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(15, 36)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(495, 40)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Hóa đơn/ Hợp đồng điện tử bao gồm file dữ liệu và file mẫu thể hiện, cả hai được đ" &
    "ính kèm trong email hoặc tải về từ website tra cứu"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(14, 10)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(298, 20)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "CHỌN FILE HÓA ĐƠN / HỢP ĐỒNG"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.WhiteSmoke
        Me.Panel1.Controls.Add(Me.btnCancel)
        Me.Panel1.Controls.Add(Me.btnOK)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 236)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(525, 46)
        Me.Panel1.TabIndex = 16
        '
        'btnCancel
        '
        Me.btnCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.btnCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCancel.Location = New System.Drawing.Point(408, 8)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(102, 28)
        Me.btnCancel.TabIndex = 15
        Me.btnCancel.Text = "CANCEL"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.btnOK.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnOK.Location = New System.Drawing.Point(281, 8)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(103, 28)
        Me.btnOK.TabIndex = 14
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnSelectTemplate
        '
        Me.btnSelectTemplate.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.btnSelectTemplate.Location = New System.Drawing.Point(453, 20)
        Me.btnSelectTemplate.Name = "btnSelectTemplate"
        Me.btnSelectTemplate.Size = New System.Drawing.Size(45, 23)
        Me.btnSelectTemplate.TabIndex = 12
        Me.btnSelectTemplate.Text = "..."
        Me.btnSelectTemplate.UseVisualStyleBackColor = True
        '
        'btnSelectXML
        '
        Me.btnSelectXML.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.btnSelectXML.Location = New System.Drawing.Point(465, 113)
        Me.btnSelectXML.Name = "btnSelectXML"
        Me.btnSelectXML.Size = New System.Drawing.Size(45, 23)
        Me.btnSelectXML.TabIndex = 11
        Me.btnSelectXML.Text = "..."
        Me.btnSelectXML.UseVisualStyleBackColor = True
        '
        'PanelSelectXslt
        '
        Me.PanelSelectXslt.Controls.Add(Me.chck_EmptyXslt)
        Me.PanelSelectXslt.Controls.Add(Me.txtXsltFile)
        Me.PanelSelectXslt.Controls.Add(Me.Label4)
        Me.PanelSelectXslt.Controls.Add(Me.btnSelectTemplate)
        Me.PanelSelectXslt.Location = New System.Drawing.Point(12, 136)
        Me.PanelSelectXslt.Name = "PanelSelectXslt"
        Me.PanelSelectXslt.Size = New System.Drawing.Size(508, 81)
        Me.PanelSelectXslt.TabIndex = 17
        Me.PanelSelectXslt.Visible = False
        '
        'chck_EmptyXslt
        '
        Me.chck_EmptyXslt.AutoSize = True
        Me.chck_EmptyXslt.Checked = True
        Me.chck_EmptyXslt.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chck_EmptyXslt.Location = New System.Drawing.Point(15, 49)
        Me.chck_EmptyXslt.Name = "chck_EmptyXslt"
        Me.chck_EmptyXslt.Size = New System.Drawing.Size(163, 17)
        Me.chck_EmptyXslt.TabIndex = 13
        Me.chck_EmptyXslt.Text = "Tự động tìm mẫu định dạng?"
        Me.chck_EmptyXslt.UseVisualStyleBackColor = True
        '
        'Norvaria_OpenFile
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(525, 282)
        Me.ControlBox = False
        Me.Controls.Add(Me.PanelSelectXslt)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.PanelTitle)
        Me.Controls.Add(Me.btnSelectXML)
        Me.Controls.Add(Me.txtXMLFile)
        Me.Controls.Add(Me.Label3)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "Norvaria_OpenFile"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "MỞ FILE"
        Me.PanelTitle.ResumeLayout(False)
        Me.PanelTitle.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.PanelSelectXslt.ResumeLayout(False)
        Me.PanelSelectXslt.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btnSelectTemplate As Button
    Friend WithEvents btnSelectXML As Button
    Friend WithEvents txtXsltFile As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents txtXMLFile As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents PanelTitle As Panel
    Friend WithEvents Label1 As Label
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents Panel1 As Panel
    Friend WithEvents PanelSelectXslt As Panel
    Friend WithEvents Label2 As Label
    Friend WithEvents chck_EmptyXslt As CheckBox
End Class
