''' <summary>
''' Holds the uninstaller's shared state as public module fields that procedures read and write
''' directly instead of passing arguments. gsLogFileName must be set by GetLogFilePath or
''' FindTempDirectory before any AddLine call, because AddLine opens that path.
''' </summary>
Module GlobalVariables
    Public Structure Reports
        Dim sName As String
        Dim sRDL As String
        Dim bHidden As Boolean
        Dim iLink As Integer
        Dim iNumSQL As Integer
        Dim iSQLEntryPoint As Integer
    End Structure
    Public Structure SQL
        Dim sName As String
        Dim sDeclare As String
        Dim sSQL As String
        Dim sVersion As String
        Dim sType As String
        Dim sSchema As String

    End Structure

    ''' <summary>
    ''' Holds the path of the last marker XML file that DetermineProgram checked, so after a match
    ''' it names the file that was found.
    ''' </summary>
    Public gsFileName As String
    Public gsListofReports() As Reports
    Public giReportCount As Integer
    Public gsConnectionString As String
    Public goConnection As Object
    Public gsServer As String
    Public gsDB As String
    Public gsSiteCode As String
    Public goServer As Object
    Public gsLogFileName As String
    Public gsComputerName As String
    Public gsSRSFolder As String
    Public gsReportServerURI As String
    Public gsSRSConnect As String
    Public gbSilent As Boolean
    Public gsClassName As String
    Public gsSCCMVer As String
    ''' <summary>
    ''' AddIntroToLogFile writes this value as the Version line.
    ''' </summary>
    Public gsVersion As String = "1.01"
    Public gbSiteServer As Boolean
    Public gbUninstallReports As Boolean
    Public gbUninstallInventory As Boolean
    Public gbUninstallPkg As Boolean
    Public giTotalSQL As Integer
    Public goSQL() As SQL
    ''' <summary>
    ''' If DetermineProgram finds no marker file, this stays empty and the program calls
    ''' Application.Exit.
    ''' </summary>
    Public gsProgram As String
    Public gsProductName As String
    Public goConn As System.Data.SqlClient.SqlConnection = Nothing
    Public goCmd As System.Data.SqlClient.SqlCommand = Nothing


End Module
