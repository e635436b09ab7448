Imports System.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Module [Global]
    Public DebugTrace As String
    Public GlobalError As Boolean = False
    Private LogFileLock As New Object


    Public Function dbInfo(ByVal DBConnectionString As String, ByVal DBselectCMD As String) As System.Data.DataTable

        'purpose: To Read data from the database

        Dim CMD As SqlCommand
        Dim CONN As SqlConnection
        Dim TBL As New DataTable
        Dim rdr As SqlDataReader
        GlobalError = False
        Try

            CONN = New SqlClient.SqlConnection(DBConnectionString)
            CMD = New SqlClient.SqlCommand(DBselectCMD, CONN)
            CMD.CommandType = CommandType.Text

            CONN.Open()
            rdr = CMD.ExecuteReader(CommandBehavior.KeyInfo)

            TBL = rdr.GetSchemaTable

            If Not (rdr Is Nothing) Then
                If (rdr.IsClosed = False) Then
                    rdr.Close()
                End If
                rdr = Nothing
            End If

            If Not (CMD Is Nothing) Then
                CMD.Dispose()
                CMD = Nothing
            End If

            If Not (CONN Is Nothing) Then
                If CONN.State = ConnectionState.Open Then CONN.Close()
                CONN = Nothing
            End If

        Catch exp As Exception
            GlobalError = True
            UpdateLogFile("--------------------------------------------------------")
            UpdateLogFile("dbinfo process errors:" & Now.ToString)
            UpdateLogFile(exp.Message)
            UpdateLogFile(DBselectCMD)
            UpdateLogFile(SafeConnectionString(DBConnectionString))
            UpdateLogFile("--------------------------------------------------------")

            If Not (rdr Is Nothing) Then
                If Not (rdr.IsClosed) Then
                    rdr.Close()
                End If
                rdr = Nothing
            End If

            If Not (CMD Is Nothing) Then
                CMD.Dispose()
                CMD = Nothing
            End If

            If Not (CONN Is Nothing) Then
                If (CONN.State = ConnectionState.Open) Then CONN.Close()
                CONN = Nothing
            End If

        End Try

        Return TBL
    End Function
    Public Function DBupdate(ByVal DBConnectionString As String, ByVal DBselectCMD As String, ByVal HPUSER As String) As String

        'purpose: Update /Insert data into the database

        Dim CMD As SqlCommand
        Dim CONN As SqlConnection
        Dim RSLT As String = "OK"
        GlobalError = False
        Try


            CONN = New SqlClient.SqlConnection(DBConnectionString)
            CMD = New SqlClient.SqlCommand(DBselectCMD, CONN)
            CMD.CommandType = CommandType.Text
            CONN.Open()
            CMD.ExecuteNonQuery()


            If Not (CMD Is Nothing) Then
                CMD.Dispose()
                CMD = Nothing
            End If

            If Not (CONN Is Nothing) Then
                If CONN.State = ConnectionState.Open Then CONN.Close()
                CONN = Nothing
            End If
        Catch exp As Exception
            GlobalError = True
            UpdateLogFile("--------------------------------------------------------")
            UpdateLogFile("dbupdate process errors:" & Now.ToString)
            UpdateLogFile(exp.Message)
            UpdateLogFile(HPUSER & "-" & Now() & ":following records not written to the database!")
            UpdateLogFile(DBselectCMD)
            UpdateLogFile(SafeConnectionString(DBConnectionString))
            UpdateLogFile("--------------------------------------------------------")
            RSLT = exp.Message

            If Not (CMD Is Nothing) Then
                CMD.Dispose()
                CMD = Nothing
            End If

            If Not (CONN Is Nothing) Then
                If CONN.State = ConnectionState.Open Then CONN.Close()
                CONN = Nothing
            End If

        End Try

        Return RSLT

    End Function
    Public Sub UpdateLogFile(ByVal MSG As String)

        If DebugTrace = "0" Then Exit Sub

        'one connection at a time: a file open for append can't be opened again until it is closed
        SyncLock LogFileLock
            FileOpen(1, System.Windows.Forms.Application.StartupPath & "\socketServerlog.txt", OpenMode.Append)
            PrintLine(1, MSG)
            FileClose(1)
        End SyncLock

    End Sub

    Private Function SafeConnectionString(ByVal ConnectionString As String) As String
        'hide the password part of a connection string before it is logged
        If ConnectionString Is Nothing Then Return ""
        Return Regex.Replace(ConnectionString, "(Password|Pwd)\s*=\s*[^;]*", "$1=*****", RegexOptions.IgnoreCase)
    End Function

    Public Function GetDataReader(ByVal SQLStatement As String, ByVal ConnectionString As String) As SqlDataReader

        'Purpose: Return a DataReade for the SQL statement
        'Inputs: ConnectionString - a .Net Connection String
        '        SQLStatement - SQL statement to apply against the database
        'Returns: A DataReader If successful, Nothing Otherwise

        'Declare a new SQLCommand Object
        Dim SQLcmd As New SqlCommand
        Dim DTrdr As SqlDataReader
        GlobalError = False

        Try

            'Create and open a new connection
            With SQLcmd
                .Connection = New SqlConnection(ConnectionString)
                .Connection.Open()

                'assign the SQL statement
                .CommandText = SQLStatement

                'fill the reader
                DTrdr = .ExecuteReader(CommandBehavior.CloseConnection)
            End With

            If Not (SQLcmd Is Nothing) Then
                SQLcmd.Dispose()
                SQLcmd = Nothing
            End If


        Catch exp As SqlException

            GlobalError = True
            UpdateLogFile("--------------------------------------------------------")
            UpdateLogFile("GetDataReader returned error:" & Now.ToString)
            UpdateLogFile(exp.Message)
            UpdateLogFile("ConnectionString: " & SafeConnectionString(ConnectionString))
            UpdateLogFile("SQLStatement: " & SQLStatement)
            UpdateLogFile("--------------------------------------------------------")
            SQLcmd.Connection.Close()
        End Try

        'Return the Reader
        Return DTrdr

    End Function

    Public Function GetSQLDataLength(ByVal SQLStatement As String, ByVal ConnectionString As String) As Integer

        'Purpose: Return the Maximum length of the Data that would be returned from the SQL Statement
        'Inputs: ConnectionString - a .Net Connection String
        '        SQLStatement - SQL statement to apply against the database

        'Returns: Integer - Max Length of the datarow values returned by the SQL Statement.
        '         0 If an error occured

        'declare the return lenght variable
        Dim RowLength As Integer = 0

        'create an empty datatable
        Dim dt As DataTable = New DataTable()

        'Declare other variables
        Dim conn As SqlClient.SqlConnection
        Dim cmd As SqlClient.SqlCommand

        'Declare a column object
        Dim col As DataColumn


        Try
            'Define the connection
            conn = New SqlConnection(ConnectionString)
            cmd = New SqlCommand(SQLStatement, conn)
            cmd.CommandType = CommandType.Text

            'Open the connection
            conn.Open()

            'add a data adapter
            Dim d As SqlClient.SqlDataAdapter
            d = New SqlClient.SqlDataAdapter(cmd)

            'fill the data table
            d.FillSchema(dt, SchemaType.Source)

            'go through the table schema in a loop
            For Each col In dt.Columns

                'get the value of the Data type under the DataType Column
                Select Case col.DataType.Name.Trim
                    Case "String"
                        'add to the length the size of the column (assumming that the size ismax length of the string
                        RowLength += col.MaxLength
                    Case "Int32"
                        ' an Int32 takes up to 10 digits
                        RowLength += 10

                    Case "Int16"
                        ' an Int16 takes up to 5 digits
                        RowLength += 5
                    Case "Int64"
                        ' an Int64 takes up to 19 digits
                        RowLength += 19
                End Select
            Next

            'remove all objects
            If Not (dt Is Nothing) Then
                dt.Dispose()
                dt = Nothing
            End If

            If Not (d Is Nothing) Then
                d.Dispose()
                d = Nothing
            End If

            If Not (cmd Is Nothing) Then
                cmd.Dispose()
                cmd = Nothing
            End If

            If Not (conn Is Nothing) Then
                If conn.State = ConnectionState.Open Then conn.Close()
                conn = Nothing
            End If


        Catch exp As Exception

            UpdateLogFile("--------------------------------------------------------")
            UpdateLogFile("GetSQLdatalength process errors: " & Now.ToString)
            UpdateLogFile(exp.Message)
            UpdateLogFile(SQLStatement)
            UpdateLogFile(SafeConnectionString(ConnectionString))
            UpdateLogFile("--------------------------------------------------------")

            If Not (cmd Is Nothing) Then cmd.Dispose()
            If Not (conn Is Nothing) Then conn.Close()

        End Try

        'return the row length
        Return RowLength

    End Function


End Module
