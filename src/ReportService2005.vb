Imports System.Web.Services
Imports System.Web.Services.Description
Imports System.Web.Services.Protocols

Namespace ReportService2005

    ''' <summary>
    ''' Web reference proxy for ReportService2005.asmx, holding only the calls the uninstaller makes.
    ''' </summary>
    <WebServiceBinding(Name:="ReportingService2005Soap", [Namespace]:=ReportingService2005.Ns)>
    Public Class ReportingService2005
        Inherits SoapHttpClientProtocol

        ''' <summary>
        ''' Serves three roles that must agree: the binding namespace, the SOAPAction prefix in each
        ''' SoapDocumentMethod attribute, and the request and response element namespace.
        ''' </summary>
        Public Const Ns As String = "http://schemas.microsoft.com/sqlserver/2005/06/30/reporting/reportingservices"

        ''' <summary>
        ''' Wrapped literal style: the body is a DeleteItem element in Ns, with one Item child named
        ''' after the parameter.
        ''' </summary>
        <SoapDocumentMethod(Ns & "/DeleteItem", RequestNamespace:=Ns, ResponseNamespace:=Ns, Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Sub DeleteItem(ByVal Item As String)
            Me.Invoke("DeleteItem", New Object() {Item})
        End Sub

        <SoapDocumentMethod(Ns & "/GetSystemPermissions", RequestNamespace:=Ns, ResponseNamespace:=Ns, Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function GetSystemPermissions() As <Xml.Serialization.XmlArray("Permissions")> String()
            ' Invoke returns the out values in order, and element 0 is the return value read from
            ' the Permissions array element. The empty Object array is passed because the call
            ' takes no arguments.
            Return CType(Me.Invoke("GetSystemPermissions", New Object(-1) {})(0), String())
        End Function
    End Class
End Namespace
