'The jobs of Back end, each through the running service and the SQL Server stand-in.
Public Class JobTests
    Implements IClassFixture(Of ServiceFixture)

    ''' <summary>
    ''' These locations fill the char(19) RECORD-LOC column; the tests find, change and delete rows
    ''' by them, and each test uses a table of its own, so the same two serve every test.
    ''' </summary>
    Private Const Loc1 As String = "LOC0000000000000001"
    Private Const Loc2 As String = "LOC0000000000000002"
    Private ReadOnly fixture As ServiceFixture

    Public Sub New(ByVal fixture As ServiceFixture)
        Me.fixture = fixture
    End Sub

    ''' <summary>
    ''' Sends every record on one connection and trims the padding off each 256-character reply, so
    ''' that answers compare as plain text.
    ''' </summary>
    Private Shared Function Replies(ByVal ParamArray records As String()) As String()
        Return ServiceFixture.Send(records).ConvertAll(Function(reply) reply.TrimEnd()).ToArray()
    End Function

    ''' <summary>
    ''' Base is always EDP and the group defaults to GRP, so these records go to the PUB database,
    ''' into the table named EDP_ followed by the data set.
    ''' </summary>
    Private Shared Function Record(ByVal fn As String, ByVal dataSet As String, ByVal data As String, Optional ByVal trace As String = "0") As String
        Return ServiceFixture.Record(fn, "EDP", dataSet, data, trace:=trace)
    End Function

    <Fact>
    Public Sub ServiceAnswersEachRecordOnOneConnectionAndStopsOnItsSignal()
        ' The first record has an empty server and the second an empty group; each still gets its
        ' own reply on the same connection.
        Dim answers As List(Of String) = ServiceFixture.Send(
            ServiceFixture.Record("A", "EDP", "CUSTOMER", Loc1, server:=""),
            ServiceFixture.Record("A", "EDP", "CUSTOMER", Loc1, group:=""))
        Assert.Equal(256, answers(0).Length)
        Assert.Equal(256, answers(1).Length)
        Assert.Equal("SQLBridge.ProcessData Recieved Bad or Empty sqlserver value sent from SQLLINK on HP", answers(0).TrimEnd())
        Assert.Equal("SQLBridge.ProcessData Recieved Empty HPgroup or Hpaccount value sent from SQLLINK on HP", answers(1).TrimEnd())
        ' After the stop nothing listens on the service port; the service is started again because
        ' the other tests share this fixture.
        fixture.StopService()
        Assert.False(ServiceFixture.Connects(ServiceFixture.ServicePort))
        fixture.StartService()
    End Sub

    <Fact>
    Public Sub AddWritesEachFieldInItsColumnAndAddOfAnExistingRecordUpdatesIt()
        fixture.Sql("PUB", "CREATE TABLE dbo.[EDP_ADDS] ([NAME] char(10), [QTY] int, [SMALL] smallint, [BIG] bigint, [FLAG] bit, " &
                    "[PRICE] decimal(9,2), [DUE] datetime, [BAD] datetime, [RECORD-LOC] char(19))")
        ' Fields in column order are NAME ACME CORP padded to 10, QTY 42, SMALL 7, BIG 123456789
        ' and FLAG 1. PRICE 000012345 is read by decimal(9,2) as 123.45, and DUE is 2020-01-15.
        ' BAD is 20201399, a month 13, which is expected back as NULL.
        Dim data As String = "ACME CORP " & "0000000042" & "00007" & "0000000000123456789" & "1" & "000012345" & "20200115" & "20201399" & Loc1
        ' The second Add carries the same Loc1 with QTY 43, so the table must keep one row holding
        ' 43.
        Assert.Equal({"OK ADDS", "OK ADDS"}, Replies(Record("A", "ADDS", data), Record("A", "ADDS", data.Replace("0000000042", "0000000043"))))
        Dim rows As DataTable = fixture.Sql("PUB", "SELECT * FROM dbo.[EDP_ADDS]")
        Assert.Equal(1, rows.Rows.Count)
        ' smallint and bigint come back as Short and Long, and char(10) keeps its trailing blank.
        Assert.Equal(New Object() {"ACME CORP ", 43, CShort(7), 123456789L, True, 123.45D, #1/15/2020#, DBNull.Value, Loc1}, rows.Rows(0).ItemArray)
    End Sub

    <Fact>
    Public Sub UpdateChangesTheRecordAtItsRecordLocAndAddsAMissingOne()
        fixture.Sql("PUB", "CREATE TABLE dbo.[EDP_UPDATES] ([NAME] char(10), [QTY] int, [RECORD-LOC] char(19))")
        ' The first Update finds no row at Loc1 and adds one; the last Update changes that row and
        ' leaves SECOND at Loc2 as it was.
        Assert.Equal({"OK UPDATES", "OK UPDATES", "OK UPDATES"}, Replies(
            Record("U", "UPDATES", "FIRST     0000000001" & Loc1),
            Record("A", "UPDATES", "SECOND    0000000002" & Loc2),
            Record("U", "UPDATES", "CHANGED   0000000003" & Loc1)))
        Dim rows As DataTable = fixture.Sql("PUB", "SELECT * FROM dbo.[EDP_UPDATES]")
        Assert.Equal(New Object() {"CHANGED   ", 3, Loc1}, rows.Select("[RECORD-LOC] = '" & Loc1 & "'")(0).ItemArray)
        Assert.Equal(New Object() {"SECOND    ", 2, Loc2}, rows.Select("[RECORD-LOC] = '" & Loc2 & "'")(0).ItemArray)
    End Sub

    <Fact>
    Public Sub DeleteRemovesOnlyThatRecord()
        fixture.Sql("PUB", "CREATE TABLE dbo.[EDP_DELETES] ([NAME] char(10), [RECORD-LOC] char(19))")
        Assert.Equal({"OK DELETES", "OK DELETES", "OK DELETES"}, Replies(
            Record("A", "DELETES", "FIRST     " & Loc1), Record("A", "DELETES", "SECOND    " & Loc2), Record("D", "DELETES", "FIRST     " & Loc1)))
        Dim rows As DataTable = fixture.Sql("PUB", "SELECT * FROM dbo.[EDP_DELETES]")
        Assert.Equal(New Object() {"SECOND    ", Loc2}, rows.Rows.Cast(Of DataRow)().Single().ItemArray)
    End Sub

    <Fact>
    Public Sub EraseEmptiesTheTable()
        fixture.Sql("PUB", "CREATE TABLE dbo.[EDP_ERASES] ([NAME] char(10), [RECORD-LOC] char(19))")
        ' Erase carries no data at all and must still remove both rows.
        Assert.Equal({"OK ERASES", "OK ERASES", "OK ERASES"}, Replies(
            Record("A", "ERASES", "FIRST     " & Loc1), Record("A", "ERASES", "SECOND    " & Loc2), Record("E", "ERASES", "")))
        Assert.Equal(0, fixture.Sql("PUB", "SELECT * FROM dbo.[EDP_ERASES]").Rows.Count)
    End Sub

    <Fact>
    Public Sub GroupPubGoesToTheAccountsDatabaseAndBaseEdpToPub()
        fixture.Sql("SALES", "CREATE TABLE dbo.[ORD_LINES] ([NAME] char(10), [RECORD-LOC] char(19))")
        fixture.Sql("PUB", "CREATE TABLE dbo.[EDP_ROUTES] ([NAME] char(10), [RECORD-LOC] char(19))")
        ' Group PUB sends the first record to its account's database, SALES; base EDP sends the
        ' second to PUB even though its account is SALES.
        Assert.Equal({"OK LINES", "OK ROUTES"}, Replies(
            ServiceFixture.Record("A", "ORD", "LINES", "LINE      " & Loc1, group:="PUB", account:="SALES"),
            ServiceFixture.Record("A", "EDP", "ROUTES", "ROUTE     " & Loc1, group:="SALES", account:="SALES")))
        Assert.Equal(1, fixture.Sql("SALES", "SELECT * FROM dbo.[ORD_LINES]").Rows.Count)
        Assert.Equal(1, fixture.Sql("PUB", "SELECT * FROM dbo.[EDP_ROUTES]").Rows.Count)
    End Sub

    <Fact>
    Public Sub FailuresAreAnswered()
        fixture.Sql("PUB", "CREATE TABLE dbo.[EDP_DATES] ([DUE] datetime NOT NULL, [RECORD-LOC] char(19))")
        ' Space(96) is a header of blanks whose length field reads as 0, so it carries no data.
        ' The others in turn lack a data set, name a missing table and carry no data. The last two
        ' give an impossible date for the NOT NULL column and use a wrong sa password.
        Dim answers As String() = Replies(
            Space(96),
            Record("A", "", "20200115" & Loc1),
            Record("A", "MISSING", "20200115" & Loc1),
            Record("A", "DATES", ""),
            Record("A", "DATES", "20201399" & Loc1),
            ServiceFixture.Record("D", "EDP", "DATES", "20200115" & Loc1, saPassword:="wrong"))
        Assert.Equal({
            "SQLBridge.ProcessData Recieved empty message from SQLLINK on HP3000",
            "SQLBridge.ProcessData Recieved Empty HPDbase or HPDataset value sent from SQLLINK on HP",
            "MISSING A FAILED. TABLE DOES NOT EXIST ON SQL SERVER " & ServiceFixture.SqlServer,
            "SQLBridge.ProcessData Recieved Bad or Empty buffer from SQLLINK on HP"}, answers.Take(4))
        'Mono's SqlException gives the server's message twice over
        Assert.StartsWith("Cannot insert the value NULL into column 'DUE', table 'PUB.dbo.EDP_DATES'; column does not allow nulls. INSERT fails.", answers(4))
        Assert.EndsWith("DATES A FAILED", answers(4))
        Assert.StartsWith("Login failed for user 'sa'.", answers(5))
        Assert.EndsWith("DATES D FAILED", answers(5))
    End Sub

    <Fact>
    Public Sub TraceLogIsOffAtFlagZeroHidesThePasswordAndChecksTheDataLengthAtFlagOne()
        fixture.Sql("PUB", "CREATE TABLE dbo.[EDP_LENGTHS] ([NAME] char(10), [RECORD-LOC] char(19))")
        ' The log is deleted first, so its absence afterwards shows that trace 0 wrote nothing.
        File.Delete(ServiceFixture.LogFile)
        Replies(Record("A", "MISSING", "FIRST     " & Loc1, trace:="0"))
        Assert.False(File.Exists(ServiceFixture.LogFile))
        Replies(Record("A", "MISSING", "FIRST     " & Loc1, trace:="2"))
        Dim log As String = File.ReadAllText(ServiceFixture.LogFile)
        Assert.Contains("MISSING A FAILED. TABLE DOES NOT EXIST", log)
        ' Trace 2 logs the failure but must not write the sa password that the record carries.
        Assert.DoesNotContain(ServiceFixture.Password, log)
        'connections that log at the same moment each get every reply
        Dim together As Tasks.Task(Of String())() = Enumerable.Range(0, 4).Select(Function(i) Tasks.Task.Run(
            Function() Replies(Enumerable.Repeat(Record("A", "MISSING", "FIRST     " & Loc1, trace:="2"), 10).ToArray()))).ToArray()
        ' Four connections send ten records each at the same time; all forty replies must be the
        ' failure, none lost or taken by another connection.
        Assert.All(together, Sub(connection) Assert.All(connection.Result, Sub(reply) Assert.StartsWith("MISSING A FAILED", reply)))
        File.Delete(ServiceFixture.LogFile)
        ' At trace 1 a record of 29 characters, matching the table's 10 + 19, logs nothing; the
        ' same record with EXTRA added, 34 characters, must log the mismatch.
        Replies(Record("A", "LENGTHS", "FIRST     " & Loc1, trace:="1"))
        Assert.False(File.Exists(ServiceFixture.LogFile))
        Replies(Record("A", "LENGTHS", "SECOND    " & Loc1 & "EXTRA", trace:="1"))
        Assert.Contains("HP datalength Does not Match SQL datalength", File.ReadAllText(ServiceFixture.LogFile))
    End Sub
End Class
