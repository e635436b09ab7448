Option Strict Off
Option Explicit On
Imports System
Imports System.Threading
Imports System.Data
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports System.Security.Principal
Imports System.Data.SqlClient
Imports System.Data.Sql
Imports System.Threading.Thread
''' <summary>
''' Handles one fixed-width request: the caller sets data, calls ProcessData, then reads data again
''' for the reply. ProcessData splits the request into the HP fields below, picks the SQL Server
''' database and table, and builds one SQL statement in MySelectCmd. It then runs that statement
''' through DBupdate. Most helper methods read or write these shared fields rather than taking
''' parameters, so the order in which ProcessData calls them matters.
''' </summary>
Public Class SQL_Bridge
    ''' <summary>
    ''' Holds the raw request on entry and the reply text on exit. Every assignment to data
    ''' overwrites it, so the request is lost once a reply is set.
    ''' </summary>
    Private MainData As String
    Private SQLserver As String
    ''' <summary>
    ''' Status text from the last DBupdate call; "OK" means success to ProcessData and
    ''' CopySTDPictureToStyle.
    ''' </summary>
    Private RESULT As String
    ''' <summary>
    ''' Scratch copy of the current character field, shared by AddSQL, UpdateSQL and ReplaceQuotes.
    ''' </summary>
    Private TMPBufferIN As String
    Private mySOCKET As String

    ''' <summary>
    ''' Fields cut from fixed positions of MainData by ProcessData; they stay padded until trimmed
    ''' at each use.
    ''' </summary>
    Private TraceFlag As String
    Private HPUser As String
    Private HPProgram As String
    Private HPFunction As String
    Private HPDbase As String
    Private HPGroup As String
    Private HPAccount As String
    Private HPDataset As String
    ''' <summary>
    ''' Four characters of text; Val turns it into the record length used by RecordLocValue,
    ''' UpdateSQL and CheckDatalength.
    ''' </summary>
    Private HPDataLength As String
    Private HPsaPass As String
    Private SQLsaPass As String
    Private HPData As String

    ''' <summary>
    ''' Built once per request and reused by every later query and update in the same call.
    ''' </summary>
    Private MyConnectionString As String
    ''' <summary>
    ''' Shared statement buffer: AddSQL, UpdateSQL, CheckForRecord, CheckDatalength and the picture
    ''' helpers all overwrite it, so each user must rebuild it before running it.
    ''' </summary>
    Private MySelectCmd As String
    ''' <summary>
    ''' Target database name, chosen in ProcessData from the group, the account and the HPDbase
    ''' overrides.
    ''' </summary>
    Private SQLDBase As String

    ''' <summary>
    ''' Setting data writes MainData directly, so the same property carries the request in and the
    ''' reply out.
    ''' </summary>
    Public Property data() As String
        Get
            data = MainData
        End Get
        Set(ByVal Value As String)
            MainData = Value
        End Set
    End Property
    ''' <summary>
    ''' Only stored and returned; nothing else in this class reads it.
    ''' </summary>
    Public Property Socket() As String
        Get
            Socket = mySOCKET
        End Get
        Set(ByVal Value As String)
            mySOCKET = Value
        End Set
    End Property
    ''' <summary>
    ''' Validates and parses the request, resolves the database and table, checks whether the record
    ''' exists, builds one INSERT, UPDATE, DELETE or TRUNCATE, runs it, and leaves "OK
    ''' &lt;dataset&gt;" or an error text in data.
    ''' </summary>
    Public Sub ProcessData()
        Dim Lshouldreturn As Boolean
        Dim dbinfoDT As DataTable
        Try
            ' MainData.Trim is evaluated first, so a Nothing request raises an exception that the
            ' Catch below turns into an exception reply.
            If MainData.Trim = "" Or String.IsNullOrEmpty(MainData) Then
                UpdateLogFile("******************************************************************")
                UpdateLogFile("SQLBridge.ProcessData Recieved empty message from SQLLINK on HP3000:" & Now.ToString)
                UpdateLogFile(MainData.ToString)
                UpdateLogFile("******************************************************************")
                data = "SQLBridge.ProcessData Recieved empty message from SQLLINK on HP3000"
                Exit Sub
            End If
            ' Request layout by 1-based column: server 1-15, trace 16-20, user 21-28, program
            ' 29-36, function 37, dbase 38-43, group 44-51, account 52-59, dataset 60-75, length
            ' 76-79, password 80-94. Columns 95-96 are skipped and the record data starts at 97.
            SQLserver = Mid(MainData, 1, 15)
            TraceFlag = Mid(MainData, 16, 5)
            HPUser = Mid(MainData, 21, 8)
            HPProgram = Mid(MainData, 29, 8)
            HPFunction = Mid(MainData, 37, 1)
            HPDbase = Mid(MainData, 38, 6)
            HPGroup = Mid(MainData, 44, 8)
            HPAccount = Mid(MainData, 52, 8)
            HPDataset = Mid(MainData, 60, 16)
            HPDataLength = Mid(MainData, 76, 4)
            HPsaPass = Mid(MainData, 80, 15)
            ' A trimmed trace flag of "1" later turns on the CheckDatalength comparison.
            DebugTrace = TraceFlag.Trim
            SQLsaPass = HPsaPass.Trim
            HPData = Mid(MainData, 97)
            If SQLserver.Trim = "" Or String.IsNullOrEmpty(SQLserver) Then
                UpdateLogFile("******************************************************************")
                UpdateLogFile("SQLBridge.ProcessData Recieved Bad or Empty sqlserver value sent from SQLLINK on HP:" & Now.ToString)
                ' LogSafeData blanks the password columns, so the request can be written to the
                ' log.
                UpdateLogFile(LogSafeData())
                UpdateLogFile("******************************************************************")
                data = "SQLBridge.ProcessData Recieved Bad or Empty sqlserver value sent from SQLLINK on HP "
                Exit Sub
            End If
            If HPGroup.Trim = "" Or HPAccount.Trim = "" Then
                UpdateLogFile("******************************************************************")
                UpdateLogFile("SQLBridge.ProcessData Recieved Empty HPgroup or Hpaccount value sent from SQLLINK on HP:" & Now.ToString)
                UpdateLogFile(LogSafeData())
                UpdateLogFile("******************************************************************")
                data = "SQLBridge.ProcessData Recieved Empty HPgroup or Hpaccount value sent from SQLLINK on HP"
                Exit Sub
            End If
            If HPDbase.Trim = "" Or HPDataset.Trim = "" Then
                UpdateLogFile("******************************************************************")
                UpdateLogFile("SQLBridge.ProcessData Recieved Empty HPDbase or HPDataset value sent from SQLLINK on HP:" & Now.ToString)
                UpdateLogFile(LogSafeData())
                UpdateLogFile("******************************************************************")
                data = "SQLBridge.ProcessData Recieved Empty HPDbase or HPDataset value sent from SQLLINK on HP"
                Exit Sub
            End If
        Catch ex As Exception
            UpdateLogFile("******************************************************************")
            UpdateLogFile("SQLBridge.ProcessData Recieved the following errors:" & Now.ToString)
            UpdateLogFile(LogSafeData())
            data = "SQLBridge.ProcessData exception : " & ex.Message
            UpdateLogFile("******************************************************************")
            Exit Sub
        End Try
        dbinfoDT = New DataTable
        ' Group "PUB" selects the account's database, and any other group selects a database named
        ' after the group. For example, group PUB with account SALES gives SALES, and group
        ' ARCHIVE gives ARCHIVE.
        If HPGroup.Trim = "PUB" Then
            SQLDBase = HPAccount.Trim
        Else
            SQLDBase = HPGroup.Trim
        End If
        ' These HPDbase names, and the listed datasets of AMSTAR and AMSAUX, always go to database
        ' PUB, whatever the group or account is.
        Select Case HPDbase.Trim
            Case "NABASE", "AR", "DISTR", "EDI", "EDP", "INV", "PAXAR"
                SQLDBase = "PUB"
            Case "AMSTAR"
                If HPDataset.Trim = "VENDOR" Then
                    SQLDBase = "PUB"
                End If
            Case "AMSAUX"
                If HPDataset.Trim = "BOL-MAST" Or HPDataset.Trim = "BOL-DETAIL" Then
                    SQLDBase = "PUB"
                End If
        End Select
        ' Logs in as sa with the password sent in the request. The 180-second timeout allows slow
        ' statements, and pooling is off, so each connection is opened new.
        MyConnectionString = "server=" & SQLserver.Trim & _
            ";database=" & SQLDBase.Trim & ";user id=sa" & _
            ";password=" & SQLsaPass.Trim & _
            ";Connect Timeout=180;Pooling=False"
        ' Truncate (E) and delete (D) need no column metadata or existence check, so dbinfoDT
        ' stays an empty table for them.
        If HPFunction.Trim = "E" _
        Or HPFunction.Trim = "D" Then
            'skip the next part
        Else
            ' Reads the target table's column layout. Each row of dbinfoDT describes one column,
            ' and AddSQL and UpdateSQL read its name (0), width (2), precision (3), scale (4) and
            ' type name (24).
            MySelectCmd = " USE " & QuoteName(SQLDBase.Trim) & _
            " SELECT TOP 1 * FROM " & SQLTableName() & " "
            dbinfoDT = dbInfo(MyConnectionString, MySelectCmd)

            'determine if couldnt get information from sqlserver return an error
            If dbinfoDT.Columns.Count = 0 Then
                data = HPDataset.Trim & " " & HPFunction & " FAILED. TABLE DOES NOT EXIST ON SQL SERVER " & SQLserver.Trim
                UpdateLogFile("******************************************************************")
                UpdateLogFile("In Processdata - dbinfo returned no COLUMNS for a table:" & Now.ToString)
                UpdateLogFile(data)
                UpdateLogFile(MySelectCmd)
                UpdateLogFile(LogSafeData())
                UpdateLogFile("HPData = " & HPData)
                UpdateLogFile("******************************************************************")
                Exit Sub
            End If
            'need to run checkforrecord regardless of the debug flag
            CheckForRecord(Lshouldreturn)
            If Lshouldreturn = True Then
                Exit Sub
            End If

            ' CheckDatalength overwrites MySelectCmd, which is why MySelectCmd is cleared right
            ' after.
            If DebugTrace = "1" Then
                CheckDatalength()
            End If
            'reset the searchcmd to be safe
            MySelectCmd = ""
            'make sure there is data in the buffer to output
            If HPData.Trim = "" Then
                UpdateLogFile("******************************************************************")
                UpdateLogFile("SQLBridge.ProcessData Recieved Bad or Empty buffer from SQLLINK on HP:" & Now.ToString)
                UpdateLogFile("******************************************************************")
                data = "SQLBridge.ProcessData Recieved Bad or Empty buffer from SQLLINK on HP "
                Exit Sub
            End If
        End If
        ' Uses HPFunction as adjusted by CheckForRecord. Only the branches below set MySelectCmd
        ' before DBupdate runs it.
        Select Case HPFunction.Trim
            Case "U"
                ' UpdateSQL leaves its "[col]=value,..." list in MySelectCmd, and the next line
                ' wraps that list inside the UPDATE statement. Its return value is not used.
                UpdateSQL(dbinfoDT)
                ' QUOTED_IDENTIFIER OFF lets the double-quoted values built by UpdateSQL act as
                ' string literals. Rows are matched on RECORD-LOC, the last 19 characters of the
                ' record.
                MySelectCmd = " SET QUOTED_IDENTIFIER OFF USE " & QuoteName(SQLDBase.Trim) & _
                " UPDATE " & SQLTableName() & "  SET " & _
                MySelectCmd & " WHERE [RECORD-LOC]=" & _
                RecordLocValue()
            Case "D"
                ' For DRADEREX2 STYLES, the 12-character key in record columns 3-14 also removes
                ' the matching picture and sketch rows before the main delete.
                If HPDbase.Trim = "DRADEREX2" AndAlso HPDataset.Trim = "STYLES" Then
                    DeletePictureAndSketch(Mid$(HPData, 3, 12))
                End If
                MySelectCmd = " SET QUOTED_IDENTIFIER OFF USE " & QuoteName(SQLDBase.Trim) & _
                " DELETE FROM " & SQLTableName() & "  WHERE [RECORD-LOC]=" & _
                RecordLocValue()
            Case "A"
                ' AddSQL builds the complete INSERT statement in MySelectCmd.
                AddSQL(dbinfoDT)
            Case "E"
                MySelectCmd = " SET QUOTED_IDENTIFIER OFF USE " & QuoteName(SQLDBase.Trim) & _
                " TRUNCATE TABLE " & SQLTableName() & " "
        End Select
        'execute update
        RESULT = DBupdate(MyConnectionString, MySelectCmd, HPUser)
        ' Any result other than exactly "OK" becomes the reply, followed by the dataset and the
        ' function.
        If Not (RESULT = "OK") Then
            data = RESULT.Trim & HPDataset.Trim & " " & HPFunction.Trim & " FAILED "
            UpdateLogFile("******************************************************************")
            UpdateLogFile("from ProcessData - dbupdate did not return an OK")
            UpdateLogFile(data & Now.ToString)
            UpdateLogFile("HPData = " & HPData.Trim)
            UpdateLogFile("******************************************************************")
        Else
            data = "OK " & HPDataset.Trim
            ' After a successful A1400 add of a DRADEREX2 style, the new style-colour key gets
            ' copies of its STD row's picture and sketch. Substring(2, 12) takes the same record
            ' characters 3-14 as the Mid$ used for deletes.
            If HPProgram.Trim = "A1400" AndAlso _
              HPDbase.Trim = "DRADEREX2" AndAlso _
              HPDataset.Trim = "STYLES" AndAlso _
              HPFunction.Trim = "A" Then
                CopySTDPictureToStyle(HPData.Substring(2, 12))

            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps columns 1-79 and 95 onward and puts spaces over the password field. For a
    ''' 100-character request the result is 79 characters, then 15 spaces, then characters 95-100;
    ''' for a request shorter than 80 characters no spaces are added.
    ''' </summary>
    Private Function LogSafeData() As String
        'hide the sa password (columns 80-94)
        LogSafeData = Mid(MainData, 1, 79) & Space(Len(Mid(MainData, 80, 15))) & Mid(MainData, 95)
    End Function

    ''' <summary>
    ''' Wraps a name in brackets and doubles any closing bracket, so "AB]C" becomes "[AB]]C]".
    ''' </summary>
    Private Function QuoteName(ByVal name As String) As String
        QuoteName = "[" & name.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' The table is named after the dbase and dataset joined by an underscore, so dbase INV with
    ''' dataset ITEM-MAST gives dbo.[INV_ITEM-MAST].
    ''' </summary>
    Private Function SQLTableName() As String
        SQLTableName = "dbo." & QuoteName(HPDbase.Trim & "_" & HPDataset.Trim)
    End Function

    ''' <summary>
    ''' Takes the 19 characters that end at HPDataLength. For length 120 that is characters 102-120.
    ''' A length below 20, or a blank length (Val gives 0), starts at character 1.
    ''' </summary>
    Private Function RecordLocValue() As String
        RecordLocValue = "'" & padQuotes(Mid$(HPData, Math.Max(1, Val(HPDataLength) - 18), 19)) & "'"
    End Function

    ''' <summary>
    ''' Looks up the RECORD-LOC row and uses its presence to adjust HPFunction or to tell
    ''' ProcessData to stop through Lshouldreturn. ProcessData calls it only for functions other
    ''' than E and D.
    ''' </summary>
    Private Sub CheckForRecord(ByRef Lshouldreturn As Boolean)
        MySelectCmd = ""
        Lshouldreturn = False
        Try
            MySelectCmd = " SET QUOTED_IDENTIFIER OFF USE " & QuoteName(SQLDBase.Trim) & _
                 " SELECT * FROM " & SQLTableName() & "  WHERE [RECORD-LOC]=" & _
                 RecordLocValue()
            Dim Reader As SqlDataReader
            Reader = GetDataReader(MySelectCmd, MyConnectionString)
            ' HasRows below shows whether the WHERE clause matched any row.
            Reader.Read()
            'check for error on the reader
            If GlobalError = True Then
                data = "Failed on GetDatareader in checkforrecord"
                Lshouldreturn = True
            End If
            Select Case HPFunction.Trim
                ' An add of a record that already exists becomes an update, and an update of a
                ' missing record becomes an add.
                Case "A"
                    If Reader.HasRows = True Then
                        HPFunction = "U"
                    End If
                Case "U"
                    If Reader.HasRows = False Then
                        HPFunction = "A"
                    End If
                Case "D"
                    ' Deleting a missing record counts as success without running any statement.
                    If Reader.HasRows = False Then
                        data = "OK " & HPDataset.Trim
                        Lshouldreturn = True
                    End If
                ' Any other function code makes ProcessData stop without building a statement.
                Case Else
                    UpdateLogFile("HP sent wrong function " & HPFunction.Trim)
                    UpdateLogFile("HPData = " & HPData)
                    Lshouldreturn = True
            End Select
            Reader.Close()
            If Not Reader Is Nothing Then
                Reader.Dispose()
                Reader = Nothing
            End If
        Catch e As Exception
            UpdateLogFile("******************************************************************")
            UpdateLogFile("checkforrecord process has errors:" & Now.ToString)
            UpdateLogFile(MySelectCmd)
            UpdateLogFile("server=" & SQLserver.Trim & ";database=" & SQLDBase.Trim)
            UpdateLogFile(e.Message)
            UpdateLogFile("******************************************************************")
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a new row keyed by the full 12-character value and copies PICTURE and SKETCH from
    ''' the row whose key is the first 8 characters plus "STD ". For "AB123456RED" the key is padded
    ''' to 12 characters and the source key is "AB123456STD ". There is no USE prefix, so the
    ''' statement runs in the connection's database.
    ''' </summary>
    Private Sub CopySTDPictureToStyle(ByVal StyleClr As String)
        Try
            MySelectCmd = "INSERT INTO [DRADEREX2_STYLES_NET]([STYLE_CLR],[PICTURE],[SKETCH])" _
            & "(SELECT '" & padQuotes(LSet(StyleClr, 12)) & "',[PICTURE],[SKETCH] " _
            & "FROM [DRADEREX2_STYLES_NET] WHERE [STYLE_CLR]='" & padQuotes(LSet(StyleClr, 12).Substring(0, 8)) _
            & "STD ')"
            RESULT = DBupdate(MyConnectionString, MySelectCmd, HPUser)
            If Not (RESULT = "OK") Then
                data = RESULT.Trim & HPDataset.Trim & " " & HPFunction.Trim & " FAILED"
                UpdateLogFile(data)
                UpdateLogFile("HPData = " & HPData.Trim)
            End If
        Catch ex As Exception
            UpdateLogFile("copySTDpictureTOstyle had a problem")
            UpdateLogFile(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Deletes every DRADEREX2_STYLES_NET row with the padded 12-character key. The DBupdate result
    ''' is not checked, so a failed delete does not stop the main delete.
    ''' </summary>
    Private Sub DeletePictureAndSketch(ByVal StyleClr As String)
        Try
            MySelectCmd = " SET QUOTED_IDENTIFIER OFF USE " & QuoteName(SQLDBase.Trim) & _
            " DELETE FROM [DRADEREX2_STYLES_NET]  WHERE [STYLE_CLR]='" & padQuotes(LSet(StyleClr, 12)) & "'"
            DBupdate(MyConnectionString, MySelectCmd, HPUser)
        Catch ex As Exception
            UpdateLogFile("******************************************************************")
            UpdateLogFile("DeletePictureAndSketch had a problem:" & Now.ToString)
            UpdateLogFile(ex.Message)
            UpdateLogFile(MySelectCmd)
            UpdateLogFile("server=" & SQLserver.Trim & ";database=" & SQLDBase.Trim)
            UpdateLogFile("******************************************************************")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a full INSERT into MySelectCmd. Column names come from the metadata rows in order,
    ''' and each value is read from HPData at a running 1-based offset IncRow, using a width set by
    ''' the column's type.
    ''' </summary>
    Public Sub AddSQL(ByVal addDatatable As DataTable)
        Dim TMPBufferIN1 As String = ""
        Dim precision As Integer
        Dim IncRow As Integer
        Dim dr As DataRow
        Dim decimalPlaces As Integer
        Dim adjustment As System.Decimal
        Dim divisor As Integer = 1
        IncRow = 1
        MySelectCmd = " SET QUOTED_IDENTIFIER OFF USE " & QuoteName(SQLDBase.Trim) & " INSERT INTO " & SQLTableName() & " ("
        For Each dr In addDatatable.Rows
            MySelectCmd = MySelectCmd & "[" & dr(0).ToString.Trim & "],"
        Next
        ' Removes the trailing comma from the column list.
        MySelectCmd = Mid$(MySelectCmd, 1, Len(MySelectCmd) - 1)
        MySelectCmd = MySelectCmd & ") VALUES ("
        For Each dr In addDatatable.Rows
            Select Case dr(24).ToString.Trim
                Case "char", "nvarchar"
                    TMPBufferIN = Mid$(HPData, IncRow, dr(2))
                    ' Text containing a double quote is single-quoted, with any single quotes
                    ' doubled. All other text is double-quoted, which works only because the
                    ' statement sets QUOTED_IDENTIFIER OFF.
                    If TMPBufferIN.LastIndexOf(Chr(34)) >= 0 Then
                        MySelectCmd = MySelectCmd & "'" & padQuotes(TMPBufferIN) & "' "
                    Else
                        MySelectCmd = MySelectCmd & Chr(34) & TMPBufferIN & Chr(34) & " "
                    End If
                    IncRow = IncRow + dr(2)
                Case "Boolean", "bit"
                    ' Fixed numeric widths are bit 1, int 10, smallint 5 and bigint 19. Val skips
                    ' spaces and stops at the first non-numeric character, so a blank field
                    ' becomes 0.
                    MySelectCmd = MySelectCmd & Val(Mid$(HPData, IncRow, 1))
                    IncRow = IncRow + 1
                Case "Int32", "int"
                    MySelectCmd = MySelectCmd & Val(Mid$(HPData, IncRow, 10))
                    IncRow = IncRow + 10
                Case "Int16", "smallint"
                    MySelectCmd = MySelectCmd & Val(Mid$(HPData, IncRow, 5))
                    IncRow = IncRow + 5
                Case "Int64", "bigint"
                    MySelectCmd = MySelectCmd & Val(Mid$(HPData, IncRow, 19))
                    IncRow = IncRow + 19
                Case "decimal", "numeric"
                    Try
                        precision = dr(3)
                        decimalPlaces = dr(4)
                        If decimalPlaces > 0 Then
                            divisor = 10 ^ decimalPlaces
                        Else
                            divisor = 1
                        End If
                        ' Reads precision digits and divides by 10 to the scale. With precision 9,
                        ' scale 2 and field "000012345" the result is 123.45.
                        adjustment = Val(Mid$(HPData, IncRow, precision)) / divisor
                        MySelectCmd = MySelectCmd & adjustment.ToString
                        IncRow = IncRow + precision
                    Catch ex As Exception
                        UpdateLogFile("******************************************************************")
                        UpdateLogFile("AddSQL caused an exception with decimal - " & Now.ToString)
                        UpdateLogFile(dr(0).ToString)
                        UpdateLogFile(ex.Message)
                        UpdateLogFile("******************************************************************")
                    End Try
                Case "DateTime", "datetime"
                    TMPBufferIN1 = Mid$(HPData, IncRow, 8)
                    Try
                        ' Keeps only yyyyMMdd values between 19500000 and 20501231 that have a
                        ' valid month and day. Anything else, such as "00000000" or "20230229",
                        ' becomes NULL. A short field makes Substring throw, and the Catch also
                        ' writes NULL.
                        If (TMPBufferIN1 < "19500000") Or (TMPBufferIN1 > "20501231") _
                        Or (TMPBufferIN1.Substring(4, 2) < "01") _
                        Or (TMPBufferIN1.Substring(4, 2) > "12") Or (TMPBufferIN1.Substring(6, 2) < "01") Or (TMPBufferIN1.Substring(6, 2) > "31") _
                        Or Not Date.TryParseExact(TMPBufferIN1, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, Nothing) Then
                            MySelectCmd = MySelectCmd & "NULL"
                        Else
                            ' Reorders the date to MM/dd/yyyy, so "20240229" becomes "02/29/2024".
                            TMPBufferIN1 = TMPBufferIN1.Substring(4, 2) & "/" & TMPBufferIN1.Substring(6, 2) & "/" & TMPBufferIN1.Substring(0, 4)
                            MySelectCmd = MySelectCmd & Chr(34) & TMPBufferIN1 & Chr(34)
                        End If
                    Catch ex As Exception
                        UpdateLogFile("******************************************************************")
                        UpdateLogFile("Date checking caused an exception with date - " & Now.ToString)
                        UpdateLogFile(TMPBufferIN1)
                        UpdateLogFile(ex.Message)
                        UpdateLogFile("******************************************************************")
                        MySelectCmd = MySelectCmd & "NULL"
                    End Try
                    IncRow = IncRow + 8
                ' An unknown type adds no value and does not move IncRow, so the next column is
                ' read from this column's start.
                Case Else
                    UpdateLogFile("******************************************************************")
                    UpdateLogFile("AddSQL process has errors:" & Now.ToString)
                    UpdateLogFile("Invalid Type found: " & dr(24).ToString.Trim)
                    UpdateLogFile("HPData = " & HPData)
                    UpdateLogFile("******************************************************************")
            End Select
            MySelectCmd = MySelectCmd & ","
        Next
        ' Removes the comma after the last value and closes the VALUES list.
        MySelectCmd = Mid$(MySelectCmd, 1, Len(MySelectCmd) - 1)
        MySelectCmd = MySelectCmd & ")"
    End Sub
    ''' <summary>
    ''' Builds a "[col]=value" list in MySelectCmd and also returns it. It uses the same per-type
    ''' widths and offsets as AddSQL, and ProcessData adds the UPDATE and WHERE parts.
    ''' </summary>
    Private Function UpdateSQL(ByVal UPDatatable As DataTable) As String
        Dim TMPBufferIN1 As String = ""
        Dim precision As Integer
        Dim IncRow As Integer
        Dim dr As DataRow
        Dim decimalPlaces As Integer
        Dim adjustment As System.Decimal
        Dim divisor As Integer = 1
        IncRow = 1
        MySelectCmd = ""
        For Each dr In UPDatatable.Rows
            'stop when the record data runs out
            If IncRow + 1 >= CInt(Val(HPDataLength)) Then
                Exit For
            End If
            MySelectCmd = MySelectCmd & "[" & dr(0).ToString.Trim & "]="
            Select Case dr(24).ToString.Trim
                Case "char", "nvarchar"
                    TMPBufferIN = Mid$(HPData, IncRow, dr(2))
                    If TMPBufferIN.LastIndexOf(Chr(34)) >= 0 Then
                        MySelectCmd = MySelectCmd & "'" & padQuotes(TMPBufferIN) & "' "
                    Else
                        MySelectCmd = MySelectCmd & Chr(34) & TMPBufferIN & Chr(34) & " "
                    End If
                    IncRow = IncRow + dr(2)
                Case "Boolean", "bit"
                    MySelectCmd = MySelectCmd & Val(Mid$(HPData, IncRow, 1))
                    IncRow = IncRow + 1
                Case "Int32", "int"
                    MySelectCmd = MySelectCmd & Val(Mid$(HPData, IncRow, 10))
                    IncRow = IncRow + 10
                Case "Int16", "smallint"
                    MySelectCmd = MySelectCmd & Val(Mid$(HPData, IncRow, 5))
                    IncRow = IncRow + 5
                Case "Int64", "bigint"
                    MySelectCmd = MySelectCmd & Val(Mid$(HPData, IncRow, 19))
                    IncRow = IncRow + 19
                Case "decimal", "numeric"
                    Try
                        precision = dr(3)
                        decimalPlaces = dr(4)
                        If decimalPlaces > 0 Then
                            divisor = 10 ^ decimalPlaces
                        Else
                            divisor = 1
                        End If
                        adjustment = Val(Mid$(HPData, IncRow, precision)) / divisor
                        MySelectCmd = MySelectCmd & adjustment.ToString
                        IncRow = IncRow + precision
                    Catch ex As Exception
                        UpdateLogFile("******************************************************************")
                        UpdateLogFile("UpdateSQL caused an exception with decimal - " & Now.ToString)
                        UpdateLogFile(dr(0).ToString)
                        UpdateLogFile(ex.Message)
                        UpdateLogFile("******************************************************************")
                    End Try
                Case "DateTime", "datetime"
                    ' Reads a date only when 8 characters are available from IncRow, and writes
                    ' NULL otherwise.
                    If IncRow + 8 <= HPData.Length Then
                        TMPBufferIN1 = Mid$(HPData, IncRow, 8)
                        Try
                            If (TMPBufferIN1 < "19500000") Or (TMPBufferIN1 > "20501231") _
                            Or (TMPBufferIN1.Substring(4, 2) < "01") _
                             Or (TMPBufferIN1.Substring(4, 2) > "12") Or (TMPBufferIN1.Substring(6, 2) < "01") Or (TMPBufferIN1.Substring(6, 2) > "31") _
                             Or Not Date.TryParseExact(TMPBufferIN1, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, Nothing) Then
                                MySelectCmd = MySelectCmd & "NULL"
                            Else
                                TMPBufferIN1 = TMPBufferIN1.Substring(4, 2) & "/" & TMPBufferIN1.Substring(6, 2) & "/" & TMPBufferIN1.Substring(0, 4)
                                MySelectCmd = MySelectCmd & Chr(34) & TMPBufferIN1 & Chr(34)
                            End If
                        Catch ex As Exception
                            UpdateLogFile("******************************************************************")
                            UpdateLogFile("UpdateSQL caused an exception with date - " & Now.ToString)
                            UpdateLogFile(TMPBufferIN1)
                            UpdateLogFile(ex.Message)
                            UpdateLogFile("******************************************************************")
                            MySelectCmd = MySelectCmd & "NULL"
                        End Try

                    Else
                        MySelectCmd = MySelectCmd & "NULL"
                    End If
                    IncRow = IncRow + 8
                Case Else
                    UpdateLogFile("******************************************************************")
                    UpdateLogFile("UpdateSQL process has errors:" & Now.ToString)
                    UpdateLogFile("Invalid Type found: " & dr(24).ToString.Trim)
                    UpdateLogFile("HPData = " & HPData)
                    UpdateLogFile("******************************************************************")
            End Select

            MySelectCmd = MySelectCmd & ","
        Next
        ' Removes the trailing comma from the SET list.
        MySelectCmd = Mid$(MySelectCmd, 1, Len(MySelectCmd) - 1)
        UpdateSQL = MySelectCmd
    End Function

    ''' <summary>
    ''' Diagnostic only: when the record length reported by GetSQLDataLength differs from
    ''' HPDataLength, it logs the mismatch and changes nothing. DRADEREX2, AMSAUX and NABASE are
    ''' never checked.
    ''' </summary>
    Private Sub CheckDatalength()
        Dim SQLdatalength As Integer
        Select Case HPDbase.Trim
            Case "DRADEREX2"
            Case "AMSAUX"
            Case "NABASE"
            Case Else
                MySelectCmd = " SET QUOTED_IDENTIFIER OFF USE " & QuoteName(SQLDBase.Trim) & _
               " SELECT * FROM " & SQLTableName() & " "

                ' Subtracting 18 from both sides leaves the comparison the same as comparing the
                ' two raw lengths.
                SQLdatalength = GetSQLDataLength(MySelectCmd, MyConnectionString) - 18
                If SQLdatalength <> (Val(HPDataLength) - 18) Then
                    UpdateLogFile("******************************************************************")
                    UpdateLogFile("HP datalength Does not Match SQL datalength for Base: " & Now.ToString & " " & HPDbase & " Set: " & HPDataset & " SQL datalength: " & SQLdatalength & " HPDatalength: " & HPDataLength)
                    UpdateLogFile("MAINDATA" & LogSafeData())
                    UpdateLogFile("******************************************************************")
                End If
        End Select
    End Sub


    ''' <summary>
    ''' Edits TMPBufferIN in place. It doubles each single quote, then replaces each double quote
    ''' with two backticks. For example, ab'c becomes ab''c and a"b becomes a``b.
    ''' </summary>
    Public Sub ReplaceQuotes()
        Dim nth As Integer
        If InStr(TMPBufferIN, "'") > 0 Then
            nth = 1
            Do
                nth = InStr(nth, TMPBufferIN, "'")
                If nth <> 0 Then
                    ' Left$ keeps the quote that was found, and one more quote is added after it.
                    TMPBufferIN = Left$(TMPBufferIN, nth) & "'" & Right(TMPBufferIN, Len(TMPBufferIN) - nth)
                    ' Add 2 to discovered position.  Why?
                    ' 1 space for "added" "'" character.
                    ' 1 space to move past the character just found.
                    nth = nth + 2
                End If
            Loop While nth <> 0
        End If
        If InStr(TMPBufferIN, Chr(34)) > 0 Then
            nth = 1
            Do
                nth = InStr(nth, TMPBufferIN, Chr(34))
                If nth <> 0 Then
                    ' Left$ stops before the double quote, so the quote itself is dropped and two
                    ' backticks take its place.
                    TMPBufferIN = Left$(TMPBufferIN, nth - 1) & "``" & Right(TMPBufferIN, Len(TMPBufferIN) - nth)
                    ' Add 2 to discovered position to move past the two characters put in.
                    nth = nth + 2
                End If
            Loop While nth <> 0
        End If
    End Sub

    ''' <summary>
    ''' Doubles every single quote so that the text can sit inside a single-quoted SQL literal.
    ''' "O'NEIL" becomes "O''NEIL", and an empty string stays empty.
    ''' </summary>
    Private Function padQuotes(ByVal instring As String) As String
        Dim padded As String = ""
        For position As Integer = 1 To instring.Length
            padded = padded & Mid(instring, position, 1)
            If Mid(instring, position, 1) = "'" Then
                padded = padded & Mid(instring, position, 1)
            End If
        Next
        padQuotes = padded
    End Function
End Class
