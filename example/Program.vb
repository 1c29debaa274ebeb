' JalreLor's example: each of the three classes creates a table, inserts two rows and reads them
' back (OleDBArc on a file in a temporary folder); MSSQLServer also calls a stored procedure.
' Settings come from the environment (JALRELOR_MYSQL_SERVER, JALRELOR_DB_NAME, JALRELOR_DB_USER,
' JALRELOR_DB_PWD, JALRELOR_TDS_PORT), with defaults for the servers that stubs/start starts.
Module Program
    ''' <summary>
    ''' An empty variable counts as unset, so a JALRELOR_TDS_PORT set to "" still gives "14330".
    ''' </summary>
    Function Setting(ByVal Name As String, ByVal DefaultValue As String) As String
        Dim value As String = Environment.GetEnvironmentVariable(Name)
        Return If(String.IsNullOrEmpty(value), DefaultValue, value)
    End Function

    Sub Print(ByVal Title As String, ByVal dt As DataTable)
        For Each row As DataRow In dt.Rows
            ' Every row must have columns named id and name. A query without them makes the
            ' DataRow indexer throw.
            Console.WriteLine("{0}: {1} {2}", Title, row("id"), row("name"))
        Next
    End Sub

    Sub Main()
        Dim dbName = Setting("JALRELOR_DB_NAME", "jalrelor"), user = Setting("JALRELOR_DB_USER", "jalrelor"), pwd = Setting("JALRELOR_DB_PWD", "jalrelor")

        Dim mySql As New OracleMySql()
        Using conn = mySql.OpenDBConn(Setting("JALRELOR_MYSQL_SERVER", "localhost"), dbName, user, pwd)
            ' Dropping the table first lets the example run again against a server that kept the
            ' table from an earlier run.
            mySql.ExecuteNonQuery("DROP TABLE IF EXISTS example_items", conn)
            mySql.ExecuteNonQuery("CREATE TABLE example_items (id INT PRIMARY KEY, name VARCHAR(20))", conn)
            mySql.ExecuteNonQuery("INSERT INTO example_items VALUES (1, 'first'), (2, 'second')", conn)
            Print("OracleMySql", mySql.GetDataTable("SELECT id, name FROM example_items ORDER BY id", conn, "id"))
        End Using

        ' CreateTempSubdirectory makes a new, uniquely named folder on each run, so no table from
        ' an earlier run is there to drop, unlike on the two servers.
        Dim connString = OleDBArc.GetConnString(IO.Path.Combine(IO.Directory.CreateTempSubdirectory("jalrelor").FullName, "example.mdb"))
        OleDBArc.ExecuteNonQuery("CREATE TABLE example_items (id INTEGER PRIMARY KEY, name VARCHAR(20))", connString)
        ' Jet SQL takes one row per INSERT ... VALUES, so the two rows go in as two commands.
        OleDBArc.ExecuteInsertCommand("INSERT INTO example_items VALUES (1, 'first')", connString)
        OleDBArc.ExecuteInsertCommand("INSERT INTO example_items VALUES (2, 'second')", connString)
        Print("OleDBArc", OleDBArc.GetDataTable("SELECT id, name FROM example_items ORDER BY id", connString))

        Dim sqlServer As New MSSQLServer()
        Using conn = sqlServer.OpenDBConn("127.0.0.1," & Setting("JALRELOR_TDS_PORT", "14330"), dbName, user, pwd)
            sqlServer.ExecuteNonQuery("DROP TABLE IF EXISTS example_items", conn)
            sqlServer.ExecuteNonQuery("CREATE TABLE example_items (id INT PRIMARY KEY, name VARCHAR(20))", conn)
            sqlServer.ExecuteNonQuery("INSERT INTO example_items VALUES (1, 'first'), (2, 'second')", conn)
            Print("MSSQLServer", sqlServer.GetDataTable("SELECT id, name FROM example_items ORDER BY id", conn, "id"))
            ' The procedure is MariaDB's, as the stand-in in stubs/SqlServer hands calls on to MariaDB.
            sqlServer.ExecuteNonQuery("DROP PROCEDURE IF EXISTS example_add", conn)
            ' Each call adds one row with the next id. After the table is dropped and rows 1 and 2
            ' are inserted, calling it with "third" inserts row 3 and sets pid to 3.
            sqlServer.ExecuteNonQuery("CREATE PROCEDURE example_add(IN pname VARCHAR(20), OUT pid INT) BEGIN INSERT INTO example_items SELECT MAX(id) + 1, pname FROM example_items; SET pid = (SELECT MAX(id) FROM example_items); END", conn)
            Dim sp As New MSSQLServer.StoredProcedureProperty("example_add", Nothing, "@pid")
            ' Names and values pair up by position: pname gets "third" and pid gets 0.
            sp.ParametersName = {"pname", "pid"}
            sp.ParametersValue = {"third", 0}
            sqlServer.ExecStoredProcedure(sp, conn)
            Console.WriteLine("MSSQLServer: example_add gave id {0}", sp.IDFieldValue)
        End Using
    End Sub
End Module
