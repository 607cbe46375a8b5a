<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CBars_Check
    Inherits System.Windows.Forms.UserControl

    'UserControl esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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
    'Non modificarla nella finestra di modifica del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnlButton = New System.Windows.Forms.Panel()
        Me.btnUp = New ElreFen._Button.CButton()
        Me.btnDown = New ElreFen._Button.CButton()
        Me.SuspendLayout()
        '
        'pnlButton
        '
        Me.pnlButton.Location = New System.Drawing.Point(16, 0)
        Me.pnlButton.Name = "pnlButton"
        Me.pnlButton.Size = New System.Drawing.Size(446, 58)
        Me.pnlButton.TabIndex = 0
        '
        'btnUp
        '
        Me.btnUp._BorderColor = System.Drawing.Color.DarkGray
        Me.btnUp._BorderSizeGotFocus = 1
        Me.btnUp._Color1 = System.Drawing.Color.Gainsboro
        Me.btnUp._Color2 = System.Drawing.Color.LightGray
        Me.btnUp._ColorMouseOver1 = System.Drawing.Color.Gainsboro
        Me.btnUp._ColorMouseOver2 = System.Drawing.Color.Silver
        Me.btnUp._FillMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.btnUp._ForeColorShadow = System.Drawing.Color.Transparent
        Me.btnUp._ImageDefault = ElreFen._Button.CButton.EnumImageDefault.Arrow_Left
        Me.btnUp._MenuContextIconSize = New System.Drawing.Size(8, 4)
        Me.btnUp.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnUp.ForeColor = System.Drawing.Color.Gray
        Me.btnUp.Image = Nothing
        Me.btnUp.Location = New System.Drawing.Point(0, 0)
        Me.btnUp.Name = "btnUp"
        Me.btnUp.Size = New System.Drawing.Size(16, 58)
        Me.btnUp.TabIndex = 2
        Me.btnUp.TabStop = False
        Me.btnUp.Text = Nothing
        Me.btnUp.UseVisualStyleBackColor = True
        '
        'btnDown
        '
        Me.btnDown._BorderColor = System.Drawing.Color.DarkGray
        Me.btnDown._BorderSizeGotFocus = 1
        Me.btnDown._Color1 = System.Drawing.Color.Gainsboro
        Me.btnDown._Color2 = System.Drawing.Color.LightGray
        Me.btnDown._ColorMouseOver1 = System.Drawing.Color.Gainsboro
        Me.btnDown._ColorMouseOver2 = System.Drawing.Color.Silver
        Me.btnDown._FillMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.btnDown._ForeColorShadow = System.Drawing.Color.Transparent
        Me.btnDown._ImageDefault = ElreFen._Button.CButton.EnumImageDefault.Arrow_Right
        Me.btnDown._MenuContextIconSize = New System.Drawing.Size(8, 4)
        Me.btnDown.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnDown.ForeColor = System.Drawing.Color.Gray
        Me.btnDown.Image = Nothing
        Me.btnDown.Location = New System.Drawing.Point(462, 0)
        Me.btnDown.Name = "btnDown"
        Me.btnDown.Size = New System.Drawing.Size(16, 58)
        Me.btnDown.TabIndex = 1
        Me.btnDown.TabStop = False
        Me.btnDown.Text = Nothing
        Me.btnDown.UseVisualStyleBackColor = True
        '
        'CBars_Check
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.btnUp)
        Me.Controls.Add(Me.btnDown)
        Me.Controls.Add(Me.pnlButton)
        Me.Name = "CBars_Check"
        Me.Size = New System.Drawing.Size(478, 58)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlButton As System.Windows.Forms.Panel
    Friend WithEvents btnDown As _Button.CButton
    Friend WithEvents btnUp As _Button.CButton

End Class
