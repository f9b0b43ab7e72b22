<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class InputBoxBuilder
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
        Me.LabelDefault = New System.Windows.Forms.Label()
        Me.TextBoxDefault = New System.Windows.Forms.TextBox()
        Me.LabelVariable = New System.Windows.Forms.Label()
        Me.TextBoxVariable = New System.Windows.Forms.TextBox()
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
        Me.TextBoxPrompt.Location = New System.Drawing.Point(130, 12)
        Me.TextBoxPrompt.Name = "TextBoxPrompt"
        Me.TextBoxPrompt.Size = New System.Drawing.Size(260, 20)
        Me.TextBoxPrompt.TabIndex = 0
        '
        'LabelTitle
        '
        Me.LabelTitle.Location = New System.Drawing.Point(12, 45)
        Me.LabelTitle.Name = "LabelTitle"
        Me.LabelTitle.Size = New System.Drawing.Size(110, 17)
        Me.LabelTitle.Text = "&Title"
        '
        'TextBoxTitle
        '
        Me.TextBoxTitle.Location = New System.Drawing.Point(130, 42)
        Me.TextBoxTitle.Name = "TextBoxTitle"
        Me.TextBoxTitle.Size = New System.Drawing.Size(260, 20)
        Me.TextBoxTitle.TabIndex = 1
        '
        'LabelDefault
        '
        Me.LabelDefault.Location = New System.Drawing.Point(12, 75)
        Me.LabelDefault.Name = "LabelDefault"
        Me.LabelDefault.Size = New System.Drawing.Size(110, 17)
        Me.LabelDefault.Text = "&Default"
        '
        'TextBoxDefault
        '
        Me.TextBoxDefault.Location = New System.Drawing.Point(130, 72)
        Me.TextBoxDefault.Name = "TextBoxDefault"
        Me.TextBoxDefault.Size = New System.Drawing.Size(260, 20)
        Me.TextBoxDefault.TabIndex = 2
        '
        'LabelVariable
        '
        Me.LabelVariable.Location = New System.Drawing.Point(12, 105)
        Me.LabelVariable.Name = "LabelVariable"
        Me.LabelVariable.Size = New System.Drawing.Size(110, 17)
        Me.LabelVariable.Text = "&Result variable"
        '
        'TextBoxVariable
        '
        Me.TextBoxVariable.Text = "strInput"
        Me.TextBoxVariable.Location = New System.Drawing.Point(130, 102)
        Me.TextBoxVariable.Name = "TextBoxVariable"
        Me.TextBoxVariable.Size = New System.Drawing.Size(260, 20)
        Me.TextBoxVariable.TabIndex = 3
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
        'InputBoxBuilder
        '
        Me.AcceptButton = Me.ButtonOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.ButtonCancel
        Me.ClientSize = New System.Drawing.Size(402, 178)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.ButtonOK)
        Me.Controls.Add(Me.TextBoxVariable)
        Me.Controls.Add(Me.LabelVariable)
        Me.Controls.Add(Me.TextBoxDefault)
        Me.Controls.Add(Me.LabelDefault)
        Me.Controls.Add(Me.TextBoxTitle)
        Me.Controls.Add(Me.LabelTitle)
        Me.Controls.Add(Me.TextBoxPrompt)
        Me.Controls.Add(Me.LabelPrompt)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "InputBoxBuilder"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "InputBox Builder"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LabelPrompt As System.Windows.Forms.Label
    Friend WithEvents TextBoxPrompt As System.Windows.Forms.TextBox
    Friend WithEvents LabelTitle As System.Windows.Forms.Label
    Friend WithEvents TextBoxTitle As System.Windows.Forms.TextBox
    Friend WithEvents LabelDefault As System.Windows.Forms.Label
    Friend WithEvents TextBoxDefault As System.Windows.Forms.TextBox
    Friend WithEvents LabelVariable As System.Windows.Forms.Label
    Friend WithEvents TextBoxVariable As System.Windows.Forms.TextBox
    Friend WithEvents ButtonOK As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button

End Class
