<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frm_Principal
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
    Friend WithEvents bar_Status As System.Windows.Forms.StatusStrip
    Friend WithEvents st_Status As System.Windows.Forms.ToolStripStatusLabel

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.bar_Status = New System.Windows.Forms.StatusStrip()
        Me.st_Status = New System.Windows.Forms.ToolStripStatusLabel()
        Me.bar_Status.SuspendLayout()
        Me.SuspendLayout()
        '
        'bar_Status
        '
        Me.bar_Status.AutoSize = False
        Me.bar_Status.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.st_Status})
        Me.bar_Status.Location = New System.Drawing.Point(0, 135)
        Me.bar_Status.Name = "bar_Status"
        Me.bar_Status.Size = New System.Drawing.Size(561, 22)
        Me.bar_Status.TabIndex = 0
        Me.bar_Status.Text = "StatusStrip1"
        '
        'st_Status
        '
        Me.st_Status.Name = "st_Status"
        Me.st_Status.Size = New System.Drawing.Size(39, 17)
        Me.st_Status.Text = "Status"
        '
        'frm_Principal
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(561, 157)
        Me.Controls.Add(Me.bar_Status)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frm_Principal"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.bar_Status.ResumeLayout(False)
        Me.bar_Status.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
