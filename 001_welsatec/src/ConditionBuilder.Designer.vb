<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConditionBuilder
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
        Me.LabelLeft = New System.Windows.Forms.Label()
        Me.ComboBoxLeft = New System.Windows.Forms.ComboBox()
        Me.LabelOperator = New System.Windows.Forms.Label()
        Me.ComboBoxOperator = New System.Windows.Forms.ComboBox()
        Me.LabelRight = New System.Windows.Forms.Label()
        Me.ComboBoxRight = New System.Windows.Forms.ComboBox()
        Me.CheckBoxNot = New System.Windows.Forms.CheckBox()
        Me.ButtonOK = New System.Windows.Forms.Button()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LabelLeft
        '
        Me.LabelLeft.Location = New System.Drawing.Point(12, 15)
        Me.LabelLeft.Name = "LabelLeft"
        Me.LabelLeft.Size = New System.Drawing.Size(110, 17)
        Me.LabelLeft.Text = "&Value"
        '
        'ComboBoxLeft
        '
        Me.ComboBoxLeft.FormattingEnabled = True
        Me.ComboBoxLeft.Location = New System.Drawing.Point(130, 12)
        Me.ComboBoxLeft.Name = "ComboBoxLeft"
        Me.ComboBoxLeft.Size = New System.Drawing.Size(260, 21)
        Me.ComboBoxLeft.TabIndex = 0
        '
        'LabelOperator
        '
        Me.LabelOperator.Location = New System.Drawing.Point(12, 45)
        Me.LabelOperator.Name = "LabelOperator"
        Me.LabelOperator.Size = New System.Drawing.Size(110, 17)
        Me.LabelOperator.Text = "&Operator"
        '
        'ComboBoxOperator
        '
        Me.ComboBoxOperator.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxOperator.FormattingEnabled = True
        Me.ComboBoxOperator.Location = New System.Drawing.Point(130, 42)
        Me.ComboBoxOperator.Name = "ComboBoxOperator"
        Me.ComboBoxOperator.Size = New System.Drawing.Size(260, 21)
        Me.ComboBoxOperator.TabIndex = 1
        '
        'LabelRight
        '
        Me.LabelRight.Location = New System.Drawing.Point(12, 75)
        Me.LabelRight.Name = "LabelRight"
        Me.LabelRight.Size = New System.Drawing.Size(110, 17)
        Me.LabelRight.Text = "&Compare with"
        '
        'ComboBoxRight
        '
        Me.ComboBoxRight.FormattingEnabled = True
        Me.ComboBoxRight.Location = New System.Drawing.Point(130, 72)
        Me.ComboBoxRight.Name = "ComboBoxRight"
        Me.ComboBoxRight.Size = New System.Drawing.Size(260, 21)
        Me.ComboBoxRight.TabIndex = 2
        '
        'CheckBoxNot
        '
        Me.CheckBoxNot.Location = New System.Drawing.Point(130, 102)
        Me.CheckBoxNot.Name = "CheckBoxNot"
        Me.CheckBoxNot.Size = New System.Drawing.Size(260, 20)
        Me.CheckBoxNot.TabIndex = 3
        Me.CheckBoxNot.Text = "&Not (negate the condition)"
        Me.CheckBoxNot.UseVisualStyleBackColor = True
        '
        'ButtonOK
        '
        Me.ButtonOK.Enabled = False
        Me.ButtonOK.Location = New System.Drawing.Point(222, 140)
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.Size = New System.Drawing.Size(80, 26)
        Me.ButtonOK.TabIndex = 4
        Me.ButtonOK.Text = "OK"
        Me.ButtonOK.UseVisualStyleBackColor = True
        '
        'ButtonCancel
        '
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCancel.Location = New System.Drawing.Point(310, 140)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(80, 26)
        Me.ButtonCancel.TabIndex = 5
        Me.ButtonCancel.Text = "Cancel"
        Me.ButtonCancel.UseVisualStyleBackColor = True
        '
        'ConditionBuilder
        '
        Me.AcceptButton = Me.ButtonOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.ButtonCancel
        Me.ClientSize = New System.Drawing.Size(402, 178)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.ButtonOK)
        Me.Controls.Add(Me.CheckBoxNot)
        Me.Controls.Add(Me.ComboBoxRight)
        Me.Controls.Add(Me.LabelRight)
        Me.Controls.Add(Me.ComboBoxOperator)
        Me.Controls.Add(Me.LabelOperator)
        Me.Controls.Add(Me.ComboBoxLeft)
        Me.Controls.Add(Me.LabelLeft)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ConditionBuilder"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Condition Builder"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LabelLeft As System.Windows.Forms.Label
    Friend WithEvents ComboBoxLeft As System.Windows.Forms.ComboBox
    Friend WithEvents LabelOperator As System.Windows.Forms.Label
    Friend WithEvents ComboBoxOperator As System.Windows.Forms.ComboBox
    Friend WithEvents LabelRight As System.Windows.Forms.Label
    Friend WithEvents ComboBoxRight As System.Windows.Forms.ComboBox
    Friend WithEvents CheckBoxNot As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonOK As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button

End Class
