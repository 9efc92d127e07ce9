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
        Me.QueryList = New System.Windows.Forms.ListBox()
        Me.SuspendLayout()
        '
        'OpenButton
        '
        Me.OpenButton.Location = New System.Drawing.Point(8, 8)
        Me.OpenButton.Name = "OpenButton"
        Me.OpenButton.Size = New System.Drawing.Size(110, 25)
        Me.OpenButton.Text = "Open settings..."
        '
        'QueryList
        '
        Me.QueryList.Location = New System.Drawing.Point(8, 40)
        Me.QueryList.Name = "QueryList"
        Me.QueryList.Size = New System.Drawing.Size(384, 250)
        '
        'Form1
        '
        Me.ClientSize = New System.Drawing.Size(400, 300)
        Me.Controls.Add(Me.OpenButton)
        Me.Controls.Add(Me.QueryList)
        Me.Name = "Form1"
        Me.Text = "CursorSoldier"
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents OpenButton As System.Windows.Forms.Button
    Friend WithEvents QueryList As System.Windows.Forms.ListBox
End Class
