<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Me.chkReports = New System.Windows.Forms.CheckBox()
        Me.chkInventory = New System.Windows.Forms.CheckBox()
        Me.chkPackage = New System.Windows.Forms.CheckBox()
        Me.btnUninstall = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'chkReports
        '
        Me.chkReports.AutoSize = True
        Me.chkReports.Checked = True
        Me.chkReports.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkReports.Location = New System.Drawing.Point(24, 20)
        Me.chkReports.Name = "chkReports"
        Me.chkReports.Size = New System.Drawing.Size(150, 17)
        Me.chkReports.TabIndex = 0
        Me.chkReports.Text = "Uninstall Reports"
        Me.chkReports.UseVisualStyleBackColor = True
        '
        'chkInventory
        '
        Me.chkInventory.AutoSize = True
        Me.chkInventory.Checked = True
        Me.chkInventory.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkInventory.Location = New System.Drawing.Point(24, 48)
        Me.chkInventory.Name = "chkInventory"
        Me.chkInventory.Size = New System.Drawing.Size(150, 17)
        Me.chkInventory.TabIndex = 1
        Me.chkInventory.Text = "Uninstall Inventory"
        Me.chkInventory.UseVisualStyleBackColor = True
        '
        'chkPackage
        '
        Me.chkPackage.AutoSize = True
        Me.chkPackage.Location = New System.Drawing.Point(24, 76)
        Me.chkPackage.Name = "chkPackage"
        Me.chkPackage.Size = New System.Drawing.Size(150, 17)
        Me.chkPackage.TabIndex = 2
        Me.chkPackage.Text = "Uninstall Package"
        Me.chkPackage.UseVisualStyleBackColor = True
        '
        'btnUninstall
        '
        Me.btnUninstall.Location = New System.Drawing.Point(24, 110)
        Me.btnUninstall.Name = "btnUninstall"
        Me.btnUninstall.Size = New System.Drawing.Size(100, 25)
        Me.btnUninstall.TabIndex = 3
        Me.btnUninstall.Text = "Uninstall"
        Me.btnUninstall.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(260, 155)
        Me.Controls.Add(Me.btnUninstall)
        Me.Controls.Add(Me.chkPackage)
        Me.Controls.Add(Me.chkInventory)
        Me.Controls.Add(Me.chkReports)
        Me.Name = "frmMain"
        Me.Text = "Uninstall"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chkReports As System.Windows.Forms.CheckBox
    Friend WithEvents chkInventory As System.Windows.Forms.CheckBox
    Friend WithEvents chkPackage As System.Windows.Forms.CheckBox
    Friend WithEvents btnUninstall As System.Windows.Forms.Button
End Class
