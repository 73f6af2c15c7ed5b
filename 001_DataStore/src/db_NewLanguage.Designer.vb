<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class db_NewLanguage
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
		Me.EnterLanguageVariantControl = New System.Windows.Forms.TextBox()
		Me.InstructionsLabel = New System.Windows.Forms.Label()
		Me.SelectLanguageFamilyLabel = New System.Windows.Forms.Label()
		Me.EnterLanguageVariantLabel = New System.Windows.Forms.Label()
		Me.OkayButton = New System.Windows.Forms.Button()
		Me.CancelItButton = New System.Windows.Forms.Button()
		Me.NewLanguageLabel = New System.Windows.Forms.Label()
		Me.SelectLanguageFamilyControl = New System.Windows.Forms.ComboBox()
		Me.SuspendLayout()
		'
		'EnterLanguageVariantControl
		'
		Me.EnterLanguageVariantControl.AccessibleDescription = "Enter language variant for new translation"
		Me.EnterLanguageVariantControl.AccessibleName = "Enter Language Variant"
		Me.EnterLanguageVariantControl.Location = New System.Drawing.Point(252, 101)
		Me.EnterLanguageVariantControl.Name = "EnterLanguageVariantControl"
		Me.EnterLanguageVariantControl.Size = New System.Drawing.Size(215, 23)
		Me.EnterLanguageVariantControl.TabIndex = 4
		'
		'InstructionsLabel
		'
		Me.InstructionsLabel.AccessibleName = "Instructions"
		Me.InstructionsLabel.Location = New System.Drawing.Point(16, 16)
		Me.InstructionsLabel.Name = "InstructionsLabel"
		Me.InstructionsLabel.Size = New System.Drawing.Size(451, 50)
		Me.InstructionsLabel.TabIndex = 0
		Me.InstructionsLabel.Text = "Instructions"
		'
		'SelectLanguageFamilyLabel
		'
		Me.SelectLanguageFamilyLabel.AutoSize = True
		Me.SelectLanguageFamilyLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.SelectLanguageFamilyLabel.Location = New System.Drawing.Point(16, 80)
		Me.SelectLanguageFamilyLabel.Name = "SelectLanguageFamilyLabel"
		Me.SelectLanguageFamilyLabel.Size = New System.Drawing.Size(181, 17)
		Me.SelectLanguageFamilyLabel.TabIndex = 1
		Me.SelectLanguageFamilyLabel.Text = "Select Language Family"
		'
		'EnterLanguageVariantLabel
		'
		Me.EnterLanguageVariantLabel.AutoSize = True
		Me.EnterLanguageVariantLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.EnterLanguageVariantLabel.Location = New System.Drawing.Point(249, 80)
		Me.EnterLanguageVariantLabel.Name = "EnterLanguageVariantLabel"
		Me.EnterLanguageVariantLabel.Size = New System.Drawing.Size(181, 17)
		Me.EnterLanguageVariantLabel.TabIndex = 3
		Me.EnterLanguageVariantLabel.Text = "Enter Language Variant"
		'
		'OkayButton
		'
		Me.OkayButton.Location = New System.Drawing.Point(252, 209)
		Me.OkayButton.Name = "OkayButton"
		Me.OkayButton.Size = New System.Drawing.Size(93, 23)
		Me.OkayButton.TabIndex = 6
		Me.OkayButton.Text = "OK"
		Me.OkayButton.UseVisualStyleBackColor = True
		'
		'CancelItButton
		'
		Me.CancelItButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.CancelItButton.Location = New System.Drawing.Point(374, 209)
		Me.CancelItButton.Name = "CancelItButton"
		Me.CancelItButton.Size = New System.Drawing.Size(93, 23)
		Me.CancelItButton.TabIndex = 7
		Me.CancelItButton.Text = "Cancel"
		Me.CancelItButton.UseVisualStyleBackColor = True
		'
		'NewLanguageLabel
		'
		Me.NewLanguageLabel.Location = New System.Drawing.Point(19, 146)
		Me.NewLanguageLabel.Name = "NewLanguageLabel"
		Me.NewLanguageLabel.Size = New System.Drawing.Size(448, 25)
		Me.NewLanguageLabel.TabIndex = 5
		Me.NewLanguageLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		'
		'SelectLanguageFamilyControl
		'
		Me.SelectLanguageFamilyControl.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.SelectLanguageFamilyControl.FormattingEnabled = True
		Me.SelectLanguageFamilyControl.Items.AddRange(New Object() {"Afrikaans", "Albanian", "Breton", "Catalan", "Danish", "Dutch", "English", "Estonian", "Faroese", "Finnish", "French", "Galician", "German", "Icelandic", "Irish", "Italian", "Kurdish", "Latin", "Luxembourgish", "Malay", "Norwegian", "Occitan", "Portuguese", "Rhaeto-Romanic", "Scottish Gaelic", "Scots", "Spanish", "Swahili", "Swedish", "Tagalog", "Walloon"})
		Me.SelectLanguageFamilyControl.Location = New System.Drawing.Point(19, 101)
		Me.SelectLanguageFamilyControl.Name = "SelectLanguageFamilyControl"
		Me.SelectLanguageFamilyControl.Size = New System.Drawing.Size(215, 24)
		Me.SelectLanguageFamilyControl.TabIndex = 8
		'
		'db_NewLanguage
		'
		Me.AcceptButton = Me.OkayButton
		Me.AccessibleDescription = "Select language and enter local for new language translation."
		Me.AccessibleName = "New Language Dialog Box"
		Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(479, 243)
		Me.Controls.Add(Me.SelectLanguageFamilyControl)
		Me.Controls.Add(Me.NewLanguageLabel)
		Me.Controls.Add(Me.CancelItButton)
		Me.Controls.Add(Me.OkayButton)
		Me.Controls.Add(Me.EnterLanguageVariantLabel)
		Me.Controls.Add(Me.SelectLanguageFamilyLabel)
		Me.Controls.Add(Me.InstructionsLabel)
		Me.Controls.Add(Me.EnterLanguageVariantControl)
		Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.Margin = New System.Windows.Forms.Padding(4)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "db_NewLanguage"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = "New Language"
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents EnterLanguageVariantControl As System.Windows.Forms.TextBox
	Friend WithEvents InstructionsLabel As System.Windows.Forms.Label
	Friend WithEvents SelectLanguageFamilyLabel As System.Windows.Forms.Label
	Friend WithEvents EnterLanguageVariantLabel As System.Windows.Forms.Label
	Friend WithEvents OkayButton As System.Windows.Forms.Button
	Friend WithEvents CancelItButton As System.Windows.Forms.Button
	Friend WithEvents NewLanguageLabel As System.Windows.Forms.Label
	Friend WithEvents SelectLanguageFamilyControl As System.Windows.Forms.ComboBox
End Class
