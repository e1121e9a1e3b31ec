' Stand-in for SQL Server: a TDS 7.4 listener on loopback, started as
'   mono WelveTias.SqlServer.exe PORT DATAFOLDER
' It answers PRELOGIN with ENCRYPT_NOT_SUP, accepts any login, and runs the T-SQL batches and
' sp_executesql calls that reach it through Engine, which keeps each database in a folder under
' DATAFOLDER. Errors go back as SQL Server's error tokens, so the caller sees a SqlException.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace WelveTias.SqlServer

    Public Class Listener

        Private ReadOnly Engine As Engine
        Private ReadOnly Server As TcpListener

        Public Shared Sub Main(args As String())
            If args.Length < 2 Then
                Console.WriteLine("Usage: WelveTias.SqlServer.exe PORT DATAFOLDER")
                Environment.Exit(2)
            End If
            Dim l As New Listener(Integer.Parse(args(0)), args(1))
            Console.WriteLine("Listening on 127.0.0.1:" & args(0) & ", data in " & Path.GetFullPath(args(1)))
            l.Run()
        End Sub

        Public Sub New(port As Integer, dataFolder As String)
            Engine = New Engine(dataFolder)
            Server = New TcpListener(IPAddress.Loopback, port)
            Server.Start()
        End Sub

        ''' <summary>Serves connections until the process ends, one thread each.</summary>
        Public Sub Run()
            Do
                Dim client = Server.AcceptTcpClient()
                Dim t As New Thread(Sub() Serve(client))
                t.IsBackground = True
                t.Start()
            Loop
        End Sub

        Private Sub Serve(client As TcpClient)
            Dim session As New Session()
            Try
                Using client
                    Dim stream = client.GetStream()
                    Do
                        Dim status As Byte
                        Dim type As Byte
                        Dim payload = ReadMessage(stream, type, status)
                        If payload Is Nothing Then Exit Do
                        ' A reset-connection flag here only puts the database back to the login
                        ' database. SQL Server also drops temporary tables and restores SET
                        ' options and other session state on reset.
                        If (status And &H8) <> 0 Then session.Database = session.LoginDatabase
                        Select Case type
                            Case &H12 : Send(stream, PreloginResponse())
                            Case &H10 : Send(stream, Login(payload, session))
                            Case &H1 : Send(stream, Batch(payload, session))
                            Case &H3 : Send(stream, Rpc(payload, session))
                            Case &H6 : Send(stream, Attention())
                        End Select
                    Loop
                End Using
            Catch ex As Exception
                Console.WriteLine("Connection closed: " & ex.Message)
            End Try
        End Sub

        Private Shared Function ReadMessage(stream As Stream, ByRef type As Byte, ByRef status As Byte) As Byte()
            Dim message As New MemoryStream()
            Do
                Dim header = ReadExactly(stream, 8)
                If header Is Nothing Then Return Nothing
                type = header(0)
                If message.Length = 0 Then status = header(1)
                Dim length = (CInt(header(2)) << 8) Or header(3)
                Dim body = ReadExactly(stream, length - 8)
                If body Is Nothing Then Return Nothing
                message.Write(body, 0, body.Length)
                If (header(1) And 1) <> 0 Then Return message.ToArray()
            Loop
        End Function

        Private Shared Function ReadExactly(stream As Stream, count As Integer) As Byte()
            Dim buffer(count - 1) As Byte
            Dim read = 0
            While read < count
                Dim n = stream.Read(buffer, read, count - read)
                If n = 0 Then Return Nothing
                read += n
            End While
            Return buffer
        End Function

        ''' <summary>Sends a tabular result in packets of at most 4096 bytes.</summary>
        Private Shared Sub Send(stream As Stream, data As Byte())
            Dim offset = 0
            Dim packetId As Byte = 1
            Do
                Dim size = Math.Min(4088, data.Length - offset)
                Dim last = offset + size >= data.Length
                Dim header As Byte() = {4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And &HFF), 0, &H33, packetId, 0}
                stream.Write(header, 0, 8)
                stream.Write(data, offset, size)
                offset += size
                packetId = CByte((packetId + 1) And &HFF)
                If last Then Exit Do
            Loop
            stream.Flush()
        End Sub

        Private Shared Function PreloginResponse() As Byte()
            ' VERSION, ENCRYPTION (2: not supported), INSTOPT, THREADID, MARS, terminator.
            Dim options As Byte()() = {New Byte() {15, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
            Dim ms As New MemoryStream()
            Dim offset = options.Length * 5 + 1
            For i = 0 To options.Length - 1
                ms.Write(New Byte() {CByte(i), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(options(i).Length)}, 0, 5)
                offset += options(i).Length
            Next
            ms.WriteByte(&HFF)
            For Each o In options
                ms.Write(o, 0, o.Length)
            Next
            Return ms.ToArray()
        End Function

        Private Shared Function Login(payload As Byte(), session As Session) As Byte()
            ' The database name is the 9th offset/length pair after the fixed part (offset 36).
            Dim dbOffset = BitConverter.ToUInt16(payload, 36 + 8 * 4)
            Dim dbLength = BitConverter.ToUInt16(payload, 38 + 8 * 4)
            ' Any login name and password is accepted, and the database name is never checked. SQL
            ' Server authenticates the login and refuses a database that does not exist or cannot
            ' be opened.
            session.LoginDatabase = If(dbLength = 0, "master", Encoding.Unicode.GetString(payload, dbOffset, dbLength * 2))
            session.Database = session.LoginDatabase

            Dim w As New TokenWriter()
            w.EnvChange(1, session.Database, "master")
            w.EnvChangeBytes(7, New Byte() {9, 4, &HD0, 0, &H34})
            ' The packet size is always reported as 4096, and the size the client asks for in
            ' LOGIN7 is ignored. SQL Server grants the requested size within its limits.
            w.EnvChange(4, "4096", "4096")
            Dim ack As New TokenWriter()
            ack.Byte(1)
            ack.Bytes(New Byte() {&H74, 0, 0, 4})
            ack.BVarchar("Microsoft SQL Server")
            ack.Bytes(New Byte() {15, 0, 0, 0})
            Dim ackBytes = ack.ToArray()
            w.Byte(&HAD)
            w.Word(ackBytes.Length)
            w.Bytes(ackBytes)
            w.Done(&HFD, 0, 0)
            Return w.ToArray()
        End Function

        Private Shared Function Attention() As Byte()
            Dim w As New TokenWriter()
            w.Done(&HFD, &H20, 0)
            Return w.ToArray()
        End Function

        Private Shared Function SkipAllHeaders(payload As Byte()) As Integer
            Return CInt(BitConverter.ToUInt32(payload, 0))
        End Function

        Private Function Batch(payload As Byte(), session As Session) As Byte()
            Dim start = SkipAllHeaders(payload)
            Dim sql = Encoding.Unicode.GetString(payload, start, payload.Length - start)
            Dim w As New TokenWriter()
            Dim results = Engine.Execute(sql, session, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase))
            w.Results(results, &HFD)
            Return w.ToArray()
        End Function

        ''' <summary>sp_executesql with its statement, declarations and parameters.</summary>
        Private Function Rpc(payload As Byte(), session As Session) As Byte()
            Dim r As New TokenReader(payload, SkipAllHeaders(payload))
            Dim nameLength = r.Word()
            Dim procName As String = If(nameLength = &HFFFF, If(r.Word() = 10, "sp_executesql", "?"), r.Unicode(nameLength))
            r.Word()
            Dim values As New List(Of KeyValuePair(Of String, Object))
            While Not r.AtEnd
                Dim name = r.Unicode(r.Byte())
                r.Byte()
                values.Add(New KeyValuePair(Of String, Object)(name, r.TypedValue()))
            End While
            Dim w As New TokenWriter()
            ' Only sp_executesql is served. Any other procedure, including sp_prepare and user
            ' procedures, gets error 2812, whereas SQL Server runs whatever procedure exists.
            If procName <> "sp_executesql" OrElse values.Count = 0 Then
                w.Results(New List(Of Object) From {New SqlError(2812, "Could not find stored procedure '" & procName & "'.")}, &HFE)
                Return w.ToArray()
            End If
            Dim parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For i = 2 To values.Count - 1
                parameters(values(i).Key) = values(i).Value
            Next
            Dim results = Engine.Execute(CStr(values(0).Value), session, parameters)
            w.Results(results, &HFF)
            w.Byte(&H79)
            w.Int(0)
            w.Done(&HFE, If(results.OfType(Of SqlError).Any(), 2, 0), 0)
            Return w.ToArray()
        End Function

    End Class

    ''' <summary>Reads RPC parameters: the types that SqlClient sends for strings, integers and bits.</summary>
    Friend Class TokenReader
        Private ReadOnly Data As Byte()
        Private Position As Integer

        Public Sub New(data As Byte(), position As Integer)
            Me.Data = data
            Me.Position = position
        End Sub

        Public ReadOnly Property AtEnd As Boolean
            Get
                Return Position >= Data.Length
            End Get
        End Property

        Public Function [Byte]() As Byte
            Position += 1
            Return Data(Position - 1)
        End Function

        Public Function Word() As Integer
            Position += 2
            Return BitConverter.ToUInt16(Data, Position - 2)
        End Function

        Public Function Unicode(chars As Integer) As String
            Position += chars * 2
            Return Encoding.Unicode.GetString(Data, Position - chars * 2, chars * 2)
        End Function

        Public Function TypedValue() As Object
            Dim type = [Byte]()
            Select Case type
                Case &HE7, &HA7, &HEF, &HAF
                    Dim maxLength = Word()
                    Position += 5
                    Dim enc As Encoding = If(type = &HE7 OrElse type = &HEF, Encoding.Unicode, Encoding.UTF8)
                    If maxLength = &HFFFF Then
                        Dim total = BitConverter.ToUInt64(Data, Position)
                        Position += 8
                        If total = ULong.MaxValue Then Return Nothing
                        Dim ms As New MemoryStream()
                        Do
                            Dim chunk = CInt(BitConverter.ToUInt32(Data, Position))
                            Position += 4
                            If chunk = 0 Then Exit Do
                            ms.Write(Data, Position, chunk)
                            Position += chunk
                        Loop
                        Return enc.GetString(ms.ToArray())
                    End If
                    Dim length = Word()
                    If length = &HFFFF Then Return Nothing
                    Position += length
                    Return enc.GetString(Data, Position - length, length)
                Case &H26, &H68
                    [Byte]()
                    Dim length = [Byte]()
                    Position += length
                    Select Case length
                        Case 0 : Return Nothing
                        Case 1 : Return CLng(Data(Position - 1))
                        Case 2 : Return CLng(BitConverter.ToInt16(Data, Position - 2))
                        Case 4 : Return CLng(BitConverter.ToInt32(Data, Position - 4))
                        Case Else : Return BitConverter.ToInt64(Data, Position - 8)
                    End Select
                Case Else
                    ' Types other than the string, int and bit forms throw here, and Serve then
                    ' drops the connection. SQL Server accepts every TDS parameter type, such as
                    ' decimal, datetime2 or varbinary.
                    Throw New IOException("Unsupported parameter type " & type)
            End Select
        End Function
    End Class

    ''' <summary>Writes the tokens of a tabular result.</summary>
    Friend Class TokenWriter
        Private ReadOnly Ms As New MemoryStream()

        Public Function ToArray() As Byte()
            Return Ms.ToArray()
        End Function

        Public Sub [Byte](b As Integer)
            Ms.WriteByte(CByte(b))
        End Sub

        Public Sub Bytes(b As Byte())
            Ms.Write(b, 0, b.Length)
        End Sub

        Public Sub Word(v As Integer)
            Bytes(BitConverter.GetBytes(CUShort(v)))
        End Sub

        Public Sub Int(v As Integer)
            Bytes(BitConverter.GetBytes(v))
        End Sub

        Public Sub BVarchar(s As String)
            [Byte](s.Length)
            Bytes(Encoding.Unicode.GetBytes(s))
        End Sub

        Public Sub UsVarchar(s As String)
            Word(s.Length)
            Bytes(Encoding.Unicode.GetBytes(s))
        End Sub

        Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
            Dim body As New TokenWriter()
            body.Byte(type)
            body.BVarchar(newValue)
            body.BVarchar(oldValue)
            EnvChangeBody(body.ToArray())
        End Sub

        Public Sub EnvChangeBytes(type As Integer, newValue As Byte())
            Dim body As New TokenWriter()
            body.Byte(type)
            body.Byte(newValue.Length)
            body.Bytes(newValue)
            body.Byte(0)
            EnvChangeBody(body.ToArray())
        End Sub

        Private Sub EnvChangeBody(body As Byte())
            [Byte](&HE3)
            Word(body.Length)
            Bytes(body)
        End Sub

        Public Sub Done(token As Integer, status As Integer, rowCount As Long)
            [Byte](token)
            Word(status)
            Word(0)
            Bytes(BitConverter.GetBytes(rowCount))
        End Sub

        Public Sub Message(token As Integer, number As Integer, severity As Integer, text As String)
            Dim body As New TokenWriter()
            body.Int(number)
            body.Byte(1)
            body.Byte(severity)
            body.UsVarchar(text)
            body.BVarchar("WELVETIAS")
            body.BVarchar("")
            body.Int(1)
            Dim b = body.ToArray()
            [Byte](token)
            Word(b.Length)
            Bytes(b)
        End Sub

        ''' <summary>
        ''' The outcome of each statement: a result set, a count, a message or the error that ended
        ''' the batch. The last DONE carries doneToken; the others say that more follows.
        ''' </summary>
        Public Sub Results(results As List(Of Object), doneToken As Integer)
            Dim failed = False
            For i = 0 To results.Count - 1
                Dim more = If(i < results.Count - 1 OrElse doneToken <> &HFD, 1, 0)
                Dim item = results(i)
                If TypeOf item Is SqlError Then
                    Dim e = DirectCast(item, SqlError)
                    Message(&HAA, e.Number, 16, e.Message)
                    failed = True
                ElseIf TypeOf item Is String Then
                    Message(&HAB, 0, 0, CStr(item))
                ElseIf TypeOf item Is ResultSet Then
                    Table(DirectCast(item, ResultSet))
                    Done(If(doneToken = &HFD, &HFD, &HFF), more Or &H10, DirectCast(item, ResultSet).Rows.Count)
                Else
                    Done(If(doneToken = &HFD, &HFD, &HFF), more Or If(CLng(item) >= 0, &H10, 0), Math.Max(0L, CLng(item)))
                End If
            Next
            If doneToken = &HFD AndAlso (results.Count = 0 OrElse failed OrElse TypeOf results(results.Count - 1) Is String) Then
                Done(&HFD, If(failed, 2, 0), 0)
            End If
        End Sub

        Private Sub Table(rs As ResultSet)
            [Byte](&H81)
            Word(rs.Columns.Count)
            For Each c In rs.Columns
                Int(0)
                Word(1)
                Select Case c.Type
                    Case "bit"
                        [Byte](&H68) : [Byte](1)
                    Case "int"
                        [Byte](&H26) : [Byte](4)
                    Case "bigint"
                        [Byte](&H26) : [Byte](8)
                    ' Every column type besides bit, int and bigint is described as nvarchar with
                    ' 8000 bytes, so dates, decimals and binary columns reach the client as
                    ' strings. SQL Server sends each column's real type.
                    Case Else
                        [Byte](&HE7) : Word(8000) : Bytes(New Byte() {9, 4, &HD0, 0, &H34})
                End Select
                BVarchar(c.Name)
            Next
            For Each row In rs.Rows
                [Byte](&HD1)
                For i = 0 To rs.Columns.Count - 1
                    Dim v = row(i)
                    Select Case rs.Columns(i).Type
                        Case "bit"
                            If v Is Nothing Then [Byte](0) Else [Byte](1) : [Byte](If(CBool(v), 1, 0))
                        Case "int"
                            If v Is Nothing Then [Byte](0) Else [Byte](4) : Int(CInt(v))
                        Case "bigint"
                            If v Is Nothing Then [Byte](0) Else [Byte](8) : Bytes(BitConverter.GetBytes(CLng(v)))
                        Case Else
                            If v Is Nothing Then
                                Word(&HFFFF)
                            Else
                                Dim b = Encoding.Unicode.GetBytes(CStr(v))
                                Word(b.Length)
                                Bytes(b)
                            End If
                    End Select
                Next
            Next
        End Sub
    End Class

End Namespace
