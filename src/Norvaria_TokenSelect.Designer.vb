<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Norvaria_TokenSelect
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
        Me.lvToken = New System.Windows.Forms.ListView()
        Me.colName = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colMST = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colIssuer = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colFrom = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colTo = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colSerial = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.PanelBottom = New System.Windows.Forms.Panel()
        Me.lblTaxCode = New System.Windows.Forms.Label()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.PanelBottom.SuspendLayout()
        Me.SuspendLayout()
        '
        'lvToken
        '
        Me.lvToken.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colName, Me.colMST, Me.colIssuer, Me.colFrom, Me.colTo, Me.colSerial})
        Me.lvToken.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvToken.FullRowSelect = True
        Me.lvToken.GridLines = True
        Me.lvToken.HideSelection = False
        Me.lvToken.Location = New System.Drawing.Point(0, 0)
        Me.lvToken.MultiSelect = False
        Me.lvToken.Name = "lvToken"
        Me.lvToken.Size = New System.Drawing.Size(860, 219)
        Me.lvToken.TabIndex = 0
        Me.lvToken.UseCompatibleStateImageBehavior = False
        Me.lvToken.View = System.Windows.Forms.View.Details
        '
        'colName
        '
        Me.colName.Text = "Chủ thể (CN)"
        Me.colName.Width = 180
        '
        'colMST
        '
        Me.colMST.Text = "MST"
        Me.colMST.Width = 100
        '
        'colIssuer
        '
        Me.colIssuer.Text = "Nhà cung cấp"
        Me.colIssuer.Width = 150
        '
        'colFrom
        '
        Me.colFrom.Text = "Hiệu lực từ"
        Me.colFrom.Width = 80
        '
        'colTo
        '
        Me.colTo.Text = "Đến ngày"
        Me.colTo.Width = 80
        '
        'colSerial
        '
        Me.colSerial.Text = "Serial"
        Me.colSerial.Width = 240
        '
        'PanelBottom
        '
        Me.PanelBottom.BackColor = System.Drawing.Color.LightGray
        Me.PanelBottom.Controls.Add(Me.lblTaxCode)
        Me.PanelBottom.Controls.Add(Me.btnCancel)
        Me.PanelBottom.Controls.Add(Me.btnOK)
        Me.PanelBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PanelBottom.Location = New System.Drawing.Point(0, 219)
        Me.PanelBottom.Name = "PanelBottom"
        Me.PanelBottom.Size = New System.Drawing.Size(860, 42)
        Me.PanelBottom.TabIndex = 1
        '
        'lblTaxCode
        '
        Me.lblTaxCode.AutoSize = True
        Me.lblTaxCode.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTaxCode.Location = New System.Drawing.Point(12, 14)
        Me.lblTaxCode.Name = "lblTaxCode"
        Me.lblTaxCode.Size = New System.Drawing.Size(0, 15)
        Me.lblTaxCode.TabIndex = 2
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(751, 10)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(97, 23)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "Hủy"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOK.Location = New System.Drawing.Point(648, 10)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(97, 23)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "Chọn"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'Norvaria_TokenSelect
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(860, 261)
        Me.Controls.Add(Me.lvToken)
        Me.Controls.Add(Me.PanelBottom)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Norvaria_TokenSelect"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Chọn chữ ký số"
        Me.TopMost = True
        Me.PanelBottom.ResumeLayout(False)
        Me.PanelBottom.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lvToken As ListView
    Friend WithEvents colName As ColumnHeader
    Friend WithEvents colMST As ColumnHeader
    Friend WithEvents colIssuer As ColumnHeader
    Friend WithEvents colFrom As ColumnHeader
    Friend WithEvents colTo As ColumnHeader
    Friend WithEvents colSerial As ColumnHeader
    Friend WithEvents PanelBottom As Panel
    Friend WithEvents lblTaxCode As Label
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnOK As Button
End Class
