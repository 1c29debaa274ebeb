Imports MySql.Data.MySqlClient

Public Class OracleMySqlTests
    Private ReadOnly Db As New OracleMySql()

    Private Function Params() As OracleMySql.DBParameters
        Return New OracleMySql.DBParameters With {.DBServer = MySqlServer, .DBName = DBName, .DBUserName = DBUser, .DBUserPwd = DBPwd}
    End Function

    <Fact>
    Public Sub GetConnString_BuildsPooledString()
        ' The password holds ';', '=' and a quote; reading it back intact shows it is escaped in
        ' the connection string.
        Dim cs As New MySqlConnectionStringBuilder(Db.GetConnString("srv", "db", "usr", "p;w=d'", 7, 9))
        Assert.Equal("srv", cs.Server)
        Assert.Equal("db", cs.Database)
        Assert.Equal("usr", cs.UserID)
        Assert.Equal("p;w=d'", cs.Password)
        Assert.Equal(7UI, cs.MaximumPoolSize)
        Assert.Equal(9UI, cs.ConnectionTimeout)
        ' Without explicit values, a string built from DBParameters gets a pool of 200 and a
        ' 60-second timeout.
        Dim fromParams As New MySqlConnectionStringBuilder(Db.GetConnString(Params()))
        Assert.Equal(200UI, fromParams.MaximumPoolSize)
        Assert.Equal(60UI, fromParams.ConnectionTimeout)
    End Sub

    <Fact>
    Public Sub GetConnString_BlankNamesThrow()
        ' Whitespace, Nothing and empty names are each rejected, with the argument's name in
        ' ParamName.
        Assert.Equal("DBServer", Assert.Throws(Of ArgumentException)(Function() Db.GetConnString(" ", "db", "usr", "pwd")).ParamName)
        Assert.Equal("DBName", Assert.Throws(Of ArgumentException)(Function() Db.GetConnString("srv", Nothing, "usr", "pwd")).ParamName)
        Assert.Equal("DBUserName", Assert.Throws(Of ArgumentException)(Function() Db.GetConnString("srv", "db", "", "pwd")).ParamName)
    End Sub

    <Fact>
    Public Sub OpenDBConn_OpensEachWay()
        ' The third overload takes two numbers after the DBParameters and must still open.
        Using c1 = Db.OpenDBConn(Db.GetConnString(Params())), c2 = Db.OpenDBConn(MySqlServer, DBName, DBUser, DBPwd), c3 = Db.OpenDBConn(Params(), 5, 10)
            Assert.Equal(ConnectionState.Open, c1.State)
            Assert.Equal(ConnectionState.Open, c2.State)
            Assert.Equal(ConnectionState.Open, c3.State)
        End Using
    End Sub

    <Fact>
    Public Sub ExecuteNonQuery_ReturnsRowsAndReopensClosedConnection()
        Using conn = Db.OpenDBConn(Params())
            Db.ExecuteNonQuery("DROP TABLE IF EXISTS y_rows", conn)
            Db.ExecuteNonQuery("CREATE TABLE y_rows (id INT PRIMARY KEY, name VARCHAR(20))", conn)
            ' A two-row insert reports 2.
            Assert.Equal(2, Db.ExecuteNonQuery("INSERT INTO y_rows VALUES (1, 'a'), (2, 'b')", conn))
            conn.Close()
            ' The method reopens a closed connection and leaves it open.
            Assert.Equal(1, Db.ExecuteNonQuery("UPDATE y_rows SET name = 'c' WHERE id = 2", conn))
            Assert.Equal(ConnectionState.Open, conn.State)
        End Using
    End Sub

    <Fact>
    Public Sub ExecuteScalar_ReturnsFirstValue()
        Using conn = Db.OpenDBConn(Params())
            ' CONCAT with a number yields a string.
            Assert.Equal(Of Object)("jalrelor-7", Db.ExecuteScalar("SELECT CONCAT('jalrelor-', 7)", conn))
        End Using
    End Sub

    <Fact>
    Public Sub GetDataTable_ReadsRowsAndSetsPrimaryKey()
        Using conn = Db.OpenDBConn(Params())
            Db.ExecuteNonQuery("DROP TABLE IF EXISTS y_table", conn)
            Db.ExecuteNonQuery("CREATE TABLE y_table (id INT PRIMARY KEY, name VARCHAR(20))", conn)
            Db.ExecuteNonQuery("INSERT INTO y_table VALUES (1, 'one'), (2, 'two')", conn)
            ' The key name enables Rows.Find by id; without it PrimaryKey is empty.
            Dim dt = Db.GetDataTable("SELECT id, name FROM y_table ORDER BY id", conn, "id")
            Assert.Equal(2, dt.Rows.Count)
            Assert.Equal(Of Object)("two", dt.Rows.Find(2)("name"))
            Assert.Equal("id", dt.PrimaryKey.Single().ColumnName)
            Assert.Empty(Db.GetDataTable("SELECT id FROM y_table", conn).PrimaryKey)
        End Using
    End Sub
End Class
