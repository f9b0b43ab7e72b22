<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogProcedureCreator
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
        Me.LabelKind = New System.Windows.Forms.Label()
        Me.RadioButtonSub = New System.Windows.Forms.RadioButton()
        Me.RadioButtonFunction = New System.Windows.Forms.RadioButton()
        Me.LabelType = New System.Windows.Forms.Label()
        Me.ComboBoxType = New System.Windows.Forms.ComboBox()
        Me.LabelScope = New System.Windows.Forms.Label()
        Me.ComboBoxScope = New System.Windows.Forms.ComboBox()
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
        'LabelKind
        '
        Me.LabelKind.Location = New System.Drawing.Point(12, 45)
        Me.LabelKind.Name = "LabelKind"
        Me.LabelKind.Size = New System.Drawing.Size(110, 17)
        Me.LabelKind.Text = "&Kind"
        '
        'RadioButtonSub
        '
        Me.RadioButtonSub.Checked = True
        Me.RadioButtonSub.Location = New System.Drawing.Point(130, 42)
        Me.RadioButtonSub.Name = "RadioButtonSub"
        Me.RadioButtonSub.Size = New System.Drawing.Size(80, 20)
        Me.RadioButtonSub.TabIndex = 1
        Me.RadioButtonSub.Text = "Sub"
        Me.RadioButtonSub.UseVisualStyleBackColor = True
        '
        'RadioButtonFunction
        '
        Me.RadioButtonFunction.Location = New System.Drawing.Point(215, 42)
        Me.RadioButtonFunction.Name = "RadioButtonFunction"
        Me.RadioButtonFunction.Size = New System.Drawing.Size(90, 20)
        Me.RadioButtonFunction.TabIndex = 2
        Me.RadioButtonFunction.Text = "Function"
        Me.RadioButtonFunction.UseVisualStyleBackColor = True
        '
        'LabelType
        '
        Me.LabelType.Location = New System.Drawing.Point(12, 75)
        Me.LabelType.Name = "LabelType"
        Me.LabelType.Size = New System.Drawing.Size(110, 17)
        Me.LabelType.Text = "&Return type"
        '
        'ComboBoxType
        '
        Me.ComboBoxType.Enabled = False
        Me.ComboBoxType.FormattingEnabled = True
        Me.ComboBoxType.Location = New System.Drawing.Point(130, 72)
        Me.ComboBoxType.Name = "ComboBoxType"
        Me.ComboBoxType.Size = New System.Drawing.Size(260, 21)
        Me.ComboBoxType.TabIndex = 3
        '
        'LabelScope
        '
        Me.LabelScope.Location = New System.Drawing.Point(12, 105)
        Me.LabelScope.Name = "LabelScope"
        Me.LabelScope.Size = New System.Drawing.Size(110, 17)
        Me.LabelScope.Text = "&Scope"
        '
        'ComboBoxScope
        '
        Me.ComboBoxScope.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxScope.FormattingEnabled = True
        Me.ComboBoxScope.Location = New System.Drawing.Point(130, 102)
        Me.ComboBoxScope.Name = "ComboBoxScope"
        Me.ComboBoxScope.Size = New System.Drawing.Size(260, 21)
        Me.ComboBoxScope.TabIndex = 4
        '
        'ButtonOK
        '
        Me.ButtonOK.Enabled = False
        Me.ButtonOK.Location = New System.Drawing.Point(222, 140)
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.Size = New System.Drawing.Size(80, 26)
        Me.ButtonOK.TabIndex = 5
        Me.ButtonOK.Text = "OK"
        Me.ButtonOK.UseVisualStyleBackColor = True
        '
        'ButtonCancel
        '
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCancel.Location = New System.Drawing.Point(310, 140)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(80, 26)
        Me.ButtonCancel.TabIndex = 6
        Me.ButtonCancel.Text = "Cancel"
        Me.ButtonCancel.UseVisualStyleBackColor = True
        '
        'DialogProcedureCreator
        '
        Me.AcceptButton = Me.ButtonOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.ButtonCancel
        Me.ClientSize = New System.Drawing.Size(402, 178)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.ButtonOK)
        Me.Controls.Add(Me.ComboBoxScope)
        Me.Controls.Add(Me.LabelScope)
        Me.Controls.Add(Me.ComboBoxType)
        Me.Controls.Add(Me.LabelType)
        Me.Controls.Add(Me.RadioButtonFunction)
        Me.Controls.Add(Me.RadioButtonSub)
        Me.Controls.Add(Me.LabelKind)
        Me.Controls.Add(Me.TextBoxName)
        Me.Controls.Add(Me.LabelName)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DialogProcedureCreator"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Procedure Builder"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LabelName As System.Windows.Forms.Label
    Friend WithEvents TextBoxName As System.Windows.Forms.TextBox
    Friend WithEvents LabelKind As System.Windows.Forms.Label
    Friend WithEvents RadioButtonSub As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonFunction As System.Windows.Forms.RadioButton
    Friend WithEvents LabelType As System.Windows.Forms.Label
    Friend WithEvents ComboBoxType As System.Windows.Forms.ComboBox
    Friend WithEvents LabelScope As System.Windows.Forms.Label
    Friend WithEvents ComboBoxScope As System.Windows.Forms.ComboBox
    Friend WithEvents ButtonOK As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button

End Class
