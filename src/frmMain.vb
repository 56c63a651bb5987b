''' <summary>
''' Pressing Uninstall copies the three checkbox states into global flags, then calls RunUninstall.
''' </summary>
Public Class frmMain

    Private Sub btnUninstall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUninstall.Click
        gbUninstallReports = chkReports.Checked
        gbUninstallInventory = chkInventory.Checked
        gbUninstallPkg = chkPackage.Checked
        RunUninstall()
    End Sub
End Class
