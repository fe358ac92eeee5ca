Imports System.Data.SqlClient

' Starts the SQL Server stand-in on a free loopback port, on a new database made from the schema script.
Public Class SqlServerFixture
    Implements IDisposable

    Public ReadOnly ConnectionString As String
    Private ReadOnly server As Process
    Private ReadOnly dbFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".db")

    Public Sub New()
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        server = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" 0 ""{1}"" ""{2}""",
            Path.Combine(folder, "SqlServer.exe"), dbFile, Path.Combine(folder, "M_90_消費税.sql"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        ' ReadLine blocks until the server has printed its listening line; the text after the
        ' colon is the port.
        Dim port As String = server.StandardOutput.ReadLine().Split(":"c)(1)
        ConnectionString = "Data Source=127.0.0.1," & port & ";Initial Catalog=CRM;User ID=sa;Password=x"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Pooled connections are closed first, and WaitForExit lets the process end and release
        ' the database file before it is deleted.
        SqlConnection.ClearAllPools()
        server.Kill()
        server.WaitForExit()
        File.Delete(dbFile)
    End Sub
End Class

''' <summary>
''' One server and database are shared by every test in the class, while xUnit builds a new
''' instance, and so a new cf, for each test.
''' </summary>
Public Class DatabaseTests
    Implements IClassFixture(Of SqlServerFixture)

    Private ReadOnly cf As New cls_PelnotraCommonFunction

    Public Sub New(ByVal fixture As SqlServerFixture)
        cf.ConectionString = fixture.ConnectionString
    End Sub

    <Fact>
    Public Sub Get_SqlConnecttion_OpensTheConnection()
        Using cn As New SqlConnection
            Assert.True(cf.Get_SqlConnecttion(cn))
            Assert.Equal(ConnectionState.Open, cn.State)
        End Using
    End Sub

    <Fact>
    Public Sub Get_SqlConnecttion_NoServer_ShowsBoxAndGivesFalse()
        ' Binding to port 0 and stopping at once yields a loopback port with nothing listening, so
        ' the connection is refused; Connect Timeout of 5 seconds bounds the wait.
        Dim free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        free.Start()
        Dim port As Integer = CType(free.LocalEndpoint, Net.IPEndPoint).Port
        free.Stop()
        cf.ConectionString = "Data Source=127.0.0.1," & port & ";User ID=sa;Password=x;Connect Timeout=5"
        Dim titles As List(Of String) = CloseNextBox()
        Using cn As New SqlConnection
            Assert.False(cf.Get_SqlConnecttion(cn))
        End Using
        Assert.Equal({"DB接続エラー"}, titles)
    End Sub

    <Fact>
    Public Sub ExecQuery_CommitsTheBatch_OrRollsItBackAndThrows()
        cf.ExecQuery("CREATE TABLE T_顧客 (顧客No int, 氏名 nvarchar(20))")
        Assert.True(cf.ExecQuery("INSERT INTO T_顧客 VALUES (1, '山田'); INSERT INTO T_顧客 VALUES (2, '佐藤')"))
        ' The second statement fails on a missing table; the select below shows that the first
        ' insert of the same batch was rolled back, leaving only the two earlier names.
        Assert.Throws(Of SqlException)(Function() cf.ExecQuery("INSERT INTO T_顧客 VALUES (3, '鈴木'); INSERT INTO T_無い VALUES (4)"))
        Dim names = cf.GetQueryDataSet("SELECT 氏名 FROM T_顧客 ORDER BY 顧客No").Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r("氏名"))
        Assert.Equal({"山田", "佐藤"}, names)
    End Sub

    <Fact>
    Public Sub GetQueryDataSet_FillsANamedTable()
        Dim ds As DataSet = cf.GetQueryDataSet("SELECT 消費税改定日, 税No1 FROM M_90_消費税 ORDER BY 消費税改定日")
        Assert.Equal("t_Tmp", ds.DataSetName)
        Dim table As DataTable = ds.Tables("t_Tmp")
        Assert.Equal(4, table.Rows.Count)
        Assert.Equal(20191001L, table.Rows(3)("消費税改定日"))
        Assert.Equal(10L, table.Rows(3)("税No1"))
        ' A table name given here names both the DataSet and its table; without one both are
        ' t_Tmp.
        ds = cf.GetQueryDataSet("SELECT 税No1 FROM M_90_消費税", "T_税率")
        Assert.Equal("T_税率", ds.DataSetName)
        Assert.Equal(4, ds.Tables("T_税率").Rows.Count)
    End Sub

    <Fact>
    Public Sub Calc_消費税_UsesTheRateInForceOnTheDay()
        Assert.Equal(100, cf.Calc_消費税(20240105, 1000, cls_PelnotraCommonFunction.税込区分.外消費税))
        ' 1000 at the 10% in force on 2024-01-05 gives 100, and at the 8% in force on 2015-01-01
        ' gives 80.
        Assert.Equal(80, cf.Calc_消費税(20150101, 1000, cls_PelnotraCommonFunction.税込区分.外消費税))
        ' Without a tax kind, 1100 is taken as tax-inclusive: 1100 less 1100 / 1.1 = 1000 gives
        ' 100.
        Assert.Equal(100, cf.Calc_消費税(20240105, 1100))
        ' 1005 at 10% is 100.5, which rounding half up makes 101.
        Assert.Equal(101, cf.Calc_消費税(20240105, 1005, cls_PelnotraCommonFunction.税込区分.外消費税, cls_PelnotraCommonFunction.端数処理.四捨五入))
        Assert.Equal(0, cf.Calc_消費税(20240105, 0))
    End Sub

    <Fact>
    Public Sub Calc_消費税_NoRateOrNoConnection_ShowsBoxAndGivesZero()
        Dim titles As List(Of String) = CloseNextBox()
        ' For a day on which the table has no rate in force, a box titled エラー is shown and 0 comes
        ' back.
        Assert.Equal(0, cf.Calc_消費税(19880101, 1000, cls_PelnotraCommonFunction.税込区分.外消費税))
        Assert.Equal({"エラー"}, titles)
        ' With an empty connection string the rate lookup cannot connect, and the box carries the
        ' method's own title.
        cf.ConectionString = ""
        titles = CloseNextBox()
        Assert.Equal(0, cf.Calc_消費税(20240105, 1000, cls_PelnotraCommonFunction.税込区分.外消費税))
        Assert.Equal({"Class_ICF:Get_税率()"}, titles)
    End Sub

End Class
