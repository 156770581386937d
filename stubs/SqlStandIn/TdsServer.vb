' Stand-in for SQL Server, which cannot run here: a small TDS 7.4 listener on 127.0.0.1 that Mono's
' System.Data.SqlClient connects to. It accepts one login and password, keeps each catalog as one
' SQLite file in its data folder, and runs SQL batches and sp_executesql calls on it through
' Mono.Data.Sqlite, adding the T-SQL function ISNUMERIC that SQLite lacks and T-SQL's CAST of a
' column AS INT, which fails on text that is not a whole number rather than cutting it short.
'   mono SqlStandIn.exe <port> <data folder> <login> <password> [<catalog> <script.sql>...]
' runs the scripts on the catalog, then serves until it is killed.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite

Public Class TdsServer
    Private ReadOnly listener As TcpListener
    Private ReadOnly folder As String
    Private ReadOnly acceptedLogin As String
    Private ReadOnly acceptedPassword As String

    ' PRELOGIN reply: VERSION, ENCRYPTION (2: not supported, so no TLS), INSTOPT, THREADID, MARS.
    Private Shared ReadOnly PreLoginReply As Byte() = {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2, 0, 0}
    Private Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}

    Shared Sub New()
        SqliteFunction.RegisterFunction(GetType(IsNumericFunction))
        SqliteFunction.RegisterFunction(GetType(CastIntFunction))
    End Sub

    Public Sub New(ByVal port As Integer, ByVal folder As String, ByVal login As String, ByVal password As String)
        listener = New TcpListener(IPAddress.Loopback, port)
        Me.folder = folder
        acceptedLogin = login
        acceptedPassword = password
        Directory.CreateDirectory(folder)
    End Sub

    Public Shared Sub Main(ByVal args() As String)
        Dim server As New TdsServer(CInt(args(0)), args(1), args(2), args(3))
        For Each script As String In args.Skip(5)
            server.RunScript(args(4), script)
        Next
        server.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & server.Port)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub RunScript(ByVal catalog As String, ByVal script As String)
        Using db As SqliteConnection = Open(catalog), cmd As New SqliteCommand(File.ReadAllText(script), db)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Start()
        listener.Start()
        Dim acceptor As New Thread(Sub()
                                       Do
                                           Dim client As TcpClient = listener.AcceptTcpClient()
                                           Dim worker As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                                           worker.Start()
                                       Loop
                                   End Sub) With {.IsBackground = True}
        acceptor.Start()
    End Sub

    Private Function Open(ByVal catalog As String) As SqliteConnection
        Dim db As New SqliteConnection("Data Source=" & Path.Combine(folder, catalog & ".db"))
        db.Open()
        Return db
    End Function

    Private Sub Serve(ByVal client As TcpClient)
        Dim db As SqliteConnection = Nothing
        Try
            Dim stream As NetworkStream = client.GetStream()
            Do
                Dim type As Byte
                Dim payload As Byte() = ReadMessage(stream, type)
                If payload Is Nothing Then Exit Do

                ' Messages of any other type get no reply here, such as the transaction manager
                ' request that SqlClient sends for BeginTransaction, whereas SQL Server answers
                ' each of them.
                Select Case type
                    Case &H12
                        Send(stream, PreLoginReply)
                    Case &H10
                        db = LogIn(payload)
                        If db Is Nothing Then
                            Send(stream, Reply(Sub(w) WriteError(w, 18456, 14, "Login failed for user '" & LoginField(payload, 40) & "'.", &HFD)))
                            Exit Do
                        End If
                        Send(stream, Reply(Sub(w)
                                               w.Write(New Byte() {&HE3, 8, 0, 7, 5})
                                               w.Write(Collation)
                                               w.Write(CByte(0))
                                               Token(w, &HAD, Sub(b)
                                                                  b.Write(New Byte() {1, &H74, 0, 0, 4})
                                                                  WriteBVarChar(b, "SqlStandIn")
                                                                  b.Write(New Byte() {15, 0, 7, &HD0})
                                                              End Sub)
                                               WriteDone(w, &HFD, 0, 0, 0)
                                           End Sub))
                    Case 1
                        Dim headers As Integer = BitConverter.ToInt32(payload, 0)
                        Send(stream, Execute(db, Encoding.Unicode.GetString(payload, headers, payload.Length - headers), New List(Of KeyValuePair(Of String, Object)), False))
                    Case 3
                        Dim values As List(Of KeyValuePair(Of String, Object)) = ReadRpc(payload)
                        ' ReadRpc skips the procedure's name or ID, so every RPC runs as if it
                        ' were sp_executesql, unlike SQL Server, which runs the procedure the RPC
                        ' names.
                        Send(stream, Execute(db, CStr(values(0).Value), values.Skip(2).ToList, True))
                    Case 6
                        Send(stream, Reply(Sub(w) WriteDone(w, &HFD, &H20, 0, 0)))
                End Select
            Loop
        Catch ex As IOException
        Finally
            If db IsNot Nothing Then db.Dispose()
            client.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Checks LOGIN7's user and password (each byte XOR 0xA5, then its nibbles swapped) and opens
    ''' the catalog it names; Nothing when the login is refused.
    ''' </summary>
    Private Function LogIn(ByVal payload As Byte()) As SqliteConnection
        Dim offset As Integer = BitConverter.ToUInt16(payload, 44)
        Dim secret(BitConverter.ToUInt16(payload, 46) * 2 - 1) As Byte
        For n As Integer = 0 To secret.Length - 1
            Dim x As Integer = payload(offset + n) Xor &HA5
            secret(n) = CByte(((x << 4) Or (x >> 4)) And &HFF)
        Next
        If LoginField(payload, 40) <> acceptedLogin OrElse Encoding.Unicode.GetString(secret) <> acceptedPassword Then Return Nothing
        ' The catalog is a SQLite file opened by name, and SQLite creates it empty when it is
        ' missing, so an unknown database name logs in to an empty catalog where SQL Server
        ' refuses the login.
        Return Open(LoginField(payload, 68))
    End Function

    Private Shared Function LoginField(ByVal payload As Byte(), ByVal at As Integer) As String
        Return Encoding.Unicode.GetString(payload, BitConverter.ToUInt16(payload, at), BitConverter.ToUInt16(payload, at + 2) * 2)
    End Function

    ''' <summary>
    ''' Reads sp_executesql's parameters: the statement, the declarations, then the values by name.
    ''' </summary>
    Private Shared Function ReadRpc(ByVal payload As Byte()) As List(Of KeyValuePair(Of String, Object))
        Dim r As New BinaryReader(New MemoryStream(payload))
        r.ReadBytes(r.ReadInt32() - 4)
        Dim nameLength As Integer = r.ReadUInt16()
        r.ReadBytes(If(nameLength = &HFFFF, 2, nameLength * 2))
        r.ReadUInt16()

        Dim values As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            values.Add(New KeyValuePair(Of String, Object)(name, ReadValue(r)))
        End While
        Return values
    End Function

    Private Shared Function ReadValue(ByVal r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        If type = &HE7 Then
            Dim max As Integer = r.ReadUInt16()
            r.ReadBytes(5)
            If max < &HFFFF Then
                Dim length As Integer = r.ReadUInt16()
                Return If(length = &HFFFF, DBNull.Value, Encoding.Unicode.GetString(r.ReadBytes(length)))
            End If
            ' nvarchar(max) comes in PLP chunks, ended by an empty one.
            If r.ReadUInt64() = UInt64.MaxValue Then Return DBNull.Value
            Dim text As New MemoryStream
            Dim chunk As Integer = r.ReadInt32()
            While chunk > 0
                text.Write(r.ReadBytes(chunk), 0, chunk)
                chunk = r.ReadInt32()
            End While
            Return Encoding.Unicode.GetString(text.ToArray)
        End If

        ' INTN, BITN, FLTN and DATETIMN: a maximum length, then the value's length and bytes.
        r.ReadByte()
        Dim size As Byte = r.ReadByte()
        If size = 0 Then Return DBNull.Value
        Select Case type
            Case &H26
                Return If(size = 8, r.ReadInt64(), If(size = 4, r.ReadInt32(), If(size = 2, CInt(r.ReadInt16()), CInt(r.ReadByte()))))
            Case &H68
                Return r.ReadByte() <> 0
            Case &H6D
                Return If(size = 8, r.ReadDouble(), CDbl(r.ReadSingle()))
            Case &H6F
                Return New DateTime(1900, 1, 1).AddDays(r.ReadInt32()).AddMilliseconds(r.ReadUInt32() / 0.3)
        End Select
        ' Parameters of any other TDS type are refused here, such as DECIMALN, BIGVARBINARY or the
        ' newer date types, though SQL Server accepts them.
        Throw New NotSupportedException("TDS type " & type)
    End Function

    ''' <summary>
    ''' Runs a batch or an RPC's statement and answers with its result sets and row count, or with
    ''' the SQLite error (50000, class 16), after which the connection stays usable.
    ''' </summary>
    Private Function Execute(ByVal db As SqliteConnection, ByVal sql As String, ByVal values As List(Of KeyValuePair(Of String, Object)), ByVal isRpc As Boolean) As Byte()
        Dim doneToken As Byte = If(isRpc, &HFF, &HFD)
        Try
            Dim before As Long = TotalChanges(db)
            Dim results As Boolean = False
            Dim resultSets As New MemoryStream
            Dim w As New BinaryWriter(resultSets)

            ' Only these two rewrites are made; any other T-SQL, such as TOP or GETDATE(), reaches
            ' SQLite as written. A CAST of an expression rather than a single name keeps SQLite's
            ' CAST, which cuts text short instead of failing.
            Using cmd As New SqliteCommand(RegularExpressions.Regex.Replace(sql, "\bCAST\((\w+) AS INT\)", "CASTINT($1)", RegularExpressions.RegexOptions.IgnoreCase), db)
                For Each value As KeyValuePair(Of String, Object) In values
                    cmd.Parameters.Add(New SqliteParameter(value.Key, value.Value))
                Next
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then
                            WriteResultSet(w, reader, doneToken)
                            results = True
                        End If
                    Loop While reader.NextResult()
                End Using
            End Using

            Dim changed As Long = TotalChanges(db) - before
            If isRpc Then
                If Not results Then WriteDone(w, &HFF, &H11, 0, changed)
                w.Write(New Byte() {&H79, 0, 0, 0, 0})
                WriteDone(w, &HFE, 0, 0, 0)
            Else
                WriteDone(w, &HFD, If(results, 0, &H10), 0, changed)
            End If
            Return resultSets.ToArray

        Catch ex As SqliteException
            ' Every SQLite failure comes back as error 50000 here, where SQL Server sends each
            ' error's own number, so code that tests SqlException.Number for a particular error
            ' never sees it.
            Return Reply(Sub(w) WriteError(w, 50000, 16, ex.Message, If(isRpc, &HFE, &HFD)))
        End Try
    End Function

    ' Mono.Data.Sqlite's RecordsAffected is wrong after SELECT and DDL; total_changes() is right.
    Private Shared Function TotalChanges(ByVal db As SqliteConnection) As Long
        Using cmd As New SqliteCommand("SELECT total_changes()", db)
            Return CLng(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' COLMETADATA, the rows and a DONE. Each column's type comes from SQLite's declared type, else
    ''' from its first value: INTN 8, BITN, FLTN 8, DATETIMN or NVARCHAR.
    ''' </summary>
    Private Shared Sub WriteResultSet(ByVal w As BinaryWriter, ByVal reader As SqliteDataReader, ByVal doneToken As Byte)
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim row(reader.FieldCount - 1) As Object
            reader.GetValues(row)
            rows.Add(row)
        End While

        Dim kinds(reader.FieldCount - 1) As Char
        w.Write(CByte(&H81))
        w.Write(CUShort(reader.FieldCount))
        For n As Integer = 0 To reader.FieldCount - 1
            Dim column As Integer = n
            Dim typeName As String = reader.GetDataTypeName(n)
            Dim sample As Object = rows.Select(Function(row) row(column)).FirstOrDefault(Function(v) v IsNot Nothing AndAlso Not IsDBNull(v))
            If String.IsNullOrEmpty(typeName) AndAlso sample IsNot Nothing Then typeName = sample.GetType().Name
            kinds(n) = KindOf(typeName.ToUpperInvariant)

            w.Write(0)
            w.Write(CUShort(1))
            Select Case kinds(n)
                ' Whole-number columns go out as 8-byte INTN, so SqlClient reads Int64 where SQL
                ' Server's int column gives Int32. Decimal, numeric and money columns likewise go
                ' out as FLTN 8 and read as Double rather than Decimal.
                Case "I"c : w.Write(New Byte() {&H26, 8})
                Case "B"c : w.Write(New Byte() {&H68, 1})
                Case "F"c : w.Write(New Byte() {&H6D, 8})
                Case "D"c : w.Write(New Byte() {&H6F, 8})
                Case Else
                    w.Write(New Byte() {&HE7, &H40, &H1F})
                    w.Write(Collation)
            End Select
            WriteBVarChar(w, reader.GetName(n))
        Next

        For Each row As Object() In rows
            w.Write(CByte(&HD1))
            For n As Integer = 0 To row.Length - 1
                Dim value As Object = row(n)
                If value Is Nothing OrElse IsDBNull(value) Then
                    If kinds(n) = "S"c Then w.Write(UShort.MaxValue) Else w.Write(CByte(0))
                    Continue For
                End If
                Select Case kinds(n)
                    Case "I"c
                        w.Write(CByte(8))
                        w.Write(Convert.ToInt64(value, CultureInfo.InvariantCulture))
                    Case "B"c
                        w.Write(CByte(1))
                        w.Write(If(Convert.ToBoolean(value, CultureInfo.InvariantCulture), CByte(1), CByte(0)))
                    Case "F"c
                        w.Write(CByte(8))
                        w.Write(Convert.ToDouble(value, CultureInfo.InvariantCulture))
                    Case "D"c
                        Dim time As DateTime = Convert.ToDateTime(value, CultureInfo.InvariantCulture)
                        w.Write(CByte(8))
                        w.Write((time.Date - New DateTime(1900, 1, 1)).Days)
                        w.Write(CUInt(Math.Round(time.TimeOfDay.TotalMilliseconds * 0.3)))
                    Case Else
                        Dim text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture))
                        w.Write(CUShort(text.Length))
                        w.Write(text)
                End Select
            Next
        Next
        WriteDone(w, doneToken, &H11, &HC1, rows.Count)
    End Sub

    Private Shared Function KindOf(ByVal typeName As String) As Char
        If typeName.Contains("INT") Then Return "I"c
        If typeName.Contains("BIT") OrElse typeName.Contains("BOOL") Then Return "B"c
        If typeName.Contains("DATE") OrElse typeName.Contains("TIME") Then Return "D"c
        If {"REAL", "FLOA", "DOUB", "DEC", "NUM", "MONEY"}.Any(Function(t) typeName.Contains(t)) Then Return "F"c
        Return "S"c
    End Function

    Private Shared Function Reply(ByVal write As Action(Of BinaryWriter)) As Byte()
        Dim data As New MemoryStream
        write(New BinaryWriter(data))
        Return data.ToArray
    End Function

    Private Shared Sub Token(ByVal w As BinaryWriter, ByVal type As Byte, ByVal write As Action(Of BinaryWriter))
        Dim body As Byte() = Reply(write)
        w.Write(type)
        w.Write(CUShort(body.Length))
        w.Write(body)
    End Sub

    Private Shared Sub WriteError(ByVal w As BinaryWriter, ByVal number As Integer, ByVal severity As Byte, ByVal message As String, ByVal doneToken As Byte)
        Token(w, &HAA, Sub(b)
                           b.Write(number)
                           b.Write(New Byte() {1, severity})
                           b.Write(CUShort(message.Length))
                           b.Write(Encoding.Unicode.GetBytes(message))
                           WriteBVarChar(b, "SqlStandIn")
                           WriteBVarChar(b, "")
                           b.Write(0)
                       End Sub)
        WriteDone(w, doneToken, 2, 0, 0)
    End Sub

    Private Shared Sub WriteDone(ByVal w As BinaryWriter, ByVal type As Byte, ByVal status As UShort, ByVal command As UShort, ByVal count As Long)
        w.Write(type)
        w.Write(status)
        w.Write(command)
        w.Write(count)
    End Sub

    Private Shared Sub WriteBVarChar(ByVal w As BinaryWriter, ByVal text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    ''' <summary>
    ''' A message's payload, from packets of an 8-byte header (type, status, big-endian length) until
    ''' one has the last-packet bit; Nothing when the client has gone.
    ''' </summary>
    Private Shared Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Do
            Dim header As Byte() = ReadExact(stream, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim data As Byte() = ReadExact(stream, header(2) * 256 + header(3) - 8)
            If data Is Nothing Then Return Nothing
            message.Write(data, 0, data.Length)
            If (header(1) And 1) <> 0 Then Return message.ToArray
        Loop
    End Function

    Private Shared Function ReadExact(ByVal stream As Stream, ByVal count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Dim got As Integer = 0
        While got < count
            Dim n As Integer = stream.Read(data, got, count - got)
            If n = 0 Then Return Nothing
            got += n
        End While
        Return data
    End Function

    Private Shared Sub Send(ByVal stream As Stream, ByVal data As Byte())
        Dim pos As Integer = 0
        Dim packet As Integer = 1
        Do
            ' Replies are always cut into packets of at most 4088 data bytes plus the 8-byte
            ' header, whatever size the client asked for in LOGIN7; SQL Server uses the negotiated
            ' size and announces it with an ENVCHANGE at login.
            Dim size As Integer = Math.Min(4088, data.Length - pos)
            Dim last As Byte = If(pos + size >= data.Length, CByte(1), CByte(0))
            stream.Write(New Byte() {4, last, CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, CByte(packet And 255), 0}, 0, 8)
            stream.Write(data, pos, size)
            pos += size
            packet += 1
        Loop While pos < data.Length
    End Sub

End Class

''' <summary>
''' T-SQL's ISNUMERIC: 1 when the value reads as a number, else 0.
''' </summary>
<SqliteFunction(Name:="ISNUMERIC", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class IsNumericFunction
    Inherits SqliteFunction

    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Return If(Double.TryParse(Convert.ToString(args(0), CultureInfo.InvariantCulture), NumberStyles.Any, CultureInfo.InvariantCulture, Nothing), 1, 0)
    End Function
End Class

''' <summary>
''' T-SQL's CAST(column AS INT): text that is not a whole number in Int32's range fails the
''' statement, as SQL Server's conversion error does.
''' </summary>
<SqliteFunction(Name:="CASTINT", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class CastIntFunction
    Inherits SqliteFunction

    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Dim value As Integer
        If args(0) Is DBNull.Value Then Return args(0)
        If Integer.TryParse(Convert.ToString(args(0), CultureInfo.InvariantCulture).Trim(), NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, value) Then Return value
        Return New InvalidCastException("Conversion failed when converting the value '" & Convert.ToString(args(0), CultureInfo.InvariantCulture) & "' to data type int.")
    End Function
End Class
