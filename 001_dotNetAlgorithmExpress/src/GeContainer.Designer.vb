<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GeContainer
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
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

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意:  以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Host1 = New System.Windows.Forms.Integration.ElementHost()
        Me.SuspendLayout()
        '
        'Host1
        '
        Me.Host1.AutoSize = True
        Me.Host1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Host1.Location = New System.Drawing.Point(0, 0)
        Me.Host1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Host1.Name = "Host1"
        Me.Host1.Size = New System.Drawing.Size(792, 891)
        Me.Host1.TabIndex = 0
        Me.Host1.Text = "ElementHost1"
        Me.Host1.Child = Nothing
        '
        'GeContainer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(792, 891)
        Me.Controls.Add(Me.Host1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.MaximizeBox = False
        Me.Name = "GeContainer"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Import to ZWCAD+"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Host1 As System.Windows.Forms.Integration.ElementHost
End Class
