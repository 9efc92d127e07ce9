<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.OpenButton = New System.Windows.Forms.Button()
        Me.MonitoringCheckBox = New System.Windows.Forms.CheckBox()
        Me.PreviewPanel = New System.Windows.Forms.Panel()
        Me.SuspendLayout()
        '
        'OpenButton
        '
        Me.OpenButton.Location = New System.Drawing.Point(8, 8)
        Me.OpenButton.Name = "OpenButton"
        Me.OpenButton.Size = New System.Drawing.Size(90, 25)
        Me.OpenButton.Text = "Open map..."
        '
        'MonitoringCheckBox
        '
        Me.MonitoringCheckBox.Location = New System.Drawing.Point(110, 8)
        Me.MonitoringCheckBox.Name = "MonitoringCheckBox"
        Me.MonitoringCheckBox.Size = New System.Drawing.Size(120, 25)
        Me.MonitoringCheckBox.Text = "Monitoring"
        '
        'PreviewPanel
        '
        Me.PreviewPanel.Location = New System.Drawing.Point(8, 40)
        Me.PreviewPanel.Name = "PreviewPanel"
        Me.PreviewPanel.Size = New System.Drawing.Size(624, 352)
        '
        'Form1
        '
        Me.ClientSize = New System.Drawing.Size(640, 400)
        Me.Controls.Add(Me.OpenButton)
        Me.Controls.Add(Me.MonitoringCheckBox)
        Me.Controls.Add(Me.PreviewPanel)
        Me.Name = "Form1"
        Me.Text = "CursorCommander"
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents OpenButton As System.Windows.Forms.Button
    Friend WithEvents MonitoringCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents PreviewPanel As System.Windows.Forms.Panel
End Class
