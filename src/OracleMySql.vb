Imports MySql.Data.MySqlClient

''' <summary>
''' Classe di gestione delle connessioni con DB Oracle and MySql, con providers dati dalla ditta MySql Data
''' </summary>
Public Class OracleMySql
#Region "Struttura"
    ''' <summary>Raggruppa parametri di connessione chiave per conneziona al server</summary>
    Public Structure DBParameters
        ''' <summary>
        ''' DBUserPwd is never validated, so Nothing or an empty password passes through.
        ''' </summary>
        Public DBServer, DBName, DBUserName, DBUserPwd As String
    End Structure

#End Region

#Region "Sezione Connessione a MySql"
    ''' <summary>
    ''' costruzione della conneziona con MySql attraverso build object della conneziona
    ''' </summary>
    ''' <param name="DBServer">Nome del server</param>
    ''' <param name="DBName">Nome della DataBase che contiene l'insieme di tabelle a noi rilevanti</param>
    ''' <param name="DBUserName">Nome utente</param>
    ''' <param name="DBUserPwd">password</param>
    ''' <param name="PoolSize">massimo numero di nuovi connessioni da rilasciare se raggiunto questo limite MySql bloccherà l'espansione delle connessioni </param>
    ''' <param name="ConnTimeOut">Tempo massimo da aspettare prima di vedersi restituita una connessione, diciamo che questo valore ha un certo peso se il numero massimo di pool è stato raggiunto.</param>
    Public Function GetConnString(ByVal DBServer As String, ByVal DBName As String, ByVal DBUserName As String,
                                  ByVal DBUserPwd As String, Optional ByVal PoolSize As UInteger = 200, Optional ByVal ConnTimeOut As UInteger = 60) As String

        ' Server, database and user must be non-blank. The password may be blank.
        If (DBServer Is Nothing) OrElse (DBServer.Trim().Equals(String.Empty)) Then Throw New ArgumentException("Stringa nulla oppure vuota.", "DBServer")
        If (DBName Is Nothing) OrElse (DBName.Trim().Equals(String.Empty)) Then Throw New ArgumentException("Stringa nulla oppure vuota.", "DBName")
        If (DBUserName Is Nothing) OrElse (DBUserName.Trim().Equals(String.Empty)) Then Throw New ArgumentException("Stringa nulla oppure vuota.", "DBUserName")

        'compongo la connection string di connessione
        Dim sBuilder As MySqlConnectionStringBuilder = New MySqlConnectionStringBuilder()
        sBuilder.Server = DBServer
        sBuilder.Database = DBName
        sBuilder.UserID = DBUserName
        sBuilder.Password = DBUserPwd
        'setup dei parameters
        If sBuilder.IntegratedSecurity Then sBuilder.IntegratedSecurity = False 'windows integrate access to db
        ' Connection timeout is in seconds and defaults to 60.
        sBuilder.ConnectionTimeout = ConnTimeOut
        ' Connections built from the same string share one pool of at most PoolSize connections.
        sBuilder.MaximumPoolSize = PoolSize
        ' The builder writes the keys in its own form and quotes values that hold ';', '=' or quotes.
        Return sBuilder.ConnectionString
    End Function

    ''' <summary>
    ''' costruzione della conneziona con MySql attraverso build object della conneziona
    ''' </summary>
    ''' <param name="DBParams">DBServer=stringa del server, DBName=stringa del database, DBUserName = nome utente, DBUserPwd=password</param>
    ''' <remarks>usa la funzione globale con valori di default</remarks>
    Public Function GetConnString(ByVal DBParams As DBParameters) As String
        ' The pool size and timeout always take the defaults 200 and 60 here.
        Return Me.GetConnString(DBParams.DBServer, DBParams.DBName, DBParams.DBUserName, DBParams.DBUserPwd)
    End Function

    ''' <summary>Ritorna il server pronto da utlizzare con DbCommands</summary>
    Public Function OpenDBConn(ByVal ConnectionString As String) As MySqlConnection
        Dim DBConn As New MySqlConnection(ConnectionString)
        ' Open throws if the server cannot be reached. The open connection belongs to the caller,
        ' who must dispose it.
        DBConn.Open()
        Return DBConn
    End Function

    ''' <summary>Costruisce una conneziona e la ritorna porn</summary>
    Public Function OpenDBConn(DBServer As String, ByVal DBName As String, ByVal DBUserName As String,
                               ByVal DBUserPwd As String, Optional ByVal PoolSize As UInteger = 200, Optional ByVal ConnTimeOut As UInteger = 60) As MySqlConnection
        Return Me.OpenDBConn(Me.GetConnString(DBServer, DBName, DBUserName, DBUserPwd, PoolSize, ConnTimeOut))
    End Function

    ''' <summary>Costruisce una conneziona e la ritorna porn</summary>
    Public Function OpenDBConn(ByVal DBParameters As DBParameters, Optional ByVal PoolSize As UInteger = 200, Optional ByVal ConnTimeOut As UInteger = 60) As MySqlConnection
        ' The structure overload lets the pool size and timeout be overridden, unlike
        ' GetConnString(DBParams).
        Return Me.OpenDBConn(DBParameters.DBServer, DBParameters.DBName, DBParameters.DBUserName, DBParameters.DBUserPwd, PoolSize, ConnTimeOut)
    End Function

    ''' <summary>
    ''' Esegui una query non di selezione e ritorna il numero di righe inserite
    ''' </summary>
    ''' <param name="CmdText">comando sql</param>
    ''' <param name="DBConn">La connessione MySql</param>
    Public Function ExecuteNonQuery(ByVal CmdText As String, ByVal DBConn As MySqlConnection, Optional ByVal Timeout As Integer = 30) As Integer
        ' A closed connection is reopened and left open afterwards, so the caller still has to
        ' close it.
        If DBConn.State = ConnectionState.Closed Then DBConn.Open()
        Using COMM As MySqlCommand = New MySqlCommand(CmdText, DBConn)
            ' The timeout is in seconds. 0 means no limit.
            COMM.CommandTimeout = Timeout
            Return COMM.ExecuteNonQuery
        End Using
    End Function

    ''' <summary>Torna un singolo valore di ritorno</summary>
    ''' <param name="CmdText">stringa della query</param>
    Public Function ExecuteScalar(ByVal CmdText As String, ByVal DBConn As MySqlConnection) As Object
        ' DBConn must already be open. Unlike ExecuteNonQuery, this method does not reopen it.
        Using COMM As New MySqlCommand(CmdText, DBConn)
            Return COMM.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Ottiene un datatable da una conneziona e una query</summary>
    Public Function GetDataTable(ByVal CmdText As String, ByVal DBConn As MySqlConnection, Optional ByVal PrimaryKeyColumnName As String = Nothing, Optional ByVal CommandTimeOut As Integer = 360) As DataTable
        'istanzio il datatable
        Dim dt As New DataTable()
        'riempio il datatable
        Using dp As New MySqlDataAdapter(CmdText, DBConn)
            ' The default of 360 seconds is longer than ExecuteNonQuery's 30, which leaves room
            ' for large fills.
            dp.SelectCommand.CommandTimeout = CommandTimeOut
            ' Fill opens DBConn if it is closed and restores its previous state.
            dp.Fill(dt)
        End Using
        'se specificata una primarykey di datatable procedo con questa istruzione
        If Not ((PrimaryKeyColumnName Is Nothing) OrElse (PrimaryKeyColumnName.Trim.Equals(String.Empty))) Then dt.PrimaryKey = New DataColumn() {dt.Columns(PrimaryKeyColumnName)}
        'esco con il datatable
        Return dt
    End Function

#End Region
End Class
