<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class autoupdate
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
        Me.pbMain = New System.Windows.Forms.ProgressBar()
        Me.SuspendLayout()
        '
        'pbMain
        '
        Me.pbMain.Location = New System.Drawing.Point(5, 5)
        Me.pbMain.Maximum = 10
        Me.pbMain.Minimum = 1
        Me.pbMain.Name = "pbMain"
        Me.pbMain.Size = New System.Drawing.Size(283, 23)
        Me.pbMain.TabIndex = 0
        Me.pbMain.Value = 1
        '
        'autoupdate
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(292, 31)
        Me.ControlBox = False
        Me.Controls.Add(Me.pbMain)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "autoupdate"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmAuto"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pbMain As System.Windows.Forms.ProgressBar

End Class
