<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMsgBox
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtMsgBox = New System.Windows.Forms.TextBox()
        Me.btnUser1 = New _Button.CButton()
        Me.btnUser2 = New _Button.CButton()
        Me.btnUser3 = New _Button.CButton()
        Me.btnUser4 = New _Button.CButton()
        Me.btnUser5 = New _Button.CButton()
        Me.picMsgBox = New System.Windows.Forms.PictureBox()
        CType(Me.picMsgBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtMsgBox
        '
        Me.txtMsgBox.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer))
        Me.txtMsgBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtMsgBox.Font = New System.Drawing.Font("Verdana", 9.75!)
        Me.txtMsgBox.Location = New System.Drawing.Point(74, 12)
        Me.txtMsgBox.Multiline = True
        Me.txtMsgBox.Name = "txtMsgBox"
        Me.txtMsgBox.ReadOnly = True
        Me.txtMsgBox.Size = New System.Drawing.Size(503, 142)
        Me.txtMsgBox.TabIndex = 0
        Me.txtMsgBox.TabStop = False
        '
        'btnUser1
        '
        Me.btnUser1._Color1 = System.Drawing.Color.LightGray
        Me.btnUser1._Color2 = System.Drawing.Color.DarkGray
        Me.btnUser1._ColorMouseOver1 = System.Drawing.Color.Empty
        Me.btnUser1._ColorMouseOver2 = System.Drawing.Color.Empty
        Me.btnUser1._FillMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.btnUser1._ForeColorShadow = System.Drawing.Color.Transparent
        Me.btnUser1._ImageDefault = _Button.CButton.EnumImageDefault.None
        Me.btnUser1._MenuContextIconSize = New System.Drawing.Size(8, 4)
        Me.btnUser1.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btnUser1.AutoSize = True
        Me.btnUser1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnUser1.Font = New System.Drawing.Font("Verdana", 9.75!)
        Me.btnUser1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.btnUser1.Image = Nothing
        Me.btnUser1.Location = New System.Drawing.Point(74, 165)
        Me.btnUser1.Name = "btnUser1"
        Me.btnUser1.Size = New System.Drawing.Size(40, 32)
        Me.btnUser1.TabIndex = 1
        Me.btnUser1.Tag = "1"
        Me.btnUser1.Text = "1"
        '
        'btnUser2
        '
        Me.btnUser2._Color1 = System.Drawing.Color.LightGray
        Me.btnUser2._Color2 = System.Drawing.Color.DarkGray
        Me.btnUser2._ColorMouseOver1 = System.Drawing.Color.Empty
        Me.btnUser2._ColorMouseOver2 = System.Drawing.Color.Empty
        Me.btnUser2._FillMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.btnUser2._ForeColorShadow = System.Drawing.Color.Transparent
        Me.btnUser2._ImageDefault = _Button.CButton.EnumImageDefault.None
        Me.btnUser2._MenuContextIconSize = New System.Drawing.Size(8, 4)
        Me.btnUser2.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btnUser2.AutoSize = True
        Me.btnUser2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnUser2.Font = New System.Drawing.Font("Verdana", 9.75!)
        Me.btnUser2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.btnUser2.Image = Nothing
        Me.btnUser2.Location = New System.Drawing.Point(124, 165)
        Me.btnUser2.Name = "btnUser2"
        Me.btnUser2.Size = New System.Drawing.Size(40, 32)
        Me.btnUser2.TabIndex = 4
        Me.btnUser2.Tag = "2"
        Me.btnUser2.Text = "2"
        Me.btnUser2.Visible = False
        '
        'btnUser3
        '
        Me.btnUser3._Color1 = System.Drawing.Color.LightGray
        Me.btnUser3._Color2 = System.Drawing.Color.DarkGray
        Me.btnUser3._ColorMouseOver1 = System.Drawing.Color.Empty
        Me.btnUser3._ColorMouseOver2 = System.Drawing.Color.Empty
        Me.btnUser3._FillMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.btnUser3._ForeColorShadow = System.Drawing.Color.Transparent
        Me.btnUser3._ImageDefault = _Button.CButton.EnumImageDefault.None
        Me.btnUser3._MenuContextIconSize = New System.Drawing.Size(8, 4)
        Me.btnUser3.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btnUser3.AutoSize = True
        Me.btnUser3.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnUser3.Font = New System.Drawing.Font("Verdana", 9.75!)
        Me.btnUser3.ForeColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.btnUser3.Image = Nothing
        Me.btnUser3.Location = New System.Drawing.Point(174, 165)
        Me.btnUser3.Name = "btnUser3"
        Me.btnUser3.Size = New System.Drawing.Size(40, 32)
        Me.btnUser3.TabIndex = 5
        Me.btnUser3.Tag = "3"
        Me.btnUser3.Text = "3"
        Me.btnUser3.Visible = False
        '
        'btnUser4
        '
        Me.btnUser4._Color1 = System.Drawing.Color.LightGray
        Me.btnUser4._Color2 = System.Drawing.Color.DarkGray
        Me.btnUser4._ColorMouseOver1 = System.Drawing.Color.Empty
        Me.btnUser4._ColorMouseOver2 = System.Drawing.Color.Empty
        Me.btnUser4._FillMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.btnUser4._ForeColorShadow = System.Drawing.Color.Transparent
        Me.btnUser4._ImageDefault = _Button.CButton.EnumImageDefault.None
        Me.btnUser4._MenuContextIconSize = New System.Drawing.Size(8, 4)
        Me.btnUser4.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btnUser4.AutoSize = True
        Me.btnUser4.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnUser4.Font = New System.Drawing.Font("Verdana", 9.75!)
        Me.btnUser4.ForeColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.btnUser4.Image = Nothing
        Me.btnUser4.Location = New System.Drawing.Point(224, 165)
        Me.btnUser4.Name = "btnUser4"
        Me.btnUser4.Size = New System.Drawing.Size(40, 32)
        Me.btnUser4.TabIndex = 6
        Me.btnUser4.Tag = "4"
        Me.btnUser4.Text = "4"
        Me.btnUser4.Visible = False
        '
        'btnUser5
        '
        Me.btnUser5._Color1 = System.Drawing.Color.LightGray
        Me.btnUser5._Color2 = System.Drawing.Color.DarkGray
        Me.btnUser5._ColorMouseOver1 = System.Drawing.Color.Empty
        Me.btnUser5._ColorMouseOver2 = System.Drawing.Color.Empty
        Me.btnUser5._FillMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.btnUser5._ForeColorShadow = System.Drawing.Color.Transparent
        Me.btnUser5._ImageDefault = _Button.CButton.EnumImageDefault.None
        Me.btnUser5._MenuContextIconSize = New System.Drawing.Size(8, 4)
        Me.btnUser5.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btnUser5.AutoSize = True
        Me.btnUser5.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnUser5.Font = New System.Drawing.Font("Verdana", 9.75!)
        Me.btnUser5.ForeColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.btnUser5.Image = Nothing
        Me.btnUser5.Location = New System.Drawing.Point(274, 165)
        Me.btnUser5.Name = "btnUser5"
        Me.btnUser5.Size = New System.Drawing.Size(40, 32)
        Me.btnUser5.TabIndex = 7
        Me.btnUser5.Tag = "5"
        Me.btnUser5.Text = "5"
        Me.btnUser5.Visible = False
        '
        'picMsgBox
        '
        Me.picMsgBox.BackColor = System.Drawing.Color.Transparent
        Me.picMsgBox.ErrorImage = Nothing
        Me.picMsgBox.InitialImage = Nothing
        Me.picMsgBox.Location = New System.Drawing.Point(8, 12)
        Me.picMsgBox.Name = "picMsgBox"
        Me.picMsgBox.Size = New System.Drawing.Size(48, 38)
        Me.picMsgBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picMsgBox.TabIndex = 0
        Me.picMsgBox.TabStop = False
        '
        'frmMsgBox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer))
        Me.ControlBox = False
        Me.Controls.Add(Me.txtMsgBox)
        Me.Controls.Add(Me.picMsgBox)
        Me.Controls.Add(Me.btnUser5)
        Me.Controls.Add(Me.btnUser4)
        Me.Controls.Add(Me.btnUser3)
        Me.Controls.Add(Me.btnUser2)
        Me.Controls.Add(Me.btnUser1)
        Me.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "frmMsgBox"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = " "
        Me.ClientSize = New System.Drawing.Size(589, 203)
        CType(Me.picMsgBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtMsgBox As System.Windows.Forms.TextBox
    Friend WithEvents btnUser1 As _Button.CButton
    Friend WithEvents btnUser2 As _Button.CButton
    Friend WithEvents btnUser3 As _Button.CButton
    Friend WithEvents btnUser4 As _Button.CButton
    Friend WithEvents btnUser5 As _Button.CButton
    Friend WithEvents picMsgBox As System.Windows.Forms.PictureBox
End Class
