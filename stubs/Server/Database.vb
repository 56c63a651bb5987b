' Stand-in for the SQL Server site database: speaks the part of TDS 7.4 that SqlClient uses for
' Open and ExecuteNonQuery, accepts any login, and keeps the catalog of objects in a plain file,
' one "TYPE NAME" line each (P, U, V, SN, FN).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions

Public Class Database
    Private ReadOnly msCatalog As String
    Private ReadOnly moListener As TcpListener
    Private Shared ReadOnly moTypes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"PROCEDURE", "P"}, {"TABLE", "U"}, {"VIEW", "V"}, {"SYNONYM", "SN"}, {"FUNCTION", "FN"}}

    Public Sub New(ByVal sCatalog As String, ByVal iPort As Integer)
        msCatalog = sCatalog
        moListener = New TcpListener(IPAddress.Loopback, iPort)
        moListener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        moListener.Start()
        Dim oThread As New Threading.Thread(AddressOf AcceptClients) With {.IsBackground = True}
        oThread.Start()
    End Sub

    Public Sub [Stop]()
        moListener.Stop()
    End Sub

    Private Sub AcceptClients()
        Try
            Do
                Dim oClient = moListener.AcceptTcpClient()
                Dim oThread As New Threading.Thread(Sub() Serve(oClient)) With {.IsBackground = True}
                oThread.Start()
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub Serve(ByVal oClient As TcpClient)
        Using oClient
            Dim oStream = oClient.GetStream()
            Try
                Do
                    Dim iType As Integer
                    Dim aMessage = ReadMessage(oStream, iType)
                    Select Case iType
                        Case &H12 ' PRELOGIN: version, encryption not supported, instance, MARS off
                            ' Every reply goes out as one packet marked last, whatever its size.
                            ' SQL Server instead splits a long reply across packets of the
                            ' negotiated size.
                            Send(oStream, New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                                      15, 0, 7, &HD0, 0, 0, 2, 0, 0})
                        Case &H10 ' LOGIN7: accepted without checking
                            Dim oToken As New MemoryStream()
                            Dim aName = Encoding.Unicode.GetBytes("Stand-in")
                            oToken.Write(New Byte() {1, &H74, 0, 0, 4, CByte(aName.Length \ 2)}, 0, 6)
                            oToken.Write(aName, 0, aName.Length)
                            oToken.Write(New Byte() {15, 0, 7, &HD0}, 0, 4)
                            Dim oReply As New MemoryStream()
                            WriteToken(oReply, &HAD, oToken.ToArray())
                            WriteDone(oReply, 0)
                            Send(oStream, oReply.ToArray())
                        Case &H1 ' SQL batch: ALL_HEADERS, then the text in UTF-16LE
                            Dim iSkip = BitConverter.ToInt32(aMessage, 0)
                            Send(oStream, Execute(Encoding.Unicode.GetString(aMessage, iSkip, aMessage.Length - iSkip)))
                        Case Else
                            ' Any other message type ends the connection here, such as an RPC
                            ' request or an attention. SQL Server would answer these instead.
                            Exit Do
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    Private Shared Function ReadMessage(ByVal oStream As Stream, ByRef iType As Integer) As Byte()
        Dim oMessage As New MemoryStream()
        Dim aHeader(7) As Byte
        Do
            ReadFully(oStream, aHeader)
            iType = aHeader(0)
            Dim aBody(aHeader(2) * 256 + aHeader(3) - 9) As Byte
            ReadFully(oStream, aBody)
            oMessage.Write(aBody, 0, aBody.Length)
        Loop Until (aHeader(1) And 1) = 1
        Return oMessage.ToArray()
    End Function

    Private Shared Sub ReadFully(ByVal oStream As Stream, ByVal aBuffer() As Byte)
        Dim iRead = 0
        While iRead < aBuffer.Length
            Dim n = oStream.Read(aBuffer, iRead, aBuffer.Length - iRead)
            If n = 0 Then Throw New IOException("Connection closed")
            iRead += n
        End While
    End Sub

    ''' <summary>Sends one tabular-result message (type 4) as a single packet.</summary>
    Private Shared Sub Send(ByVal oStream As Stream, ByVal aData() As Byte)
        Dim iLength = aData.Length + 8
        oStream.Write(New Byte() {4, 1, CByte(iLength \ 256), CByte(iLength Mod 256), 0, 0, 1, 0}, 0, 8)
        oStream.Write(aData, 0, aData.Length)
    End Sub

    Private Shared Sub WriteToken(ByVal oOut As Stream, ByVal iToken As Byte, ByVal aData() As Byte)
        oOut.WriteByte(iToken)
        oOut.Write(BitConverter.GetBytes(CUShort(aData.Length)), 0, 2)
        oOut.Write(aData, 0, aData.Length)
    End Sub

    Private Shared Sub WriteDone(ByVal oOut As Stream, ByVal iStatus As Short)
        oOut.WriteByte(&HFD)
        oOut.Write(BitConverter.GetBytes(iStatus), 0, 2)
        oOut.Write(New Byte(9) {}, 0, 10)
    End Sub

    ''' <summary>Runs one batch and returns its tokens: DONE, or ERROR then DONE with the error bit.</summary>
    Private Function Execute(ByVal sSQL As String) As Byte()
        Dim oOut As New MemoryStream()
        Dim sError As String = Nothing
        Dim iNumber = 3701
        ' Only two statement shapes are understood here. The first is the IF EXISTS sysobjects
        ' form, which drops procedures only. The second is a bare DROP of one object. Any other
        ' batch gets error 102, even valid T-SQL, which SQL Server would run.
        Dim m = Regex.Match(sSQL, "^\s*IF\s+EXISTS\s*\(\s*SELECT\s+name\s+FROM\s+sysobjects\s+WHERE\s+name\s*=\s*'((?:[^']|'')*)'\s+AND\s+type\s*=\s*'(\w+)'\s*\)\s*Drop\s+(Procedure)\s+\[((?:[^\]]|\]\])*)\]\s*$", RegexOptions.IgnoreCase)
        If m.Success Then
            If Exists(m.Groups(2).Value, m.Groups(1).Value.Replace("''", "'")) Then sError = Drop(m.Groups(3).Value, m.Groups(4).Value.Replace("]]", "]"), m.Groups(4).Value)
        Else
            m = Regex.Match(sSQL, "^\s*DROP\s+(PROCEDURE|TABLE|VIEW|SYNONYM|FUNCTION)\s+((?:dbo\.)?(\S+?))\s*;?\s*$", RegexOptions.IgnoreCase)
            If m.Success Then
                sError = Drop(m.Groups(1).Value, m.Groups(3).Value, m.Groups(2).Value)
            Else
                iNumber = 102
                sError = "Incorrect syntax near '" & sSQL.Trim() & "'."
            End If
        End If
        If sError IsNot Nothing Then
            Dim oError As New MemoryStream()
            Dim aText = Encoding.Unicode.GetBytes(sError)
            Dim aServer = Encoding.Unicode.GetBytes("localhost")
            oError.Write(BitConverter.GetBytes(iNumber), 0, 4)
            oError.Write(New Byte() {1, 11}, 0, 2)
            oError.Write(BitConverter.GetBytes(CUShort(sError.Length)), 0, 2)
            oError.Write(aText, 0, aText.Length)
            oError.WriteByte(CByte(aServer.Length \ 2))
            oError.Write(aServer, 0, aServer.Length)
            oError.Write(New Byte() {0, 1, 0, 0, 0}, 0, 5)
            WriteToken(oOut, &HAA, oError.ToArray())
        End If
        WriteDone(oOut, If(sError Is Nothing, 0S, 2S))
        Return oOut.ToArray()
    End Function

    Private Function Exists(ByVal sType As String, ByVal sName As String) As Boolean
        SyncLock Me
            Return File.ReadAllLines(msCatalog).Contains(sType.ToUpperInvariant() & " " & sName, StringComparer.OrdinalIgnoreCase)
        End SyncLock
    End Function

    ''' <summary>Drops the object and saves the catalog, or returns SQL Server's message 3701.</summary>
    Private Function Drop(ByVal sKind As String, ByVal sName As String, ByVal sAsGiven As String) As String
        SyncLock Me
            Dim oLines = File.ReadAllLines(msCatalog).ToList()
            Dim iIndex = oLines.FindIndex(Function(l) String.Equals(l, moTypes(sKind) & " " & sName, StringComparison.OrdinalIgnoreCase))
            If iIndex < 0 Then Return "Cannot drop the " & sKind.ToLowerInvariant() & " '" & sAsGiven & "', because it does not exist or you do not have permission."
            oLines.RemoveAt(iIndex)
            File.WriteAllLines(msCatalog, oLines)
            Return Nothing
        End SyncLock
    End Function
End Class
