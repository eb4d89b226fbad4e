''' <summary>
''' Stand-in for a named SQL Server instance: it answers SQL Server Browser (SSRP) requests for its
''' name on UDP 127.0.0.1:1434 with its TCP port, and speaks TDS 7.4 on that port without
''' encryption. What it keeps and runs is in Engine.
''' </summary>
Module Instance

    Private Const BrowserPort As Integer = 1434

    Sub Run(sName As String, saPassword As String)
        Dim engine As New Engine(saPassword)
        Dim tcp As New TcpListener(IPAddress.Loopback, 0)
        tcp.Start()
        Dim iPort As Integer = CType(tcp.LocalEndpoint, IPEndPoint).Port
        Dim udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, BrowserPort))
        Dim browser As New Threading.Thread(Sub() Browse(udp, sName, iPort)) With {.IsBackground = True}
        browser.Start()
        Console.WriteLine("{0:s} Instance {1} listens on 127.0.0.1:{2}", Date.Now, sName, iPort)
        Do
            Dim client As TcpClient = tcp.AcceptTcpClient()
            Dim t As New Threading.Thread(Sub() Serve(client, engine)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    ''' <summary>
    ''' Asks the browser on this machine for the TCP port of the instance sName (CLNT_UCAST_INST);
    ''' 0 when no instance of that name answers within a second.
    ''' </summary>
    Function Port(sName As String) As Integer
        Using udp As New UdpClient()
            udp.Client.ReceiveTimeout = 1000
            Dim req As Byte() = Encoding.ASCII.GetBytes(ChrW(4) & sName & ChrW(0))
            udp.Send(req, req.Length, New IPEndPoint(IPAddress.Loopback, BrowserPort))
            Try
                Dim from As New IPEndPoint(IPAddress.Any, 0)
                Dim resp As Byte() = udp.Receive(from)
                Dim parts As String() = Encoding.ASCII.GetString(resp, 3, resp.Length - 3).Split(";"c)
                Return CInt(parts(Array.IndexOf(parts, "tcp") + 1))
            Catch ex As SocketException
                Return 0
            End Try
        End Using
    End Function

    Private Sub Browse(udp As UdpClient, sName As String, iPort As Integer)
        Do
            Dim from As New IPEndPoint(IPAddress.Any, 0)
            Dim req As Byte() = udp.Receive(from)
            ' Only the unicast request for one instance (0x04) is answered. The SQL Server Browser
            ' also answers broadcast and unicast requests that list all instances.
            If req.Length > 1 AndAlso req(0) = 4 AndAlso Encoding.ASCII.GetString(req, 1, req.Length - 1).TrimEnd(ChrW(0)).Equals(sName, StringComparison.OrdinalIgnoreCase) Then
                Dim data As Byte() = Encoding.ASCII.GetBytes("ServerName;" & Environment.MachineName & ";InstanceName;" & sName & ";IsClustered;No;Version;16.0.1000.6;tcp;" & iPort & ";;")
                Dim resp(data.Length + 2) As Byte
                resp(0) = 5
                resp(1) = CByte(data.Length And 255)
                resp(2) = CByte(data.Length >> 8)
                data.CopyTo(resp, 3)
                udp.Send(resp, resp.Length, from)
            End If
        Loop
    End Sub

    ''' <summary>
    ''' One client connection: PRELOGIN, LOGIN7, then SQL batches. A batch whose first packet has
    ''' the RESETCONNECTION bit (a pooled connection taken again) first returns to the session's
    ''' initial database.
    ''' </summary>
    Private Sub Serve(client As TcpClient, engine As Engine)
        Using client
            Dim s As NetworkStream = client.GetStream()
            Dim session As Session = Nothing
            Try
                Do
                    Dim type As Byte
                    Dim reset As Boolean
                    Dim data As Byte() = ReadMessage(s, type, reset)
                    If data Is Nothing Then Exit Do
                    Dim r As New Tokens
                    Select Case type
                        Case &H12
                            Send(s, PreLoginResponse())
                            Continue Do
                        Case &H10
                            session = engine.Login(data, r)
                        Case &H1
                            ' Only the database is put back here. SQL Server's connection reset
                            ' also clears other session state, such as temporary tables and SET
                            ' options.
                            If reset Then session.Database = session.InitialDatabase
                            Dim iSkip As Integer = BitConverter.ToInt32(data, 0)
                            engine.RunBatch(session, Encoding.Unicode.GetString(data, iSkip, data.Length - iSkip), r)
                        Case &H6
                            r.Done(&H20, -1)
                        ' RPC requests, which SqlClient sends for parameterized commands, end the
                        ' connection here, while SQL Server runs them.
                        Case Else
                            Exit Do
                    End Select
                    Send(s, r.ToArray())
                    If session Is Nothing Then Exit Do
                Loop
            Catch ex As Exception
                Console.WriteLine("{0:s} Connection ended: {1}", Date.Now, ex.Message)
            End Try
        End Using
    End Sub

    Private Function ReadMessage(s As IO.Stream, ByRef type As Byte, ByRef reset As Boolean) As Byte()
        Dim message As New IO.MemoryStream
        Dim header(7) As Byte
        Dim bFirst As Boolean = True
        Do
            If Not ReadFull(s, header) Then Return Nothing
            If bFirst Then
                type = header(0)
                reset = (header(1) And &H18) <> 0
                bFirst = False
            End If
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFull(s, body) Then Return Nothing
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Function ReadFull(s As IO.Stream, buffer As Byte()) As Boolean
        Dim n As Integer = 0
        Do While n < buffer.Length
            Dim k As Integer = s.Read(buffer, n, buffer.Length - n)
            If k = 0 Then Return False
            n += k
        Loop
        Return True
    End Function

    ''' <summary>Writes a tabular result message in packets of at most 4096 bytes.</summary>
    Private Sub Send(s As IO.Stream, payload As Byte())
        Dim iOffset As Integer = 0
        Dim iPacket As Integer = 1
        Do
            ' The packet size stays at 4096 here, whatever the client asked for in LOGIN7. SQL
            ' Server uses the negotiated size and reports it in an ENVCHANGE.
            Dim iLength As Integer = Math.Min(4088, payload.Length - iOffset)
            Dim bLast As Boolean = iOffset + iLength = payload.Length
            Dim header As Byte() = {4, CByte(If(bLast, 1, 0)), CByte((iLength + 8) >> 8), CByte((iLength + 8) And 255), 0, 0, CByte(iPacket And 255), 0}
            s.Write(header, 0, 8)
            s.Write(payload, iOffset, iLength)
            iOffset += iLength
            iPacket += 1
            If bLast Then Exit Do
        Loop
    End Sub

    ''' <summary>VERSION 16.0.1000, ENCRYPTION 2 (not supported), INSTOPT 0, MARS 0.</summary>
    Private Function PreLoginResponse() As Byte()
        Return {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                16, 0, 3, &HE8, 0, 0, 2, 0, 0}
    End Function

End Module

''' <summary>The TDS tokens of one response message.</summary>
Friend Class Tokens
    Private ReadOnly _buffer As New IO.MemoryStream
    Private ReadOnly _w As New IO.BinaryWriter(_buffer)

    Function ToArray() As Byte()
        Return _buffer.ToArray()
    End Function

    Private Sub Token(type As Byte, body As Byte())
        _w.Write(type)
        _w.Write(CUShort(body.Length))
        _w.Write(body)
    End Sub

    Private Shared Function BVarChar(s As String) As Byte()
        Dim b As Byte() = Encoding.Unicode.GetBytes(s)
        Dim r(b.Length) As Byte
        r(0) = CByte(s.Length)
        b.CopyTo(r, 1)
        Return r
    End Function

    Private Shared Function Join(ParamArray parts As Byte()()) As Byte()
        Dim m As New IO.MemoryStream
        For Each p As Byte() In parts
            m.Write(p, 0, p.Length)
        Next
        Return m.ToArray()
    End Function

    ''' <summary>ENVCHANGE of the database (type 1).</summary>
    Sub Database(sNew As String, sOld As String)
        Token(&HE3, Join({1}, BVarChar(sNew), BVarChar(sOld)))
    End Sub

    ''' <summary>ENVCHANGE of the collation (SQL_Latin1_General_CP1_CI_AS), then LOGINACK for TDS 7.4.</summary>
    Sub LoginAck()
        ' At login SQL Server also sends INFO messages and ENVCHANGEs for the language and the
        ' packet size. Only the collation is sent here.
        Token(&HE3, {7, 5, 9, 4, &HD0, 0, &H34, 0})
        Token(&HAD, Join({1, &H74, 0, 0, 4}, BVarChar("Microsoft SQL Server"), {16, 0, 3, &HE8}))
    End Sub

    Sub [Error](iNumber As Integer, iState As Byte, iClass As Byte, sMessage As String)
        Dim msg As Byte() = Encoding.Unicode.GetBytes(sMessage)
        Token(&HAA, Join(BitConverter.GetBytes(iNumber), {iState, iClass}, BitConverter.GetBytes(CUShort(sMessage.Length)), msg,
                         BVarChar(Environment.MachineName), BVarChar(""), BitConverter.GetBytes(1)))
    End Sub

    ''' <summary>COLMETADATA: nullable INT columns (INTN, length 4).</summary>
    Sub Columns(names As IList(Of String))
        _w.Write(CByte(&H81))
        _w.Write(CUShort(names.Count))
        For Each sName As String In names
            _w.Write(0)
            _w.Write(CUShort(1))
            _w.Write({CByte(&H26), CByte(4)})
            _w.Write(BVarChar(sName))
        Next
    End Sub

    Sub Row(values As IList(Of Integer))
        _w.Write(CByte(&HD1))
        For Each v As Integer In values
            _w.Write(CByte(4))
            _w.Write(v)
        Next
    End Sub

    ''' <summary>DONE; a row count of -1 leaves the count bit off.</summary>
    Sub Done(iStatus As Integer, iRows As Long)
        _w.Write(CByte(&HFD))
        _w.Write(CUShort(iStatus Or If(iRows >= 0, &H10, 0)))
        _w.Write(CUShort(0))
        _w.Write(Math.Max(iRows, 0))
    End Sub
End Class
