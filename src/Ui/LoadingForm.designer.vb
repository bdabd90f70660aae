Namespace Ui
Partial Class LoadingForm
	''' <summary>
	''' Variable del diseñador requerida.
	''' </summary>
	Private components As System.ComponentModel.Container

	''' <summary>
	''' Limpiar los recursos que se estén utilizando.
	''' </summary>
	''' <param name="disposing">true si los recursos administrados se deben eliminar; false en caso contrario.</param>
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If (components IsNot Nothing) Then
				components.Dispose()
			End If
		End If

		MyBase.Dispose(disposing)
	End Sub

    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(LoadingForm))
        Me.progressBar1 = New System.Windows.Forms.ProgressBar()
        Me.SuspendLayout()
        '
        'progressBar1
        '
        Me.progressBar1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.progressBar1.Location = New System.Drawing.Point(0, 0)
        Me.progressBar1.Name = "progressBar1"
        Me.progressBar1.Size = New System.Drawing.Size(123, 10)
        Me.progressBar1.TabIndex = 0
        Me.progressBar1.Value = 65
        '
        'LoadingForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(123, 10)
        Me.Controls.Add(Me.progressBar1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "LoadingForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "loading..."
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub

	Public progressBar1 As System.Windows.Forms.ProgressBar
End Class
End Namespace
