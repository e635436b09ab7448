'Starts what the README starts, on a display of its own and a data folder of its own: Xvfb, the SQL Server
'stand-in and the service under mono-service; stops them all at the end.
Public Class ServiceFixture
    Implements IDisposable

    Public Const SqlServer As String = "127.0.0.1,14330"
    Public Const Password As String = "Pa55word"
    Public Const ServicePort As Integer = 39876
    Private Const LockFile As String = "/tmp/WelvoLiaNET.Tests.lock"
    Private Const Display As String = ":97"

    'Application.StartupPath is the folder of the program that started the process: under mono-service, its own
    Public Const LogFile As String = "/usr/lib/mono/4.5/socketServerlog.txt"

    Public ReadOnly DataFolder As String = Path.Combine(Path.GetTempPath(), "WelvoLiaNET.Tests." & Process.GetCurrentProcess().Id)
    Private ReadOnly root As String
    Private ReadOnly configuration As String
    Private ReadOnly screen As Process
    Private ReadOnly standIn As Process

    Public Sub New()
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)   'tests/bin/<configuration>/net48
        configuration = Path.GetFileName(Path.GetDirectoryName(bin))
        root = Path.GetFullPath(Path.Combine(bin, "..", "..", "..", ".."))
        Directory.CreateDirectory(DataFolder)
        For Each database As String In {"PUB", "SALES"}
            File.WriteAllBytes(Path.Combine(DataFolder, database & ".db"), New Byte() {})
        Next
        screen = Process.Start("Xvfb", Display & " -nolisten tcp")
        standIn = Process.Start("mono", Path.Combine(Built("stubs/SqlServer"), "SqlServerStandIn.exe") & " " & DataFolder & " 14330 " & Password)
        WaitFor(Function() Connects(14330))
        StartService()
    End Sub

    Private Function Built(ByVal project As String) As String
        Return Path.Combine(root, project, "bin", configuration, "net48")
    End Function

    Public Sub StartService()
        Dim start As New ProcessStartInfo("mono-service", "-d:" & Built("src") & " -l:" & LockFile & " WelvoLiaNET.exe")
        start.UseShellExecute = False
        start.EnvironmentVariables("DISPLAY") = Display
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Process.Start(start).WaitForExit()
        WaitFor(Function() Connects(ServicePort))
    End Sub

    Public Sub StopService()
        Process.Start("kill", File.ReadAllText(LockFile).Trim()).WaitForExit()
        WaitFor(Function() Not File.Exists(LockFile))
    End Sub

    Public Shared Function Connects(ByVal port As Integer) As Boolean
        Try
            Using client As New TcpClient("127.0.0.1", port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim limit As DateTime = DateTime.Now.AddSeconds(30)
        Do Until condition()
            If DateTime.Now > limit Then Throw New TimeoutException()
            Thread.Sleep(200)
        Loop
    End Sub

    'A record as the HP3000 writes it: the 96-character header, then the data.
    Public Shared Function Record(ByVal fn As String, ByVal base As String, ByVal dataSet As String, ByVal data As String,
                                  Optional ByVal group As String = "GRP", Optional ByVal account As String = "SALES",
                                  Optional ByVal trace As String = "0", Optional ByVal server As String = SqlServer,
                                  Optional ByVal saPassword As String = Password) As String
        Return server.PadRight(15) & trace.PadRight(5) & "TESTER  PROGRAM " & fn & base.PadRight(6) & group.PadRight(8) &
            account.PadRight(8) & dataSet.PadRight(16) & data.Length.ToString("0000") & saPassword.PadRight(15) & "  " & data
    End Function

    'Writes the records on one connection and reads the 256-character reply to each.
    Public Shared Function Send(ByVal ParamArray records As String()) As List(Of String)
        Dim replies As New List(Of String)
        Using client As New TcpClient("127.0.0.1", ServicePort)
            client.ReceiveTimeout = 30000   'a record left unanswered fails the test instead of hanging it
            For Each record As String In records
                Dim bytes As Byte() = Encoding.ASCII.GetBytes(record)
                client.GetStream.Write(bytes, 0, bytes.Length)
                Dim reply(255) As Byte
                Dim done As Integer = 0
                Do While done < reply.Length
                    Dim read As Integer = client.GetStream.Read(reply, done, reply.Length - done)
                    If read = 0 Then Exit Do
                    done += read
                Loop
                replies.Add(Encoding.ASCII.GetString(reply, 0, done))
            Next
        End Using
        Return replies
    End Function

    'Runs SQL through the stand-in, as SqlClient does for the service; the rows it returns.
    Public Function Sql(ByVal database As String, ByVal text As String) As DataTable
        Dim rows As New DataTable
        Using connection As New SqlConnection("server=" & SqlServer & ";database=" & database & ";user id=sa;password=" & Password & ";Pooling=False")
            Using adapter As New SqlDataAdapter(text, connection)
                adapter.Fill(rows)
            End Using
        End Using
        Return rows
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        StopService()
        standIn.Kill()
        screen.Kill()
        Directory.Delete(DataFolder, True)
    End Sub
End Class
