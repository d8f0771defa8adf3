<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frm1
	Inherits System.Windows.Forms.Form

	'Форма переопределяет dispose для очистки списка компонентов.
	<System.Diagnostics.DebuggerNonUserCode()>
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Try
			If disposing AndAlso components IsNot Nothing Then
				components.Dispose()
			End If
		Finally
			MyBase.Dispose(disposing)
		End Try
	End Sub

	'Является обязательной для конструктора форм Windows Forms
	Private components As System.ComponentModel.IContainer

	'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
	'Для ее изменения используйте конструктор форм Windows Form.  
	'Не изменяйте ее в редакторе исходного кода.
	<System.Diagnostics.DebuggerStepThrough()>
	Private Sub InitializeComponent()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frm1))
		Me.TextBoxDebug = New System.Windows.Forms.TextBox()
		Me.SuspendLayout()
		'
		'TextBoxDebug
		'
		Me.TextBoxDebug.Dock = System.Windows.Forms.DockStyle.Fill
		Me.TextBoxDebug.Location = New System.Drawing.Point(0, 0)
		Me.TextBoxDebug.Multiline = True
		Me.TextBoxDebug.Name = "TextBoxDebug"
		Me.TextBoxDebug.ScrollBars = System.Windows.Forms.ScrollBars.Both
		Me.TextBoxDebug.Size = New System.Drawing.Size(787, 551)
		Me.TextBoxDebug.TabIndex = 0
		'
		'frm1
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(787, 551)
		Me.Controls.Add(Me.TextBoxDebug)
		Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Name = "frm1"
		Me.Text = "Fixing Voice Modems TAPI problem in Windows 10 1903 or later"
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents TextBoxDebug As System.Windows.Forms.TextBox

End Class
