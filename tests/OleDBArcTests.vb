''' <summary>
''' Runs OleDBArc's shared methods against a Jet database at test.mdb in a fresh temporary folder
''' per test: the constructor creates table items with three rows through a connection string, and
''' Dispose deletes the folder with everything in it. Several tests call a method once with
''' ConnString and once with an open OleDbConnection, then check the result and whether that
''' connection was left open or closed. Rows 1, 2, 3 with qty 10, 30, 20 in groups a, a, b feed the
''' counts, maxima and gaps asserted below.
''' </summary>
Public Class OleDBArcTests
    Implements IDisposable

    Private ReadOnly Folder As String = IO.Directory.CreateTempSubdirectory("jalrelor").FullName
    Private ReadOnly DataSource As String = IO.Path.Combine(Folder, "test.mdb")
    Private ReadOnly ConnString As String = OleDBArc.GetConnString(DataSource)

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from a new folder holding
    ''' the same three rows.
    ''' </summary>
    Public Sub New()
        OleDBArc.ExecuteNonQuery("CREATE TABLE items (id INTEGER PRIMARY KEY, name TEXT, grp TEXT, qty INTEGER)", ConnString)
        OleDBArc.ExecuteNonQuery("INSERT INTO items VALUES (1, 'one', 'a', 10), (2, 'two', 'a', 30), (3, 'three', 'b', 20)", ConnString)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(Folder, True)
    End Sub

    <Fact>
    Public Sub GetConnString_BuildsOleDbStringAndRejectsBlankSource()
        ' The source is trimmed, and the default provider and Persist Security Info are added; a
        ' third argument is appended after them.
        Assert.Equal("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=db.mdb;Persist Security Info=True", OleDBArc.GetConnString(" db.mdb "))
        Assert.Equal("Provider=VFPOLEDB.1;Data Source=db.dbf;Persist Security Info=True;Mode=Read", OleDBArc.GetConnString("db.dbf", OleDBArc.Provider_FoxPro, "Mode=Read"))
        Assert.Equal("DataSource", Assert.Throws(Of ArgumentException)(Function() OleDBArc.GetConnString(" ")).ParamName)
        ' A Nothing source is rejected even when a provider is given.
        Assert.Throws(Of ArgumentException)(Function() OleDBArc.OpenDBConn(Nothing, OleDBArc.Provider_MSAce12))
    End Sub

    <Fact>
    Public Sub OpenDBConn_OpensEachWay()
        Using c1 = OleDBArc.OpenDBConn(ConnString), c2 = OleDBArc.OpenDBConn(DataSource, OleDBArc.Provider_MSAce12)
            Assert.Equal(ConnectionState.Open, c1.State)
            Assert.Equal(ConnectionState.Open, c2.State)
        End Using
    End Sub

    <Fact>
    Public Sub ExecuteNonQuery_ReturnsRowsAffected()
        ' Counts come back as Long; group a holds two rows.
        Assert.Equal(2L, OleDBArc.ExecuteNonQuery("UPDATE items SET qty = 0 WHERE grp = 'a'", ConnString))
        Using conn = OleDBArc.OpenDBConn(ConnString)
            Assert.Equal(1L, OleDBArc.ExecuteNonQuery("DELETE FROM items WHERE id = 3", conn))
        End Using
    End Sub

    <Fact>
    Public Sub ExecuteReader_ClosesConnectionUnlessToldOtherwise()
        Dim conn = OleDBArc.OpenDBConn(ConnString)
        ' With an explicit behavior the connection stays open after the reader is disposed; the
        ' default call below closes it.
        Using reader = OleDBArc.ExecuteReader("SELECT name FROM items ORDER BY id", conn, CommandBehavior.SingleResult)
            Assert.True(reader.Read())
            Assert.Equal("one", reader.GetString(0))
        End Using
        Assert.Equal(ConnectionState.Open, conn.State)
        Using reader = OleDBArc.ExecuteReader("SELECT name FROM items ORDER BY id", conn)
            Dim names As New List(Of String)
            While reader.Read()
                names.Add(CStr(reader("name")))
            End While
            Assert.Equal({"one", "two", "three"}, names)
        End Using
        Assert.Equal(ConnectionState.Closed, conn.State)
    End Sub

    <Fact>
    Public Sub ExecuteScalar_ReturnsFirstValue()
        ' COUNT(*) comes back as Long 3.
        Assert.Equal(Of Object)(3L, OleDBArc.ExecuteScalar("SELECT COUNT(*) FROM items", ConnString))
        Using conn = OleDBArc.OpenDBConn(ConnString)
            Assert.Equal(Of Object)("two", OleDBArc.ExecuteScalar("SELECT name FROM items WHERE id = 2", conn))
            Assert.Null(OleDBArc.ExecuteScalar("SELECT name FROM items WHERE id = 9", conn))
        End Using
    End Sub

    <Fact>
    Public Sub GetDataTable_NamesTableAndSetsPrimaryKey()
        ' The third argument names the table, and the fourth sets the key that Rows.Find uses.
        Dim dt = OleDBArc.GetDataTable("SELECT id, name FROM items", ConnString, "Items", "id")
        Assert.Equal("Items", dt.TableName)
        Assert.Equal(3, dt.Rows.Count)
        Assert.Equal(Of Object)("three", dt.Rows.Find(3L)("name"))
        Using conn = OleDBArc.OpenDBConn(ConnString)
            ' Without a key argument, no primary key is set.
            Assert.Empty(OleDBArc.GetDataTable("SELECT id FROM items", conn).PrimaryKey)
        End Using
    End Sub

    <Fact>
    Public Sub GetID_ReturnsFirstGap()
        Using conn = OleDBArc.OpenDBConn(ConnString)
            OleDBArc.ExecuteNonQuery("INSERT INTO items (id) VALUES (5)", conn)
            ' With 1, 2, 3 and 5 the gap is 4, and the caller's connection stays open.
            Assert.Equal(4, OleDBArc.GetID(conn, "items", "id"))
            Assert.Equal(ConnectionState.Open, conn.State)
            OleDBArc.ExecuteNonQuery("DELETE FROM items WHERE id IN (1, 5)", conn)
            ' Deleting 1 and 5 leaves 2 and 3, so the first free id is 1; an empty table also
            ' gives 1.
            Assert.Equal(1, OleDBArc.GetID(conn, "items", "id"))
            OleDBArc.ExecuteNonQuery("DELETE FROM items", conn)
            Assert.Equal(1, OleDBArc.GetID(conn, "items", "id"))
        End Using
    End Sub

    <Fact>
    Public Sub InsertUpdateDeleteCommands_RunAndRejectBlankText()
        OleDBArc.ExecuteInsertCommand("INSERT INTO items (id, name) VALUES (4, 'four')", ConnString)
        OleDBArc.ExecuteUpdateCommand("UPDATE items SET name = 'FOUR' WHERE id = 4", ConnString)
        Assert.Equal(Of Object)("FOUR", OleDBArc.ExecuteScalar("SELECT name FROM items WHERE id = 4", ConnString))
        OleDBArc.ExecuteDeleteCommand("DELETE FROM items WHERE id = 4", ConnString)
        Assert.Equal(Of Object)(3L, OleDBArc.ExecuteScalar("SELECT COUNT(*) FROM items", ConnString))
        Using conn = OleDBArc.OpenDBConn(ConnString)
            ' Command text that is whitespace, Nothing or empty raises ArgumentException.
            Assert.Throws(Of ArgumentException)(Sub() OleDBArc.ExecuteInsertCommand(" ", conn))
            Assert.Throws(Of ArgumentException)(Sub() OleDBArc.ExecuteUpdateCommand(Nothing, conn))
            Assert.Throws(Of ArgumentException)(Sub() OleDBArc.ExecuteDeleteCommand("", conn))
        End Using
    End Sub

    <Fact>
    Public Sub GetMaxValue_FiltersByParameterAndGivesZeroForNoRow()
        ' The largest qty in group a is max(10, 30) = 30.
        Assert.Equal(30L, OleDBArc.GetMaxValue("items", "qty", "grp", "a", ConnString))
        Using conn = OleDBArc.OpenDBConn(ConnString)
            ' A group with no rows, or a Nothing filter value, gives 0.
            Assert.Equal(0L, OleDBArc.GetMaxValue("items", "qty", "grp", "z", conn))
            Assert.Equal(0L, OleDBArc.GetMaxValue("items", "qty", "grp", Nothing, conn))
        End Using
    End Sub

    <Fact>
    Public Sub GetItem_ReturnsFirstRowOrNothing()
        ' The reader comes back already on its first row, so the value is read without calling
        ' Read.
        Using reader = OleDBArc.GetItem("SELECT name FROM items WHERE grp = 'a' ORDER BY id", ConnString)
            Assert.Equal(Of Object)("one", reader("name"))
        End Using
        Dim conn = OleDBArc.OpenDBConn(ConnString)
        ' No row gives Nothing, and the passed connection ends up closed.
        Assert.Null(OleDBArc.GetItem("SELECT name FROM items WHERE id = 9", conn))
        Assert.Equal(ConnectionState.Closed, conn.State)
        Assert.Throws(Of ArgumentException)(Function() OleDBArc.GetItem(" ", conn))
    End Sub
End Class
