<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MessageBoxBuilder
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
        Me.LabelPrompt = New System.Windows.Forms.Label()
        Me.TextBoxPrompt = New System.Windows.Forms.TextBox()
        Me.LabelTitle = New System.Windows.Forms.Label()
        Me.TextBoxTitle = New System.Windows.Forms.TextBox()
        Me.LabelButtons = New System.Windows.Forms.Label()
        Me.ComboBoxButtons = New System.Windows.Forms.ComboBox()
        Me.LabelIcon = New System.Windows.Forms.Label()
        Me.ButtonIcon = New System.Windows.Forms.Button()
        Me.ButtonOK = New System.Windows.Forms.Button()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LabelPrompt
        '
        Me.LabelPrompt.Location = New System.Drawing.Point(12, 15)
        Me.LabelPrompt.Name = "LabelPrompt"
        Me.LabelPrompt.Size = New System.Drawing.Size(110, 17)
        Me.LabelPrompt.Text = "&Prompt"
        '
        'TextBoxPrompt
        '
        Me.TextBoxPrompt.Multiline = True
        Me.TextBoxPrompt.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBoxPrompt.AcceptsReturn = True
        Me.TextBoxPrompt.Location = New System.Drawing.Point(130, 12)
        Me.TextBoxPrompt.Name = "TextBoxPrompt"
        Me.TextBoxPrompt.Size = New System.Drawing.Size(260, 60)
        Me.TextBoxPrompt.TabIndex = 0
        '
        'LabelTitle
        '
        Me.LabelTitle.Location = New System.Drawing.Point(12, 85)
        Me.LabelTitle.Name = "LabelTitle"
        Me.LabelTitle.Size = New System.Drawing.Size(110, 17)
        Me.LabelTitle.Text = "&Title"
        '
        'TextBoxTitle
        '
        Me.TextBoxTitle.Location = New System.Drawing.Point(130, 82)
        Me.TextBoxTitle.Name = "TextBoxTitle"
        Me.TextBoxTitle.Size = New System.Drawing.Size(260, 20)
        Me.TextBoxTitle.TabIndex = 1
        '
        'LabelButtons
        '
        Me.LabelButtons.Location = New System.Drawing.Point(12, 115)
        Me.LabelButtons.Name = "LabelButtons"
        Me.LabelButtons.Size = New System.Drawing.Size(110, 17)
        Me.LabelButtons.Text = "&Buttons"
        '
        'ComboBoxButtons
        '
        Me.ComboBoxButtons.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxButtons.FormattingEnabled = True
        Me.ComboBoxButtons.Location = New System.Drawing.Point(130, 112)
        Me.ComboBoxButtons.Name = "ComboBoxButtons"
        Me.ComboBoxButtons.Size = New System.Drawing.Size(260, 21)
        Me.ComboBoxButtons.TabIndex = 2
        '
        'LabelIcon
        '
        Me.LabelIcon.Location = New System.Drawing.Point(12, 145)
        Me.LabelIcon.Name = "LabelIcon"
        Me.LabelIcon.Size = New System.Drawing.Size(110, 17)
        Me.LabelIcon.Text = "&Icon"
        '
        'ButtonIcon
        '
        Me.ButtonIcon.Location = New System.Drawing.Point(130, 140)
        Me.ButtonIcon.Name = "ButtonIcon"
        Me.ButtonIcon.Size = New System.Drawing.Size(260, 26)
        Me.ButtonIcon.TabIndex = 3
        Me.ButtonIcon.Text = "vbNone"
        Me.ButtonIcon.UseVisualStyleBackColor = True
        '
        'ButtonOK
        '
        Me.ButtonOK.Enabled = False
        Me.ButtonOK.Location = New System.Drawing.Point(222, 182)
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.Size = New System.Drawing.Size(80, 26)
        Me.ButtonOK.TabIndex = 4
        Me.ButtonOK.Text = "OK"
        Me.ButtonOK.UseVisualStyleBackColor = True
        '
        'ButtonCancel
        '
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCancel.Location = New System.Drawing.Point(310, 182)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(80, 26)
        Me.ButtonCancel.TabIndex = 5
        Me.ButtonCancel.Text = "Cancel"
        Me.ButtonCancel.UseVisualStyleBackColor = True
        '
        'MessageBoxBuilder
        '
        Me.AcceptButton = Me.ButtonOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.ButtonCancel
        Me.ClientSize = New System.Drawing.Size(402, 220)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.ButtonOK)
        Me.Controls.Add(Me.ButtonIcon)
        Me.Controls.Add(Me.LabelIcon)
        Me.Controls.Add(Me.ComboBoxButtons)
        Me.Controls.Add(Me.LabelButtons)
        Me.Controls.Add(Me.TextBoxTitle)
        Me.Controls.Add(Me.LabelTitle)
        Me.Controls.Add(Me.TextBoxPrompt)
        Me.Controls.Add(Me.LabelPrompt)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "MessageBoxBuilder"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "MessageBox Builder"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LabelPrompt As System.Windows.Forms.Label
    Friend WithEvents TextBoxPrompt As System.Windows.Forms.TextBox
    Friend WithEvents LabelTitle As System.Windows.Forms.Label
    Friend WithEvents TextBoxTitle As System.Windows.Forms.TextBox
    Friend WithEvents LabelButtons As System.Windows.Forms.Label
    Friend WithEvents ComboBoxButtons As System.Windows.Forms.ComboBox
    Friend WithEvents LabelIcon As System.Windows.Forms.Label
    Friend WithEvents ButtonIcon As System.Windows.Forms.Button
    Friend WithEvents ButtonOK As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button

End Class
