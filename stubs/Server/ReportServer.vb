' Stand-in for SQL Server Reporting Services: answers the ReportService2005 SOAP calls DeleteItem
' and GetSystemPermissions over HTTP, and keeps the catalog of item paths in a plain file, one
' path a line.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml.Linq

Public Class ReportServer
    Private Const Ns As String = "http://schemas.microsoft.com/sqlserver/2005/06/30/reporting/reportingservices"
    Private ReadOnly msCatalog As String
    Private ReadOnly moListener As New HttpListener()

    Public Sub New(ByVal sCatalog As String, ByVal iPort As Integer)
        msCatalog = sCatalog
        moListener.Prefixes.Add("http://+:" & iPort & "/")
        moListener.Start()
        Dim oThread As New Threading.Thread(AddressOf Listen) With {.IsBackground = True}
        oThread.Start()
    End Sub

    Public Sub [Stop]()
        moListener.Close()
    End Sub

    Private Sub Listen()
        Try
            Do
                Dim oContext = moListener.GetContext()
                Dim iStatus = 200
                Dim sBody As String
                Try
                    sBody = Answer(XDocument.Load(oContext.Request.InputStream))
                Catch ex As Exception
                    iStatus = 500
                    ' Every failure becomes a bare soap:Server fault carrying only the message,
                    ' including an item that is not found. Reporting Services adds a detail
                    ' element with its own error code.
                    sBody = "<soap:Fault><faultcode>soap:Server</faultcode><faultstring>" & System.Security.SecurityElement.Escape(ex.Message) & "</faultstring></soap:Fault>"
                End Try
                Dim aBody = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" & sBody & "</soap:Body></soap:Envelope>")
                oContext.Response.StatusCode = iStatus
                oContext.Response.ContentType = "text/xml; charset=utf-8"
                oContext.Response.OutputStream.Write(aBody, 0, aBody.Length)
                oContext.Response.Close()
            Loop
        Catch ex As HttpListenerException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    ''' <summary>Carries out one call and returns its response element.</summary>
    Private Function Answer(ByVal oRequest As XDocument) As String
        Dim oCall = oRequest.Root.Elements().First(Function(e) e.Name.LocalName = "Body").Elements().First()
        Select Case oCall.Name.LocalName
            Case "GetSystemPermissions"
                ' Always answers with an empty Permissions list, whoever calls. Reporting Services
                ' lists the caller's actual system permissions.
                Return "<GetSystemPermissionsResponse xmlns=""" & Ns & """><Permissions/></GetSystemPermissionsResponse>"
            Case "DeleteItem"
                Dim sItem = oCall.Elements().First(Function(e) e.Name.LocalName = "Item").Value
                SyncLock Me
                    Dim oLines = File.ReadAllLines(msCatalog).ToList()
                    If Not oLines.Contains(sItem, StringComparer.OrdinalIgnoreCase) Then Throw New Exception("The item '" & sItem & "' cannot be found.")
                    oLines.RemoveAll(Function(l) String.Equals(l, sItem, StringComparison.OrdinalIgnoreCase) OrElse l.StartsWith(sItem & "/", StringComparison.OrdinalIgnoreCase))
                    File.WriteAllLines(msCatalog, oLines)
                End SyncLock
                Return "<DeleteItemResponse xmlns=""" & Ns & """/>"
        End Select
        Throw New Exception("Unknown call " & oCall.Name.LocalName)
    End Function
End Class
