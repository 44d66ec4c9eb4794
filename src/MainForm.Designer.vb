<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.progress = New System.Windows.Forms.ProgressBar()
        Me.dgvMessages = New System.Windows.Forms.DataGridView()
        Me.txtResult = New System.Windows.Forms.TextBox()
        CType(Me.dgvMessages, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'progress
        '
        Me.progress.Dock = System.Windows.Forms.DockStyle.Top
        Me.progress.Name = "progress"
        Me.progress.Size = New System.Drawing.Size(584, 23)
        '
        'dgvMessages
        '
        Me.dgvMessages.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvMessages.Name = "dgvMessages"
        Me.dgvMessages.ReadOnly = True
        Me.dgvMessages.AllowUserToAddRows = False
        '
        'txtResult
        '
        Me.txtResult.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.txtResult.Multiline = True
        Me.txtResult.Name = "txtResult"
        Me.txtResult.ReadOnly = True
        Me.txtResult.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtResult.Size = New System.Drawing.Size(584, 150)
        '
        'MainForm
        '
        Me.ClientSize = New System.Drawing.Size(584, 461)
        Me.Controls.Add(Me.dgvMessages)
        Me.Controls.Add(Me.txtResult)
        Me.Controls.Add(Me.progress)
        Me.Name = "MainForm"
        Me.Text = "VelteFen"
        CType(Me.dgvMessages, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents progress As System.Windows.Forms.ProgressBar
    Friend WithEvents dgvMessages As System.Windows.Forms.DataGridView
    Friend WithEvents txtResult As System.Windows.Forms.TextBox
End Class
