' Removes installed reporting components from a configuration site server. It drops stored
' procedures and, for MIRv5, tables, views, synonyms and functions from the site database. It
' deletes reports and their folder from Reporting Services, deletes a package, and removes the
' inventory class, either by editing sms_def.mof or by deleting WMI inventory classes. Main checks
' the site type in the registry, connects to the WMI provider, and works out the version and
' program; it then runs RunUninstall directly under /SILENT or shows frmMain. Report lists read
' from XML fill global arrays that DeleteSPs and DeleteReports walk. GetDatabaseName,
' GetBaseFolder and DeleteMOF set server, database, folder and file-path values just before the
' steps that read them.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web.Services.Protocols
Imports Microsoft.Win32
Imports System.Management
Imports System.Security.Permissions
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports System.Reflection

''' <summary>
''' Uninstall steps share state through module fields and globals, so the call order in Main and
''' RunUninstall matters. Later steps read values that earlier steps set.
''' </summary>
Module Uninstall

    ''' <summary>
    ''' Full path of the live sms_def.mof, built in DeleteMOF and renamed aside by RenameMOF.
    ''' </summary>
    Private msPath As String
    ''' <summary>
    ''' Full path of sms_defEdited.mof, the name the working copy gets just before it becomes the
    ''' live file.
    ''' </summary>
    Private msPathEdited As String
    ''' <summary>
    ''' Starts as the sms_defBackup.mof path; BackupMOF may switch it to a numbered name, and
    ''' EditMOF and RenameMOF then use whichever path it holds.
    ''' </summary>
    Private msPathToEdit As String
    ''' <summary>
    ''' Passed as the flags argument of ExecQuery; in the WMI scripting API, 16 asks for the call to
    ''' return at once and results to be read as they arrive.
    ''' </summary>
    Private Const wbemFlagReturnImmediately As Integer = 16
    Public Const CM07 As Integer = 1
    Public Const CM12 As Integer = 2

    ''' <summary>
    ''' A single proxy shared by every report deletion; SetSRSCredentials must set its Url and
    ''' credentials before DeleteReports calls DeleteItem.
    ''' </summary>
    Private rs As ReportService2005.ReportingService2005 = New ReportService2005.ReportingService2005()
    ''' <summary>
    ''' Main subroutine that manages the complete uninstall process from start to finish.
    ''' </summary>
    Public Sub RunUninstall()
        ' EWR products take a reports-only path over every XML file beside the exe, and show no
        ' completion message box.
        If gsProductName = "EWRv4" Or gsProductName = "EWRv5" Then
            If gbUninstallReports Then
                ReadEWRXMLFiles()    'Read the XML file loaded from the distribution point
            End If
        Else
            AddLine("Uninstalling: " & gsFileName, 1)
            ReadXMLFile()
            If gbUninstallReports Then
                ' Apart from DeleteSPs and DeleteReports, these steps act only when gsProgram is
                ' MIRv5, and DeleteFunctions also needs CM12R2.
                DeleteSPs()
                DeleteTables()
                DeleteViews()
                DeleteSynonyms()
                DeleteFunctions()
                DeleteReports()
            End If
            ' Silent mode never sets gbUninstallPkg here, so the package is only removed when that
            ' flag comes from elsewhere, such as the form.
            If gbUninstallPkg Then DeletePkg()
            If gbUninstallInventory Then DeleteMOF()
            If Not gbSilent Then
                MsgBox("Uninstall Completed.", MsgBoxStyle.OkOnly)
            End If
        End If
        AddLine("Uninstall completed.", 1)
        ' Ends the application's message loop once logging is done, whichever path was taken
        ' above.
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Start of the program
    ''' </summary>
    ''' <remarks></remarks>
    <STAThread()>
    Sub Main()
        ' The log is set up first so every later step, including the site-server check, can write
        ' to it.
        GetLogFilePath()
        AddIntroToLogFile()
        'Verify if this is a site Server
        VerifySiteServer()
        'Connect to WMI
        goConnection = ConnectToWMI("", "", "")
        ' VerifySiteServer sets this to True only for site type 1, so on any other type nothing
        ' below runs and Main simply returns.
        If gbSiteServer Then
            DetermineSCCMVersion()
            DetermineProgram()
            ' Silent mode turns on inventory and report removal and runs at once; package removal
            ' is left off.
            If ReadCommandLine("/SILENT") Then
                gbSilent = True
                ' The list is named after the detected program, for example gsProgram "MIRv5"
                ' gives "<startup folder>\MIRv5.xml".
                gsFileName = Application.StartupPath & "\" & gsProgram & ".xml"
                gbUninstallInventory = True
                gbUninstallReports = True
                RunUninstall()
            Else
                gsFileName = Application.StartupPath & "\" & gsProgram & ".xml"
                ' In interactive mode the form decides which gb* flags are set before it starts
                ' the uninstall.
                frmMain.ShowDialog()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the report list at gsFileName. Reports and their SQL entries are both 1-based, and each
    ''' report points at its first SQL entry with iSQLEntryPoint.
    ''' </summary>
    Private Sub ReadXMLFile()
        ' Any failure, including a Report or SQL node with no Name attribute (Attributes returns
        ' Nothing, so .Value throws), stops reading and leaves the arrays and counts as far as
        ' they got.
        Try
            Dim oDoc As New Xml.XmlDocument
            ' Counts and arrays are reset on every call, so each file read by ReadEWRXMLFiles
            ' replaces the previous list rather than adding to it; index 0 is never filled.
            giReportCount = 0
            giTotalSQL = 0
            ReDim gsListofReports(0)
            ReDim goSQL(0)
            oDoc.Load(gsFileName)
            For Each oReport As Xml.XmlNode In oDoc.SelectNodes("/Reports/Report")
                giReportCount = giReportCount + 1
                ReDim Preserve gsListofReports(giReportCount)
                gsListofReports(giReportCount).sName = oReport.Attributes("Name").Value
                ' Entry points run on from the previous report: if the first report has two SQL
                ' nodes, it gets entry point 1 and count 2, and the second report starts at 3.
                gsListofReports(giReportCount).iSQLEntryPoint = giTotalSQL + 1
                For Each oSQL As Xml.XmlNode In oReport.SelectNodes("SQL")
                    giTotalSQL = giTotalSQL + 1
                    ReDim Preserve goSQL(giTotalSQL)
                    goSQL(giTotalSQL).sName = oSQL.Attributes("Name").Value
                    ' iNumSQL is the per-report count that DeleteSPs adds to iSQLEntryPoint to
                    ' find that report's last SQL entry.
                    gsListofReports(giReportCount).iNumSQL = gsListofReports(giReportCount).iNumSQL + 1
                Next
            Next
        Catch ex As Exception
            ' Level 3 is the level this module uses for every error line written to the log.
            AddLine("Error in ReadXMLFile: " & ex.Message, 3)
        End Try
    End Sub

    ''' <summary>
    ''' Every XML file beside the exe is one EWR report list; each is read and its stored procedures
    ''' and reports removed in turn.
    ''' </summary>
    Private Sub ReadEWRXMLFiles()
        Try
            ' Only the top level of the startup folder is searched; each file found is treated as
            ' its own report list.
            For Each sFile As String In My.Computer.FileSystem.GetFiles(Application.StartupPath, FileIO.SearchOption.SearchTopLevelOnly, "*.xml")
                gsFileName = sFile
                AddLine("Uninstalling: " & gsFileName, 1)
                ' ReadXMLFile overwrites the global lists, so each DeleteSPs and DeleteReports
                ' pair sees only the current file's entries.
                ReadXMLFile()
                DeleteSPs()
                DeleteReports()
            Next
        Catch ex As Exception
            ' An exception from a delete step, such as a failed SQL connection in DeleteSPs, ends
            ' the loop here and the remaining files are not processed.
            AddLine("Error in ReadEWRXMLFiles: " & ex.Message, 3)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the report-list file name to the Reporting Services folder that holds its reports. The
    ''' checks run in order, and the Adobe test is case-sensitive while the others upper-case the
    ''' name. When nothing matches, the function falls through and returns Nothing.
    ''' </summary>
    Private Function GetFolderName() As String
        'This function determines the program and returns the corresponding folder name
        Try
            AddLine("FileName: " & gsFileName, 1)
            If gsFileName.ToUpper.Contains("MIRV4.XML") Then
                Return "Monitor Information Reporting v4"
            ElseIf gsFileName.ToUpper.Contains("MIRV5.XML") Then
                Return "Monitor Information Reporting v5"
            ElseIf gsFileName.ToUpper.Contains("MIR.XML") Then
                Return "Monitor Information Reporting"
            ElseIf gsFileName.ToUpper.Contains("WIRV3.XML") Or gsFileName.ToUpper.Contains("3.5") Then
                Return "Warranty Information Reporting v3"
            ElseIf gsFileName.ToUpper.Contains("WIR.XML") Then
                Return "Warranty Information Reporting"
            ElseIf gsFileName.Contains("Adobe.xml") Then
                Return "Enhanced Web Reporting"
            End If
        Catch ex As Exception
            AddLine("Error in GetFolderName: " + ex.Message, 3)
        End Try
    End Function

    ''' <summary>
    ''' Has no declared return type, so it returns Object. DeleteMOF passes the result as the search
    ''' text for CheckMOFforEdit. WIR.XML and WIRV3.XML both map to the same ES_Warranty3 class text
    ''' that EditMOF looks for.
    ''' </summary>
    Private Function GetClassName()
        'This function determines the Class name used on the Mof Edit
        Try
            If gsFileName.ToUpper.Contains("MIRV4.XML") Then
                Return "class ES_MIR"
            ElseIf gsFileName.ToUpper.Contains("MIRV5.XML") Then
                Return "class ES_MIRv5"
            ElseIf gsFileName.ToUpper.Contains("MIR.XML") Then
                Return "Monitor Information Reporting"
            ElseIf gsFileName.ToUpper.Contains("WIR.XML") Or gsFileName.ToUpper.Contains("WIRV3.XML") Then
                Return "class ES_Warranty3"
            ElseIf gsFileName.Contains("Adobe.xml") Then
                Return "Enhanced Web Reporting"
            End If
        Catch ex As Exception
            AddLine("Error in GetClassName: " + ex.Message, 3)
        End Try
    End Function

    Private Sub CheckServerName()
        ' Cuts the server name at its first "/", so "SQL01/extra" becomes "SQL01"; a name starting
        ' with "/" (position 0) or without one is left unchanged.
        Dim iPosition As Integer = gsServer.IndexOf("/")
        If iPosition > 0 Then gsServer = gsServer.Substring(0, iPosition)
    End Sub

    Private Sub DeleteMOF()
        Try
            ' gsSCCMVer comes from DetermineSCCMVersion, which folds CM16 into CM12R2; any other
            ' value matches no case and nothing is removed.
            Select Case gsSCCMVer
                Case "CM07"
                    ' GetValue returns the "" default when the value is missing and Nothing when
                    ' the key is missing; both compare equal to "" in VB, so both exit here.
                    msPath = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\SMS\Setup", "Installation Directory", "")
                    If msPath = "" Then
                        AddLine("MOF file not found at: " & msPath & "\inboxes\clifiles.src\hinv\sms_def.mof. MOF edit not turned off.", 2)
                        Exit Sub
                    End If
                    ' With an install directory of D:\SMS this gives
                    ' D:\SMS\inboxes\clifiles.src\hinv\sms_def.mof, with sms_defBackup.mof and
                    ' sms_defEdited.mof built beside it below.
                    msPath = msPath & "\inboxes\clifiles.src\hinv\sms_def.mof"
                    msPathEdited = My.Computer.FileSystem.GetParentPath(msPath)
                    msPathToEdit = msPathEdited & "\sms_defBackup.mof"
                    msPathEdited = msPathEdited & "\sms_defEdited.mof"
                    ' The check reads msPathToEdit, the backup name, not the live file. If no
                    ' backup exists, the open fails, the error is logged, and False comes back, so
                    ' the edit goes ahead.
                    If CheckMOFforEdit(GetClassName()) Then
                        Exit Sub
                    End If
                    ' Order matters: BackupMOF copies the live file to the working path, EditMOF
                    ' rewrites that copy, and RenameMOF swaps it in as sms_def.mof.
                    BackupMOF("sms_defBackup")
                    EditMOF()
                    RenameMOF("sms_def")
                Case "CM12", "CM12R2"
                    Dim sQuery As String
                    Dim WMIObject As Management.ManagementObject
                    ' Sets gsClassName from gsProgram; for any other program the previous value is
                    ' kept and used in the query.
                    DetermineMOFName()
                    ' The object path is keyed on SMSClassID, e.g.
                    ' \root\sms\site_ABC:SMS_InventoryClass.SMSClassID='Ralrato|MIR_v4|1.0'.
                    sQuery = "\root\sms\site_" & gsSiteCode & ":SMS_InventoryClass.SMSClassID='" & gsClassName & "'"
                    AddLine("Squery: " & sQuery, 1)
                    ' The path names no server, so the local site namespace is used; Delete
                    ' removes that inventory class definition.
                    WMIObject = New Management.ManagementObject(sQuery)
                    WMIObject.Delete()

                    ' MIRv5 has a second class. gsClassName is overwritten here and keeps the
                    ' second class ID afterwards.
                    If gsProgram = "MIRv5" Then
                        gsClassName = "Ralrato|MIR_Res_v5|1.0"
                        sQuery = "\root\sms\site_" & gsSiteCode & ":SMS_InventoryClass.SMSClassID='" & gsClassName & "'"
                        AddLine("Squery: " & sQuery, 1)
                        WMIObject = New Management.ManagementObject(sQuery)
                        WMIObject.Delete()
                    End If

                    AddLine("MOF Deleted successfully.", 1)
            End Select
        Catch ex As Exception
            ' If the first Delete throws, for example because the class is already gone, the
            ' second MIRv5 class is not attempted.
            AddLine("Error in DeleteMOF: " & ex.Message, 3)
        End Try
    End Sub

    Private Sub EditMOF()
        Dim sLine As String = ""
        Dim ilocation As Integer
        Try
            ' After BackupMOF, msPathToEdit holds a fresh copy of the live file, and that copy is
            ' what gets edited.
            sLine = My.Computer.FileSystem.ReadAllText(msPathToEdit)
            ' gsProgram is worked out again here, and its value picks which class text to search
            ' for.
            DetermineProgram()
            If gsProgram = "WIR" Or gsProgram = "WIRv3" Then
                ' InStr is 1-based and returns 0 when the text is absent or no branch matched; in
                ' that case the file is written back unchanged.
                ilocation = InStr(sLine, "class ES_Warranty3", CompareMethod.Binary)
            ElseIf gsProgram = "MIRv4" Then
                ilocation = InStr(sLine, "class ES_MIR", CompareMethod.Binary)
            ElseIf gsProgram = "MIRv5" Then
                ilocation = InStr(sLine, "class ES_MIRv5", CompareMethod.Binary)
            End If

            If ilocation > 0 Then
                ' With ilocation 101, sFirst holds characters 0 to 99, and sSecond starts at index
                ' 100, at "class".
                Dim sFirst As String = sLine.Substring(0, ilocation - 1)
                Dim sNewLine As String
                Dim sSecond As String = sLine.Substring(ilocation - 1)
                sSecond = "  " & sSecond
                Dim sbracket As String
                Dim iParPos As Integer
                ' The last "[" before the class starts the qualifier block above it. Without one,
                ' Substring(-1) throws, and the working copy is left unchanged.
                iParPos = sFirst.LastIndexOf("[")
                sbracket = sFirst.Substring(iParPos)
                ' The two characters just before the "[" are dropped here, and a vbCrLf is put
                ' back when the pieces are joined below.
                sNewLine = sFirst.Substring(0, iParPos - 2)
                ' Everything before the first ")" in the block is replaced, so "[SMS_Report(TRUE),
                ' SMS_Group_Name(...)]" becomes "[SMS_Report(FALSE), SMS_Group_Name(...)]".
                If InStr(sbracket, "SMS_Report", CompareMethod.Binary) <> 0 Then
                    iParPos = sbracket.IndexOf(")")
                    If iParPos > 0 Then
                        sbracket = "[SMS_Report(FALSE" & sbracket.Substring(iParPos)
                    End If
                End If
                sLine = sNewLine & vbCrLf & sbracket & sSecond
            End If
            ' The rebuilt text overwrites the working copy at msPathToEdit, not the live file.
            RecreateMOFFile(sLine)
            AddLine("smsDef.MOF edit of turned off", 1)
        Catch ex As Exception
            AddLine("Error in EditMOF: " & ex.Message, 3)
        End Try
    End Sub

    ''' <summary>
    ''' The working copy becomes &lt;sType&gt;Edited.mof, the live file is moved aside, and the
    ''' edited file then takes the live name. The live name is therefore free before the last
    ''' rename. When the first rename fails, nothing is moved.
    ''' </summary>
    Private Sub RenameMOF(ByVal sType As String)
        Dim iCount As Integer
        Dim bRenamed As Boolean
        Try
            ' RenameFile takes only a new file name in the same folder, so the result is the
            ' msPathEdited path. If that name is already taken, this throws, and the live file is
            ' never touched.
            My.Computer.FileSystem.RenameFile(msPathToEdit, sType & "Edited.mof")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Warranty Information Reporting Setup")
            Exit Sub
        End Try

        bRenamed = False
        ' Tries sms_defBackup.mof, then sms_defBackup1.mof to sms_defBackup10.mof: eleven names in
        ' all, and the loop stops at the first rename that works.
        For iCount = 0 To 10
            If bRenamed Then Exit For
            Try
                If iCount = 0 Then
                    My.Computer.FileSystem.RenameFile(msPath, sType & "Backup.mof")
                Else
                    My.Computer.FileSystem.RenameFile(msPath, sType & "Backup" & iCount.ToString & ".mof")
                End If
                bRenamed = True
            Catch ex As Exception
                bRenamed = False
            End Try
        Next
        If Not bRenamed Then
            My.Computer.FileSystem.DeleteFile(msPathToEdit)
            My.Computer.FileSystem.RenameFile(msPath, sType & "Backup.mof")
        End If
        ' Not inside a Try, so a failure here goes up to DeleteMOF's handler and is logged there.
        My.Computer.FileSystem.RenameFile(msPathEdited, sType & ".mof")
    End Sub

    Private Sub RecreateMOFFile(ByVal sLine As String)
        Dim iPositionR As Integer
        ' FileMode.Create truncates an existing file. The StreamWriter writes UTF-8 without a
        ' byte-order mark, whatever encoding the original MOF used.
        Dim fs1 As New FileStream(msPathToEdit, FileMode.Create)
        Dim streamWriter1 As StreamWriter = New StreamWriter(fs1)

        Dim sSubLine As String
        Try
            ' Splits on CRLF and writes each piece with WriteLine. "a\r\nb" is written as
            ' "a\r\nb\r\n", so a final line without a break gains one. An empty input gives an
            ' empty file.
            Do While sLine <> ""     'Read to end of file
                iPositionR = sLine.IndexOf(vbCrLf)
                If iPositionR <> -1 Then    'If the return was found process the line normally
                    sSubLine = sLine.Substring(0, iPositionR)
                    streamWriter1.WriteLine(sSubLine)     'Write each line
                    sLine = sLine.Substring(iPositionR + 2)
                Else                        'Reached end of text without end of line marker
                    streamWriter1.WriteLine(sLine)
                    Exit Do
                End If
            Loop
        Catch ex As Exception
            AddLine("Error handler triggered in RecreateMOFFile", 3)
        End Try
        ' The writer and stream are closed after the Try, so they are also closed when a write
        ' fails partway.
        streamWriter1.Close()
        fs1.Close()
    End Sub

    Private Sub BackupMOF(ByVal sType As String)
        Dim iCount As Integer
        Dim bFound As Boolean
        Try
            ' If sms_defBackup.mof already exists, the first free name from sms_defBackup1.mof to
            ' sms_defBackup10.mof becomes the working path for the rest of the MOF steps.
            If My.Computer.FileSystem.FileExists(msPathToEdit) Then
                Dim sOutPath As String
                Dim sOutName As String
                bFound = False
                For iCount = 1 To 10
                    sOutPath = My.Computer.FileSystem.GetParentPath(msPathToEdit)
                    sOutName = sType & iCount.ToString & ".mof"
                    If Not My.Computer.FileSystem.FileExists(sOutPath & "\" & sOutName) Then
                        msPathToEdit = sOutPath & "\" & sOutName
                        bFound = True
                        Exit For
                    End If
                Next
                ' When all ten numbered names are taken, the existing base backup is deleted and
                ' its name is reused.
                If Not bFound Then
                    My.Computer.FileSystem.DeleteFile(msPathToEdit)
                End If
            End If
            ' CopyFile without overwrite throws if the target exists; any error is only logged,
            ' and EditMOF then runs on whatever file is at msPathToEdit.
            My.Computer.FileSystem.CopyFile(msPath, msPathToEdit)
            AddLine("Backup Complete: " & sType, 1)
        Catch ex As Exception
            AddLine("Error handler triggered in BackupMOF.", 3)
        End Try


    End Sub

    Private Function CheckMOFforEdit(ByVal sstring As String) As Boolean
        'This routine returns true or false if the string is found in the mof file passed
        Try
            Dim sMOF As StreamReader
            sMOF = File.OpenText(msPathToEdit)
            Dim sLine As String = sMOF.ReadToEnd
            ' The search is case-sensitive. On any error the function keeps its default False, so
            ' the edit proceeds.
            If InStr(sLine, sstring, CompareMethod.Binary) <> 0 Then
                CheckMOFforEdit = True
                AddLine("MOF edit exists for: " & sstring, 1)
            Else
                CheckMOFforEdit = False
            End If
            sMOF.Close()
        Catch ex As Exception
            AddLine("Error handler triggered in CheckMOFforEdit: " & ex.Message, 3)
        End Try
    End Function

    Private Sub DetermineMOFName()
        ' These are the SMSClassID keys that DeleteMOF puts into the SMS_InventoryClass object
        ' path.
        Select Case gsProgram
            Case "MIRv4"
                gsClassName = "Ralrato|MIR_v4|1.0"
            Case "MIRv5"
                gsClassName = "Ralrato|MIR_v5|1.0"
            Case "WIR", "WIRv3"
                gsClassName = "Ralrato|Warranty3|1.0"
        End Select
        AddLine("MOF Name is: " & gsClassName, 1)
    End Sub

    Private Sub DeletePkg()
        'This sub deletes the Package 
        Try
            Dim sQuery As String
            Dim objInstance As Object
            Dim objItems As Object
            ' No query is built for any other product name, and the error from ExecQuery is caught
            ' and logged below.
            If gsProductName = "MIR" Then
                sQuery = "Select * from sms_package where Name = 'Monitor Information Reporting'"
            ElseIf gsProductName = "WIR" Then
                sQuery = "Select * from sms_package where Name = 'Warranty Information Reporting'"
            End If
            objItems = goConnection.ExecQuery(sQuery, , wbemFlagReturnImmediately)
            For Each objInstance In objItems
                ' delete_ is the SWbemObject call that removes the instance; every package with
                ' the matching name is deleted.
                objInstance.delete_()
            Next
            ' Logged after the loop, so it also appears when no package matched.
            AddLine("Package deleted successfully", 1)
        Catch ex As Exception
            AddLine("Error in DeletePkg: " & ex.Message, 3)
        End Try

    End Sub

    Private Sub DeleteReports()
        ' Fills gsSRSFolder and, for non-CM07 sites, gsReportServerURI; SetSRSCredentials reads
        ' the URI next.
        GetBaseFolder()
        Dim i As Integer
        Dim sName As String
        Dim sFolderName As String = GetFolderName()
        'Add credentials to the connection object.
        SetSRSCredentials()
        Try
            For i = 1 To giReportCount
                ' With base folder "Reports_ABC", folder "Monitor Information Reporting v5" and
                ' report "Monitors", the path is "/Reports_ABC/Monitor Information Reporting
                ' v5/Monitors".
                sName = "/" & gsSRSFolder & "/" & sFolderName & "/" & gsListofReports(i).sName
                AddLine("Deleting: " & sName, 1)
                ' The first failed delete leaves the loop, so later reports stay, and their folder
                ' is not removed.
                rs.DeleteItem(sName)
            Next
            ' The Enhanced Web Reporting folder itself is left in place; only the reports listed
            ' in each file are deleted from it.
            If sFolderName <> "Enhanced Web Reporting" Then
                sName = "/" & gsSRSFolder & "/" & sFolderName
                rs.DeleteItem(sName)
            End If
        Catch ex As Exception
            AddLine("Error in DeleteReports: " & ex.Message, 3)
        End Try
    End Sub

    Public Sub VerifySiteServer()
        'This function verifies if this is a Site server
        Try
            Dim iSiteType As Integer
            Dim oReg As RegistryKey
            ' The 32-bit registry view is checked first; the 64-bit view is tried only when the
            ' key is absent there.
            oReg = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32)
            oReg = oReg.OpenSubKey("SOFTWARE\Microsoft\SMS\Setup")
            If oReg IsNot Nothing Then
                ' A missing Type value gives Nothing, which converts to 0 and so counts as not a
                ' site server.
                iSiteType = oReg.GetValue("Type")
            Else
                oReg = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
                oReg = oReg.OpenSubKey("SOFTWARE\Microsoft\SMS\Setup")
                ' If the key is missing from both views, oReg is Nothing here, and the
                ' NullReferenceException is handled below as not a site server.
                iSiteType = oReg.GetValue("Type")
            End If

            ' VB converts "1" and "8" to numbers for this comparison. Type 8 is only logged and
            ' leaves gbSiteServer as it was.
            If iSiteType = "1" Then
                AddLine("This is a SMS Server", 1)
                gbSiteServer = True
            ElseIf iSiteType = "8" Then
                AddLine("This is a CAS", 1)
            Else
                AddLine("Not a SMS site Server", 3)
                gbSiteServer = False
                ' This does not return from Main; Main goes on, but with gbSiteServer False it
                ' skips all uninstall work.
                Application.Exit()
            End If
        Catch ex As Exception
            AddLine("Error in VerifySiteServer: " & ex.Message, 3)
            AddLine("Not a SMS site Server", 3)
            gbSiteServer = False
        End Try
    End Sub

    ''' <summary>
    ''' This routine deletes all the stored procedures used by the reports.
    ''' </summary>
    Private Sub DeleteSPs()
        Dim iCount As Integer

        ' Sets gsServer and gsDB for ExecuteSQLStmt; it runs again for every report list read.
        GetDatabaseName()
        For iCount = 1 To giReportCount
            If gsListofReports(iCount).iNumSQL > 0 Then
                Dim iEntry As Integer = gsListofReports(iCount).iSQLEntryPoint
                ' A report with entry point 3 and two SQL entries covers goSQL(3) and goSQL(4).
                Dim iMax As Integer = iEntry + gsListofReports(iCount).iNumSQL - 1
                Dim iCounter As Integer
                Dim sName As String

                For iCounter = iEntry To iMax
                    sName = goSQL(iCounter).sName
                    AddLine("Sql Name: " & sName, 1)
                    ' IF EXISTS keeps a missing procedure from raising an error. A name such as
                    ' a'b] becomes 'a''b]' in the literal and [a'b]]] in the brackets, with quotes
                    ' doubled in the first and closing brackets doubled in the second.
                    ExecuteSQLStmt("IF EXISTS (SELECT name FROM sysobjects WHERE name = '" & Replace(sName, "'", "''") & "' AND type = 'P') Drop Procedure [" & Replace(sName, "]", "]]") & "]", sName)

                    iEntry = iEntry + 1
                Next
            End If
        Next
        AddLine("Successfully deleted SP's", 1)
    End Sub

    Private Sub DeleteTables()
        AddLine("Starting Uninstall of Tables", 1)
        Dim sSQL As String
        Select Case gsProgram
            Case "MIRv5"


                ' These DROP statements have no existence check, so an object that is already gone
                ' raises a SqlException; ExecuteSQLStmt logs it, and the loop goes on.
                For i As Integer = 1 To 4
                    Select Case i
                        Case 1
                            sSQL = "DROP TABLE dbo.Ralrato_MIR_Res_v5_Data"
                        Case 2
                            sSQL = "DROP TABLE dbo.Ralrato_MIR_Res_v5_HIST"
                        Case 3
                            sSQL = "DROP TABLE dbo.Ralrato_MIR_v5_Data"
                        Case 4
                            sSQL = "DROP TABLE dbo.Ralrato_MIR_v5_HIST"
                    End Select
                    ' The second argument only labels the log line if the statement fails.
                    ExecuteSQLStmt(sSQL, "Tables")
                Next
        End Select

        AddLine("Uninstall of tables completed.", 1)
    End Sub

    Private Sub DeleteViews()
        AddLine("Starting Uninstall of Views", 1)
        Dim sSQL As String
        Select Case gsProgram
            Case "MIRv5"


                ' Only MIRv5 has views to drop; for other programs just the start and end log
                ' lines are written.
                For i As Integer = 1 To 4
                    Select Case i
                        Case 1
                            sSQL = "DROP VIEW dbo.v_GS_Ralrato_MIR_Res_v50"
                        Case 2
                            sSQL = "DROP VIEW dbo.v_GS_Ralrato_MIR_v50"
                        Case 3
                            sSQL = "DROP VIEW dbo.v_HS_Ralrato_MIR_Res_v50"
                        Case 4
                            sSQL = "DROP VIEW dbo.v_HS_Ralrato_MIR_v50"
                    End Select
                    ExecuteSQLStmt(sSQL, "Views")
                Next
        End Select

        AddLine("Uninstall of views completed.", 1)
    End Sub

    Private Sub DeleteSynonyms()
        AddLine("Starting Uninstall of Synonyms", 1)
        Dim sSQL As String
        Select Case gsProgram
            Case "MIRv5"


                ' The two synonyms are dropped the same way as the tables, each failure logged
                ' without stopping the next.
                For i As Integer = 1 To 2
                    Select Case i
                        Case 1
                            sSQL = "DROP SYNONYM dbo.v_GS_MIR_Res_v50"
                        Case 2
                            sSQL = "DROP SYNONYM dbo.v_GS_MIR_v50"

                    End Select
                    ExecuteSQLStmt(sSQL, "Synonym")
                Next
        End Select

        AddLine("Uninstall of Synonyms completed.", 1)
    End Sub

    Private Sub DeleteFunctions()
        Dim sSQL As String
        Select Case gsProgram
            Case "MIRv5"

                ' CM12R2 here also covers sites detected as CM16, because DetermineSCCMVersion
                ' maps CM16 to CM12R2.
                If gsSCCMVer = "CM12R2" Then
                    AddLine("Starting Uninstall of Functions", 1)

                    For i As Integer = 1 To 2
                        Select Case i
                            Case 1
                                sSQL = "DROP Function dbo.fn_rbac_GS_Ralrato_MIR_Res_v50"
                            Case 2
                                sSQL = "DROP Function dbo.fn_rbac_GS_Ralrato_MIR_v50"
                        End Select
                        ExecuteSQLStmt(sSQL, "Functions")
                    Next
                    AddLine("Uninstall of Functions completed.", 1)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' A new connection with Windows authentication is opened, and closed, for every statement.
    ''' Only SqlException is caught, so a failure to open still throws to the caller.
    ''' </summary>
    Private Sub ExecuteSQLStmt(ByVal sql As String, ByVal sName As String)
        ' Create New SqlConnection object by using the parametarized constructor that accepts connectionstring 
        gsConnectionString = "Server=" & gsServer & ";Database=" & gsDB & "; Trusted_Connection=True;"
        ' With gsServer "SQL01" and gsDB "SiteDB", the string is "Server=SQL01;Database=SiteDB;
        ' Trusted_Connection=True;"; GetDatabaseName must have run first.
        goConn = New SqlConnection(gsConnectionString)

        ' If the connection is in open state , then close it 
        If goConn.State = ConnectionState.Open Then
            goConn.Close()
        End If
        ' Set the new connection string to the SqlConnection object 
        goConn.ConnectionString = gsConnectionString
        ' Open sits outside the Try, so a connection failure goes to the caller, and from
        ' DeleteSPs up through RunUninstall.
        goConn.Open()

        goCmd = New SqlCommand(sql, goConn)
        Try
            goCmd.ExecuteNonQuery()
        Catch ex As SqlException
            ' The label is appended straight after the message text, for example the procedure
            ' name or "Tables".
            AddLine("Error handler triggered in ExecuteSQLStmt: " & ex.Message & sName, 3)
            AddLine("Sql query: " & sql, 1)
        End Try
        goCmd.Dispose()
        goConn.Close()
    End Sub

    Public Sub GetDatabaseName()
        'This function determines the database name and server.
        Try
            Dim sQuery As String
            Dim objInstance As Object
            Dim objItems As Object
            Dim sString As String = Nothing
            Dim sTemp As String
            Dim sLetter As String
            Dim sState As String
            Dim iCount As Integer
            Dim iEndCount As Integer
            ' Asks the site system summary for the site's SQL Server role; SiteObject holds the
            ' server and database names read below.
            sQuery = "Select SiteSystem, SiteObject from SMS_SiteSystemSummarizer where role = 'SMS SQL Server' and objecttype = '1' and sitecode = '" & gsSiteCode & "'"
            objItems = goConnection.ExecQuery(sQuery, , wbemFlagReturnImmediately)
            For Each objInstance In objItems
                sTemp = objInstance.siteobject
                iEndCount = sTemp.Length
                sState = "End"
                ' Walks the text backwards as a small state machine. For "X]\\SQL01\SiteDB\", the
                ' trailing "\" is skipped, "SiteDB" is read into gsDB at the next "\", the
                ' backslashes after it are skipped, and "\\SQL01" is gathered until "]". The
                ' leading backslashes are then stripped, giving gsServer "SQL01".
                For iCount = (iEndCount - 1) To 0 Step -1
                    sLetter = sTemp.Substring(iCount, 1)
                    ' In the Bracket state backslashes are kept as text, because the server part
                    ' can start with "\\".
                    If sLetter <> "\" Or sState = "Bracket" Then
                        If sState = "End" Then
                            sState = "DB"
                            sString = sLetter
                        ElseIf sState = "DB" Then
                            sString = sLetter & sString
                        ElseIf sState = "Middle" Then
                            sState = "Bracket"
                            sString = sLetter
                        ElseIf sState = "Bracket" Then
                            If sLetter = "]" Then
                                iEndCount = 0
                                ' Counts leading backslashes so the Substring below starts at the
                                ' first real character of the server name.
                                For jCount As Integer = 0 To sString.Length - 1
                                    sLetter = sString.Substring(jCount, 1)

                                    If sLetter <> "\" Then
                                        Exit For
                                    Else
                                        iEndCount = iEndCount + 1
                                    End If
                                Next
                                gsServer = sString.Substring(iEndCount)
                                CheckServerName()
                                AddLine("Report Server: " & gsServer, 1)
                                ' This leaves only the character loop. If several instances are
                                ' returned, the last one parsed decides the values, and with no
                                ' "]" gsServer keeps its old value.
                                Exit For
                            Else
                                sString = sLetter & sString
                            End If
                        End If
                    Else
                        If sState = "DB" Then
                            gsDB = sString
                            AddLine("Report DB: " & gsDB, 1)
                            sString = ""
                            sState = "Middle"
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            AddLine("Error handler triggered in GetDatabaseName", 3)
        End Try
    End Sub

    Private Sub SetSRSCredentials()
        Dim bSuccess As Boolean = False
        AddLine("Setting up SRS Credentials", 1)
        If gsSCCMVer = "CM07" Then gsReportServerURI = "https://" & gsServer & "/reportserver"
        gsSRSConnect = gsReportServerURI & "/ReportService2005.asmx"
        bSuccess = True
        Try
            rs.Url = gsSRSConnect
            rs.Credentials = System.Net.CredentialCache.DefaultCredentials
            ' A cheap call used as a probe: if it fails, the same URL is retried over http.
            rs.GetSystemPermissions()
        Catch ex As Exception
            AddLine("Error when connecting to SRS URL: " & gsSRSConnect & " " & ex.Message, 3)
            bSuccess = False
        End Try
        If Not bSuccess Then
            Try

                ' Only an "https:" prefix is changed. If the second attempt also fails, it is only
                ' logged, and DeleteReports then fails on its first DeleteItem.
                gsSRSConnect = gsSRSConnect.Replace("https:", "http:")
                AddLine("Trying http: " & gsSRSConnect, 1)
                rs.Url = gsSRSConnect
                rs.Credentials = System.Net.CredentialCache.DefaultCredentials
                rs.GetSystemPermissions()
            Catch ex As Exception
                AddLine("Error when connecting to SRS URL: " & gsSRSConnect & " " & ex.Message, 3)
            End Try
        End If
    End Sub

    Private Sub DetermineSCCMVersion()
        'This routine verifies the SCCM Version
        Try
            Dim sQuery As String
            Dim objInstance As Object
            Dim objItems As Object
            Dim sString As String
            Dim sTemp As String = ""

            'Check if SCCM 2007
            sQuery = "Select Version from sms_site"
            objItems = goConnection.ExecQuery(sQuery, , wbemFlagReturnImmediately)
            For Each objInstance In objItems
                sTemp = objInstance.version
            Next
            If sTemp = "" Then
                'Check if there are subsites in SCCM 2007
                sQuery = "Select version from sms_siteandsubsites"
                objItems = goConnection.ExecQuery(sQuery, , wbemFlagReturnImmediately)
                For Each objInstance In objItems
                    sTemp = objInstance.version
                Next
            End If
            AddLine("Version of CM: " & sTemp, 1)

            ' An empty version makes Substring throw; that is logged below, and gsSCCMVer keeps
            ' its earlier value.
            sString = sTemp.Substring(0, 1)

            ' A leading "4" means CM07 and a leading "5" means CM12 or later. Any other first
            ' digit leaves gsSCCMVer unset.
            Select Case sString
                Case "4"
                    gsSCCMVer = "CM07"
                Case "5"
                    gsSCCMVer = "CM12"
                    'Check if CM2012R2
                    Dim iVerNum As Integer
                    sQuery = "Select BuildNumber from sms_site"
                    objItems = goConnection.ExecQuery(sQuery, , wbemFlagReturnImmediately)
                    For Each objInstance In objItems
                        sTemp = objInstance.buildnumber
                    Next
                    ' iVerNum stays 0 when the build number is not numeric, which keeps both build
                    ' tests below false.
                    If IsNumeric(sTemp) Then
                        iVerNum = CInt(sTemp)
                    End If
                    If WMIClassExists("SMS_FeatureExtension") Then
                        sQuery = "SELECT * FROM SMS_FeatureExtension WHERE FeatureId='1D4E9459-1A0C-4A8F-8F47-4010AAA8F9FC' AND IsExposed='1'"
                        objItems = goConnection.ExecQuery(sQuery, , wbemFlagReturnImmediately)
                        ' The version changes only when a matching exposed feature row exists: a
                        ' build above 8324 gives CM16, and a lower one gives CM12R2. With no row
                        ' it stays CM12.
                        For Each objInstance In objItems
                            If iVerNum > 8324 Then
                                gsSCCMVer = "CM16"
                            Else
                                gsSCCMVer = "CM12R2"
                            End If
                        Next
                    Else
                        sQuery = "Select BuildNumber from sms_site"
                        objItems = goConnection.ExecQuery(sQuery, , wbemFlagReturnImmediately)
                        For Each objInstance In objItems
                            sTemp = objInstance.buildnumber
                        Next
                        If IsNumeric(sTemp) Then
                            iVerNum = CInt(sTemp)
                            ' Without the feature-extension class, a build above 7804 gives
                            ' CM12R2; 7804 or below stays CM12.
                            If iVerNum > 7804 Then
                                gsSCCMVer = "CM12R2"
                            Else
                                gsSCCMVer = "CM12"
                            End If
                        End If
                    End If


            End Select
            AddLine("This is:" & gsSCCMVer, 1)
            ' CM16 is logged as itself, then folded into CM12R2 so the Select Case blocks in
            ' DeleteMOF and DeleteFunctions handle it.
            If gsSCCMVer = "CM16" Then gsSCCMVer = "CM12R2"
        Catch ex As Exception
            AddLine("Error in DetermineSCCMVersion: " & ex.Message, 3)
        End Try
    End Sub

    Private Function WMIClassExists(ByVal sName As String) As Boolean
        'This routine verifies if the WMI class exists
        Dim swbemObject, objSubClass As Object
        WMIClassExists = False
        ' Binds to this computer's site namespace using gsSiteCode, which ConnectToWMI sets, and
        ' lists every class in it.
        swbemObject = GetObject("winmgmts:\\" & My.Computer.Name & "\root\sms\site_" & gsSiteCode).subclassesof
        For Each objSubClass In swbemObject
            ' A substring match on the class path, so any class whose path contains the name also
            ' counts. There is no handler here, and errors go to DetermineSCCMVersion's Catch.
            If InStr(objSubClass.path_.Path, sName) <> 0 Then
                WMIClassExists = True
                Exit For
            End If
        Next
        swbemObject = Nothing
    End Function

    Private Sub GetBaseFolder()
        'This function gets the base folder for the reports. It also gets the report server URI
        Try
            ' Only the folder is reset here; gsReportServerURI keeps any earlier value unless a
            ' property below supplies one.
            gsSRSFolder = ""
            Dim sQuery As String
            Dim objItems As Object
            Dim objInstance, objProp As Object
            sQuery = "Select Props from SMS_SCI_SysResUse where sitecode='" & gsSiteCode & "' and rolename='SMS SRS Reporting Point'"
            objItems = goConnection.ExecQuery(sQuery, , wbemFlagReturnImmediately)
            For Each objInstance In objItems
                For Each objProp In objInstance.props
                    ' Either property name is accepted, ignoring case; if both appear, the later
                    ' one wins.
                    If UCase(objProp.propertyname) = "REPORT FOLDER" Or UCase(objProp.propertyname) = "ROOTFOLDER" Then gsSRSFolder = objProp.value2.ToString
                    If UCase(objProp.propertyname) = "REPORTSERVERURI" Then gsReportServerURI = objProp.value2.ToString
                Next
            Next
            AddLine("Base folder: " & gsSRSFolder, 1)
            AddLine("Report Server URI: " & gsReportServerURI, 1)
        Catch ex As Exception
            AddLine("Error handler triggered in GetBaseFolder: " & ex.Message, 3)
        End Try
    End Sub

    '---============================================================================================
    '--- Function to connect to WMI
    '---============================================================================================
    Public Function ConnectToWMI(ByVal server, ByVal userName, ByVal userPassword)
        ' With On Error Resume Next, failing calls do not throw, and Err.Number is checked after
        ' each connection attempt instead.
        On Error Resume Next
        Dim objSWbemLocator = CreateObject("WbemScripting.SWbemLocator")
        ' Level 6 is packet privacy, the highest DCOM authentication level WMI accepts.
        objSWbemLocator.Security_.AuthenticationLevel = 6 'set authentication level
        Dim oNetwork = CreateObject("WScript.NetWork")
        If UCase(oNetwork.ComputerName) = UCase(server) Then
            ' No credentials are built in; the connection runs as the current user.
            userName = ""
            userPassword = ""
            server = "\\server.example"
        End If
        ' The first connection goes to root\sms, where SMS_ProviderLocation lists the provider
        ' machines.
        Dim objServices = objSWbemLocator.ConnectServer(server, "root\sms", userName, userPassword)
        If Err.Number Then
            AddLine("Couldn't connect: " & Err.Description, 1)
            ' Returns an empty string instead of a connection object, and Main stores that in
            ' goConnection.
            ConnectToWMI = ""
        Else
            Dim oSCCM_Entry_Points As Object = objServices.InstancesOf("SMS_ProviderLocation")
            For Each ProviderLocation In oSCCM_Entry_Points
                If ProviderLocation.ProviderForLocalSite = True Then
                    'If Connection is successful set the objects as Object
                    objServices = objSWbemLocator.ConnectServer(ProviderLocation.Machine, "root\sms\site_" & ProviderLocation.SiteCode, userName, userPassword)
                    gsSiteCode = ProviderLocation.sitecode
                    goServer = ProviderLocation.machine
                    If Err.Number Then
                        AddLine("Couldn't connect:" & Err.Description, 1)
                        Return ""
                    Else
                        ConnectToWMI = objServices
                        Exit Function
                    End If
                End If
            Next
            ' Reached when no provider is marked as serving the local site; the result is an empty
            ' string.
            ConnectToWMI = ""
        End If
    End Function


End Module
