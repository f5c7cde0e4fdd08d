<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReconciliationForm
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
        Me.ServerTextBox = New System.Windows.Forms.TextBox
        Me.PasswordTextBox = New System.Windows.Forms.TextBox
        Me.btnCtrl = New System.Windows.Forms.Button
        Me.btnComp = New System.Windows.Forms.Button
        Me.param1 = New System.Windows.Forms.Label
        Me.param3 = New System.Windows.Forms.Label
        Me.ofD = New System.Windows.Forms.OpenFileDialog
        Me.SuspendLayout()
        '
        'ServerTextBox
        '
        Me.ServerTextBox.Location = New System.Drawing.Point(30, 60)
        Me.ServerTextBox.Name = "ServerTextBox"
        Me.ServerTextBox.Size = New System.Drawing.Size(180, 20)
        Me.ServerTextBox.TabIndex = 0
        '
        'PasswordTextBox
        '
        Me.PasswordTextBox.Location = New System.Drawing.Point(230, 60)
        Me.PasswordTextBox.Name = "PasswordTextBox"
        Me.PasswordTextBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.PasswordTextBox.Size = New System.Drawing.Size(180, 20)
        Me.PasswordTextBox.TabIndex = 1
        '
        'btnCtrl
        '
        Me.btnCtrl.Location = New System.Drawing.Point(30, 100)
        Me.btnCtrl.Name = "btnCtrl"
        Me.btnCtrl.Size = New System.Drawing.Size(180, 30)
        Me.btnCtrl.TabIndex = 2
        Me.btnCtrl.Text = "Generate Control Reports"
        Me.btnCtrl.UseVisualStyleBackColor = True
        '
        'btnComp
        '
        Me.btnComp.Location = New System.Drawing.Point(230, 100)
        Me.btnComp.Name = "btnComp"
        Me.btnComp.Size = New System.Drawing.Size(180, 30)
        Me.btnComp.TabIndex = 3
        Me.btnComp.Text = "Reconcile"
        Me.btnComp.UseVisualStyleBackColor = True
        '
        'param1
        '
        Me.param1.Location = New System.Drawing.Point(30, 15)
        Me.param1.Name = "param1"
        Me.param1.Size = New System.Drawing.Size(380, 20)
        Me.param1.TabIndex = 4
        Me.param1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'param3
        '
        Me.param3.Location = New System.Drawing.Point(30, 145)
        Me.param3.Name = "param3"
        Me.param3.Size = New System.Drawing.Size(380, 20)
        Me.param3.TabIndex = 5
        Me.param3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ofD
        '
        Me.ofD.Title = "Load report"
        '
        'ReconciliationForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(440, 180)
        Me.Controls.Add(Me.ServerTextBox)
        Me.Controls.Add(Me.PasswordTextBox)
        Me.Controls.Add(Me.btnCtrl)
        Me.Controls.Add(Me.btnComp)
        Me.Controls.Add(Me.param1)
        Me.Controls.Add(Me.param3)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "ReconciliationForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "CBS Migration Keys - PO"
        AddHandler Me.btnCtrl.Click, AddressOf Me.btnCtrl_Click
        AddHandler Me.btnComp.Click, AddressOf Me.btnComp_Click
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnCtrl As System.Windows.Forms.Button
    Friend WithEvents btnComp As System.Windows.Forms.Button
    Friend WithEvents param3 As System.Windows.Forms.Label
    Friend WithEvents ofD As System.Windows.Forms.OpenFileDialog
End Class
