' Stand-in for the WMI scripting COM classes and the winmgmts: moniker (see Repository.vb).
Imports System.Runtime.InteropServices

Namespace IxlaRio.Wmi

    <ProgId("WbemScripting.SWbemLocator")>
    Public Class SWbemLocator
        Public ReadOnly Property Security_ As New SWbemSecurity

        ''' <summary>Only this machine's provider is here, so the server name is not used.</summary>
        Public Function ConnectServer(Optional ByVal sServer As String = "", Optional ByVal sNamespace As String = "root\cimv2", Optional ByVal sUser As String = "", Optional ByVal sPassword As String = "") As WbemServices
            ' The user and password are ignored as well, so no login is checked. The namespace
            ' need only exist in the repository file.
            Return New WbemServices(sNamespace)
        End Function
    End Class

    Public Class SWbemSecurity
        Public Property AuthenticationLevel As Integer
    End Class

    <ProgId("WScript.NetWork")>
    Public Class WScriptNetwork
        Public ReadOnly Property ComputerName As String = Environment.MachineName
    End Class
End Namespace

Namespace IxlaRio
    Public Module WmiMoniker
        ''' <summary>winmgmts:[{...}!]\\server\namespace</summary>
        Public Function GetObject(ByVal PathName As String) As Object
            Dim sPath As String = PathName.Substring(PathName.IndexOf(":"c) + 1)
            sPath = sPath.Substring(sPath.IndexOf("!"c) + 1)
            If sPath.StartsWith("\\") Then sPath = sPath.Substring(sPath.IndexOf("\"c, 2))
            Return New Wmi.WbemServices(sPath)
        End Function
    End Module
End Namespace

Namespace System.Management
    ''' <summary>Stand-in for System.Management, whose searcher Mono does not implement.</summary>
    Public Class ManagementObjectSearcher
        Public ReadOnly Property Query As New ObjectQuery

        Public Function [Get]() As List(Of ManagementObject)
            Return IxlaRio.Wmi.Repository.Query("root\cimv2", Query.QueryString).Select(Function(o) New ManagementObject(o)).ToList()
        End Function
    End Class

    Public Class ObjectQuery
        Public Property QueryString As String
    End Class

    Public Class ManagementObject
        Private ReadOnly moObject As Object
        Private ReadOnly msPath As String

        Public Sub New(ByVal sPath As String)
            msPath = sPath
        End Sub

        Friend Sub New(ByVal oObject As Object)
            moObject = oObject
        End Sub

        Default Public ReadOnly Property Item(ByVal sName As String) As Object
            Get
                Return DirectCast(moObject, IxlaRio.Wmi.WbemObject).Item(sName)
            End Get
        End Property

        ''' <summary>Path: [\\server]\namespace:Class.Key='value'[,Key='value']</summary>
        Public Sub Delete()
            Dim m = Text.RegularExpressions.Regex.Match(msPath, "^(?:\\\\[^\\]+)?\\?([^:]+):(\w+)\.(.+)$")
            Dim oFound = IxlaRio.Wmi.Repository.Filter(IxlaRio.Wmi.Repository.Instances(m.Groups(1).Value, m.Groups(2).Value), m.Groups(3).Value.Split(","c))
            ' A missing object raises a COMException with the WMI not-found code.
            ' System.Management raises ManagementException for WMI errors.
            If Not oFound.Any() Then Throw New Runtime.InteropServices.COMException("Not found", &H80041002)
            IxlaRio.Wmi.Repository.Delete(m.Groups(1).Value, oFound.First())
        End Sub
    End Class
End Namespace
