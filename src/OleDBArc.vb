Imports System.Data.OleDb


''' <summary>Wrapper class per facilitare l'interazione con Microsoft Access (per ora si occupa solo di questo, poi si vedrà)</summary>
Public Class OleDBArc
    ''' <summary>Provider Jolly per Fox Pro</summary>
    Public Const Provider_FoxPro As String = "VFPOLEDB.1"

    ''' <summary>Provider Jolly per MS Access antiche</summary>
    Public Const Provider_MSJet As String = "Microsoft.Jet.OLEDB.4.0"

    ''' <summary>Provider Jolly per MS Access recenti</summary>
    Public Const Provider_MSAce12 As String = "Microsoft.ACE.OLEDB.12.0"

    ''' <summary>Ritorna i parametri di connessione per una DB access</summary>
    Public Shared Function GetConnString(ByVal DataSource As String, _
                                         Optional ByVal Provider As String = Provider_MSJet, _
                                         Optional ByVal OptionalParam As String = Nothing) As String  'OptionalParam = qualcosa tipo Persist Security Info = true, ecc...

        ' Whitespace-only paths are rejected too, and the path is trimmed before it goes into the
        ' string.
        If (DataSource Is Nothing) OrElse (DataSource.Trim.Equals(String.Empty)) Then Throw New ArgumentException("Stringa nulla oppure vuota", "DataSource")

        'compongo la connection string di connessione
        Dim connString As String = "Provider=" & Provider & ";Data Source=" & DataSource.Trim & ";Persist Security Info=True"

        ' OptionalParam is appended raw after a semicolon, so it must already be in key=value
        ' form. With defaults, GetConnString("db.mdb") gives
        ' "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=db.mdb;Persist Security Info=True".
        If Not ((OptionalParam Is Nothing) OrElse (OptionalParam.Trim.Equals(String.Empty))) Then connString &= ";" & OptionalParam
        'esco
        Return connString
    End Function

    ''' <summary>Ritorna un altra dbconnection subito aperta e pronta all'uso per esempio l'istruzione using etc etc</summary>
    Public Shared Function OpenDBConn(ByVal DataSource As String, ByVal Provider As String, Optional ByVal OptionalParam As String = Nothing) As Data.OleDb.OleDbConnection
        ' The connection comes back open, and the caller must dispose it.
        Return OpenDBConn(GetConnString(DataSource, Provider, OptionalParam))
    End Function

    ''' <summary>Ritorna un altra dbconnection subito aperta e pronta all'uso per esempio l'istruzione using etc etc</summary>
    Public Shared Function OpenDBConn(ByVal ConnectionString As String) As Data.OleDb.OleDbConnection
        Dim conn As New System.Data.OleDb.OleDbConnection(ConnectionString)
        ' Open throws here if the provider is not installed or the source cannot be reached, so no
        ' half-built connection is ever returned.
        conn.Open()
        Return conn
    End Function

    ''' <summary>Esegui una operazione non query, inserimento, cancellazione modifica etc</summary>
    ''' <param name="CmdText">comando sql da eseguire</param>
    ''' <param name="ConnectionString">stringa di connessione atta a identificare il dbconn interessato e a crearla</param>
    ''' <returns>Il numero di righe coinvolte nella query</returns>
    Public Shared Function ExecuteNonQuery(ByVal CmdText As String, ByVal ConnectionString As String) As Long
        ' The connection lives only for this one command and is closed even if the command throws.
        Using DBconn As OleDbConnection = OpenDBConn(ConnectionString)
            Return ExecuteNonQuery(CmdText, DBconn)
        End Using
    End Function

    ''' <summary>Esegui una operazione non query, inserimento, cancellazione modifica etc</summary>
    ''' <returns>Il numero di righe coinvolte nella query</returns>
    Public Shared Function ExecuteNonQuery(ByVal CmdText As String, ByVal DBConn As OleDbConnection) As Long
        ' DBConn must already be open. The Integer count is widened to Long.
        Return New OleDbCommand(CmdText, DBConn).ExecuteNonQuery()
    End Function

    ''' <summary>esegui la query restituendoun reader</summary>
    Public Shared Function ExecuteReader(ByVal CmdText As String, ByVal DBConn As OleDbConnection, _
                                         Optional ByVal Behavior As Data.CommandBehavior = CommandBehavior.CloseConnection) As OleDbDataReader
        ' With the default CloseConnection, closing the reader also closes DBConn, so the caller's
        ' connection cannot be reused afterwards.
        Return New OleDbCommand(CmdText, DBConn).ExecuteReader(Behavior)
    End Function

    ''' <summary>torna un valore scalare tipico di istruzioni sql del tipo select count etc, questa istruzione sfrutta la connessione già aperta in DBConn</summary>
    Public Shared Function ExecuteScalar(ByVal CmdText As String, ByVal DBConn As OleDbConnection) As Object
        ' Returns the first column of the first row, Nothing when there are no rows, and DBNull
        ' when that value is null.
        Return New OleDbCommand(CmdText, DBConn).ExecuteScalar()
    End Function

    ''' <summary>torna un valore scalare tipico di istruzioni sql del tipo select count etc, questa istruzione NON usa DBConn già aperto ma si aprirà un nuovo canale di dialogo</summary>
    ''' <param name="CmdText">stringa di comando sql</param>
    Public Shared Function ExecuteScalar(ByVal CmdText As String, ByVal ConnectionString As String) As Object
        Using DBConn As OleDbConnection = OpenDBConn(ConnectionString)
            Return New OleDbCommand(CmdText, DBConn).ExecuteScalar()
        End Using
    End Function

    ''' <summary>Esegui una operazione sql classica e reotire una DataTable</summary>
    Public Shared Function GetDataTable(ByVal CmdText As String, ByVal ConnectionString As String, _
                                         Optional ByVal TableName As String = Nothing, Optional ByVal PrimaryKeyColumnName As String = Nothing) As DataTable
        ' The table is filled completely before the connection closes, so the returned DataTable
        ' does not depend on it.
        Using DBConn As OleDbConnection = OpenDBConn(ConnectionString)
            Return GetDataTable(CmdText, DBConn, TableName, PrimaryKeyColumnName)
        End Using
    End Function

    ''' <summary>Esegui una operazione sql classica e reotire una DataTable</summary>
    Public Shared Function GetDataTable(ByVal CmdText As String, ByVal DBConn As OleDbConnection, _
                                         Optional ByVal TableName As String = Nothing, Optional ByVal PrimaryKeyColumnName As String = Nothing) As DataTable
        'istanzio il datatable
        Dim dt As New DataTable()
        'do come nome alla tabella datatable il nome che devi dare alla tabella stessa
        If Not ((TableName Is Nothing) OrElse (TableName.Trim.Equals(String.Empty))) Then dt.TableName = TableName
        'riempio il datatable
        Using dp As New OleDbDataAdapter(CmdText, DBConn)
            ' Fill opens DBConn itself if it is closed and puts it back in the state it found it.
            dp.Fill(dt)
        End Using
        'se specificata una primarykey di datatable procedo con questa istruzione
        If Not ((PrimaryKeyColumnName Is Nothing) OrElse (PrimaryKeyColumnName.Trim.Equals(String.Empty))) Then dt.PrimaryKey = New DataColumn() {dt.Columns(PrimaryKeyColumnName)}
        'esco con il datatable
        Return dt
    End Function

    ''' <summary>questa funzione serve per andare a ricavare un ID libero da una tabella, il cui ID sia primarykey per esempio per effettuare inserimento di dati in una tabella</summary>
    Public Shared Function GetID(ByVal DBConn As OleDbConnection, ByVal TableName As String, ByVal IDFieldName As String) As Integer
        ' IDs are sorted ascending so the first gap is found in one pass. Table and field names
        ' are concatenated, so they must be valid identifiers.
        Dim CmdText As String = "SELECT " & IDFieldName & " FROM " & TableName & " ORDER BY " & IDFieldName & " ASC"
        ' SingleResult without CloseConnection, so DBConn stays open for the caller after the
        ' reader is disposed.
        Dim DR As OleDbDataReader = ExecuteReader(CmdText, DBConn, Data.CommandBehavior.SingleResult)
        Dim PrevID, CurrentID As Integer
        Using (DR)
            ' Starting from 0 means the lowest ID that can be handed out is 1.
            PrevID = 0
            While DR.Read
                ' A null ID makes this conversion throw.
                CurrentID = CType(DR.Item(IDFieldName), Integer)
                ' A difference of 0 (duplicate) or 1 (consecutive) keeps scanning. IDs 1,2,3,5
                ' stop at 5 and return 4. IDs 2,3 return 1. IDs 1,2,3 return 4. An empty table
                ' returns 1.
                If (CurrentID - PrevID <= 1) Then
                    PrevID = CurrentID
                Else
                    Exit While
                End If
            End While
        End Using
        Return PrevID + 1
    End Function


    ''' <summary>Esegui una istruzione di inserimento</summary>
    Public Shared Sub ExecuteInsertCommand(ByVal CmdText As String, ByVal ConnectionString As String)
        Using DBConn As OleDbConnection = OpenDBConn(ConnectionString)
            ExecuteInsertCommand(CmdText, DBConn)
        End Using
    End Sub

    ''' <summary>Esegui una istruzione di inserimento</summary>
    Public Shared Sub ExecuteInsertCommand(ByVal CmdText As String, ByVal DBConn As OleDbConnection)
        ' Whitespace-only text is rejected before anything reaches the database. The affected row
        ' count is discarded, so zero rows is not an error.
        If (CmdText Is Nothing) OrElse (CmdText.Trim.Equals(String.Empty)) Then Throw New ArgumentException("Stringa nulla oppure vuota", "CmdText")
        'procedo alla esecuzione della query
        ExecuteNonQuery(CmdText, DBConn)
    End Sub


    ''' <summary>Esegui una istruzione di aggiornamento</summary>
    Public Shared Sub ExecuteUpdateCommand(ByVal CmdText As String, ByVal ConnectionString As String)
        Using DBConn As OleDbConnection = OpenDBConn(ConnectionString)
            ExecuteUpdateCommand(CmdText, DBConn)
        End Using
    End Sub

    ''' <summary>Esegui una istruzione di aggiornamento</summary>
    Public Shared Sub ExecuteUpdateCommand(ByVal CmdText As String, ByVal DBConn As OleDbConnection)
        ' Same rule as the insert: blank text throws, and zero affected rows passes silently.
        If (CmdText Is Nothing) OrElse (CmdText.Trim.Equals(String.Empty)) Then Throw New ArgumentException("Stringa nulla oppure vuota", "CmdText")
        'procedo alla esecuzione della query
        ExecuteNonQuery(CmdText, DBConn)
    End Sub


    ''' <summary>Esegui una istruzione di CANCELLAZIONE</summary>
    Public Shared Sub ExecuteDeleteCommand(ByVal CmdText As String, ByVal ConnectionString As String)
        Using DBConn As OleDbConnection = OpenDBConn(ConnectionString)
            ExecuteDeleteCommand(CmdText, DBConn)
        End Using
    End Sub

    ''' <summary>Esegui una istruzione di CANCELLAZIONE</summary>
    Public Shared Sub ExecuteDeleteCommand(ByVal CmdText As String, ByVal DBConn As OleDbConnection)
        ' Same rule as the insert: blank text throws, and zero affected rows passes silently.
        If (CmdText Is Nothing) OrElse (CmdText.Trim.Equals(String.Empty)) Then Throw New ArgumentException("Stringa nulla oppure vuota", "CmdText")
        'procedo alla esecuzione della query
        ExecuteNonQuery(CmdText, DBConn)
    End Sub

    ''' <summary>Ritorna il massimo valore di un campo per una tabella usando un filtro</summary>
    ''' <param name="TableName">nome tabella</param>
    ''' <param name="MaxValueFieldName">nome campo</param>
    ''' <param name="IDFieldName">nome del campo che funge da ID per filtrare la ricerca</param>
    ''' <param name="IDValue">valore del Id per cui filtrare la ricerca</param>
    ''' <returns>Anche nel caso di nessun record ritornerà 0</returns>
    Public Shared Function GetMaxValue(ByVal TableName As String, ByVal MaxValueFieldName As String, _
                                        ByVal IDFieldName As String, ByVal IDValue As String, ByVal ConnectionString As String) As Long
        Using DBConn As OleDbConnection = OpenDBConn(ConnectionString)
            Return GetMaxValue(TableName, MaxValueFieldName, IDFieldName, IDValue, DBConn)
        End Using
    End Function

    ''' <summary>Ritorna il massimo valore di un campo per una tabella usando un filtro</summary>
    Public Shared Function GetMaxValue(ByVal TableName As String, ByVal MaxValueFieldName As String, _
                                        ByVal IDFieldName As String, ByVal IDValue As String, ByVal DBConn As OleDbConnection) As Long
        ' Names go in through the {0}{1}{2} placeholders, and only the value is a parameter. OLE
        ' DB binds "?" by position, so the "@IDValue" name is not used for matching.
        Dim SqlMaxText As String = "SELECT MAX({0}) FROM {1} WHERE {2} = ?", _
            sqlItem As Object, _
            sqlCmdText As String = String.Format(SqlMaxText, MaxValueFieldName, TableName, IDFieldName)
        Using cmd As New OleDbCommand(sqlCmdText, DBConn)
            ' A Nothing value is sent as DBNull. "= NULL" matches no row, so the result is then 0.
            cmd.Parameters.AddWithValue("@IDValue", If(CObj(IDValue), DBNull.Value))
            sqlItem = cmd.ExecuteScalar()
        End Using
        ' MAX over no rows yields NULL, so "no rows" and "maximum 0" both return 0.
        If (Convert.IsDBNull(sqlItem)) OrElse (sqlItem Is Nothing) Then
            Return 0
        Else
            ' CLng throws on non-numeric values and rounds fractions to the nearest even number:
            ' 2.5 gives 2 and 3.5 gives 4.
            Return CLng(sqlItem)
        End If
    End Function

    ''' <summary>Ritorna un item di un elenco di record, per esempio viene richiesto un recordset attraverso una query, e in questo recordeset si vuole estrarre un record specifico quindi si cerca un record ID equivale e tale a const_Value
    ''' giova tener presente che i valori della query son dentro OleDbdataReader poi questa funzione prende il primo record che trova che soddisfi la condizione cercata
    ''' e lo ritorna, nel caso non ci siano record che uniscano la condizione cercata la funzione esce come oggetto nullla</summary>
    ''' <param name="CmdText">La query da effettuare</param>
    Public Shared Function GetItem(ByVal CmdText As String, ByVal ConnectionString As String) As Data.OleDb.OleDbDataReader
        'apro la connessione
        Dim DBConn As System.Data.OleDb.OleDbConnection = OpenDBConn(ConnectionString)
        ' There is no Using here, because the returned reader closes this connection when it is
        ' closed. When no row is found, it is already closed; when GetItem throws, it is closed here.
        Try
            Return GetItem(CmdText, DBConn)
        Catch
            DBConn.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>Ritorna un item di un elenco di record, per esempio viene richiesto un recordset attraverso una query, e in questo recordeset si vuole estrarre un record specifico quindi si cerca un record ID equivale e tale a const_Value
    ''' giova tener presente che i valori della query son dentro OleDbdataReader poi questa funzione prende il primo record che trova che soddisfi la condizione cercata
    ''' e lo ritorna, nel caso non ci siano record che uniscano la condizione cercata la funzione esce come oggetto nullla</summary>
    ''' <param name="CmdText">La query da effettuare</param>
    Public Shared Function GetItem(ByVal CmdText As String, ByVal DBConn As System.Data.OleDb.OleDbConnection) As Data.OleDb.OleDbDataReader
        ' Blank text throws before a reader is opened.
        If (CmdText Is Nothing) OrElse (CmdText.Trim.Equals(String.Empty)) Then Throw New ArgumentException("Stringa nulla oppure vuota", "CmdText")
        'se siamo qui è tutto ok
        Dim DR As Data.OleDb.OleDbDataReader = ExecuteReader(CmdText, DBConn, CommandBehavior.SingleResult Or CommandBehavior.SingleRow Or CommandBehavior.CloseConnection)
        ' The reader is returned already positioned on the first row, so the caller reads fields
        ' without calling Read again.
        If (DR.Read()) Then
            'trovato la produco la ritorno
            Return DR
        Else
            'nessun record trovato
            DR.Close() : DR = Nothing
            ' Nothing means no row. The reader, and through CloseConnection the connection too,
            ' are already closed.
            Return Nothing
        End If
    End Function

End Class
