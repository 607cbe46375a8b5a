<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmElementShowHideOrder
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
        Me.lblToHide = New System.Windows.Forms.Label()
        Me.lstToHide = New System.Windows.Forms.ListBox()
        Me.lblToShow = New System.Windows.Forms.Label()
        Me.lstToShow = New System.Windows.Forms.ListBox()
        Me.btnSave = New ElreFen._Button.CButton()
        Me.btnCancel = New ElreFen._Button.CButton()
        Me.btnMoveBefore = New ElreFen._Button.CButton()
        Me.btnMoveAfter = New ElreFen._Button.CButton()
        Me.btnMoveToShow = New ElreFen._Button.CButton()
        Me.btnMoveToHide = New ElreFen._Button.CButton()
        Me.SuspendLayout()
        '
        'lblToHide
        '
        Me.lblToHide.AutoSize = True
        Me.lblToHide.BackColor = System.Drawing.Color.Transparent
        Me.lblToHide.Font = New System.Drawing.Font("Verdana", 9.75!)
        Me.lblToHide.Location = New System.Drawing.Point(10, 8)
        Me.lblToHide.Name = "lblToHide"
        Me.lblToHide.Size = New System.Drawing.Size(36, 16)
        Me.lblToHide.TabIndex = 0
        Me.lblToHide.Text = "Hide"
        '
        'lstToHide
        '
        Me.lstToHide.Font = New System.Drawing.Font("Verdana", 9.75!)
        Me.lstToHide.ItemHeight = 16
        Me.lstToHide.Location = New System.Drawing.Point(10, 28)
        Me.lstToHide.Name = "lstToHide"
        Me.lstToHide.SelectionMode = System.Windows.Forms.SelectionMode.MultiSimple
        Me.lstToHide.Size = New System.Drawing.Size(270, 452)
        Me.lstToHide.TabIndex = 1
        '
        'lblToShow
        '
        Me.lblToShow.AutoSize = True
        Me.lblToShow.BackColor = System.Drawing.Color.Transparent
        Me.lblToShow.Font = New System.Drawing.Font("Verdana", 9.75!)
        Me.lblToShow.Location = New System.Drawing.Point(344, 8)
        Me.lblToShow.Name = "lblToShow"
        Me.lblToShow.Size = New System.Drawing.Size(44, 16)
        Me.lblToShow.TabIndex = 2
        Me.lblToShow.Text = "Show"
        '
        'lstToShow
        '
        Me.lstToShow.Font = New System.Drawing.Font("Verdana", 9.75!)
        Me.lstToShow.ItemHeight = 16
        Me.lstToShow.Location = New System.Drawing.Point(344, 28)
        Me.lstToShow.Name = "lstToShow"
        Me.lstToShow.SelectionMode = System.Windows.Forms.SelectionMode.MultiSimple
        Me.lstToShow.Size = New System.Drawing.Size(270, 452)
        Me.lstToShow.TabIndex = 3
        '
        'btnSave
        '
        Me.btnSave._Color1 = System.Drawing.Color.LightGray
        Me.btnSave._Color2 = System.Drawing.Color.DarkGray
        Me.btnSave._ColorMouseOver1 = System.Drawing.Color.Empty
        Me.btnSave._ColorMouseOver2 = System.Drawing.Color.Empty
        Me.btnSave._FillMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.btnSave._ForeColorShadow = System.Drawing.Color.Transparent
        Me.btnSave._ImageDefault = ElreFen._Button.CButton.EnumImageDefault.None
        Me.btnSave._MenuContextIconSize = New System.Drawing.Size(8, 4)
        Me.btnSave.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSave.Font = New System.Drawing.Font("Verdana", 9.75!)
        Me.btnSave.ForeColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.btnSave.Image = My.Resources.Resources.Check_32x32
        Me.btnSave.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSave.Location = New System.Drawing.Point(344, 496)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(112, 42)
        Me.btnSave.TabIndex = 4
        Me.btnSave.TabStop = False
        Me.btnSave.Text = "Save"
        Me.btnSave.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnSave.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'btnCancel
        '
        Me.btnCancel._Color1 = System.Drawing.Color.LightGray
        Me.btnCancel._Color2 = System.Drawing.Color.DarkGray
        Me.btnCancel._ColorMouseOver1 = System.Drawing.Color.Empty
        Me.btnCancel._ColorMouseOver2 = System.Drawing.Color.Empty
        Me.btnCancel._FillMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.btnCancel._ForeColorShadow = System.Drawing.Color.Transparent
        Me.btnCancel._ImageDefault = ElreFen._Button.CButton.EnumImageDefault.None
        Me.btnCancel._MenuContextIconSize = New System.Drawing.Size(8, 4)
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCancel.Font = New System.Drawing.Font("Verdana", 9.75!)
        Me.btnCancel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.btnCancel.Image = My.Resources.Resources.Delete_32x32
        Me.btnCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCancel.Location = New System.Drawing.Point(502, 496)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(112, 42)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.TabStop = False
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnCancel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'btnMoveBefore
        '
        Me.btnMoveBefore._Color1 = System.Drawing.Color.LightGray
        Me.btnMoveBefore._Color2 = System.Drawing.Color.DarkGray
        Me.btnMoveBefore._ColorMouseOver1 = System.Drawing.Color.Empty
        Me.btnMoveBefore._ColorMouseOver2 = System.Drawing.Color.Empty
        Me.btnMoveBefore._FillMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.btnMoveBefore._ForeColorShadow = System.Drawing.Color.Transparent
        Me.btnMoveBefore._ImageDefault = ElreFen._Button.CButton.EnumImageDefault.None
        Me.btnMoveBefore._MenuContextIconSize = New System.Drawing.Size(8, 4)
        Me.btnMoveBefore.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnMoveBefore.ForeColor = System.Drawing.Color.White
        Me.btnMoveBefore.Image = My.Resources.Resources.ArrowUp_32x32
        Me.btnMoveBefore.Location = New System.Drawing.Point(622, 178)
        Me.btnMoveBefore.Name = "btnMoveBefore"
        Me.btnMoveBefore.Size = New System.Drawing.Size(48, 48)
        Me.btnMoveBefore.TabIndex = 8
        Me.btnMoveBefore.TabStop = False
        Me.btnMoveBefore.Text = Nothing
        '
        'btnMoveAfter
        '
        Me.btnMoveAfter._Color1 = System.Drawing.Color.LightGray
        Me.btnMoveAfter._Color2 = System.Drawing.Color.DarkGray
        Me.btnMoveAfter._ColorMouseOver1 = System.Drawing.Color.Empty
        Me.btnMoveAfter._ColorMouseOver2 = System.Drawing.Color.Empty
        Me.btnMoveAfter._FillMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.btnMoveAfter._ForeColorShadow = System.Drawing.Color.Transparent
        Me.btnMoveAfter._ImageDefault = ElreFen._Button.CButton.EnumImageDefault.None
        Me.btnMoveAfter._MenuContextIconSize = New System.Drawing.Size(8, 4)
        Me.btnMoveAfter.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnMoveAfter.ForeColor = System.Drawing.Color.White
        Me.btnMoveAfter.Image = My.Resources.Resources.ArrowDown_32x32
        Me.btnMoveAfter.Location = New System.Drawing.Point(622, 240)
        Me.btnMoveAfter.Name = "btnMoveAfter"
        Me.btnMoveAfter.Size = New System.Drawing.Size(48, 48)
        Me.btnMoveAfter.TabIndex = 9
        Me.btnMoveAfter.TabStop = False
        Me.btnMoveAfter.Text = Nothing
        '
        'btnMoveToShow
        '
        Me.btnMoveToShow._Color1 = System.Drawing.Color.LightGray
        Me.btnMoveToShow._Color2 = System.Drawing.Color.DarkGray
        Me.btnMoveToShow._ColorMouseOver1 = System.Drawing.Color.Empty
        Me.btnMoveToShow._ColorMouseOver2 = System.Drawing.Color.Empty
        Me.btnMoveToShow._FillMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.btnMoveToShow._ForeColorShadow = System.Drawing.Color.Transparent
        Me.btnMoveToShow._ImageDefault = ElreFen._Button.CButton.EnumImageDefault.None
        Me.btnMoveToShow._MenuContextIconSize = New System.Drawing.Size(8, 4)
        Me.btnMoveToShow.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnMoveToShow.ForeColor = System.Drawing.Color.White
        Me.btnMoveToShow.Image = My.Resources.Resources.ArrowRight_32x32
        Me.btnMoveToShow.Location = New System.Drawing.Point(288, 178)
        Me.btnMoveToShow.Name = "btnMoveToShow"
        Me.btnMoveToShow.Size = New System.Drawing.Size(48, 48)
        Me.btnMoveToShow.TabIndex = 6
        Me.btnMoveToShow.TabStop = False
        Me.btnMoveToShow.Text = Nothing
        '
        'btnMoveToHide
        '
        Me.btnMoveToHide._Color1 = System.Drawing.Color.LightGray
        Me.btnMoveToHide._Color2 = System.Drawing.Color.DarkGray
        Me.btnMoveToHide._ColorMouseOver1 = System.Drawing.Color.Empty
        Me.btnMoveToHide._ColorMouseOver2 = System.Drawing.Color.Empty
        Me.btnMoveToHide._FillMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.btnMoveToHide._ForeColorShadow = System.Drawing.Color.Transparent
        Me.btnMoveToHide._ImageDefault = ElreFen._Button.CButton.EnumImageDefault.None
        Me.btnMoveToHide._MenuContextIconSize = New System.Drawing.Size(8, 4)
        Me.btnMoveToHide.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnMoveToHide.ForeColor = System.Drawing.Color.White
        Me.btnMoveToHide.Image = My.Resources.Resources.ArrowLeft_32x32
        Me.btnMoveToHide.Location = New System.Drawing.Point(288, 240)
        Me.btnMoveToHide.Name = "btnMoveToHide"
        Me.btnMoveToHide.Size = New System.Drawing.Size(48, 48)
        Me.btnMoveToHide.TabIndex = 7
        Me.btnMoveToHide.TabStop = False
        Me.btnMoveToHide.Text = Nothing
        '
        'frmElementShowHideOrder
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer))
        Me.ControlBox = False
        Me.Controls.Add(Me.lblToHide)
        Me.Controls.Add(Me.lstToHide)
        Me.Controls.Add(Me.lblToShow)
        Me.Controls.Add(Me.lstToShow)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnMoveBefore)
        Me.Controls.Add(Me.btnMoveAfter)
        Me.Controls.Add(Me.btnMoveToShow)
        Me.Controls.Add(Me.btnMoveToHide)
        Me.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "frmElementShowHideOrder"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Show Hide Order"
        Me.ClientSize = New System.Drawing.Size(682, 550)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblToHide As System.Windows.Forms.Label
    Friend WithEvents lstToHide As System.Windows.Forms.ListBox
    Friend WithEvents lblToShow As System.Windows.Forms.Label
    Friend WithEvents lstToShow As System.Windows.Forms.ListBox
    Friend WithEvents btnSave As ElreFen._Button.CButton
    Friend WithEvents btnCancel As ElreFen._Button.CButton
    Friend WithEvents btnMoveBefore As ElreFen._Button.CButton
    Friend WithEvents btnMoveAfter As ElreFen._Button.CButton
    Friend WithEvents btnMoveToShow As ElreFen._Button.CButton
    Friend WithEvents btnMoveToHide As ElreFen._Button.CButton
End Class
