<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FolderBuilder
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
        Me.LabelBase = New System.Windows.Forms.Label()
        Me.ComboBoxBase = New System.Windows.Forms.ComboBox()
        Me.LabelSubfolder = New System.Windows.Forms.Label()
        Me.TextBoxSubfolder = New System.Windows.Forms.TextBox()
        Me.ButtonBrowse = New System.Windows.Forms.Button()
        Me.LabelFile = New System.Windows.Forms.Label()
        Me.TextBoxFile = New System.Windows.Forms.TextBox()
        Me.LabelResult = New System.Windows.Forms.Label()
        Me.TextBoxResult = New System.Windows.Forms.TextBox()
        Me.ButtonOK = New System.Windows.Forms.Button()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LabelBase
        '
        Me.LabelBase.Location = New System.Drawing.Point(12, 15)
        Me.LabelBase.Name = "LabelBase"
        Me.LabelBase.Size = New System.Drawing.Size(110, 17)
        Me.LabelBase.Text = "&Base folder"
        '
        'ComboBoxBase
        '
        Me.ComboBoxBase.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxBase.FormattingEnabled = True
        Me.ComboBoxBase.Location = New System.Drawing.Point(130, 12)
        Me.ComboBoxBase.Name = "ComboBoxBase"
        Me.ComboBoxBase.Size = New System.Drawing.Size(260, 21)
        Me.ComboBoxBase.TabIndex = 0
        '
        'LabelSubfolder
        '
        Me.LabelSubfolder.Location = New System.Drawing.Point(12, 45)
        Me.LabelSubfolder.Name = "LabelSubfolder"
        Me.LabelSubfolder.Size = New System.Drawing.Size(110, 17)
        Me.LabelSubfolder.Text = "&Subfolder"
        '
        'TextBoxSubfolder
        '
        Me.TextBoxSubfolder.Location = New System.Drawing.Point(130, 42)
        Me.TextBoxSubfolder.Name = "TextBoxSubfolder"
        Me.TextBoxSubfolder.Size = New System.Drawing.Size(220, 20)
        Me.TextBoxSubfolder.TabIndex = 1
        '
        'ButtonBrowse
        '
        Me.ButtonBrowse.Location = New System.Drawing.Point(356, 40)
        Me.ButtonBrowse.Name = "ButtonBrowse"
        Me.ButtonBrowse.Size = New System.Drawing.Size(34, 24)
        Me.ButtonBrowse.TabIndex = 2
        Me.ButtonBrowse.Text = "..."
        Me.ButtonBrowse.UseVisualStyleBackColor = True
        '
        'LabelFile
        '
        Me.LabelFile.Location = New System.Drawing.Point(12, 75)
        Me.LabelFile.Name = "LabelFile"
        Me.LabelFile.Size = New System.Drawing.Size(110, 17)
        Me.LabelFile.Text = "&File name"
        '
        'TextBoxFile
        '
        Me.TextBoxFile.Location = New System.Drawing.Point(130, 72)
        Me.TextBoxFile.Name = "TextBoxFile"
        Me.TextBoxFile.Size = New System.Drawing.Size(260, 20)
        Me.TextBoxFile.TabIndex = 3
        '
        'LabelResult
        '
        Me.LabelResult.Location = New System.Drawing.Point(12, 105)
        Me.LabelResult.Name = "LabelResult"
        Me.LabelResult.Size = New System.Drawing.Size(110, 17)
        Me.LabelResult.Text = "Result"
        '
        'TextBoxResult
        '
        Me.TextBoxResult.ReadOnly = True
        Me.TextBoxResult.Location = New System.Drawing.Point(130, 102)
        Me.TextBoxResult.Name = "TextBoxResult"
        Me.TextBoxResult.Size = New System.Drawing.Size(260, 20)
        Me.TextBoxResult.TabIndex = 4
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
        'FolderBuilder
        '
        Me.AcceptButton = Me.ButtonOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.ButtonCancel
        Me.ClientSize = New System.Drawing.Size(402, 178)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.ButtonOK)
        Me.Controls.Add(Me.TextBoxResult)
        Me.Controls.Add(Me.LabelResult)
        Me.Controls.Add(Me.TextBoxFile)
        Me.Controls.Add(Me.LabelFile)
        Me.Controls.Add(Me.ButtonBrowse)
        Me.Controls.Add(Me.TextBoxSubfolder)
        Me.Controls.Add(Me.LabelSubfolder)
        Me.Controls.Add(Me.ComboBoxBase)
        Me.Controls.Add(Me.LabelBase)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FolderBuilder"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Folder Builder"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LabelBase As System.Windows.Forms.Label
    Friend WithEvents ComboBoxBase As System.Windows.Forms.ComboBox
    Friend WithEvents LabelSubfolder As System.Windows.Forms.Label
    Friend WithEvents TextBoxSubfolder As System.Windows.Forms.TextBox
    Friend WithEvents ButtonBrowse As System.Windows.Forms.Button
    Friend WithEvents LabelFile As System.Windows.Forms.Label
    Friend WithEvents TextBoxFile As System.Windows.Forms.TextBox
    Friend WithEvents LabelResult As System.Windows.Forms.Label
    Friend WithEvents TextBoxResult As System.Windows.Forms.TextBox
    Friend WithEvents ButtonOK As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button

End Class
