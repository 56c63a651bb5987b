' Stand-in for WMI and the SMS Provider: an in-process repository kept in one XML file, named by
' the environment variable IXLARIO_WMI_REPOSITORY. Each <Namespace Name> holds <Class Name>
' elements, each class its <Instance> elements; an instance's attributes are its properties and
' its child elements embedded instances (an array property named by the element).
Imports System.Dynamic
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Namespace IxlaRio.Wmi

    Public Module Repository
        Public Function Load() As XDocument
            Return XDocument.Load(Environment.GetEnvironmentVariable("IXLARIO_WMI_REPOSITORY"))
        End Function

        Public Function FindNamespace(ByVal oDoc As XDocument, ByVal sNamespace As String) As XElement
            Dim oNs = oDoc.Root.Elements("Namespace").FirstOrDefault(Function(n) String.Equals(n.@Name, sNamespace.Trim("\"c), StringComparison.OrdinalIgnoreCase))
            If oNs Is Nothing Then Throw New Runtime.InteropServices.COMException("Invalid namespace " & sNamespace, &H8004100E)
            Return oNs
        End Function

        Public Function Instances(ByVal sNamespace As String, ByVal sClass As String) As IEnumerable(Of XElement)
            Return FindNamespace(Load(), sNamespace).Elements("Class").Where(Function(c) String.Equals(c.@Name, sClass, StringComparison.OrdinalIgnoreCase)).Elements("Instance")
        End Function

        ''' <summary>Keeps the instances that meet every "property = 'value'" term, compared without case.</summary>
        Public Function Filter(ByVal oFound As IEnumerable(Of XElement), ByVal sTerms As IEnumerable(Of String)) As List(Of XElement)
            For Each sTerm In sTerms
                Dim t = Regex.Match(sTerm, "^\s*(\w+)\s*=\s*'([^']*)'\s*$")
                If Not t.Success Then Throw New Runtime.InteropServices.COMException("Invalid query", &H80041017)
                oFound = oFound.Where(Function(i) i.Attributes().Any(Function(a) String.Equals(a.Name.LocalName, t.Groups(1).Value, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(a.Value, t.Groups(2).Value, StringComparison.OrdinalIgnoreCase))).ToList()
            Next
            Return oFound.ToList()
        End Function

        ''' <summary>SELECT props|* FROM class [WHERE p = 'v' AND ...]</summary>
        Public Function Query(ByVal sNamespace As String, ByVal sQuery As String) As List(Of Object)
            ' Only a select list, one class and equality terms joined by AND are understood. The
            ' select list is ignored, so every property comes back. WQL forms such as OR, LIKE or
            ' ISA throw Invalid query here, though WMI accepts them.
            Dim m = Regex.Match(sQuery, "^\s*select\s+.+?\s+from\s+(\w+)(?:\s+where\s+(.+?))?\s*$", RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New Runtime.InteropServices.COMException("Invalid query", &H80041017)
            Dim sTerms = If(m.Groups(2).Success, Regex.Split(m.Groups(2).Value, "\s+and\s+", RegexOptions.IgnoreCase), {})
            Return Filter(Instances(sNamespace, m.Groups(1).Value), sTerms).Select(Function(i) CObj(New WbemObject(sNamespace, i))).ToList()
        End Function

        ''' <summary>Removes the stored instance equal to oInstance and saves the file.</summary>
        Public Sub Delete(ByVal sNamespace As String, ByVal oInstance As XElement)
            Dim oDoc = Load()
            Dim oStored = FindNamespace(oDoc, sNamespace).Descendants("Instance").FirstOrDefault(Function(i) XNode.DeepEquals(i, oInstance))
            If oStored Is Nothing Then Throw New Runtime.InteropServices.COMException("Not found", &H80041002)
            oStored.Remove()
            oDoc.Save(Environment.GetEnvironmentVariable("IXLARIO_WMI_REPOSITORY"))
        End Sub
    End Module

    ''' <summary>SWbemObject: properties by name, embedded instances, Path_ and Delete_.</summary>
    Public Class WbemObject
        Inherits DynamicObject
        Private ReadOnly msNamespace As String
        Private ReadOnly moInstance As XElement
        Private ReadOnly msPath As String

        Public Sub New(ByVal sNamespace As String, ByVal oInstance As XElement)
            msNamespace = sNamespace
            moInstance = oInstance
            msPath = "\\" & Environment.MachineName & "\" & sNamespace & ":" & If(oInstance.Parent Is Nothing, oInstance.@Name, oInstance.Parent.@Name)
        End Sub

        Public Function Item(ByVal sName As String) As Object
            Dim oAttr = moInstance.Attributes().FirstOrDefault(Function(a) String.Equals(a.Name.LocalName, sName, StringComparison.OrdinalIgnoreCase))
            If oAttr IsNot Nothing Then Return oAttr.Value
            Dim oEmbedded = moInstance.Elements().Where(Function(e) String.Equals(e.Name.LocalName, sName, StringComparison.OrdinalIgnoreCase)).ToList()
            If oEmbedded.Count = 0 Then Throw New MissingMemberException("Not found: " & sName)
            Return oEmbedded.Select(Function(e) New WbemObject(msNamespace, e)).ToArray()
        End Function

        Public Overrides Function TryGetMember(ByVal binder As GetMemberBinder, ByRef result As Object) As Boolean
            result = Member(binder.Name)
            Return True
        End Function

        Public Overrides Function TryInvokeMember(ByVal binder As InvokeMemberBinder, ByVal args() As Object, ByRef result As Object) As Boolean
            result = Member(binder.Name)
            Return True
        End Function

        Private Function Member(ByVal sName As String) As Object
            Select Case sName.ToUpperInvariant()
                Case "PATH_"
                    ' Path_ here carries only Path, and that path stops at the class name with no
                    ' key values. SWbemObjectPath gives the full object path.
                    Return New With {.Path = msPath}
                Case "DELETE_"
                    Repository.Delete(msNamespace, moInstance)
                    Return Nothing
            End Select
            Return Item(sName)
        End Function
    End Class

    ''' <summary>SWbemServices for one namespace.</summary>
    Public Class WbemServices
        Private ReadOnly msNamespace As String

        Public Sub New(ByVal sNamespace As String)
            FindNamespace(Load(), sNamespace)
            msNamespace = sNamespace.Trim("\"c)
        End Sub

        Public Function InstancesOf(ByVal sClass As String) As List(Of Object)
            Return Query(msNamespace, "SELECT * FROM " & sClass)
        End Function

        ''' <summary>
        ''' The language and flags arguments are ignored.
        ''' </summary>
        Public Function ExecQuery(ByVal sQuery As String, Optional ByVal sLanguage As String = "WQL", Optional ByVal iFlags As Integer = 0) As List(Of Object)
            Return Query(msNamespace, sQuery)
        End Function

        Public Function SubclassesOf() As List(Of Object)
            Return FindNamespace(Load(), msNamespace).Elements("Class").Select(Function(c) CObj(New WbemObject(msNamespace, New XElement(c.Name, c.Attribute("Name"))))).ToList()
        End Function
    End Class
End Namespace
