<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogConstantCreator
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
        Me.LabelName = New System.Windows.Forms.Label()
        Me.TextBoxName = New System.Windows.Forms.TextBox()
        Me.LabelType = New System.Windows.Forms.Label()
        Me.ComboBoxType = New System.Windows.Forms.ComboBox()
        Me.LabelValue = New System.Windows.Forms.Label()
        Me.TextBoxValue = New System.Windows.Forms.TextBox()
        Me.LabelScope = New System.Windows.Forms.Label()
        Me.RadioButtonDefault = New System.Windows.Forms.RadioButton()
        Me.RadioButtonPublic = New System.Windows.Forms.RadioButton()
        Me.RadioButtonPrivate = New System.Windows.Forms.RadioButton()
        Me.ButtonOK = New System.Windows.Forms.Button()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LabelName
        '
        Me.LabelName.Location = New System.Drawing.Point(12, 15)
        Me.LabelName.Name = "LabelName"
        Me.LabelName.Size = New System.Drawing.Size(110, 17)
        Me.LabelName.Text = "&Name"
        '
        'TextBoxName
        '
        Me.TextBoxName.Location = New System.Drawing.Point(130, 12)
        Me.TextBoxName.Name = "TextBoxName"
        Me.TextBoxName.Size = New System.Drawing.Size(260, 20)
        Me.TextBoxName.TabIndex = 0
        '
        'LabelType
        '
        Me.LabelType.Location = New System.Drawing.Point(12, 45)
        Me.LabelType.Name = "LabelType"
        Me.LabelType.Size = New System.Drawing.Size(110, 17)
        Me.LabelType.Text = "&Type"
        '
        'ComboBoxType
        '
        Me.ComboBoxType.FormattingEnabled = True
        Me.ComboBoxType.Location = New System.Drawing.Point(130, 42)
        Me.ComboBoxType.Name = "ComboBoxType"
        Me.ComboBoxType.Size = New System.Drawing.Size(260, 21)
        Me.ComboBoxType.TabIndex = 1
        '
        'LabelValue
        '
        Me.LabelValue.Location = New System.Drawing.Point(12, 75)
        Me.LabelValue.Name = "LabelValue"
        Me.LabelValue.Size = New System.Drawing.Size(110, 17)
        Me.LabelValue.Text = "&Value"
        '
        'TextBoxValue
        '
        Me.TextBoxValue.Location = New System.Drawing.Point(130, 72)
        Me.TextBoxValue.Name = "TextBoxValue"
        Me.TextBoxValue.Size = New System.Drawing.Size(260, 20)
        Me.TextBoxValue.TabIndex = 2
        '
        'LabelScope
        '
        Me.LabelScope.Location = New System.Drawing.Point(12, 105)
        Me.LabelScope.Name = "LabelScope"
        Me.LabelScope.Size = New System.Drawing.Size(110, 17)
        Me.LabelScope.Text = "&Scope"
        '
        'RadioButtonDefault
        '
        Me.RadioButtonDefault.Checked = True
        Me.RadioButtonDefault.Location = New System.Drawing.Point(130, 102)
        Me.RadioButtonDefault.Name = "RadioButtonDefault"
        Me.RadioButtonDefault.Size = New System.Drawing.Size(80, 20)
        Me.RadioButtonDefault.TabIndex = 3
        Me.RadioButtonDefault.Text = "(none)"
        Me.RadioButtonDefault.UseVisualStyleBackColor = True
        '
        'RadioButtonPublic
        '
        Me.RadioButtonPublic.Location = New System.Drawing.Point(215, 102)
        Me.RadioButtonPublic.Name = "RadioButtonPublic"
        Me.RadioButtonPublic.Size = New System.Drawing.Size(80, 20)
        Me.RadioButtonPublic.TabIndex = 4
        Me.RadioButtonPublic.Text = "Public"
        Me.RadioButtonPublic.UseVisualStyleBackColor = True
        '
        'RadioButtonPrivate
        '
        Me.RadioButtonPrivate.Location = New System.Drawing.Point(300, 102)
        Me.RadioButtonPrivate.Name = "RadioButtonPrivate"
        Me.RadioButtonPrivate.Size = New System.Drawing.Size(90, 20)
        Me.RadioButtonPrivate.TabIndex = 5
        Me.RadioButtonPrivate.Text = "Private"
        Me.RadioButtonPrivate.UseVisualStyleBackColor = True
        '
        'ButtonOK
        '
        Me.ButtonOK.Enabled = False
        Me.ButtonOK.Location = New System.Drawing.Point(222, 140)
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.Size = New System.Drawing.Size(80, 26)
        Me.ButtonOK.TabIndex = 6
        Me.ButtonOK.Text = "OK"
        Me.ButtonOK.UseVisualStyleBackColor = True
        '
        'ButtonCancel
        '
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCancel.Location = New System.Drawing.Point(310, 140)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(80, 26)
        Me.ButtonCancel.TabIndex = 7
        Me.ButtonCancel.Text = "Cancel"
        Me.ButtonCancel.UseVisualStyleBackColor = True
        '
        'DialogConstantCreator
        '
        Me.AcceptButton = Me.ButtonOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.ButtonCancel
        Me.ClientSize = New System.Drawing.Size(402, 178)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.ButtonOK)
        Me.Controls.Add(Me.RadioButtonPrivate)
        Me.Controls.Add(Me.RadioButtonPublic)
        Me.Controls.Add(Me.RadioButtonDefault)
        Me.Controls.Add(Me.LabelScope)
        Me.Controls.Add(Me.TextBoxValue)
        Me.Controls.Add(Me.LabelValue)
        Me.Controls.Add(Me.ComboBoxType)
        Me.Controls.Add(Me.LabelType)
        Me.Controls.Add(Me.TextBoxName)
        Me.Controls.Add(Me.LabelName)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DialogConstantCreator"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Constant Builder"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LabelName As System.Windows.Forms.Label
    Friend WithEvents TextBoxName As System.Windows.Forms.TextBox
    Friend WithEvents LabelType As System.Windows.Forms.Label
    Friend WithEvents ComboBoxType As System.Windows.Forms.ComboBox
    Friend WithEvents LabelValue As System.Windows.Forms.Label
    Friend WithEvents TextBoxValue As System.Windows.Forms.TextBox
    Friend WithEvents LabelScope As System.Windows.Forms.Label
    Friend WithEvents RadioButtonDefault As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonPublic As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonPrivate As System.Windows.Forms.RadioButton
    Friend WithEvents ButtonOK As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button

End Class
