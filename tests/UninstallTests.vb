Imports System.IO
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class UninstallTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets a fresh site copy.
    ''' </summary>
    Private ReadOnly moSite As New Site()
    ''' <summary>
    ''' Catalog lines belonging to other products. Several tests require the remaining catalog to
    ''' equal exactly these.
    ''' </summary>
    Private Shared ReadOnly msOtherObjects As String() = {"P ES_WIR_Summary", "U Ralrato_WIR_Data", "V v_GS_SYSTEM", "FN fn_rbac_GS_SYSTEM"}
    Private Shared ReadOnly msOtherReports As String() = {"/ConfigMgr_ABC", "/ConfigMgr_ABC/Hardware - General", "/ConfigMgr_ABC/Hardware - General/Computer information", "/ConfigMgr_ABC/Enhanced Web Reporting", "/ConfigMgr_ABC/Enhanced Web Reporting/Adobe Products"}

    Private Function Lines(ByVal sFile As String) As String()
        ' Empty entries are dropped, so a trailing newline adds no blank line to compare.
        Return moSite.Text(sFile).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Sub MakeCM07()
        ' Makes a CM07 site in three edits: an older version and build, a report server named
        ' without a port, and the servers moved to the default ports 1433 and 80.
        moSite.Edit("data/repository.xml", "Version=""5.00.7958.1000"" BuildNumber=""7958""", "Version=""4.00.6487.2000"" BuildNumber=""6487""")
        moSite.Edit("data/repository.xml", "localhost,14330", "localhost")
        moSite.Edit("data/settings.txt", "SqlPort=14330" & vbLf & "HttpPort=8080", "SqlPort=1433" & vbLf & "HttpPort=80")
    End Sub

    Private Function InventoryClasses() As String()
        ' The SMSClassID of each instance under SMS_InventoryClass, that is, the inventory classes
        ' still registered.
        Return System.Xml.Linq.XDocument.Parse(moSite.Text("data/repository.xml")).Descendants("Class").Where(Function(c) c.@Name = "SMS_InventoryClass").Elements().Select(Function(i) i.@SMSClassID).ToArray()
    End Function

    <Fact>
    Public Sub StartWritesTheHeaderAndFindsSiteVersionAndProduct()
        ' Raises the build to 8325 and adds an exposed SMS_FeatureExtension instance. The log must
        ' then say CM16, while the version line still shows the unchanged Version attribute.
        moSite.Edit("data/repository.xml", "BuildNumber=""7958"" />", "BuildNumber=""8325"" /></Class><Class Name=""SMS_FeatureExtension""><Instance FeatureId=""1D4E9459-1A0C-4A8F-8F47-4010AAA8F9FC"" IsExposed=""1"" />")
        Dim sLog = moSite.Run("/SILENT")
        Assert.Matches("\[Current User: \S+\]", sLog)
        Assert.Contains("[Computer Name: " & Environment.MachineName & "]", sLog)
        Assert.Contains("[OS (WMI)): Microsoft Windows Server 2012 R2 Standard", sLog)
        Assert.Contains("[OS version: 6.3.9600]", sLog)
        Assert.Contains("[This is a SMS Server]", sLog)
        Assert.Contains("[Version of CM: 5.00.7958.1000]", sLog)
        Assert.Contains("[This is:CM16]", sLog)
        Assert.Contains("[Uninstalling MIRv5]", sLog)
    End Sub

    <Theory>
    <InlineData("2", "Not a SMS site Server")>
    <InlineData("8", "This is a CAS")>
    Public Sub StartStopsOnAnythingButASiteServer(ByVal sType As String, ByVal sLine As String)
        ' Changes the site type in the registry from 1 to 2 or 8. Either way the run logs why it
        ' stops and never reaches the version check, and the database keeps its procedures.
        moSite.Edit("registry/LocalMachine/software/microsoft/sms/setup/values.xml", """int"">1<", """int"">" & sType & "<")
        Dim sLog = moSite.Run("/SILENT")
        Assert.Contains("[" & sLine & "]", sLog)
        Assert.DoesNotContain("Version of CM", sLog)
        Assert.Contains("P ES_MIR_v5_Summary", moSite.Text("data/database.txt"))
    End Sub

    <Fact>
    Public Sub LogGoesToTheTempFolderWhenTheSmsLogsFolderCannotBeWritten()
        ' Sends the client log path to a folder that does not exist, so the log must fall back to
        ' the temp folder.
        moSite.Edit("registry/LocalMachine/software/microsoft/sms/client/configuration/client properties/values.xml", "\client\", "\missing\")
        moSite.Run("/SILENT")
        Dim sLog = moSite.Text("temp/ES_Uninstall.log")
        Assert.Contains("[Current User does not have permissions to Local SMS Path.]", sLog)
        Assert.Contains("[Uninstall completed.]", sLog)
    End Sub

    <Theory>
    <InlineData("BuildNumber=""7958"" />", "BuildNumber=""7711"" />", "CM12")>
    <InlineData("BuildNumber=""7958"" />", "BuildNumber=""8324"" /></Class><Class Name=""SMS_FeatureExtension""><Instance FeatureId=""1D4E9459-1A0C-4A8F-8F47-4010AAA8F9FC"" IsExposed=""1"" />", "CM12R2")>
    <InlineData("BuildNumber=""7958"" />", "BuildNumber=""8325"" /></Class><Class Name=""SMS_FeatureExtension""><Instance FeatureId=""1D4E9459-1A0C-4A8F-8F47-4010AAA8F9FC"" IsExposed=""0"" />", "CM12")>
    Public Sub VersionRulesDecideWhetherMIRv5FunctionsAreDropped(ByVal sOld As String, ByVal sNew As String, ByVal sVersion As String)
        moSite.Edit("data/repository.xml", sOld, sNew)
        Assert.Contains("[This is:" & sVersion & "]", moSite.Run("/SILENT"))
        ' Only a CM12R2 result drops fn_rbac_GS_Ralrato_MIR_v50. Build 7711 gives CM12, build 8324
        ' with the feature exposed gives CM12R2, and 8325 with it not exposed gives CM12. The
        ' Ralrato inventory classes go in every case.
        Assert.Equal(sVersion = "CM12R2", Not moSite.Text("data/database.txt").Contains("FN fn_rbac_GS_Ralrato_MIR_v50"))
        Assert.Empty(InventoryClasses().Where(Function(c) c.StartsWith("Ralrato")))
    End Sub

    <Fact>
    Public Sub SilentRemovesReportsSqlAndInventoryButNotThePackage()
        Dim sLog = moSite.Run("/SILENT")
        ' The catalogs must end up holding exactly the other products' objects and reports, and
        ' only the console usage inventory class may stay.
        Assert.Equal(msOtherObjects, Lines("data/database.txt"))
        Assert.Equal(msOtherReports, Lines("data/reports.txt"))
        Assert.Equal({"MICROSOFT|SYSTEM_CONSOLE_USAGE|1.0"}, InventoryClasses())
        Assert.Contains("Name=""Monitor Information Reporting""", moSite.Text("data/repository.xml"))
        Assert.Contains("[Report Server: localhost,14330]", sLog)
        Assert.Contains("[Report DB: CM_ABC]", sLog)
        Assert.Contains("[Base folder: ConfigMgr_ABC]", sLog)
        Assert.Contains("[Deleting: /ConfigMgr_ABC/Monitor Information Reporting v5/Monitor Help]", sLog)
        Assert.DoesNotContain("type=""3""", sLog)
    End Sub

    <Fact>
    Public Sub ObjectsAlreadyGoneAreLoggedAndTheRestStillRun()
        ' Removes one procedure, one table, one report and one inventory class beforehand, so each
        ' removal step meets an object already gone.
        moSite.Edit("data/database.txt", "P ES_MIR_v5_Details" & vbLf, "")
        moSite.Edit("data/database.txt", "U Ralrato_MIR_v5_Data" & vbLf, "")
        moSite.Edit("data/reports.txt", "/ConfigMgr_ABC/Monitor Information Reporting v5/Monitor Details" & vbLf, "")
        moSite.Edit("data/repository.xml", "<Instance SMSClassID=""Ralrato|MIR_v5|1.0"" />", "")
        Dim sLog = moSite.Run("/SILENT")
        ' Two database objects are missing, but exactly one ExecuteSQLStmt error is expected, for
        ' the table. Its message is the server's 3701 text with the name as the program gave it,
        ' dbo. prefix included.
        Assert.Single(Lines("client/logs/ES_Uninstall.log").Where(Function(l) l.Contains("Error handler triggered in ExecuteSQLStmt")))
        Assert.Contains("[Error handler triggered in ExecuteSQLStmt: Cannot drop the table 'dbo.Ralrato_MIR_v5_Data', because it does not exist or you do not have permission.", sLog)
        Assert.Equal(msOtherObjects, Lines("data/database.txt"))
        Assert.Contains("[Error in DeleteReports: The item '/ConfigMgr_ABC/Monitor Information Reporting v5/Monitor Details' cannot be found.]", sLog)
        ' After the missing report's error, the product folder and its Monitor Help report are
        ' still in the catalog.
        Assert.Equal({"/ConfigMgr_ABC/Monitor Information Reporting v5", "/ConfigMgr_ABC/Monitor Information Reporting v5/Monitor Help"}, Lines("data/reports.txt").Except(msOtherReports))
        Assert.Contains("[Error in DeleteMOF: Not found]", sLog)
        ' The missing inventory class logs Not found, and the product's other class stays
        ' registered.
        Assert.Contains("Ralrato|MIR_Res_v5|1.0", InventoryClasses())
    End Sub

    <Fact>
    Public Sub AMissingReportListIsLoggedAndRemovesNothing()
        File.Delete(Path.Combine(moSite.Folder, "MIRv5.xml"))
        Dim oBefore = {moSite.Text("data/database.txt"), moSite.Text("data/reports.txt"), moSite.Text("data/repository.xml")}
        ' Without MIRv5.xml the run logs a ReadXMLFile error. All three catalogs must then be
        ' exactly as they were.
        Assert.Contains("Error in ReadXMLFile", moSite.Run("/SILENT"))
        Assert.Equal(oBefore, {moSite.Text("data/database.txt"), moSite.Text("data/reports.txt"), moSite.Text("data/repository.xml")})
    End Sub

    <Fact>
    Public Sub CM07TurnsTheClassOffInSmsDefMofAndReachesReportsOverHttp()
        MakeCM07()
        Dim sOriginal = moSite.Text("sms/inboxes/clifiles.src/hinv/sms_def.mof")
        Dim sLog = moSite.Run("/SILENT")
        Assert.Contains("[This is:CM07]", sLog)
        ' At CM07 the report service is reached over plain HTTP on the default port, which is the
        ' port 80 that MakeCM07 set.
        Assert.Contains("[Trying http: http://localhost/reportserver/ReportService2005.asmx]", sLog)
        Assert.Equal(msOtherReports, Lines("data/reports.txt"))
        ' The function that only a CM12R2 run drops is kept at CM07.
        Assert.Contains("FN fn_rbac_GS_Ralrato_MIR_v50", moSite.Text("data/database.txt"))
        Assert.Equal(sOriginal, moSite.Text("sms/inboxes/clifiles.src/hinv/sms_defBackup.mof"))
        Dim sMof = moSite.Text("sms/inboxes/clifiles.src/hinv/sms_def.mof")
        ' The product's class block must read SMS_Report(FALSE), while other classes keep TRUE.
        ' Carriage returns are removed before the second check, so line ends don't matter.
        Assert.Matches("\[SMS_Report\(FALSE\),\s+SMS_Group_Name \(""Monitor Information v5""\),\s+SMS_Class_ID   \(""Ralrato\|MIR_v5\|1.0""\) \]\s+class ES_MIRv5", sMof)
        Assert.Contains("[ SMS_Report     (TRUE)," & vbLf & "  SMS_Group_Name (""System Console Usage"")", sMof.Replace(vbCr, ""))
        ' At CM07 all three inventory classes stay in the repository.
        Assert.Equal(3, InventoryClasses().Length)
    End Sub

    <Fact>
    Public Sub CM07TurnsWIRv3OffAlsoWhenTheInstallersBackupIsThere()
        MakeCM07()
        ' Renaming the list makes this a WIRv3 run. The copied sms_defBackup.mof and the appended
        ' ES_Warranty3 block check that the class is still switched off when a backup already
        ' exists.
        File.Move(Path.Combine(moSite.Folder, "MIRv5.xml"), Path.Combine(moSite.Folder, "WIRv3.xml"))
        Dim sHinv = Path.Combine(moSite.Folder, "sms/inboxes/clifiles.src/hinv")
        File.Copy(Path.Combine(sHinv, "sms_def.mof"), Path.Combine(sHinv, "sms_defBackup.mof"))
        File.AppendAllText(Path.Combine(sHinv, "sms_def.mof"), vbCrLf & "[ SMS_Report (TRUE)," & vbCrLf & "  SMS_Class_ID (""Ralrato|Warranty3|1.0"") ]" & vbCrLf & "class ES_Warranty3 : SMS_Class_Template" & vbCrLf & "{" & vbCrLf & "};" & vbCrLf)
        moSite.Run("/SILENT")
        Assert.Matches("\[SMS_Report\(FALSE\),\s+SMS_Class_ID \(""Ralrato\|Warranty3\|1.0""\) \]\s+class ES_Warranty3", File.ReadAllText(Path.Combine(sHinv, "sms_def.mof")))
    End Sub

    <Theory>
    <InlineData("WIR.xml", "WIR", "Warranty Information Reporting")>
    <InlineData("rdl/WIRv3.xml", "WIR3", "Warranty Information Reporting v3")>
    Public Sub WIRIsFoundBesideTheExeOrThroughItsRegistryLocationAndItsReportsRemoved(ByVal sList As String, ByVal sProduct As String, ByVal sFolder As String)
        ' This registry key gives RDL_Location as the rdl folder. So rdl/WIRv3.xml is found
        ' through the registry, while WIR.xml is found beside the exe.
        Dim sKey = Path.Combine(moSite.Folder, "registry/LocalMachine/software/ralrato/warranty_information_reporting_v3")
        File.Delete(Path.Combine(moSite.Folder, "MIRv5.xml"))
        Directory.CreateDirectory(Path.Combine(moSite.Folder, "rdl"))
        File.WriteAllText(Path.Combine(moSite.Folder, sList), "<Reports><Report Name=""Warranty Summary""/></Reports>")
        Directory.CreateDirectory(sKey)
        File.WriteAllText(Path.Combine(sKey, "values.xml"), "<values><value name=""RDL_Location"" type=""string"">" & moSite.Folder & "/rdl\</value></values>")
        ' Adds the product folder and its one report to the catalog. After the run, no line with
        ' Warranty may remain, folder included.
        File.AppendAllText(Path.Combine(moSite.Folder, "data/reports.txt"), "/ConfigMgr_ABC/" & sFolder & vbLf & "/ConfigMgr_ABC/" & sFolder & "/Warranty Summary" & vbLf)
        Assert.Contains("[Uninstalling " & sProduct & "]", moSite.Run("/SILENT"))
        Assert.DoesNotContain("Warranty", moSite.Text("data/reports.txt"))
    End Sub

    <Fact>
    Public Sub WithNoProductFoundTheFormIsNotShown()
        File.Delete(Path.Combine(moSite.Folder, "MIRv5.xml"))
        ' Run without /SILENT. With no report list the run must log the DeterminProgram error and
        ' never begin uninstalling.
        Dim sLog = moSite.Run("")
        Assert.Contains("[Error in DeterminProgram: ", sLog)
        Assert.DoesNotContain("Uninstalling", sLog)
    End Sub

    <Fact>
    Public Sub EWRRemovesEachReportListAndKeepsItsFolder()
        File.Delete(Path.Combine(moSite.Folder, "MIRv5.xml"))
        ' Two report lists, each with one report and one procedure. Both procedures are also added
        ' to the database catalog so their removal can be checked.
        File.WriteAllText(Path.Combine(moSite.Folder, "IIS.xml"), "<Reports><Report Name=""IIS Sites""><SQL Name=""ES_EWR_IIS""/></Report></Reports>")
        File.WriteAllText(Path.Combine(moSite.Folder, "Adobe.xml"), "<Reports><Report Name=""Adobe Products""><SQL Name=""ES_EWR_Adobe""/></Report></Reports>")
        File.AppendAllText(Path.Combine(moSite.Folder, "data/database.txt"), "P ES_EWR_IIS" & vbLf & "P ES_EWR_Adobe" & vbLf)
        Dim sLog = moSite.Run("/SILENT")
        Assert.Contains("[Uninstalling EWRv5]", sLog)
        Assert.DoesNotContain("ES_EWR", moSite.Text("data/database.txt"))
        Assert.Contains("U Ralrato_MIR_v5_Data", moSite.Text("data/database.txt"))
        Assert.Contains("[Deleting: /ConfigMgr_ABC/Enhanced Web Reporting/Adobe Products]", sLog)
        ' The shared Enhanced Web Reporting folder stays while the Adobe report in it goes, and
        ' the MIR table is left alone.
        Assert.Contains("/ConfigMgr_ABC/Enhanced Web Reporting" & vbLf, moSite.Text("data/reports.txt"))
        Assert.DoesNotContain("Adobe Products", moSite.Text("data/reports.txt"))
    End Sub

    <Fact>
    Public Sub LogRollsToTheBackupPastTwoMillionBytes()
        ' Site type 2 stops the run early, so the new log holds only the header entries.
        moSite.Edit("registry/LocalMachine/software/microsoft/sms/setup/values.xml", """int"">1<", """int"">2<")
        ' Exactly 2,000,000 bytes of filler. The separator entry is still appended to this log,
        ' which then becomes ES_Uninstall.lo_, and the fresh log starts with the Uninstall Program
        ' entry.
        File.WriteAllText(Path.Combine(moSite.Folder, "client/logs/ES_Uninstall.log"), New String("x"c, 2000000))
        Dim sLog = moSite.Run("/SILENT")
        Dim sBackup = moSite.Text("client/logs/ES_Uninstall.lo_")
        Assert.StartsWith(New String("x"c, 2000000) & "<![LOG[::::::::::::::::::::::::::::::::::]LOG]!><time=", sBackup)
        ' The entry format checked: the time with .000 and offset +240, a date of one- or
        ' two-digit parts and a four-digit year, an empty context, type 1, and the exe's path as
        ' the file.
        Assert.Matches("^<!\[LOG\[Uninstall Program\]LOG\]!><time=""\d\d:\d\d:\d\d\.000\+240"" date=""\d{1,2}-\d{1,2}-\d{4}"" component=""[^""]+"" context="""" type=""1"" thread=""0"" file=""[^""]+IxlaRio\.exe"">\r?\n", sLog)
    End Sub
End Class
