Imports System.Data.SqlClient

Public Class MSSQLServerTests
    ''' <summary>
    ''' xUnit creates a new instance of the test class for each test, so this field is rebuilt every
    ''' time and holds no state between tests.
    ''' </summary>
    Private ReadOnly Db As New MSSQLServer()

    ''' <summary>
    ''' A given Pwd replaces the configured password, which lets VerConnection be tried with a wrong
    ''' one; Nothing keeps DBPwd through If(Pwd, DBPwd).
    ''' </summary>
    Private Function Params(Optional ByVal Pwd As String = Nothing) As MSSQLServer.DBParameters
        Return New MSSQLServer.DBParameters With {.DBServer = SqlServerInstance, .DBName = DBName, .DBUserName = DBUser, .DBUserPwd = If(Pwd, DBPwd)}
    End Function

    ''' <summary>An open connection with a fresh table of that name (id, name, qty) holding ids 1, 2, 3 and 5.</summary>
    Private Function OpenWithItems(ByVal Table As String) As SqlConnection
        ' The connection is returned still open, so the caller owns it and must dispose it, as
        ' each test does with Using.
        Dim conn = Db.OpenDBConn(Params())
        ' Dropping first makes each run start from the same four rows, even if an earlier run left
        ' the table behind.
        Db.ExecuteNonQuery("DROP TABLE IF EXISTS " & Table, conn)
        Db.ExecuteNonQuery("CREATE TABLE " & Table & " (id INT NOT NULL, name VARCHAR(20), qty INT, PRIMARY KEY (id))", conn)
        ' Id 4 is absent, which gives GetID a gap to find: with 1, 2, 3 and 5 the first free id is
        ' 4.
        Db.ExecuteNonQuery("INSERT INTO " & Table & " VALUES (1, 'one', 10), (2, 'two', 20), (3, 'three', 30), (5, 'five', 50)", conn)
        Return conn
    End Function

    <Fact>
    Public Sub GetConnString_LogsMaskedPasswordAndReturnsRealOne()
        ' The six-argument overload takes server, database, user, password, max pool size and
        ' connect timeout; parsing the result with SqlConnectionStringBuilder checks each value
        ' whatever the key order.
        Dim cs As New SqlConnectionStringBuilder(Db.GetConnString("srv", "db", "usr", "s3cret-pw", 7, 9))
        Assert.Equal("srv", cs.DataSource)
        Assert.Equal("db", cs.InitialCatalog)
        Assert.Equal("s3cret-pw", cs.Password)
        Assert.Equal(7, cs.MaxPoolSize)
        Assert.Equal(9, cs.ConnectTimeout)
        ' Takes the last log line for this server, so lines from earlier runs don't interfere; the
        ' log must show the password masked while the returned string keeps it.
        Dim line = IO.File.ReadAllLines(IO.Path.Combine(AppContext.BaseDirectory, "TPCommon.log")).Last(Function(l) l.Contains("Data Source=srv"))
        Assert.Contains("Production Info DB Connection string:", line)
        Assert.Contains("Password=*****", line)
        Assert.DoesNotContain("s3cret-pw", line)
        ' A string built from DBParameters, with no pool size given, carries a max pool size of
        ' 200.
        Assert.Equal(200, New SqlConnectionStringBuilder(Db.GetConnString(Params())).MaxPoolSize)
    End Sub

    <Fact>
    Public Sub GetConnString_BlankNamesThrow()
        ' ParamName names the blank argument; empty, whitespace-only and Nothing each count as
        ' blank.
        Assert.Equal("DBServer", Assert.Throws(Of ArgumentException)(Function() Db.GetConnString("", "db", "usr", "pwd")).ParamName)
        Assert.Equal("DBName", Assert.Throws(Of ArgumentException)(Function() Db.GetConnString("srv", " ", "usr", "pwd")).ParamName)
        Assert.Equal("DBUserName", Assert.Throws(Of ArgumentException)(Function() Db.GetConnString("srv", "db", Nothing, "pwd")).ParamName)
    End Sub

    <Fact>
    Public Sub OpenDBConn_OpensEachWay()
        ' Covers three overloads: a connection string, four separate names, and a DBParameters
        ' object.
        Using c1 = Db.OpenDBConn(Db.GetConnString(Params())), c2 = Db.OpenDBConn(SqlServerInstance, DBName, DBUser, DBPwd), c3 = Db.OpenDBConn(Params())
            Assert.Equal(ConnectionState.Open, c1.State)
            Assert.Equal(ConnectionState.Open, c2.State)
            Assert.Equal(DBName, c3.Database)
        End Using
    End Sub

    <Fact>
    Public Sub VerConnection_TrueOnlyWhenItConnects()
        Assert.True(Db.VerConnection(Params()))
        ' A wrong password, or a user name of only whitespace, gives False rather than an
        ' exception.
        Assert.False(Db.VerConnection(Params("wrong-password")))
        Assert.False(Db.VerConnection(SqlServerInstance, DBName, " ", DBPwd))
    End Sub

    <Fact>
    Public Sub CreateCommandAndParameters_BuildRunnableCommand()
        ' The command gets its connection from the string, so the test closes that connection
        ' itself before the command is disposed.
        Using cmd = Db.CreateCommand("SELECT 40 + 2", Db.GetConnString(Params()), Timeout:=12)
            Assert.Equal(12, cmd.CommandTimeout)
            Assert.Equal(Of Object)(42, cmd.ExecuteScalar())
            cmd.Connection.Close()
        End Using
        Using conn = Db.OpenDBConn(Params()), cmd = Db.CreateCommand("m_proc", conn, CommandType.StoredProcedure)
            Assert.Equal(CommandType.StoredProcedure, cmd.CommandType)
            ' Without a Timeout argument the command timeout is 360.
            Assert.Equal(360, cmd.CommandTimeout)
            Dim typed = Db.CreateParameter("@name", DbType.AnsiString, 20)
            ' DbType.AnsiString maps to SqlDbType.VarChar.
            Assert.Equal(SqlDbType.VarChar, typed.SqlDbType)
            Assert.Equal(20, typed.Size)
            ' A name without '@' gets the prefix, and a second parameter of the same name does not
            ' replace the first: only @id, with value 1, remains.
            Db.AddParameter(cmd, Db.CreateParameter("id", 1))
            Db.AddParameter(cmd, Db.CreateParameter("@id", 2))
            Assert.Equal("@id", cmd.Parameters.Cast(Of SqlParameter).Single().ParameterName)
            Assert.Equal(Of Object)(1, cmd.Parameters("@id").Value)
        End Using
    End Sub

    <Fact>
    Public Sub ExecStoredProcedure_PassesValuesAndReadsOutputId()
        Using conn = OpenWithItems("m_sp")
            Db.ExecuteNonQuery("DROP PROCEDURE IF EXISTS m_sp_add", conn)
            Db.ExecuteNonQuery("CREATE PROCEDURE m_sp_add(IN pname VARCHAR(20), IN pqty INT, OUT pid BIGINT) " &
                               "BEGIN INSERT INTO m_sp SELECT MAX(id) + 1, pname, pqty FROM m_sp; SET pid = (SELECT MAX(id) FROM m_sp); SELECT pqty * 2; END", conn)
            ' The third argument names the output parameter whose value is copied into
            ' IDFieldValue after each call.
            Dim sp As New MSSQLServer.StoredProcedureProperty("m_sp_add", Nothing, "@pid")
            sp.ParametersName = {"pname", "pqty", "pid"}
            ' Names and values pair by position; the trailing 0L fills the output slot.
            sp.ParametersValue = {"six", 60, 0L}
            ' Scalar returns the procedure's SELECT of pqty * 2, so 60 * 2 = 120; the new row gets
            ' MAX(id) + 1 = 5 + 1 = 6.
            Assert.Equal(Of Object)(120L, Db.ExecStoredProcedure(sp, conn, MSSQLServer.ReturnValueType.Scalar))
            Assert.Equal(6L, sp.IDFieldValue)
            sp.ParametersValue = {"seven", 70, 0L}
            ' This overload opens its own connection from DBParameters, yet the row lands in the
            ' same table with id 7.
            Db.ExecStoredProcedure(sp, Params())
            Assert.Equal(7L, sp.IDFieldValue)
            Assert.Equal(Of Object)("seven", Db.ExecuteScalar("SELECT name FROM m_sp WHERE id = 7", conn))
            sp.ParametersValue = {"eight", 80, 0L}
            ' Reader hands back the open result, where 80 * 2 = 160; IDFieldValue is checked only
            ' after the reader is disposed.
            Using reader = DirectCast(Db.ExecStoredProcedure(sp, conn, MSSQLServer.ReturnValueType.Reader), IDataReader)
                Assert.True(reader.Read())
                Assert.Equal(Of Object)(160L, reader(0))
            End Using
            Assert.Equal(8L, sp.IDFieldValue)
            sp.ParametersValue = {"nine"}
            ' Three names but one value must fail; Assert.Throws requires exactly Exception, not a
            ' subclass.
            Assert.Throws(Of Exception)(Function() Db.ExecStoredProcedure(sp, conn))
        End Using
    End Sub

    <Fact>
    Public Sub ExecuteReader_ReadsRowsFromConnectionOrString()
        Using conn = OpenWithItems("m_reader"), reader = Db.ExecuteReader("SELECT name FROM m_reader ORDER BY id", conn)
            Assert.True(reader.Read())
            Assert.Equal("one", reader.GetString(0))
        End Using
        ' One pooled connection: each call must give it back, also when its query fails.
        Dim oneConn = Db.GetConnString(SqlServerInstance, DBName, DBUser, DBPwd, 1, 2)
        ' With max pool 1 and a 2-second connect timeout, a connection kept by this failing call
        ' would make the next call time out.
        Assert.Throws(Of SqlException)(Function() Db.ExecuteReader("SELECT id FROM m_missing", oneConn))
        ' Running the query twice needs the first reader's disposal to have freed the single
        ' pooled connection.
        For i = 1 To 2
            Using reader = Db.ExecuteReader("SELECT id, name FROM m_reader WHERE id = 5", oneConn)
                Assert.True(reader.Read())
                Assert.Equal(5, reader.GetInt32(0))
                Assert.False(reader.Read())
            End Using
        Next
    End Sub

    <Fact>
    Public Sub ExecuteScalar_ReturnsFirstValueOfItsType()
        Using conn = OpenWithItems("m_scalar")
            ' qty is INT, so the value comes back as Integer 30; SQL NULL gives DBNull.Value,
            ' while no row at all gives Nothing.
            Assert.Equal(Of Object)(30, Db.ExecuteScalar("SELECT qty FROM m_scalar WHERE name = 'three'", conn))
            Assert.Equal(Of Object)(DBNull.Value, Db.ExecuteScalar("SELECT NULL", conn))
            Assert.Null(Db.ExecuteScalar("SELECT qty FROM m_scalar WHERE id = 9", conn))
        End Using
    End Sub

    <Fact>
    Public Sub ExecuteNonQuery_ReturnsRowsAndReopensClosedConnection()
        Using conn = OpenWithItems("m_rows")
            Assert.Equal(2, Db.ExecuteNonQuery("UPDATE m_rows SET qty = 0 WHERE id < 3", conn))
            conn.Close()
            ' After Close the method reopens the connection itself and leaves it open.
            Assert.Equal(1, Db.ExecuteNonQuery("DELETE FROM m_rows WHERE id = 5", conn))
            Assert.Equal(ConnectionState.Open, conn.State)
            ' Errors from the server come out as SqlException.
            Assert.Throws(Of SqlException)(Function() Db.ExecuteNonQuery("DELETE FROM m_missing", conn))
        End Using
    End Sub

    <Fact>
    Public Sub GetDataTable_SetsOneOrSeveralKeyColumnsInOrder()
        Using conn = OpenWithItems("m_table")
            ' A single key name sets the primary key, which lets Rows.Find look up id 5.
            Dim dt = Db.GetDataTable("SELECT id, name, qty FROM m_table ORDER BY id", conn, "id")
            Assert.Equal(4, dt.Rows.Count)
            Assert.Equal(Of Object)("five", dt.Rows.Find(5)("name"))
            ' An array sets a compound key in the given order, qty before id, not in select order.
            Dim keyed = Db.GetDataTable("SELECT id, name, qty FROM m_table", conn, {"qty", "id"})
            Assert.Equal({"qty", "id"}, keyed.PrimaryKey.Select(Function(c) c.ColumnName))
        End Using
    End Sub

    <Fact>
    Public Sub Schemas_GiveColumnsWithoutRows()
        Using conn = OpenWithItems("m_schema")
            ' Both schema calls return typed columns but no rows: INT becomes Integer, and the
            ' table form gives all three columns.
            Dim fromQuery = Db.GetDataTableSchema("SELECT id, name FROM m_schema", conn)
            Assert.Equal({"id", "name"}, fromQuery.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
            Assert.Equal(GetType(Integer), fromQuery.Columns("id").DataType)
            Dim fromTable = Db.GetTableSchema(conn, "m_schema")
            Assert.Equal(3, fromTable.Columns.Count)
            Assert.Empty(fromQuery.Rows)
            Assert.Empty(fromTable.Rows)
        End Using
    End Sub

    <Fact>
    Public Sub GetHashTable_MapsKeysOfTheirTypeToValues()
        Using conn = OpenWithItems("m_hash")
            Dim ht = Db.GetHashTable("SELECT id, name FROM m_hash", "id", "name", conn)
            Assert.Equal(4, ht.Count)
            ' Keys keep the column's type: id is INT, so Integer 2 finds 'two', while Long 2L is a
            ' different boxed key and finds nothing.
            Assert.Equal(Of Object)("two", ht(2))
            Assert.Null(ht(2L))
            ' The caller's connection stays open after the call.
            Assert.Equal(ConnectionState.Open, conn.State)
        End Using
    End Sub

    <Fact>
    Public Sub GetID_ReturnsFirstGap()
        Using conn = OpenWithItems("m_ids")
            ' With ids 1, 2, 3 and 5 the lowest unused id is 4.
            Assert.Equal(4, Db.GetID(conn, "m_ids", "id"))
            Db.ExecuteNonQuery("DELETE FROM m_ids WHERE id = 1", conn)
            ' Once 1 is deleted, the gap at the bottom comes first: 1.
            Assert.Equal(1, Db.GetID(conn, "m_ids", "id"))
            Db.ExecuteNonQuery("DELETE FROM m_ids", conn)
            ' An empty table also gives 1.
            Assert.Equal(1, Db.GetID(conn, "m_ids", "id"))
        End Using
    End Sub
End Class
