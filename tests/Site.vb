Imports System.IO
Imports Xunit

''' <summary>
''' A fresh copy of the sample site (stubs/site) with the built program beside its report list,
''' run as stubs/start runs it.
''' </summary>
Public Class Site
    Public Shared ReadOnly Root As String = FindRoot(AppDomain.CurrentDomain.BaseDirectory)
    ''' <summary>
    ''' Each Site gets its own uniquely named temp folder, so tests never share files.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "ixlario-test-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Copy(Path.Combine(Root, "stubs", "site"), Folder)
        ' The build output is copied after the sample site, so its files win wherever both folders
        ' hold the same name.
        Copy(Path.Combine(Root, "src", "bin", "Debug", "net48"), Folder)
        Directory.CreateDirectory(Path.Combine(Folder, "temp"))
        ' The registry files hold @SITE@ placeholders. Replacing them with this copy's folder
        ' makes registry paths point into it.
        For Each sFile In Directory.GetFiles(Path.Combine(Folder, "registry"), "values.xml", SearchOption.AllDirectories)
            File.WriteAllText(sFile, File.ReadAllText(sFile).Replace("@SITE@", Folder))
        Next
    End Sub

    Private Shared Function FindRoot(ByVal sFolder As String) As String
        ' Walks up one folder at a time until a folder holding stubs/site is found. TrimEnd drops
        ' a trailing slash first, so that GetDirectoryName moves to the parent rather than only
        ' removing the slash.
        Return If(Directory.Exists(Path.Combine(sFolder, "stubs", "site")), sFolder, FindRoot(Path.GetDirectoryName(sFolder.TrimEnd("/"c))))
    End Function

    Private Shared Sub Copy(ByVal sFrom As String, ByVal sTo As String)
        For Each sFile In Directory.GetFiles(sFrom, "*", SearchOption.AllDirectories)
            ' The +1 skips the separator. For example, sFrom/a/b.txt lands at sTo/a/b.txt.
            Dim sTarget = Path.Combine(sTo, sFile.Substring(sFrom.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(sTarget))
            File.Copy(sFile, sTarget, True)
        Next
    End Sub

    Public Function Text(ByVal sFile As String) As String
        Dim sPath = Path.Combine(Folder, sFile)
        ' A missing file reads as empty, so tests can assert absence without a check of their own.
        Return If(File.Exists(sPath), File.ReadAllText(sPath), "")
    End Function

    Public Sub Edit(ByVal sFile As String, ByVal sOld As String, ByVal sNew As String)
        Dim sText = Text(sFile)
        ' Fails the test when the old text is absent, so a changed sample site cannot make an edit
        ' silently do nothing.
        Assert.Contains(sOld, sText)
        File.WriteAllText(Path.Combine(Folder, sFile), sText.Replace(sOld, sNew))
    End Sub

    Public ReadOnly Property Log As String
        Get
            Return Text("client/logs/ES_Uninstall.log")
        End Get
    End Property

    ''' <summary>Starts the stand-in servers, runs the program to its end, and returns its log.</summary>
    Public Function Run(ByVal sArguments As String) As String
        Dim oServers As New IxlaRio.Stubs.SiteServers(Path.Combine(Folder, "data"))
        Try
            Dim oStart As New ProcessStartInfo("mono", "IxlaRio.exe " & sArguments) With {.WorkingDirectory = Folder, .UseShellExecute = False}
            ' The program's registry, WMI repository and temp folder are all redirected into this
            ' site copy.
            oStart.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(Folder, "registry")
            oStart.EnvironmentVariables("IXLARIO_WMI_REPOSITORY") = Path.Combine(Folder, "data", "repository.xml")
            oStart.EnvironmentVariables("TMPDIR") = Path.Combine(Folder, "temp") & "\"
            Using oProcess = Process.Start(oStart)
                ' The two-minute limit makes a program that never ends fail the test instead of
                ' hanging it.
                Assert.True(oProcess.WaitForExit(120000), "the program did not end")
            End Using
        Finally
            oServers.Stop()
        End Try
        Return Log
    End Function
End Class
