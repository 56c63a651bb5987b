Imports System.IO
Imports Xunit

Public Class FormTests
    ''' <summary>
    ''' Leaves the globals as Main leaves them for the form on the sample site, then ticks the boxes
    ''' and presses Uninstall; a timer closes the completion message as a user would, and the
    ''' number of messages closed is returned.
    ''' </summary>
    Private Function Uninstall(ByVal oSite As Site, ByVal bReports As Boolean, ByVal bInventory As Boolean, ByVal bPackage As Boolean) As Integer
        ' Repository reads this variable on every call, so it must be set before ConnectToWMI
        ' below. It points the in-process WMI at this site's own repository file.
        Environment.SetEnvironmentVariable("IXLARIO_WMI_REPOSITORY", Path.Combine(oSite.Folder, "data", "repository.xml"))
        IxlaRio.gsLogFileName = Path.Combine(oSite.Folder, "client", "logs", "ES_Uninstall.log")
        IxlaRio.goConnection = IxlaRio.ConnectToWMI("", "", "")
        IxlaRio.gsSCCMVer = "CM12R2"
        IxlaRio.gsProgram = "MIRv5"
        IxlaRio.gsProductName = "MIR"
        IxlaRio.gsFileName = oSite.Folder & "\MIRv5.xml"
        Dim iMessages As Integer
        ' The servers are started before the form, so the uninstall can reach the database and
        ' report server on the ports in data/settings.txt.
        Dim oServers As New IxlaRio.Stubs.SiteServers(Path.Combine(oSite.Folder, "data"))
        Using oForm As New IxlaRio.frmMain(), oTimer As New Timer() With {.Interval = 200}
            ' Every 200 ms, each open form other than the main one is counted and closed as a
            ' message box. This lets a modal message raised inside the click handler end without a
            ' user, since the modal loop still runs the timer.
            AddHandler oTimer.Tick, Sub()
                                        For Each oOpen As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                            If oOpen IsNot oForm Then
                                                iMessages += 1
                                                oOpen.Close()
                                            End If
                                        Next
                                    End Sub
            oForm.Show()
            ' Checks the defaults the form shows before the test overrides them: reports and
            ' inventory ticked, package not.
            Assert.Equal({True, True, False}, {oForm.chkReports.Checked, oForm.chkInventory.Checked, oForm.chkPackage.Checked})
            oForm.chkReports.Checked = bReports
            oForm.chkInventory.Checked = bInventory
            oForm.chkPackage.Checked = bPackage
            oTimer.Start()
            oForm.btnUninstall.PerformClick()
        End Using
        oServers.Stop()
        Return iMessages
    End Function

    Private Shared Function Instances(ByVal oSite As Site) As String()
        ' Instances are compared as their serialized XML, so Except in the test yields exactly the
        ' removed ones.
        Return System.Xml.Linq.XDocument.Parse(oSite.Text("data/repository.xml")).Descendants("Instance").Select(Function(i) i.ToString()).ToArray()
    End Function

    <Fact>
    Public Sub UninstallRemovesWhatIsTicked()
        Dim oSite As New Site()
        Dim sBefore = Instances(oSite)
        ' Reports and package are ticked, inventory is not. The run must close exactly one message
        ' and remove exactly the package instance.
        Assert.Equal(1, Uninstall(oSite, True, False, True))
        Assert.Contains("[Uninstall completed.]", oSite.Log)
        Assert.Equal({"<Instance PackageID=""ABC00010"" Name=""Monitor Information Reporting"" />"}, sBefore.Except(Instances(oSite)))
        Assert.Equal(sBefore.Length - 1, Instances(oSite).Length)
        Assert.DoesNotContain("Monitor Information Reporting v5", oSite.Text("data/reports.txt"))
    End Sub
End Class
