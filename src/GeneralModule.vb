Imports System.IO

''' <summary>
''' Logging and product detection for the uninstaller. Every log write goes through AddLine, which
''' uses gsLogFileName, so GetLogFilePath must run before the first AddLine call.
''' </summary>
Module GeneralModule
    'gets the user name 
    Public Declare Function GetUserName Lib "advapi32.dll" Alias "GetUserNameA" _
    (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer

    Public Sub AddIntroToLogFile()
        Dim sUserName As String

        'Adds basic data to the log file.
        sUserName = GetCurrentUser()
        AddLine("::::::::::::::::::::::::::::::::::", 1)
        AddLine("Uninstall Program", 1)
        AddLine("Writen by Ralrato Inc.", 1)
        AddLine("Version: " & gsVersion, 1)
        AddLine(" ", 1)
        AddLine("Date: " & CStr(Now), 1)
        AddLine("Current User: " & sUserName, 1)


        ' gsComputerName is only filled in here, so it stays empty until the log header has been
        ' written.
        gsComputerName = My.Computer.Name
        AddLine("Computer Name: " & gsComputerName, 1)

        ' Environment.Version is the runtime version, not the operating system; the OS name and
        ' version come from WMI below.
        AddLine("OS (Enviroment): " & Environment.Version.ToString, 1)

        GetWMIOS()

    End Sub

    Private Function GetCurrentUser() As String
        'Gets the current user name
        Dim strUserName As String
        Dim strSpacedString As String
        Dim lngSize As Integer
        'Creates a string of 50 spaces
        strSpacedString = New String(" ", 50)

        'the text buffer is 50 spaces (the value is cut off at the first null)
        lngSize = 50

        'Call the API
        GetUserName(strSpacedString, lngSize)

        'Remove the Null character Api places at end of response
        strUserName = strSpacedString.Substring(0, strSpacedString.IndexOf(Chr(0)))

        Return strUserName
    End Function
    Private Sub GetWMIOS()
        'Access WMI to get the OS information.
        Dim oMgmt As New System.Management.ManagementObjectSearcher
        Dim objOS As System.Management.ManagementObject
        Dim osName As String
        Dim osVersion As String

        'Set for Operating System Value
        oMgmt.Query.QueryString = "Select * from win32_OperatingSystem"

        ' Each instance returned adds two lines, one for the name and one for the version.
        For Each objOS In oMgmt.Get
            osName = objOS("name").ToString
            osVersion = objOS("version").ToString
            AddLine("OS (WMI)): " & osName, 1)
            AddLine("OS version: " & osVersion, 1)
        Next


    End Sub
    Private Sub CheckForDirectoryAccess()
        Dim fsNewFile As FileStream


        ' OpenOrCreate both tests write access and creates the log if it is missing. On any
        ' failure the log moves to the temp folder.
        Try
            fsNewFile = New FileStream(gsLogFileName, FileMode.OpenOrCreate, FileAccess.Write)
            fsNewFile.Close()
        Catch ex As Exception
            'does not have access to that directory
            FindTempDirectory()
            ' These lines already go to the temp log, because FindTempDirectory has replaced
            ' gsLogFileName.
            AddLine(" ", 1)
            AddLine("Current User does not have permissions to Local SMS Path.", 1)
        End Try
    End Sub

    Private Sub FindTempDirectory()
        'finds the local temp directory
        Dim sCheck As String = ""
        Dim sLogFileName As String
        Dim iTotal, iCount As Integer

        ' GetTempFileName creates an empty file in the temp folder; only its folder part is used,
        ' and the file is deleted below.
        sLogFileName = My.Computer.FileSystem.GetTempFileName

        iTotal = sLogFileName.Length()

        ' Walks back from the end to the last backslash. For "C:\T\tmp1.tmp" it stops at index 4
        ' with iCount 9, so Remove leaves "C:\T" and the log becomes "C:\T\ES_Uninstall.log".
        While sCheck <> "\" And iTotal <> 1
            iTotal = iTotal - 1
            sCheck = sLogFileName.Substring(iTotal, 1)
            iCount = iCount + 1
        End While
        gsLogFileName = sLogFileName.Remove(iTotal, iCount) & "\ES_Uninstall.log"
        My.Computer.FileSystem.DeleteFile(sLogFileName)

    End Sub


    Public Sub GetLogFilePath()
        'Looks for a valid logfile and if not assigns one
        Dim sValue As String
        Dim oRegKey As Microsoft.Win32.RegistryKey

        sValue = "Software\\Microsoft\\SMS\\Client\\Configuration\\Client Properties"

        oRegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sValue, False)
        'Reads the registry key value that holds the local SMS path
        If Not oRegKey Is Nothing Then
            ' The stored path is joined directly to "logs\", so it must end with a backslash.
            gsLogFileName = oRegKey.GetValue("Local SMS Path", "") & "logs\ES_Uninstall.log"
            CheckForDirectoryAccess()
            oRegKey.Close()
        Else
            ' If the client key is missing, the log goes straight to the temp folder.
            FindTempDirectory()
        End If

    End Sub

    ''' <summary>
    ''' Only the command line is upper-cased, so the switch must be passed in upper case to match.
    ''' The result is a Boolean returned as Object.
    ''' </summary>
    Public Function ReadCommandLine(ByVal sStringToBeSearched As String)
        'This is used to check for command line switches

        If Command.ToUpper.Contains(sStringToBeSearched) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Month and day are not zero-padded, so the seventh of March gives "3-7-" followed by the
    ''' four-digit year. The input comes from CStr in the same culture, so CDate parses it back.
    ''' </summary>
    Public Function LogDate(ByVal sDate As String) As String
        'formats the date.
        Dim iDay, iMonth, iYear As String

        iDay = Microsoft.VisualBasic.DateAndTime.Day(CDate(sDate))
        iMonth = Microsoft.VisualBasic.DateAndTime.Month(CDate(sDate))
        iYear = Microsoft.VisualBasic.DateAndTime.Year(CDate(sDate))

        Return iMonth & "-" & iDay & "-" & iYear
    End Function

    ''' <summary>
    ''' Keeps a single backup: the last character of the name becomes "_", so ES_Uninstall.log rolls
    ''' to ES_Uninstall.lo_. The log must already exist, because Length needs the file.
    ''' </summary>
    Public Sub CheckLogfile(ByVal logsize As Long)
        'Looks to see if log file is larger than set size and if it is copy it to a 
        ' _ file and start a new one.  If there is already a backup file delete it.
        Dim sBackup As String = gsLogFileName


        Dim file As System.IO.FileInfo = New System.IO.FileInfo(gsLogFileName)

        If file.Length > logsize Then

            sBackup = sBackup.Remove(sBackup.Length - 1) & "_"

            'if there is a backup file already delete it.
            Dim bFile As System.IO.FileInfo = New System.IO.FileInfo(sBackup)
            ' Delete does nothing when there is no old backup.
            bFile.Delete()

            ' now name the current log file with _
            ' to back it up.
            Dim Mfile As System.IO.FileInfo = New System.IO.FileInfo(gsLogFileName)
            Mfile.MoveTo(sBackup)

        End If

    End Sub

    ''' <summary>
    ''' Each call opens, appends one line and closes. It then checks the size, so the line that
    ''' crosses the limit ends up in the backup.
    ''' </summary>
    Public Sub AddLine(ByVal Line As String, ByVal Type As Integer)
        Dim fsNewFile As FileStream
        Dim writer As StreamWriter
        Dim Thread, AppFileName, sMajorComponent As String
        Dim iMaxsize As Integer

        ' 1  Information
        ' 2  Warning
        ' 3  Error 


        fsNewFile = New FileStream(gsLogFileName, FileMode.OpenOrCreate, FileAccess.Write)
        writer = New StreamWriter(fsNewFile)
        ' OpenOrCreate does not truncate, and without this seek new lines would overwrite the
        ' start of the file.
        writer.BaseStream.Seek(0, SeekOrigin.End)

        sMajorComponent = Application.ProductName
        Thread = "0"
        AppFileName = Application.ExecutablePath
        iMaxsize = 2000000


        writer.WriteLine("<![LOG[" & Line & "]LOG]!><time=""" & _
            Microsoft.VisualBasic.Strings.Right("0" & CStr(Hour(Now)), 2) & ":" & _
            Microsoft.VisualBasic.Strings.Right("0" & CStr(Minute(Now)), 2) & ":" & _
            Microsoft.VisualBasic.Strings.Right("0" & CStr(Second(Now)), 2) & ".000+240""" & _
            " date=""" & LogDate(CStr(Today)) & """" & _
            " component=""" & sMajorComponent & """" & _
             " context="""" type=""" & CStr(Type) & """" & _
             " thread=""" & Thread & """" & _
              " file=""" & AppFileName & """>")

        writer.Close()

        CheckLogfile(iMaxsize)

    End Sub


    ''' <summary>
    ''' Marker files next to the executable are tried in a fixed order, and the first match wins. It
    ''' sets gsFileName, gsProgram and gsProductName.
    ''' </summary>
    Public Sub DetermineProgram()
        'Determins which Ralrato Progam is installed.
        gsFileName = Application.StartupPath & "\WIR.xml"
        If My.Computer.FileSystem.FileExists(gsFileName) Then
            gsProgram = "WIR"
            gsProductName = "WIR"
            AddLine("Uninstalling WIR", 1)
            Exit Sub
        End If
        gsFileName = Application.StartupPath & "\WIRv3.xml"
        If My.Computer.FileSystem.FileExists(gsFileName) Then
            gsProgram = "WIRv3"
            gsProductName = "WIR"

            AddLine("Uninstalling WIR3", 1)
            Exit Sub
        End If
        gsFileName = Application.StartupPath & "\MIRv4.xml"
        If My.Computer.FileSystem.FileExists(gsFileName) Then
            gsProgram = "MIRv4"
            gsProductName = "MIR"
            AddLine("Uninstalling MIRv4", 1)
            Exit Sub
        End If
        gsFileName = Application.StartupPath & "\MIRv5.xml"
        If My.Computer.FileSystem.FileExists(gsFileName) Then
            gsProgram = "MIRv5"
            gsProductName = "MIR"
            AddLine("Uninstalling MIRv5", 1)
            Exit Sub
        End If

        gsFileName = Application.StartupPath & "\IIS.xml"
        If My.Computer.FileSystem.FileExists(gsFileName) Then
            gsProgram = "EWRv5"
            gsProductName = "EWRv5"
            AddLine("Uninstalling EWRv5", 1)
            Exit Sub
        End If

        gsFileName = Application.StartupPath & "\Software_Updates.xml"
        If My.Computer.FileSystem.FileExists(gsFileName) Then
            gsProgram = "EWRv4"
            gsProductName = "EWRv4"
            AddLine("Uninstalling EWRv4", 1)
            Exit Sub
        End If

        Try

            ' The 32-bit registry view is tried first, then the 64-bit one, so the key is found
            ' whichever view the installer used.
            Dim oRegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32)

            oRegKey = oRegKey.OpenSubKey("SOFTWARE\Ralrato\Warranty_Information_Reporting_v3")
            If oRegKey Is Nothing Then
                oRegKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64)
                oRegKey = oRegKey.OpenSubKey("SOFTWARE\Ralrato\Warranty_Information_Reporting_v3")
            End If
            ' If neither view has the key, oRegKey is Nothing and this throws. The catch logs an
            ' error and gsProgram keeps its value for the check after it.
            gsFileName = CStr(oRegKey.GetValue("RDL_Location")) & "WIRv3.xml"
            If My.Computer.FileSystem.FileExists(gsFileName) Then
                gsProgram = "WIRv3"
                gsProductName = "WIR"
                AddLine("Uninstalling WIR3", 1)
                Exit Sub
            End If
        Catch ex As Exception
            AddLine("Error in DeterminProgram: " & ex.Message, 3)
        End Try
        If gsProgram = "" Then
            Application.Exit()
        End If


    End Sub
End Module
