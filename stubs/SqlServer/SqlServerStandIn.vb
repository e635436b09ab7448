'Stand-in for SQL Server, which can't be had here; not part of Back end.
'A small TDS server on 127.0.0.1 that answers what System.Data.SqlClient sends for Back end: PRELOGIN (no
'encryption), LOGIN7 for sa and SQL batches. Storage and queries are handed on to SQLite (Mono.Data.Sqlite):
'each database is one SQLite file <database>.db in the data folder.
'Usage: mono SqlServerStandIn.exe <data folder> [port, default 1433] [sa password, default empty]
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Mono.Data.Sqlite

''' <summary>
''' Listens on the loopback address and gives each accepted connection its own TdsSession on a
''' background thread. Each session keeps its own SQLite connection, current database and SET
''' options. A session reads one whole client message at a time and writes its answer tokens into
''' the reply buffer. It then flushes them as one response before it reads the next message. The
''' login and USE each switch the session's open SQLite file.
''' </summary>
Module SqlServerStandIn
    Friend DataFolder As String
    Friend SaPassword As String = ""

    Sub Main(ByVal args() As String)
        DataFolder = args(0)
        Dim port As Integer = If(args.Length > 1, CInt(args(1)), 1433)
        If args.Length > 2 Then SaPassword = args(2)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & port & ", databases in " & DataFolder)
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient())
            Dim worker As New Thread(AddressOf session.Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub
End Module

'An error as SQL Server reports it: number and text.
Friend Class ServerError
    Inherits Exception
    Public ReadOnly Number As Integer

    Public Sub New(ByVal number As Integer, ByVal message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

'A result column: its SQL Server type and size (length or precision) and scale.
Friend Class ColumnType
    Public TypeName As String
    Public Size As Integer
    Public Scale As Integer
End Class

'One client connection.
Friend Class TdsSession
    Private Const TokenPattern As String = "'(?:[^']|'')*'|""(?:[^""]|"""")*""|\[(?:[^\]]|\]\])*\]|\w+|\s+|."
    Private Shared ReadOnly Starters As String() = {"SET", "USE", "SELECT", "INSERT", "UPDATE", "DELETE", "TRUNCATE", "CREATE"}
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
    Private Shared ReadOnly Day0 As New DateTime(1900, 1, 1)

    Private ReadOnly client As TcpClient
    Private ReadOnly reply As New MemoryStream
    Private database As String = ""
    Private db As SqliteConnection
    Private quotedIdentifier As Boolean = True
    Private formatOnly As Boolean = False

    Public Sub New(ByVal client As TcpClient)
        Me.client = client
    End Sub

    Public Sub Run()
        Try
            Dim type As Integer
            Dim message As Byte() = ReadMessage(type)
            Do While message IsNot Nothing
                ' Message types other than these three, such as RPC requests or attention, get an
                ' empty reply in this stub, which SQL Server does not give them.
                Select Case type
                    Case &H12
                        PreLogin()
                    Case &H10
                        Login(message)
                    Case &H1
                        Dim headers As Integer = BitConverter.ToInt32(message, 0)
                        Batch(Encoding.Unicode.GetString(message, headers, message.Length - headers))
                End Select
                Send()
                message = ReadMessage(type)
            Loop
        Catch ex As IOException
        Finally
            If db IsNot Nothing Then db.Close()
            client.Close()
        End Try
    End Sub

    'A whole TDS message, its packets joined; Nothing when the client has gone.
    Private Function ReadMessage(ByRef type As Integer) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFully(header) Then Return Nothing
            type = header(0)
            Dim payload((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFully(payload) Then Return Nothing
            message.Write(payload, 0, payload.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Function ReadFully(ByVal buffer As Byte()) As Boolean
        Dim done As Integer = 0
        Do While done < buffer.Length
            Dim read As Integer = client.GetStream.Read(buffer, done, buffer.Length - done)
            If read = 0 Then Return False
            done += read
        Loop
        Return True
    End Function

    'Sends the tokens gathered in reply as one tabular result message.
    Private Sub Send()
        Dim data As Byte() = reply.ToArray()
        reply.SetLength(0)
        Dim packetId As Integer = 1
        Dim offset As Integer = 0
        Do
            Dim size As Integer = Math.Min(4088, data.Length - offset)
            Dim last As Boolean = offset + size = data.Length
            Dim packet As Byte() = {4, CByte(If(last, 1, 0)), CByte((size + 8) \ 256), CByte((size + 8) Mod 256), 0, 0, CByte(packetId Mod 256), 0}
            client.GetStream.Write(packet, 0, 8)
            client.GetStream.Write(data, offset, size)
            offset += size
            packetId += 1
        Loop Until offset = data.Length
    End Sub

    Private Sub Bytes(ByVal ParamArray values As Byte())
        reply.Write(values, 0, values.Length)
    End Sub

    Private Sub U16(ByVal value As Integer)
        Bytes(BitConverter.GetBytes(CUShort(value)))
    End Sub

    Private Sub U32(ByVal value As Integer)
        Bytes(BitConverter.GetBytes(value))
    End Sub

    'B_VARCHAR or US_VARCHAR: a length in characters, then UCS-2.
    Private Sub Text(ByVal value As String, Optional ByVal wide As Boolean = False)
        If wide Then U16(value.Length) Else Bytes(CByte(value.Length))
        Bytes(Encoding.Unicode.GetBytes(value))
    End Sub

    Private Sub Done(ByVal status As Integer, ByVal count As Long)
        Bytes(&HFD)
        U16(status)
        U16(0)
        Bytes(BitConverter.GetBytes(count))
    End Sub

    Private Sub ErrorToken(ByVal number As Integer, ByVal severity As Byte, ByVal message As String)
        Bytes(&HAA)
        U16(4 + 1 + 1 + 2 + message.Length * 2 + 1 + 0 + 1 + 4)
        U32(number)
        Bytes(1, severity)
        Text(message, True)
        Text("")
        Text("")
        U32(1)
    End Sub

    Private Sub EnvChange(ByVal type As Byte, ByVal newValue As String, ByVal oldValue As String)
        Bytes(&HE3)
        U16(3 + 2 * (newValue.Length + oldValue.Length))
        Bytes(type)
        Text(newValue)
        Text(oldValue)
    End Sub

    Private Sub PreLogin()
        'VERSION at 11 (6 bytes), ENCRYPTION at 17 (1 byte): 2, not supported
        Bytes(0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2)
    End Sub

    Private Sub Login(ByVal message As Byte())
        Dim user As String = LoginField(message, 40)
        Dim secret As Byte() = Encoding.Unicode.GetBytes(LoginField(message, 44))
        For i As Integer = 0 To secret.Length - 1
            Dim b As Integer = secret(i) Xor &HA5
            secret(i) = CByte(((b << 4) Or (b >> 4)) And &HFF)
        Next
        Dim requested As String = LoginField(message, 68)
        ' Only the login sa is accepted here, checked against the password given on the command
        ' line, whereas SQL Server accepts any login it knows.
        If user <> "sa" OrElse Encoding.Unicode.GetString(secret) <> SaPassword Then
            ErrorToken(18456, 14, "Login failed for user '" & user & "'.")
            Done(2, 0)
        ElseIf Not UseDatabase(If(requested = "", "master", requested)) Then
            ErrorToken(4060, 11, "Cannot open database """ & requested & """ requested by the login. The login failed.")
            Done(2, 0)
        Else
            Bytes(&HE3)
            U16(8)
            Bytes(7, 5)
            Bytes(Collation)
            Bytes(0)
            Bytes(&HAD)
            U16(1 + 4 + 1 + 20 + 4)
            Bytes(1, &H74, 0, 0, 4)
            Text("SQL Server")
            Bytes(15, 0, 7, &HD0)
            Done(0, 0)
        End If
    End Sub

    Private Function LoginField(ByVal message As Byte(), ByVal at As Integer) As String
        Return Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, at), 2 * BitConverter.ToUInt16(message, at + 2))
    End Function

    Private Function UseDatabase(ByVal name As String) As Boolean
        Dim file As String = Path.Combine(DataFolder, name & ".db")
        If Not IO.File.Exists(file) Then Return False
        If db IsNot Nothing Then db.Close()
        db = New SqliteConnection("Data Source=" & file)
        db.Open()
        EnvChange(1, name, database)
        database = name
        Return True
    End Function

    Private Sub Batch(ByVal sql As String)
        Dim statements As List(Of List(Of String)) = SplitStatements(sql)
        For i As Integer = 0 To statements.Count - 1
            ' The first failing statement ends the batch here and the statements after it never
            ' run, whereas SQL Server carries on after statement-level errors such as 515.
            Dim more As Integer = If(i < statements.Count - 1, 1, 0)
            Dim mark As Long = reply.Length
            Try
                Dim count As Long = Execute(statements(i))
                Done(more Or If(count >= 0, &H10, 0), Math.Max(count, 0))
            Catch ex As Exception
                reply.SetLength(mark)
                Dim failure As ServerError = AsServerError(ex, statements(i)(0))
                ErrorToken(failure.Number, 16, failure.Message)
                Done(2, 0)
                Exit Sub
            End Try
        Next
        If statements.Count = 0 Then Done(0, 0)
    End Sub

    'The batch cut into statements, each a list of tokens: a statement begins at a statement keyword outside
    'parentheses (but SET within UPDATE and SELECT within INSERT) or after a semicolon.
    Private Function SplitStatements(ByVal sql As String) As List(Of List(Of String))
        Dim statements As New List(Of List(Of String))
        Dim current As New List(Of String)
        Dim first As String = ""
        Dim depth As Integer = 0
        For Each token As Match In Regex.Matches(sql, TokenPattern, RegexOptions.Singleline)
            Dim t As String = token.Value
            Dim upper As String = t.ToUpperInvariant()
            If t = "(" Then depth += 1
            If t = ")" Then depth -= 1
            Dim starts As Boolean = depth = 0 AndAlso Array.IndexOf(Starters, upper) >= 0 _
                AndAlso Not (first = "UPDATE" AndAlso upper = "SET") AndAlso Not (first = "INSERT" AndAlso upper = "SELECT")
            If t = ";" OrElse starts Then
                If first <> "" Then statements.Add(current)
                current = New List(Of String)
                first = ""
            End If
            If t <> ";" AndAlso (first <> "" OrElse t.Trim() <> "") Then
                If first = "" Then first = upper
                current.Add(t)
            End If
        Next
        If first <> "" Then statements.Add(current)
        Return statements
    End Function

    'Runs one statement; the row count, or -1 where there is none.
    Private Function Execute(ByVal tokens As List(Of String)) As Long
        Dim words As List(Of String) = tokens.FindAll(Function(t) t.Trim() <> "")
        Select Case words(0).ToUpperInvariant()
            ' Only QUOTED_IDENTIFIER and FMTONLY change anything here, and any last word but ON
            ' counts as OFF; every other SET statement is accepted and ignored, whereas SQL Server
            ' applies it.
            Case "SET"
                Dim isOn As Boolean = words(words.Count - 1).ToUpperInvariant() = "ON"
                Select Case words(1).ToUpperInvariant()
                    Case "QUOTED_IDENTIFIER"
                        quotedIdentifier = isOn
                    Case "FMTONLY"
                        formatOnly = isOn
                End Select
                Return -1
            Case "USE"
                Dim name As String = words(1).Trim("["c, "]"c).Replace("]]", "]")
                If Not UseDatabase(name) Then
                    Throw New ServerError(911, "Database '" & name & "' does not exist. Make sure that the name is entered correctly.")
                End If
                Return -1
            Case "SELECT"
                Using command As New SqliteCommand(Translate(tokens), db)
                    Using reader As SqliteDataReader = command.ExecuteReader()
                        Return WriteResult(reader)
                    End Using
                End Using
            Case Else
                If formatOnly Then Return -1
                Using command As New SqliteCommand(Translate(tokens), db)
                    Return command.ExecuteNonQuery()
                End Using
        End Select
    End Function

    'SQL Server's dialect as SQLite takes it: dbo.[T] is [T], TOP n is LIMIT n, TRUNCATE TABLE is DELETE FROM,
    '"..." is a string while QUOTED_IDENTIFIER is OFF, and INSERT ... (SELECT ...) loses its parentheses.
    Private Function Translate(ByVal tokens As List(Of String)) As String
        Dim sql As New StringBuilder
        Dim limit As String = ""
        Dim i As Integer = 0
        Do While i < tokens.Count
            Dim t As String = tokens(i)
            Select Case t.ToUpperInvariant()
                Case "DBO"
                    If i + 1 < tokens.Count AndAlso tokens(i + 1) = "." Then i += 1 Else sql.Append(t)
                Case "TOP"
                    i = NextWord(tokens, i)
                    limit = " LIMIT " & tokens(i)
                Case "TRUNCATE"
                    sql.Append("DELETE FROM")
                    i = NextWord(tokens, i)
                Case Else
                    If t.StartsWith("""") AndAlso Not quotedIdentifier Then
                        sql.Append("'" & t.Substring(1, t.Length - 2).Replace("""""", """").Replace("'", "''") & "'")
                    Else
                        sql.Append(t)
                    End If
            End Select
            i += 1
        Loop
        Return Regex.Replace(sql.ToString() & limit, "^(INSERT\s.*?)\(\s*(SELECT\s.*)\)\s*$", "$1$2", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    End Function

    Private Function NextWord(ByVal tokens As List(Of String), ByVal i As Integer) As Integer
        Do
            i += 1
        Loop While tokens(i).Trim() = ""
        Return i
    End Function

    'A SQLite failure in SQL Server's words, where it has them.
    Private Function AsServerError(ByVal ex As Exception, ByVal verb As String) As ServerError
        If TypeOf ex Is ServerError Then Return DirectCast(ex, ServerError)
        Dim message As String = ex.Message.Substring(ex.Message.LastIndexOf(ControlChars.Lf) + 1).Trim()   'SQLite's own line
        Dim found As Match = Regex.Match(message, "^no such table: (.+)$")
        If found.Success Then Return New ServerError(208, "Invalid object name '" & found.Groups(1).Value & "'.")
        found = Regex.Match(message, "^NOT NULL constraint failed: (.+?)\.(.+)$")
        If found.Success Then
            Return New ServerError(515, "Cannot insert the value NULL into column '" & found.Groups(2).Value & "', table '" & database & ".dbo." &
                                   found.Groups(1).Value & "'; column does not allow nulls. " & verb.ToUpperInvariant() & " fails.")
        End If
        ' Any other SQLite failure becomes error 50000 with SQLite's own text, not the number and
        ' message SQL Server would report for the same fault.
        Return New ServerError(50000, message)
    End Function

    'COLMETADATA from the columns' declared types, then a ROW for each row unless FMTONLY is on; the row count.
    Private Function WriteResult(ByVal reader As SqliteDataReader) As Long
        Dim columns As New List(Of ColumnType)
        Bytes(&H81)
        U16(reader.FieldCount)
        For i As Integer = 0 To reader.FieldCount - 1
            Dim column As ColumnType = Describe(reader.GetDataTypeName(i))
            columns.Add(column)
            U32(0)
            U16(1)
            Select Case column.TypeName
                Case "char", "nvarchar"
                    Bytes(If(column.TypeName = "char", &HAF, &HE7))
                    U16(If(column.TypeName = "char", 1, 2) * column.Size)
                    Bytes(Collation)
                Case "decimal", "numeric"
                    Bytes(If(column.TypeName = "decimal", &H6A, &H6C), 17, CByte(column.Size), CByte(column.Scale))
                Case "datetime"
                    Bytes(&H6F, 8)
                Case Else
                    Bytes(If(column.TypeName = "bit", &H68, &H26), CByte(column.Size))
            End Select
            Text(reader.GetName(i))
        Next
        Dim rows As Long = 0
        Do While Not formatOnly AndAlso reader.Read()
            Bytes(&HD1)
            For i As Integer = 0 To columns.Count - 1
                'a datetime is read as the text it was stored as: SQLite has no date type
                WriteValue(columns(i), If(reader.IsDBNull(i), Nothing, If(columns(i).TypeName = "datetime", reader.GetString(i), reader.GetValue(i))))
            Next
            rows += 1
        Loop
        Return rows
    End Function

    Private Function Describe(ByVal declared As String) As ColumnType
        Dim parts As Match = Regex.Match(If(declared, "").ToLowerInvariant(), "^\s*(\w*)\s*(?:\(\s*(\d+)\s*(?:,\s*(\d+)\s*)?\))?")
        Dim column As New ColumnType With {.TypeName = parts.Groups(1).Value, .Size = CInt(Val(parts.Groups(2).Value)), .Scale = CInt(Val(parts.Groups(3).Value))}
        Select Case column.TypeName
            Case "char", "nvarchar"
                If column.Size = 0 Then column.Size = 1
            Case "decimal", "numeric"
                If column.Size = 0 Then column.Size = 18
            Case "bit"
                column.Size = 1
            Case "smallint"
                column.Size = 2
            Case "int"
                column.Size = 4
            Case "bigint"
                column.Size = 8
            Case "datetime"
            ' A declared type not named above, including an empty one, is reported as
            ' nvarchar(4000) in this stub, whereas SQL Server gives each column its own type.
            Case Else
                column.TypeName = "nvarchar"
                column.Size = 4000
        End Select
        Return column
    End Function

    Private Sub WriteValue(ByVal column As ColumnType, ByVal value As Object)
        Select Case column.TypeName
            Case "char", "nvarchar"
                If value Is Nothing Then
                    U16(&HFFFF)
                Else
                    Dim data As Byte() = If(column.TypeName = "char", Latin1.GetBytes(CStr(value).PadRight(column.Size)), Encoding.Unicode.GetBytes(CStr(value)))
                    U16(data.Length)
                    Bytes(data)
                End If
            Case "decimal", "numeric"
                If value Is Nothing Then
                    Bytes(0)
                Else
                    Dim scaled As Long = CLng(Decimal.Round(Convert.ToDecimal(value, CultureInfo.InvariantCulture) * CDec(10 ^ column.Scale)))
                    Bytes(17, CByte(If(scaled < 0, 0, 1)))
                    Bytes(BitConverter.GetBytes(Math.Abs(scaled)))
                    Bytes(New Byte(7) {})
                End If
            Case "datetime"
                If value Is Nothing Then
                    Bytes(0)
                Else
                    Dim time As DateTime = If(TypeOf value Is DateTime, CDate(value), DateTime.Parse(CStr(value), CultureInfo.InvariantCulture))
                    Bytes(8)
                    U32((time.Date - Day0).Days)
                    U32(CInt(time.TimeOfDay.TotalMilliseconds * 0.3))
                End If
            Case Else
                If value Is Nothing Then
                    Bytes(0)
                Else
                    Bytes(CByte(column.Size))
                    reply.Write(BitConverter.GetBytes(Convert.ToInt64(value, CultureInfo.InvariantCulture)), 0, column.Size)
                End If
        End Select
    End Sub
End Class
