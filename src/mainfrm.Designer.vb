<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class mainfrm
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
        Me.Combo1 = New System.Windows.Forms.ComboBox()
        Me.Command1 = New System.Windows.Forms.Button()
        Me.Check2 = New System.Windows.Forms.CheckBox()
        Me.Text1 = New System.Windows.Forms.TextBox()
        Me.List1 = New System.Windows.Forms.ListBox()
        Me.List2 = New System.Windows.Forms.ListBox()
        Me.SuspendLayout()
        '
        'Combo1
        '
        Me.Combo1.Location = New System.Drawing.Point(12, 12)
        Me.Combo1.Name = "Combo1"
        Me.Combo1.Size = New System.Drawing.Size(160, 21)
        Me.Combo1.TabIndex = 0
        '
        'Command1
        '
        Me.Command1.Location = New System.Drawing.Point(182, 10)
        Me.Command1.Name = "Command1"
        Me.Command1.Size = New System.Drawing.Size(80, 25)
        Me.Command1.TabIndex = 1
        Me.Command1.Text = "换IP"
        '
        'Check2
        '
        Me.Check2.Location = New System.Drawing.Point(272, 12)
        Me.Check2.Name = "Check2"
        Me.Check2.Size = New System.Drawing.Size(100, 21)
        Me.Check2.TabIndex = 2
        Me.Check2.Text = "IP不重复"
        '
        'Text1
        '
        Me.Text1.Location = New System.Drawing.Point(12, 42)
        Me.Text1.Name = "Text1"
        Me.Text1.Size = New System.Drawing.Size(360, 20)
        Me.Text1.TabIndex = 3
        '
        'List1
        '
        Me.List1.Location = New System.Drawing.Point(12, 72)
        Me.List1.Name = "List1"
        Me.List1.Size = New System.Drawing.Size(120, 212)
        Me.List1.TabIndex = 4
        '
        'List2
        '
        Me.List2.Location = New System.Drawing.Point(142, 72)
        Me.List2.Name = "List2"
        Me.List2.Size = New System.Drawing.Size(230, 212)
        Me.List2.TabIndex = 5
        '
        'mainfrm
        '
        Me.ClientSize = New System.Drawing.Size(384, 296)
        Me.Controls.Add(Me.Combo1)
        Me.Controls.Add(Me.Command1)
        Me.Controls.Add(Me.Check2)
        Me.Controls.Add(Me.Text1)
        Me.Controls.Add(Me.List1)
        Me.Controls.Add(Me.List2)
        Me.Name = "mainfrm"
        Me.Text = "ipchange"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Combo1 As System.Windows.Forms.ComboBox
    Friend WithEvents Command1 As System.Windows.Forms.Button
    Friend WithEvents Check2 As System.Windows.Forms.CheckBox
    Friend WithEvents Text1 As System.Windows.Forms.TextBox
    Friend WithEvents List1 As System.Windows.Forms.ListBox
    Friend WithEvents List2 As System.Windows.Forms.ListBox
End Class
