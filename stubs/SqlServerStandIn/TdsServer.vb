' SQL Server stand-in (see Program.vb): answers the SQL Server Browser lookup on UDP 1434 and the
' TDS protocol (PRELOGIN, LOGIN7, SQL batch) on TCP, and runs each batch for real on SQLite, one
' file <folder>/<database>.db a database.
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Mono.Data.Sqlite

Public Class TdsServer
    Private Const PACKET_SIZE As Integer = 8000

    'PRELOGIN の応答: version, encryption (2 = not supported), instopt, threadid, MARS
    Private Shared ReadOnly PRELOGIN_REPLY As Byte() = {0, 0, &H1A, 0, 6, 1, 0, &H20, 0, 1, 2, 0, &H21, 0, 1,
                                                        3, 0, &H22, 0, 0, 4, 0, &H22, 0, 1, &HFF,
                                                        &HF, 0, 7, &HD0, 0, 0, 2, 0, 0}

    Private mFolder As String
    Private mPassword As String
    Private mTcp As TcpListener
    Private mUdp As UdpClient

    Public ReadOnly Property Instance As String

    Public Sub New(folder As String, password As String, instanceName As String, tcpPort As Integer)
        mFolder = folder
        mPassword = password
        Instance = instanceName
        mTcp = New TcpListener(IPAddress.Loopback, tcpPort)
        mUdp = New UdpClient(New IPEndPoint(IPAddress.Loopback, 1434))
        SqliteFunction.RegisterFunction(GetType(GetDateFunction))
        SqliteFunction.RegisterFunction(GetType(YearFunction))
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(mTcp.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start()
        mTcp.Start()
        StartThread(AddressOf AnswerBrowser)
        StartThread(AddressOf AcceptClients)
    End Sub

    Public Sub [Stop]()
        mUdp.Close()
        mTcp.Stop()
    End Sub

    Private Sub StartThread(work As ThreadStart)
        Dim worker As New Thread(work)
        worker.IsBackground = True
        worker.Start()
    End Sub

    'SQL Server Browser: 04 + インスタンス名 に、その TCP ポートを返します
    Private Sub AnswerBrowser()
        Try
            Do
                Dim client As IPEndPoint = Nothing
                Dim request As Byte() = mUdp.Receive(client)
                Dim name As String = Encoding.ASCII.GetString(request, 1, request.Length - 1).TrimEnd(ChrW(0))
                If request(0) = 4 AndAlso String.Equals(name, Instance, StringComparison.OrdinalIgnoreCase) Then
                    Dim text As Byte() = Encoding.ASCII.GetBytes("ServerName;" & Dns.GetHostName() & ";InstanceName;" & Instance.ToUpperInvariant() &
                                                                 ";IsClustered;No;Version;15.0.2000.5;tcp;" & Port & ";;")
                    Dim reply As New List(Of Byte)(New Byte() {5, text.Length And &HFF, text.Length >> 8})
                    reply.AddRange(text)
                    mUdp.Send(reply.ToArray(), reply.Count, client)
                End If
            Loop
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
            'Stop で閉じられました
        End Try
    End Sub

    Private Sub AcceptClients()
        Try
            Do
                Dim client As TcpClient = mTcp.AcceptTcpClient()
                StartThread(Sub() Serve(client))
            Loop
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
            'Stop で閉じられました
        End Try
    End Sub

    '1 接続分の要求を順に処理します
    Private Sub Serve(client As TcpClient)
        Dim stream As NetworkStream = client.GetStream()
        Dim db As SqliteConnection = Nothing
        Try
            Do
                Dim type As Byte
                Dim message As Byte() = ReadMessage(stream, type)
                If message Is Nothing Then Exit Do
                Dim reply As New BinaryWriter(New MemoryStream())
                Select Case type
                    Case &H12
                        reply.Write(PRELOGIN_REPLY)
                    Case &H10
                        db = Login(message, reply)
                    Case &H1
                        RunBatch(db, message, reply)
                End Select
                Send(stream, CType(reply.BaseStream, MemoryStream).ToArray())
                If type = &H10 AndAlso db Is Nothing Then Exit Do
            Loop
        Catch ex As IOException
            '接続が切られました
        Finally
            If db IsNot Nothing Then db.Close()
            client.Close()
        End Try
    End Sub

    'パケットを status の最終ビットまで連結して、1 メッセージを返します。接続が閉じられたら Nothing
    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFully(stream, header) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFully(stream, body) Then Return Nothing
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Function ReadFully(stream As Stream, buffer As Byte()) As Boolean
        Dim done As Integer = 0
        While done < buffer.Length
            Dim count As Integer = stream.Read(buffer, done, buffer.Length - done)
            If count = 0 Then Return False
            done += count
        End While
        Return True
    End Function

    '応答をパケットサイズごとに分けて送ります
    Private Sub Send(stream As Stream, data As Byte())
        Dim offset As Integer = 0
        Do
            Dim size As Integer = Math.Min(PACKET_SIZE - 8, data.Length - offset)
            Dim last As Boolean = (offset + size = data.Length)
            Dim header As Byte() = {4, If(last, 1, 0), (size + 8) >> 8, (size + 8) And &HFF, 0, 0, 1, 0}
            stream.Write(header, 0, header.Length)
            stream.Write(data, offset, size)
            offset += size
        Loop Until offset = data.Length
    End Sub

    'LOGIN7: sa とパスワードを確かめ、<フォルダ>/<データベース>.db を開きます
    Private Function Login(message As Byte(), reply As BinaryWriter) As SqliteConnection
        Dim user As String = LoginField(message, 40, False)
        Dim database As String = LoginField(message, 68, False)
        ' Only the login sa is accepted, checked against the one password given at start; SQL
        ' Server also admits other SQL and Windows logins.
        If user <> "sa" OrElse LoginField(message, 44, True) <> mPassword Then
            WriteError(reply, 18456, 14, "Login failed for user '" & user & "'.")
            Return Nothing
        End If

        Dim dbFile As String = Path.Combine(mFolder, database & ".db")
        ' An empty database name is refused here, where SQL Server would use the login's default
        ' database.
        If database = "" OrElse Not File.Exists(dbFile) Then
            WriteError(reply, 4060, 11, "Cannot open database """ & database & """ requested by the login. The login failed.")
            Return Nothing
        End If
        Dim db As New SqliteConnection("Data Source=" & dbFile)
        db.Open()

        WriteEnvChange(reply, 1, database, "master")
        Dim ack As New BinaryWriter(New MemoryStream())
        ack.Write(CByte(1))
        ack.Write(New Byte() {&H74, 0, 0, 4})
        WriteBVarChar(ack, "Microsoft SQL Server")
        ack.Write(New Byte() {&HF, 0, 7, &HD0})
        WriteToken(reply, &HAD, ack)
        WriteEnvChange(reply, 4, CStr(PACKET_SIZE), "4096")
        WriteDone(reply, 0, 0)
        Return db
    End Function

    'LOGIN7 の可変部 (offset, 文字数) を読みます。パスワードは各バイトを 0xA5 と XOR し、上下 4 ビットを入れ替えて戻します
    Private Function LoginField(message As Byte(), position As Integer, isPassword As Boolean) As String
        Dim offset As Integer = BitConverter.ToUInt16(message, position)
        Dim bytes(BitConverter.ToUInt16(message, position + 2) * 2 - 1) As Byte
        Array.Copy(message, offset, bytes, 0, bytes.Length)
        If isPassword Then
            For i As Integer = 0 To bytes.Length - 1
                Dim value As Integer = bytes(i) Xor &HA5
                bytes(i) = ((value << 4) Or (value >> 4)) And &HFF
            Next
        End If
        Return Encoding.Unicode.GetString(bytes)
    End Function

    'SQL batch: ALL_HEADERS の後の SQL を SQLite で実行し、結果を返します
    Private Sub RunBatch(db As SqliteConnection, message As Byte(), reply As BinaryWriter)
        Dim headerLength As Integer = BitConverter.ToInt32(message, 0)
        Dim sql As String = Encoding.Unicode.GetString(message, headerLength, message.Length - headerLength)
        Dim names As New List(Of String)
        Dim rows As New List(Of Object())
        Try
            ' Only the first result set is read, so a batch of several SELECT statements returns
            ' just the first one's rows, unlike SQL Server, which returns each of them.
            Using command As New SqliteCommand(ToSqlite(sql), db), reader As SqliteDataReader = command.ExecuteReader()
                For i As Integer = 0 To reader.FieldCount - 1
                    names.Add(reader.GetName(i))
                Next
                While reader.Read()
                    Dim values(reader.FieldCount - 1) As Object
                    reader.GetValues(values)
                    rows.Add(values)
                End While
            End Using
        Catch ex As Exception
            ' Every failure comes back as error 50000 with SQLite's own text, such as no such
            ' table: X, not with SQL Server's number and wording for the same fault.
            WriteError(reply, 50000, 16, ex.Message)
            Return
        End Try
        If names.Count > 0 Then WriteResult(reply, names, rows)
        WriteDone(reply, &H10, rows.Count)
    End Sub

    'T-SQL の文字列連結 + を SQLite の || にします (文字列リテラルの中は除きます)。
    'SQLite は UNION 全体の ORDER BY を列の別名としか照合しないため、UNION 全体を副問い合わせにして並べ替えます
    Private Function ToSqlite(sql As String) As String
        Dim result As New StringBuilder()
        Dim quoted As Boolean = False
        For Each c As Char In sql
            If c = "'"c Then quoted = Not quoted
            ' Every + outside quotes becomes ||, numeric addition included, so SELECT 1 + 2 gives
            ' the text 12 here but 3 on SQL Server.
            If c = "+"c AndAlso Not quoted Then
                result.Append("||")
            Else
                result.Append(c)
            End If
        Next
        Dim text As String = result.ToString()
        Dim union As Integer = text.LastIndexOf(" UNION ", StringComparison.OrdinalIgnoreCase)
        Dim order As Integer = text.LastIndexOf(" ORDER BY ", StringComparison.OrdinalIgnoreCase)
        If union >= 0 AndAlso order > union Then
            text = "SELECT * FROM (" & text.Substring(0, order) & ")" & text.Substring(order)
        End If
        Return text
    End Function

    '列の型: 整数だけなら INTN、整数と実数なら FLTN、それ以外は NVARCHAR(MAX)
    Private Sub WriteResult(reply As BinaryWriter, names As List(Of String), rows As List(Of Object()))
        ' Types come from the values, not the schema: a column that is NULL in every row, or any
        ' column of an empty result, goes out as an 8-byte integer, where SQL Server sends the
        ' declared type.
        Dim kinds(names.Count - 1) As Integer
        For Each row As Object() In rows
            For i As Integer = 0 To row.Length - 1
                If TypeOf row(i) Is DBNull Then Continue For
                kinds(i) = Math.Max(kinds(i), If(TypeOf row(i) Is Long OrElse TypeOf row(i) Is Integer, 0,
                                                 If(TypeOf row(i) Is Double, 1, 2)))
            Next
        Next

        reply.Write(CByte(&H81))
        reply.Write(CShort(names.Count))
        For i As Integer = 0 To names.Count - 1
            reply.Write(0)
            reply.Write(CShort(9))
            Select Case kinds(i)
                Case 0 : reply.Write(New Byte() {&H26, 8})
                Case 1 : reply.Write(New Byte() {&H6D, 8})
                Case Else : reply.Write(New Byte() {&HE7, &HFF, &HFF, 9, 4, &HD0, 0, &H34})
            End Select
            WriteBVarChar(reply, names(i))
        Next

        For Each row As Object() In rows
            reply.Write(CByte(&HD1))
            For i As Integer = 0 To row.Length - 1
                Dim isNull As Boolean = TypeOf row(i) Is DBNull
                Select Case kinds(i)
                    Case 0, 1
                        reply.Write(CByte(If(isNull, 0, 8)))
                        If isNull Then Continue For
                        If kinds(i) = 0 Then reply.Write(Convert.ToInt64(row(i))) Else reply.Write(Convert.ToDouble(row(i)))
                    Case Else
                        If isNull Then
                            reply.Write(-1L)
                            Continue For
                        End If
                        Dim text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(row(i), CultureInfo.InvariantCulture))
                        reply.Write(CLng(text.Length))
                        If text.Length > 0 Then
                            reply.Write(text.Length)
                            reply.Write(text)
                        End If
                        reply.Write(0)
                End Select
            Next
        Next
    End Sub

    Private Sub WriteError(reply As BinaryWriter, number As Integer, errorClass As Byte, message As String)
        Dim token As New BinaryWriter(New MemoryStream())
        token.Write(number)
        token.Write(CByte(1))
        token.Write(errorClass)
        token.Write(CShort(message.Length))
        token.Write(Encoding.Unicode.GetBytes(message))
        WriteBVarChar(token, Instance)
        WriteBVarChar(token, "")
        token.Write(1)
        WriteToken(reply, &HAA, token)
        WriteDone(reply, 2, 0)
    End Sub

    Private Sub WriteEnvChange(reply As BinaryWriter, type As Byte, newValue As String, oldValue As String)
        Dim token As New BinaryWriter(New MemoryStream())
        token.Write(type)
        WriteBVarChar(token, newValue)
        WriteBVarChar(token, oldValue)
        WriteToken(reply, &HE3, token)
    End Sub

    Private Sub WriteDone(reply As BinaryWriter, status As Short, rowCount As Long)
        reply.Write(CByte(&HFD))
        reply.Write(status)
        reply.Write(CShort(&HC1))
        reply.Write(rowCount)
    End Sub

    'トークン種別 + 2 バイト長 + 内容
    Private Sub WriteToken(reply As BinaryWriter, type As Byte, token As BinaryWriter)
        Dim bytes As Byte() = CType(token.BaseStream, MemoryStream).ToArray()
        reply.Write(type)
        reply.Write(CShort(bytes.Length))
        reply.Write(bytes)
    End Sub

    Private Sub WriteBVarChar(writer As BinaryWriter, text As String)
        writer.Write(CByte(text.Length))
        writer.Write(Encoding.Unicode.GetBytes(text))
    End Sub
End Class

'T-SQL の GETDATE() と YEAR(日付) を SQLite の関数として足します
<SqliteFunction(Name:="GETDATE", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class GetDateFunction
    Inherits SqliteFunction

    Public Overrides Function Invoke(args As Object()) As Object
        ' Returns local time as text to whole seconds, where SQL Server's GETDATE returns a
        ' datetime value with fractions of a second.
        Return Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function
End Class

<SqliteFunction(Name:="YEAR", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class YearFunction
    Inherits SqliteFunction

    Public Overrides Function Invoke(args As Object()) As Object
        If TypeOf args(0) Is DBNull Then Return DBNull.Value
        ' Only text that DateTime.Parse can read is accepted, so YEAR(0), which SQL Server answers
        ' with 1900, raises an error here.
        Return DateTime.Parse(CStr(args(0)), CultureInfo.InvariantCulture).Year
    End Function
End Class
