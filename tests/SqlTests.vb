Imports System.Data.SqlClient
Imports SqlServerStandIn
Imports Xunit
Imports DR = Reporting.DiagnosticReport
Imports TX = DataAccess.SqlScripts
Imports UT = DataAccess.Utilities

''' <summary>The database server stand-in on the host stand-in's port, with a small schema.</summary>
Public Class SqlServerFixture
    Implements IDisposable

    ''' <summary>
    ''' Shared by every SqlTests test; FillsReopenALostConnection stops and restarts it, so later
    ''' tests meet a restarted server.
    ''' </summary>
    Public ReadOnly Server As New TdsServer()
    ''' <summary>
    ''' Every connection in these tests is built from its ConnectionString, directly or through
    ''' login.
    ''' </summary>
    Public ReadOnly Host As New Act.Framework.ActFramework()

    ''' <summary>
    ''' Built once for the SqlTests class, so this schema and any tables tests add stay for the
    ''' whole class.
    ''' </summary>
    Public Sub New()
        ' Pooled connections to an earlier class's server are gone with it.
        SqlConnection.ClearAllPools()
        Server.Start()
        Host.LogOn("sample.dat", "Chris", "chris")
        ' Pen gets no explicit ID, yet tests read it with WHERE ID = 1.
        Using connection As New SqlConnection(Host.ConnectionString)
            connection.Open()
            ' The communications table gets no primary key, which ChangeScriptsAreEmptyWithoutAKey
            ' relies on.
            For Each sql As String In {
                "CREATE TABLE Items (ID INTEGER PRIMARY KEY, Name NVARCHAR(50))",
                "INSERT INTO Items (Name) VALUES ('Pen')",
                "CREATE VIEW ItemNames AS SELECT Name FROM Items",
                "CREATE TABLE PRIRALINAddInCommunicationsExt (CommID INTEGER, Subject NVARCHAR(50))",
                "INSERT INTO information_schema.parameters VALUES ('dbo.spPRIRALIN_UpdateCommExt', '@Subject', 1)"}
                Call New SqlCommand(sql, connection).ExecuteNonQuery()
            Next
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
    End Sub
End Class

''' <summary>
''' Every test instance gets the same fixture, so DrNotes and UtNotes must each be created by one
''' test only.
''' </summary>
Public Class SqlTests
    Implements IClassFixture(Of SqlServerFixture)

    Private ReadOnly db As SqlServerFixture
    ''' <summary>
    ''' Server, database, user and password for the methods that open their own connections; the two
    ''' script builders take them in different orders.
    ''' </summary>
    Private ReadOnly login As SqlConnectionStringBuilder

    Public Sub New(ByVal fixture As SqlServerFixture)
        db = fixture
        login = New SqlConnectionStringBuilder(fixture.Host.ConnectionString)
    End Sub

    Private Function Open() As SqlConnection
        Dim connection As New SqlConnection(db.Host.ConnectionString)
        connection.Open()
        Return connection
    End Function

    ''' <summary>The local ports of the client links to the server stand-in that are open now (pooled ones are closed first).</summary>
    Private Function OpenLinks() As Integer()
        ' Closes idle pooled links first, so a connection a method closed but the pool kept is not
        ' counted as left open.
        SqlConnection.ClearAllPools()
        Return (From c In Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections()
                Where c.RemoteEndPoint.Port = db.Server.Port AndAlso c.State = Net.NetworkInformation.TcpState.Established
                Select c.LocalEndPoint.Port).ToArray()
    End Function

    <Fact>
    Public Sub DiagnosticReportRunsAndFills()
        Dim conn As SqlConnection = Open()
        ' Opens its own connection from the login parts; the table it makes is then visible to the
        ' insert on conn.
        DR.ExecuteWithReconnect("CREATE TABLE DrNotes (Text NVARCHAR(20))", login.DataSource, login.InitialCatalog, login.UserID, login.Password)
        Assert.Equal(1, DR.ExecuteCommandWithLogging("INSERT INTO DrNotes VALUES ('a')", conn))
        Assert.Equal(2, DR.ExecuteWithReconnect("INSERT INTO DrNotes VALUES ('b'), ('c')", login.DataSource, login.InitialCatalog, login.UserID, login.Password))
        Assert.Equal("Pen", DR.FillDataTable(conn, "SELECT Name FROM Items WHERE ID = 1").Rows(0)(0))
        ' Three rows, one via conn and two via the reconnecting call, show both paths reach the
        ' same database.
        Assert.Equal(3, DR.FillDataTableWithReconnect("SELECT * FROM DrNotes", login.DataSource, login.InitialCatalog, login.UserID, login.Password).Rows.Count)
        Assert.Equal({"a", "b", "c"}, DR.GetFirstColumnValues(conn, "SELECT Text FROM DrNotes ORDER BY Text"))
        ' A NULL first column comes back as an empty string, not Nothing.
        Assert.Equal({""}, DR.GetFirstColumnValues(conn, "SELECT NULL"))
    End Sub

    <Fact>
    Public Sub UtilitiesRunAndFill()
        Dim conn As SqlConnection = Open()
        UT.ExecuteNonQueryWithReconnect("CREATE TABLE UtNotes (Text NVARCHAR(20))", login.DataSource, login.InitialCatalog, login.UserID, login.Password)
        ' ' a ' is stored with its spaces, yet ExecuteQueryToArray returns 'a', so it trims each
        ' value.
        Assert.Equal(1, UT.ExecuteNonQueryWithRetry("INSERT INTO UtNotes VALUES (' a ')", conn))
        Assert.Equal(2, UT.ExecuteNonQueryWithReconnect("INSERT INTO UtNotes VALUES ('b'), ('c')", login.DataSource, login.InitialCatalog, login.UserID, login.Password))
        Assert.Equal("Pen", UT.FillTableWithRetry(conn, "SELECT Name FROM Items WHERE ID = 1").Rows(0)(0))
        Assert.Equal(3, UT.FillTableWithReconnect("SELECT * FROM UtNotes", login.DataSource, login.InitialCatalog, login.UserID, login.Password).Rows.Count)
        Assert.Equal({"a", "b", "c"}, UT.ExecuteQueryToArray(conn, "SELECT Text FROM UtNotes ORDER BY Text"))
    End Sub

    <Fact>
    Public Sub ListsSchema()
        Dim conn As SqlConnection = Open()
        ' Only Subject here, nothing from the strict fetch, and FetchRowValues gives both
        ' communications columns in table order.
        Assert.Equal({"Subject"}, DR.FetchColumnValues(conn, True))
        Assert.Empty(DR.FetchColumnValuesStrict(conn))
        Assert.Equal({"CommID", "Subject"}, DR.FetchRowValues(conn))
        Assert.Contains("Items", TX.GetTables(conn, True))
        ' With this schema the flag changes nothing, and FetchFirstColumnWithOptions gives tables
        ' by default and views with True.
        Assert.Equal(TX.GetTables(conn, True), TX.GetTables(conn, False))
        Assert.Equal(TX.GetTables(conn, True), TX.FetchFirstColumnWithOptions(conn))
        Assert.Equal({"ItemNames"}, TX.GetViews(conn))
        Assert.Equal({"ItemNames"}, TX.FetchFirstColumnWithOptions(conn, True))
    End Sub

    <Fact>
    Public Sub BuildsChangeScripts()
        Dim items As DataTable = DR.FillDataTable(Open(), "SELECT ID, Name FROM Items WHERE ID = 1")
        Dim added As DataRow = items.NewRow()
        added("Name") = "Say ""hi"""
        ' No original row means an INSERT that leaves out ID, the key named last, with
        ' double-quoted names and values and embedded quotes doubled.
        Assert.Equal("INSERT INTO Items (""Name"") VALUES (""Say """"hi"""""")", DR.BuildChangeScript("Items", Nothing, added, login.DataSource, login.UserID, login.Password, login.InitialCatalog, "ID"))
        Dim changed As DataRow = items.NewRow()
        changed.ItemArray = items.Rows(0).ItemArray
        changed("Name") = "Pencil"
        ' Only the changed column is set; the WHERE uses the key with its value quoted like text.
        Assert.Equal("UPDATE Items SET ""Name""=""Pencil"" WHERE ""ID""=""1""", DR.BuildChangeScript("Items", items.Rows(0), changed, login.DataSource, login.UserID, login.Password, login.InitialCatalog))
        ' The same change in lower-case keywords, bare names and single-quoted values; the
        ' database comes before the server here.
        Assert.Equal("update Items set Name='Pencil' where ID='1'", TX.BuildSqlUpdateScript("Items", items.Rows(0), changed, login.InitialCatalog, login.DataSource, login.UserID, login.Password))
    End Sub

    <Fact>
    Public Sub ChangeScriptsAreEmptyWithoutAKey()
        ' A change in a table without a primary key (no WHERE to write) gives no script.
        Dim comms As DataTable = DR.FillDataTable(Open(), "SELECT CommID, Subject FROM PRIRALINAddInCommunicationsExt")
        Dim original As DataRow = comms.Rows.Add(1, "Old")
        Dim changed As DataRow = comms.NewRow()
        ' Same CommID, new Subject: there is a change, and only the missing key stops the script.
        changed.ItemArray = {1, "New"}
        Assert.Equal("", DR.BuildChangeScript("PRIRALINAddInCommunicationsExt", original, changed, login.DataSource, login.UserID, login.Password, login.InitialCatalog))
        Assert.Equal("", TX.BuildSqlUpdateScript("PRIRALINAddInCommunicationsExt", original, changed, login.InitialCatalog, login.DataSource, login.UserID, login.Password))
    End Sub

    <Fact>
    Public Sub FindsTheStatementEnd()
        ' The end is the terminator's offset in the text: line feeds count, and a terminator at the start gives 0.
        Dim findEnd As Reflection.MethodInfo = GetType(TX).GetNestedType("LineParser", Reflection.BindingFlags.NonPublic).GetMethod("FindStatementEnd")
        ' Read at run time rather than written here, so the offsets hold whatever text
        ' DecryptString returns.
        Dim terminator As String = CryptoSupport.CryptoHelper.DecryptString(33236)
        ' a, b, LF, c, d, LF take offsets 0 to 5, so from 0 the terminator is found at 6.
        Assert.Equal(6, findEnd.Invoke(Nothing, New Object() {0, "ab" & vbLf & "cd" & vbLf & terminator, False}))
        Assert.Equal(0, findEnd.Invoke(Nothing, New Object() {0, terminator, False}))
    End Sub

    ''' <summary>
    ''' Missing is never created, so every try fails and the test waits through all the pauses.
    ''' </summary>
    <Fact>
    Public Sub ExecuteCommandGivesUpOnAFailingStatement()
        ' Ten tries with pauses of up to half a second, then 0 instead of an exception.
        Assert.Equal(0, DR.ExecuteCommandWithLogging("INSERT INTO Missing VALUES (1)", Open()))
    End Sub

    <Fact>
    Public Sub FailingStatements()
        Dim conn As SqlConnection = Open()
        ' A syntax error (102) gives an empty table named SysErrorTable; other errors throw with the SQL error inside.
        Assert.Equal("SysErrorTable", DR.FillDataTable(conn, "SELEC Name FROM Items").TableName)
        ' 208 is SQL Server's invalid object name error, which FillDataTable wraps as the
        ' InnerException of a plain Exception.
        Assert.Equal(208, Assert.IsType(Of SqlException)(Assert.Throws(Of Exception)(Function() DR.FillDataTable(conn, "SELECT * FROM Missing")).InnerException).Number)
        ' FillTableWithRetry instead throws a plain Exception whose message is the failed SQL
        ' text.
        Assert.Equal("SELECT * FROM Missing", Assert.Throws(Of Exception)(Function() UT.FillTableWithRetry(conn, "SELECT * FROM Missing")).Message)
        ' The reconnecting twins pass on an error that they neither wait for nor reconnect on, and
        ' close the connection that they opened for it.
        Dim links() As Integer = OpenLinks()
        ' The snapshot above already holds links from Open and earlier tests, so only links these
        ' calls leave behind would be new.
        Assert.Equal(208, Assert.Throws(Of SqlException)(Function() DR.ExecuteWithReconnect("DELETE FROM Missing", login.DataSource, login.InitialCatalog, login.UserID, login.Password)).Number)
        Assert.Throws(Of SqlException)(Function() DR.FillDataTableWithReconnect("SELECT * FROM Missing", login.DataSource, login.InitialCatalog, login.UserID, login.Password))
        Assert.Throws(Of SqlException)(Function() UT.ExecuteNonQueryWithReconnect("DELETE FROM Missing", login.DataSource, login.InitialCatalog, login.UserID, login.Password))
        Assert.Throws(Of SqlException)(Function() UT.FillTableWithReconnect("SELECT * FROM Missing", login.DataSource, login.InitialCatalog, login.UserID, login.Password))
        Assert.Empty(OpenLinks().Except(links))
    End Sub

    <Fact>
    Public Sub FillsReopenALostConnection()
        Dim conn As SqlConnection = Open()
        ' A second connection, so DR and UT each meet their own dropped link.
        Dim conn2 As SqlConnection = Open()
        ' The restart ends the links under conn and conn2, which the test keeps using.
        db.Server.Stop()
        db.Server.Start()
        SqlConnection.ClearAllPools()
        ' The call that meets the dropped connection fails; the next one rebuilds the connection
        ' (the test waits a bounded time, in case a reconnect loop does not end).
        Assert.True(Task.Run(
            Sub()
                Assert.Throws(Of Exception)(Function() DR.FillDataTable(conn, "SELECT Name FROM Items"))
                ' The same conn object works again, and the restarted server still holds Pen.
                Assert.Equal("Pen", DR.FillDataTable(conn, "SELECT Name FROM Items WHERE ID = 1").Rows(0)(0))
                Assert.Throws(Of Exception)(Function() UT.FillTableWithRetry(conn2, "SELECT Name FROM Items"))
                Assert.Equal("Pen", UT.FillTableWithRetry(conn2, "SELECT Name FROM Items WHERE ID = 1").Rows(0)(0))
            End Sub).Wait(20000))
    End Sub

    <Fact>
    Public Sub FillStopsWhenItCannotLogInAgain()
        ' A connection opened without Persist Security Info gives back no password, so every rebuilt
        ' connection fails to log in: the fill ends with its error instead of trying forever.
        Dim conn As New SqlConnection(New SqlConnectionStringBuilder(db.Host.ConnectionString) With {.PersistSecurityInfo = False}.ConnectionString)
        ' After this open SqlClient drops the password from conn.ConnectionString, as
        ' PersistSecurityInfo is False.
        conn.Open()
        conn.Close()
        ' The 20-second Wait turns an endless reconnect loop into a failed assertion instead of a
        ' hung run.
        Assert.True(Task.Run(Sub() Assert.Throws(Of Exception)(Function() DR.FillDataTable(conn, "SELECT Name FROM Items"))).Wait(20000))
    End Sub
End Class
