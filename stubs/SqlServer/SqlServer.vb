' Stand-in for SQL Server, which these machines lack. A small TDS server for System.Data.SqlClient as
' Mono ships it: PRELOGIN (no encryption), LOGIN7 with any SQL login, SQL batches and RPC
' sp_executesql with parameters. The SQL runs on SQLite through Mono.Data.Sqlite: each database
' named at login is the file <name>.db in the data folder, and a new one gets the tables of
' schema.sql. Only what the service sends and SQLite lacks is rewritten: CONVERT(DATETIME, x, 104)
' and BACKUP DATABASE x TO DISK = y (a copy of that database file at y).
'
' Usage: SqlServer.exe <port, 0 for any free one> <data folder> <server version, e.g. 14.0.1000>
' It binds 127.0.0.1 and prints the port it listens on.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Module SqlServer

    Private _DataFolder As String
    Private _Version As Version

    Private ReadOnly ConvertDate As New Regex("CONVERT\s*\(\s*DATETIME\s*,\s*(@\w+|'[^']*')\s*,\s*104\s*\)", RegexOptions.IgnoreCase)
    ''' <summary>
    ''' Only the text up to the target is matched, so a trailing WITH COPY_ONLY is ignored and the
    ''' copy is the same either way. In SQL Server, COPY_ONLY leaves the backup sequence untouched.
    ''' </summary>
    Private ReadOnly BackUpDatabase As New Regex("^\s*BACKUP\s+DATABASE\s+(@\w+|\[[^\]]+\]|\w+)\s+TO\s+DISK\s*=\s*(@\w+|'[^']*')", RegexOptions.IgnoreCase)

    ' SQL_Latin1_General_CP1_CI_AS, sent with every character column and in the login answer.
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub Main(args() As String)
        _DataFolder = args(1)
        _Version = New Version(args(2))
        Directory.CreateDirectory(_DataFolder)

        Dim oListener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        oListener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & CType(oListener.LocalEndpoint, IPEndPoint).Port)

        Do
            Dim oClient As TcpClient = oListener.AcceptTcpClient()
            Dim oThread As New Threading.Thread(Sub() Call New Session(oClient.GetStream()).Run()) With {.IsBackground = True}
            oThread.Start()
        Loop
    End Sub

    ''' <summary>Opens the database file of that name, creating it with schema.sql when it is new.</summary>
    Private Function OpenDatabase(Name As String) As SqliteConnection
        Dim strFile As String = Path.Combine(_DataFolder, Name & ".db")
        Dim bNew As Boolean = Not File.Exists(strFile)
        Dim oDB As New SqliteConnection("Data Source=" & strFile)

        oDB.Open()
        If bNew Then
            Using oCMD As New SqliteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")), oDB)
                oCMD.ExecuteNonQuery()
            End Using
        End If
        Return oDB
    End Function

    ''' <summary>One client connection: reads its TDS messages and answers each one.</summary>
    Private Class Session

        Private ReadOnly _Stream As NetworkStream
        Private _DB As SqliteConnection
        Private _Reply As New MemoryStream

        Public Sub New(Stream As NetworkStream)
            _Stream = Stream
        End Sub

        Public Sub Run()
            Dim bType As Byte
            Dim data As Byte()

            Try
                Do
                    data = ReadMessage(bType)
                    If data Is Nothing Then Exit Do

                    Select Case bType
                        Case &H12 : PreLogin()
                        Case &H10 : Login(data)
                        Case &H1 : Execute(Encoding.Unicode.GetString(data, SkipHeaders(data), data.Length - SkipHeaders(data)), New Dictionary(Of String, Object))
                        Case &H3 : Rpc(data)
                        Case &H6 : Done(&H20, 0)
                    End Select
                    Send(&H4)
                Loop
            Catch ex As IOException
            Finally
                _DB?.Dispose()
                _Stream.Dispose()
            End Try
        End Sub

#Region "Packets"

        ''' <summary>A whole message, joined from its packets; Nothing when the client has gone.</summary>
        Private Function ReadMessage(ByRef bType As Byte) As Byte()
            Dim oMessage As New MemoryStream
            Dim header(7) As Byte

            Do
                If Not ReadExactly(header) Then Return Nothing
                bType = header(0)
                Dim body(header(2) * 256 + header(3) - 9) As Byte
                If Not ReadExactly(body) Then Return Nothing
                oMessage.Write(body, 0, body.Length)
                If (header(1) And 1) = 1 Then Return oMessage.ToArray()
            Loop
        End Function

        Private Function ReadExactly(buffer As Byte()) As Boolean
            Dim iRead As Integer = 0

            While iRead < buffer.Length
                Dim n As Integer = _Stream.Read(buffer, iRead, buffer.Length - iRead)
                If n = 0 Then Return False
                iRead += n
            End While
            Return True
        End Function

        ''' <summary>Sends what was written to _Reply as one message of packets of at most 4096 bytes.</summary>
        Private Sub Send(bType As Byte)
            Dim data As Byte() = _Reply.ToArray()
            Dim iOffset As Integer = 0
            Dim bPacket As Byte = 1

            Do
                Dim iSize As Integer = Math.Min(4088, data.Length - iOffset)
                Dim bLast As Boolean = iOffset + iSize = data.Length
                Dim iLength As Integer = iSize + 8
                _Stream.Write({bType, CByte(If(bLast, 1, 0)), CByte(iLength >> 8), CByte(iLength And &HFF), 0, 0, bPacket, 0}, 0, 8)
                _Stream.Write(data, iOffset, iSize)
                iOffset += iSize
                bPacket = CByte((bPacket + 1) And &HFF)
                If bLast Then Exit Do
            Loop
            _Reply = New MemoryStream
        End Sub

        ''' <summary>Where the request starts behind the ALL_HEADERS block of a batch or RPC.</summary>
        Private Shared Function SkipHeaders(data As Byte()) As Integer
            Return BitConverter.ToInt32(data, 0)
        End Function

#End Region

#Region "Login"

        Private Sub PreLogin()
            ' Options VERSION, ENCRYPTION (2 = not supported) and INSTOPT, then their data.
            Dim options As Byte() = {0, 0, 16, 0, 6, 1, 0, 22, 0, 1, 2, 0, 23, 0, 1, &HFF}
            _Reply.Write(options, 0, options.Length)
            _Reply.Write({CByte(_Version.Major), CByte(_Version.Minor), CByte(_Version.Build >> 8), CByte(_Version.Build And &HFF), 0, 0, 2, 0}, 0, 8)
        End Sub

        Private Sub Login(data As Byte())
            ' No user name or password is read or checked. A database that does not exist is
            ' created, where SQL Server would refuse the login.
            Dim iOffset As Integer = BitConverter.ToUInt16(data, 68)
            Dim strDatabase As String = Encoding.Unicode.GetString(data, iOffset, BitConverter.ToUInt16(data, 70) * 2)

            If strDatabase = "" Then strDatabase = "master"
            _DB = OpenDatabase(strDatabase)

            ' ENVCHANGE database and collation.
            Dim name As Byte() = Encoding.Unicode.GetBytes(strDatabase)
            WriteByte(&HE3) : WriteUInt16(3 + name.Length) : WriteByte(1) : WriteByte(strDatabase.Length) : WriteBytes(name) : WriteByte(0)
            WriteByte(&HE3) : WriteUInt16(8) : WriteByte(7) : WriteByte(5) : WriteBytes(Collation) : WriteByte(0)

            ' LOGINACK: SQL interface, TDS 7.4, program name and the server version.
            Dim program As Byte() = Encoding.Unicode.GetBytes("Microsoft SQL Server")
            WriteByte(&HAD) : WriteUInt16(10 + program.Length)
            WriteBytes({1, &H74, 0, 0, 4, CByte(program.Length \ 2)}) : WriteBytes(program)
            WriteBytes({CByte(_Version.Major), CByte(_Version.Minor), CByte(_Version.Build >> 8), CByte(_Version.Build And &HFF)})
            Done(0, 0)
        End Sub

#End Region

#Region "Requests"

        ''' <summary>RPC: sp_executesql with its statement, its declaration and its parameters.</summary>
        Private Sub Rpc(data As Byte())
            Dim iPos As Integer = SkipHeaders(data)
            Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Dim strStatement As String = Nothing

            Try
                ' Any procedure other than sp_executesql is answered with an error, whereas SQL
                ' Server would run it.
                If BitConverter.ToUInt16(data, iPos) <> &HFFFF OrElse BitConverter.ToUInt16(data, iPos + 2) <> 10 Then
                    Throw New NotSupportedException("Only sp_executesql is supported.")
                End If
                iPos += 6

                While iPos < data.Length
                    Dim strName As String = Encoding.Unicode.GetString(data, iPos + 1, data(iPos) * 2)
                    iPos += 1 + data(iPos) * 2 + 1
                    Dim oValue As Object = ReadValue(data, iPos)
                    If strStatement Is Nothing Then
                        strStatement = CStr(oValue)
                    ElseIf strName <> "" Then
                        values(strName) = oValue
                    End If
                End While
            Catch ex As Exception
                Fail(ex.Message)
                Return
            End Try

            Execute(strStatement, values)
        End Sub

        ''' <summary>Reads one parameter's TYPE_INFO and value; DBNull for NULL.</summary>
        Private Shared Function ReadValue(data As Byte(), ByRef iPos As Integer) As Object
            Dim bType As Byte = data(iPos)
            Dim iLength As Integer

            Select Case bType
                Case &HE7, &HEF, &HA7, &HAF ' NVARCHAR, NCHAR, VARCHAR, CHAR
                    iPos += 1 + 2 + 5
                    iLength = BitConverter.ToUInt16(data, iPos)
                    iPos += 2
                    If iLength = &HFFFF Then Return DBNull.Value
                    iPos += iLength
                    If bType = &HE7 OrElse bType = &HEF Then Return Encoding.Unicode.GetString(data, iPos - iLength, iLength)
                    Return Encoding.Default.GetString(data, iPos - iLength, iLength)
                Case &H26, &H68, &H6D ' INTN, BITN, FLTN
                    iLength = data(iPos + 2)
                    iPos += 3 + iLength
                    If iLength = 0 Then Return DBNull.Value
                    Select Case If(bType = &H6D, -iLength, iLength)
                        Case 1 : Return CLng(data(iPos - 1))
                        Case 2 : Return CLng(BitConverter.ToInt16(data, iPos - 2))
                        Case 4 : Return CLng(BitConverter.ToInt32(data, iPos - 4))
                        Case 8 : Return BitConverter.ToInt64(data, iPos - 8)
                        Case -4 : Return CDbl(BitConverter.ToSingle(data, iPos - 4))
                        Case Else : Return BitConverter.ToDouble(data, iPos - 8)
                    End Select
                Case Else
                    Throw New NotSupportedException("Parameter type 0x" & bType.ToString("X2") & " is not supported.")
            End Select
        End Function

        ''' <summary>Runs one statement on SQLite and writes its result set or row count.</summary>
        Private Sub Execute(Statement As String, Values As Dictionary(Of String, Object))
            Try
                Dim oBackUp As Match = BackUpDatabase.Match(Statement)
                If oBackUp.Success Then
                    Using oDB As SqliteConnection = OpenDatabase(CStr(Resolve(oBackUp.Groups(1).Value, Values)))
                        ' SQLite's VACUUM INTO fails when the target file exists and is not empty,
                        ' so a second backup to the same path errors. SQL Server instead appends
                        ' another backup set to that file.
                        Run(oDB, "VACUUM INTO @File", New Dictionary(Of String, Object) From {{"@File", Resolve(oBackUp.Groups(2).Value, Values)}})
                    End Using
                Else
                    ' The rewrite only rearranges text, so '31.12.2020 10:00' becomes '2020-12-31
                    ' 10:00'. An invalid date passes unchecked, where SQL Server would raise a
                    ' conversion error.
                    Run(_DB, ConvertDate.Replace(Statement, "(substr($1,7,4)||'-'||substr($1,4,2)||'-'||substr($1,1,2)||substr($1,11))"), Values)
                End If
            Catch ex As Exception
                Fail(ex.Message)
            End Try
        End Sub

        Private Sub Run(oDB As SqliteConnection, Statement As String, Values As Dictionary(Of String, Object))
            Dim rows As New List(Of Object())

            Using oCMD As New SqliteCommand(Statement, oDB)
                For Each oValue As KeyValuePair(Of String, Object) In Values
                    If Regex.IsMatch(Statement, Regex.Escape(oValue.Key) & "\b", RegexOptions.IgnoreCase) Then
                        oCMD.Parameters.AddWithValue(oValue.Key, oValue.Value)
                    End If
                Next

                Using oDR As SqliteDataReader = oCMD.ExecuteReader()
                    Dim names(oDR.FieldCount - 1) As String
                    For i As Integer = 0 To names.Length - 1
                        names(i) = oDR.GetName(i)
                    Next
                    While oDR.Read()
                        Dim row(names.Length - 1) As Object
                        For i As Integer = 0 To names.Length - 1
                            row(i) = Normalize(oDR.GetValue(i))
                        Next
                        rows.Add(row)
                    End While
                    oDR.Close()

                    If names.Length = 0 Then
                        Done(&H10, oDR.RecordsAffected)
                    Else
                        WriteRows(names, rows)
                        Done(&H10, rows.Count)
                    End If
                End Using
            End Using
        End Sub

        ''' <summary>A parameter's value, or the text of a quoted literal or a bracketed name.</summary>
        Private Shared Function Resolve(Token As String, Values As Dictionary(Of String, Object)) As Object
            If Token.StartsWith("@") Then Return Values(Token)
            Return Token.Trim("'"c, "["c, "]"c)
        End Function

        ''' <summary>A value as Long, Double, String or Nothing, the types that result sets carry here.</summary>
        Private Shared Function Normalize(oValue As Object) As Object
            Select Case Type.GetTypeCode(oValue.GetType)
                Case TypeCode.DBNull : Return Nothing
                Case TypeCode.Boolean, TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.UInt16, TypeCode.UInt32
                    Return Convert.ToInt64(oValue)
                Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal : Return Convert.ToDouble(oValue)
                ' Dates leave as text and so go out in NVARCHAR columns. A reader gets strings
                ' where SQL Server would return DATETIME values.
                Case TypeCode.DateTime : Return CDate(oValue).ToString("yyyy-MM-dd HH:mm:ss")
                Case Else : Return oValue.ToString
            End Select
        End Function

#End Region

#Region "Tokens"

        ''' <summary>COLMETADATA and ROW tokens; a column's type is taken from its values.</summary>
        Private Sub WriteRows(Names As String(), Rows As List(Of Object()))
            Dim types(Names.Length - 1) As Byte

            WriteByte(&H81) : WriteUInt16(Names.Length)
            For i As Integer = 0 To Names.Length - 1
                Dim iColumn As Integer = i
                Dim values As IEnumerable(Of Object) = Rows.Select(Function(r) r(iColumn)).Where(Function(v) v IsNot Nothing)
                ' Column types come from the values, not the schema. A column of only NULLs, or a
                ' result with no rows, is sent as NVARCHAR, and every integer goes out as 8 bytes,
                ' unlike SQL Server's declared types.
                If values.All(Function(v) TypeOf v Is Long) AndAlso values.Any() Then
                    types(i) = &H26
                ElseIf values.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double) AndAlso values.Any() Then
                    types(i) = &H6D
                Else
                    types(i) = &HE7
                End If

                WriteBytes({0, 0, 0, 0, 1, 0, types(i)})
                If types(i) = &HE7 Then
                    WriteUInt16(8000) : WriteBytes(Collation)
                Else
                    WriteByte(8)
                End If
                WriteByte(Names(i).Length) : WriteBytes(Encoding.Unicode.GetBytes(Names(i)))
            Next

            For Each row As Object() In Rows
                WriteByte(&HD1)
                For i As Integer = 0 To Names.Length - 1
                    If types(i) = &HE7 Then
                        If row(i) Is Nothing Then
                            WriteUInt16(&HFFFF)
                        Else
                            Dim text As Byte() = Encoding.Unicode.GetBytes(CStr(row(i)))
                            WriteUInt16(text.Length) : WriteBytes(text)
                        End If
                    ElseIf row(i) Is Nothing Then
                        WriteByte(0)
                    Else
                        WriteByte(8)
                        WriteBytes(If(types(i) = &H26, BitConverter.GetBytes(CLng(row(i))), BitConverter.GetBytes(CDbl(row(i)))))
                    End If
                Next
            Next
        End Sub

        ''' <summary>ERROR token (class 16, so SqlClient throws SqlException) and a DONE with its error bit.</summary>
        Private Sub Fail(Message As String)
            Dim text As Byte() = Encoding.Unicode.GetBytes(Message)

            WriteByte(&HAA) : WriteUInt16(14 + text.Length)
            ' Every failure carries error number 50000, state 1 and class 16, instead of SQL
            ' Server's specific numbers. SqlException.Number is therefore the same for all of
            ' them.
            WriteBytes(BitConverter.GetBytes(50000)) : WriteBytes({1, 16})
            WriteUInt16(Message.Length) : WriteBytes(text)
            WriteBytes({0, 0, 1, 0, 0, 0})
            Done(&H2, 0)
        End Sub

        Private Sub Done(Status As Integer, Count As Long)
            WriteByte(&HFD) : WriteUInt16(Status) : WriteUInt16(0) : WriteBytes(BitConverter.GetBytes(Count))
        End Sub

        Private Sub WriteByte(Value As Integer)
            _Reply.WriteByte(CByte(Value))
        End Sub

        Private Sub WriteUInt16(Value As Integer)
            WriteBytes(BitConverter.GetBytes(CUShort(Value)))
        End Sub

        Private Sub WriteBytes(Value As Byte())
            _Reply.Write(Value, 0, Value.Length)
        End Sub

#End Region

    End Class

End Module
