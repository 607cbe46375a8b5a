<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DataGridView_ListButton
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            Me.Local_Finalize()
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
        Me.SuspendLayout()
        '
        'DataGridView_ListButton
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Name = "DataGridView_ListButton"
        Me.Size = New System.Drawing.Size(443, 128)
        Me.ResumeLayout(False)

    End Sub

    Public WithEvents oGrid As _Grid.DataGridView_List
    Public WithEvents pnlButton As New Panel()
    Public WithEvents btnSearch As New _Button.CButton()
    Public WithEvents txtSearch As New TextBox()
    Public WithEvents btnFilter As New _Button.CButton()
    Public WithEvents txtFilter As New TextBox()
    Public WithEvents lblRecord As New Label()
    Public WithEvents btnColumnLayout As New _Button.CButton()
    Public WithEvents btnViewLoad As New _Button.CButton()
    Public WithEvents btnViewDelete As New _Button.CButton()
    Public WithEvents btnViewSave As New _Button.CButton()
    Public WithEvents oToolTip As New ToolTip()
End Class
