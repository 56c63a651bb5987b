' Stand-in servers for the site: the site database (Database.vb) and Reporting Services
' (ReportServer.vb). Usage: Server.exe <folder>; the folder holds settings.txt (SqlPort=,
' HttpPort=) and the catalogs database.txt and reports.txt.
Imports System.IO

Public Class SiteServers
    Private ReadOnly moDatabase As Database
    Private ReadOnly moReports As ReportServer

    Public Sub New(ByVal sFolder As String)
        Dim oSettings = File.ReadAllLines(Path.Combine(sFolder, "settings.txt")).Where(Function(l) l.Contains("=")).ToDictionary(Function(l) l.Split("="c)(0).Trim(), Function(l) l.Split("="c)(1).Trim(), StringComparer.OrdinalIgnoreCase)
        moDatabase = New Database(Path.Combine(sFolder, "database.txt"), CInt(oSettings("SqlPort")))
        moReports = New ReportServer(Path.Combine(sFolder, "reports.txt"), CInt(oSettings("HttpPort")))
    End Sub

    Public Sub [Stop]()
        moDatabase.Stop()
        moReports.Stop()
    End Sub
End Class

Module Program
    Sub Main(ByVal args() As String)
        Dim oServers As New SiteServers(args(0))
        Console.WriteLine("Stand-in servers ready.")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
