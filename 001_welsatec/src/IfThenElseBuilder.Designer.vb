<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class IfThenElseBuilder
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
        Me.LabelCondition = New System.Windows.Forms.Label()
        Me.ComboBoxCondition = New System.Windows.Forms.ComboBox()
        Me.CheckBoxElse = New System.Windows.Forms.CheckBox()
        Me.LabelCases = New System.Windows.Forms.Label()
        Me.TextBoxCases = New System.Windows.Forms.TextBox()
        Me.ButtonOK = New System.Windows.Forms.Button()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LabelCondition
        '
        Me.LabelCondition.Location = New System.Drawing.Point(12, 15)
        Me.LabelCondition.Name = "LabelCondition"
        Me.LabelCondition.Size = New System.Drawing.Size(110, 17)
        Me.LabelCondition.Text = "&Condition"
        '
        'ComboBoxCondition
        '
        Me.ComboBoxCondition.FormattingEnabled = True
        Me.ComboBoxCondition.Location = New System.Drawing.Point(130, 12)
        Me.ComboBoxCondition.Name = "ComboBoxCondition"
        Me.ComboBoxCondition.Size = New System.Drawing.Size(260, 21)
        Me.ComboBoxCondition.TabIndex = 0
        '
        'CheckBoxElse
        '
        Me.CheckBoxElse.Location = New System.Drawing.Point(130, 42)
        Me.CheckBoxElse.Name = "CheckBoxElse"
        Me.CheckBoxElse.Size = New System.Drawing.Size(260, 20)
        Me.CheckBoxElse.TabIndex = 1
        Me.CheckBoxElse.Text = "&Else branch"
        Me.CheckBoxElse.UseVisualStyleBackColor = True
        '
        'LabelCases
        '
        Me.LabelCases.Location = New System.Drawing.Point(12, 75)
        Me.LabelCases.Name = "LabelCases"
        Me.LabelCases.Size = New System.Drawing.Size(110, 17)
        Me.LabelCases.Text = "Ca&ses (one a line)"
        '
        'TextBoxCases
        '
        Me.TextBoxCases.Multiline = True
        Me.TextBoxCases.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBoxCases.AcceptsReturn = True
        Me.TextBoxCases.Location = New System.Drawing.Point(130, 72)
        Me.TextBoxCases.Name = "TextBoxCases"
        Me.TextBoxCases.Size = New System.Drawing.Size(260, 80)
        Me.TextBoxCases.TabIndex = 2
        '
        'ButtonOK
        '
        Me.ButtonOK.Enabled = False
        Me.ButtonOK.Location = New System.Drawing.Point(222, 166)
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.Size = New System.Drawing.Size(80, 26)
        Me.ButtonOK.TabIndex = 3
        Me.ButtonOK.Text = "OK"
        Me.ButtonOK.UseVisualStyleBackColor = True
        '
        'ButtonCancel
        '
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCancel.Location = New System.Drawing.Point(310, 166)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(80, 26)
        Me.ButtonCancel.TabIndex = 4
        Me.ButtonCancel.Text = "Cancel"
        Me.ButtonCancel.UseVisualStyleBackColor = True
        '
        'IfThenElseBuilder
        '
        Me.AcceptButton = Me.ButtonOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.ButtonCancel
        Me.ClientSize = New System.Drawing.Size(402, 204)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.ButtonOK)
        Me.Controls.Add(Me.TextBoxCases)
        Me.Controls.Add(Me.LabelCases)
        Me.Controls.Add(Me.CheckBoxElse)
        Me.Controls.Add(Me.ComboBoxCondition)
        Me.Controls.Add(Me.LabelCondition)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "IfThenElseBuilder"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "If Then Else Builder"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LabelCondition As System.Windows.Forms.Label
    Friend WithEvents ComboBoxCondition As System.Windows.Forms.ComboBox
    Friend WithEvents CheckBoxElse As System.Windows.Forms.CheckBox
    Friend WithEvents LabelCases As System.Windows.Forms.Label
    Friend WithEvents TextBoxCases As System.Windows.Forms.TextBox
    Friend WithEvents ButtonOK As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button

End Class
