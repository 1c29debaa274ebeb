Option Explicit On
Option Strict On

Imports System.Data.SqlClient

''' <summary>Classe per la gestione delle connessioni dirette su base dati Microsoft SqlServer.</summary>
''' <remarks></remarks>
Public Class MSSQLServer
    ''' <summary>Ritorna il tipo con cui è rappresentato il risultato di una query.</summary>
    ''' <remarks>Le informazioni ritornate dalle stored procedure possono essere ritornate in diversi formati. Questo enumerato contiene le varie casistiche.</remarks>
    Public Enum ReturnValueType

        ''' <summary>Non è ritornato alcun tipo.</summary>
        ''' <remarks>L'SP non genera risultati.</remarks>
        None = 0

        ''' <summary>Le informazione ritornate dalla stored procedure rappresentano un valore scalare (lungo, stringa, int, data, booleano ecc...)</summary>
        ''' <remarks>In pratica prende la prima prima della prima riga che viene ritornata dall'SP</remarks>
        Scalar = 1

        ''' <summary>Le informazioni di ritorno dell'SP vengono rappresentate tramite un SqlDataReader (un DataTableReader se sono richiesti ID o timestamp)</summary>
        ''' <remarks>Si usa ogni qual volta si necessita di ricevere un set di dati non tipizzato e di cui si conosce già la struttura da programma.</remarks>
        Reader = 2

    End Enum

    ''' <summary>Struttura che rappresenta i paramentri di connessione.</summary>
    ''' <remarks></remarks>
    Public Structure DBParameters

        ''' <summary>Nome dell'istanza del server che contine il database.</summary>
        ''' <remarks></remarks>
        Public DBServer As String

        ''' <summary>Nome del database.</summary>
        ''' <remarks></remarks>
        Public DBName As String

        ''' <summary>Nome dell'utenza delegata all'accesso al database.</summary>
        ''' <remarks></remarks>
        Public DBUserName As String

        ''' <summary>Password associata all'utenza <see cref="DBUserName">DBUserName</see>.</summary>
        ''' <remarks></remarks>
        Public DBUserPwd As String

    End Structure

    ''' <summary>Questa struttura rappresenta un set di parametri minimi generici per invocare l'esecuzione di una stored procedure sul db.</summary>
    ''' <remarks>Questa struttura, pensata e sviluppata per essere utilizzata anche da altri db (<see cref="JalreLor">JalreLor</see>), è pensata per essere generica per ogni tipologia di DBMS.</remarks>
    Public Structure StoredProcedureProperty

        ''' <summary>Nome della stored procedure.</summary>
        ''' <remarks></remarks>
        Public StoredProcedureName As String

        ''' <summary>Set dei nomi dei parametri.</summary>
        ''' <remarks>L'ordine di inserimento delle valorizzazioni deve essere rispettato. Il primo valore viene associato al primo parametro dell'array e successivamente inserito nella stored procedure.</remarks>
        Public ParametersName() As String

        ''' <summary>Set dei nomi dei valori.</summary>
        ''' <remarks></remarks>
        Public ParametersValue() As Object

        ''' <summary>Nome del campo primary key della tabella a cui fa riferimento la stored procedure.</summary>
        ''' <remarks></remarks>
        Public IDFieldName As String

        ''' <summary>Valore della primary key</summary>
        ''' <remarks></remarks>
        Public IDFieldValue As Long

        ''' <summary>Nome del campo del timestamp della riga.</summary>
        ''' <remarks></remarks>
        Public TimeStampFieldName As String

        ''' <summary>Valore del campo relativo al timestamp della riga.</summary>
        ''' <remarks></remarks>
        Public TimeStampFieldValue As Object

        ''' <summary>Imposta i valori di default della struttura.</summary>
        ''' <remarks>Questo metodo forza i valori a delle stringhe vuote o meglio 'string.Empty' della degli attributi <see cref="StoredProcedureName">StoredProcedureName</see>, <see cref="IDFieldName">IDFieldName</see>, <see cref="TimeStampFieldName">TimeStampFieldName</see>.
        '''<para>In oltre inizializza ad un array vuoto (leggi : "() nella sintassi VB) gli attributi <see cref="ParametersValue">ParametersValue</see> e <see cref="ParametersName">ParametersName</see>; infine la valorizzazione di default dall'attributo <see cref="IDFieldValue">IDFieldValue</see> sarà -1 . </para></remarks>
        Public Sub SetDefault()
            ' ReDim to -1 gives zero-length arrays, not Nothing, so the length check in Check
            ' passes and the parameter loop runs no times.
            StoredProcedureName = String.Empty
            ReDim ParametersName(-1)
            ReDim ParametersValue(-1)
            IDFieldName = String.Empty
            TimeStampFieldName = String.Empty
            IDFieldValue = -1
        End Sub

        ''' <summary>Verifica coerenza strutturale della struttura.</summary>
        ''' <returns>Ritorna 'True' se superato il controllo di coerenza, altrimenti 'False'</returns>
        ''' <remarks></remarks>
        Public Function Check() As Boolean

            ' A name made only of blanks is rejected the same way as a missing one.
            If StoredProcedureName Is Nothing OrElse StoredProcedureName.Trim.Equals(String.Empty) Then Return False

            ' A structure created without the constructor has Nothing arrays. They are replaced
            ' with empty ones so that it can still pass with no parameters.
            If ParametersName Is Nothing Then ReDim ParametersName(-1)
            If ParametersValue Is Nothing Then ReDim ParametersValue(-1)

            ' Names and values are paired by index, so different counts are rejected before any
            ' command is built.
            If Not ParametersName.Length = ParametersValue.Length Then Return False

            ' Empty strings instead of Nothing let the later name comparisons run without null
            ' checks.
            If IDFieldName Is Nothing Then IDFieldName = String.Empty
            If TimeStampFieldName Is Nothing Then TimeStampFieldName = String.Empty

            Return True

        End Function

        ''' <summary>Questa proprietà specifica se è richiesta la valorizzazione del campo 'IDFieldValue' dopo la chiamata alla stored procedure.</summary>
        ''' <value>True se è richiesta la valorizzazione</value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property NeedIDFieldValue() As Boolean
            Get

                ' A name made only of blanks counts as not requested, so no output value is read
                ' back.
                If IDFieldName Is Nothing OrElse IDFieldName.Trim.Equals(String.Empty) Then
                    Return False
                Else
                    Return True
                End If

            End Get
        End Property

        ''' <summary>Questa proprietà specifica se è richiesta la valorizzazione del campo 'TimeStampFieldValue' dopo la chiamata alla stored procedure.</summary>
        ''' <value>True se è richiesta la valorizzazione</value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property NeedTimeStampFieldValue() As Boolean
            Get

                If TimeStampFieldName Is Nothing OrElse TimeStampFieldName.Trim.Equals(String.Empty) Then
                    Return False
                Else
                    Return True
                End If

            End Get
        End Property

        ''' <summary>Costruttore</summary>
        ''' <param name="StoredProcedureName">Nome della stored procedure</param>
        ''' <param name="IDFieldName">Nome del campo della primary key</param>
        ''' <param name="TimeStampFieldName">Nome del campo del timestamp</param>
        ''' <remarks>Viene utilizzata la metodica di inizializzazione descritta nel metodo <see cref="SetDefault">SetDefault</see>.</remarks>
        Public Sub New(ByVal StoredProcedureName As String, _
                       Optional ByVal TimeStampFieldName As String = Nothing, _
                       Optional ByVal IDFieldName As String = Nothing)

            ' The timestamp name comes before the ID name here, the reverse of the field order, so
            ' positional calls must follow this order.
            Me.StoredProcedureName = StoredProcedureName
            If TimeStampFieldName Is Nothing Then TimeStampFieldName = String.Empty
            Me.TimeStampFieldName = TimeStampFieldName
            If IDFieldName Is Nothing Then IDFieldName = String.Empty
            Me.IDFieldName = IDFieldName
            ' -1 is the same "not yet read" value that SetDefault uses.
            Me.IDFieldValue = -1
            ReDim ParametersName(-1)
            ReDim ParametersValue(-1)

        End Sub
    End Structure

#Region "Gestione connessione"
    ''' <summary>Costruisce la stringa di connessione con le politiche di pool per i parametri passati.</summary>
    ''' <param name="DBServer">Il nome fisico dell'istanza</param>
    ''' <param name="DBName">Il nome del database a cui connettersi</param>
    ''' <param name="DBUserName">Il nome dell'utenza autorizzate al DBMS per l'accesso al data base.</param>
    ''' <param name="DBUserPwd">La passwrrd dell'utenza.</param>
    ''' <param name="PoolSize">Specifica il numero massimo di connessione disponibili nell'istanza di connessione. Opzionale. Valore di default 200.</param>
    ''' <param name="ConnTimeOut">Specifica il tempo massimo, in secondi, per l'ottenimento di una connessione. Acronimo di connection.target. Opzionale. Valore di default 60.</param>
    ''' <returns>Una stringa.</returns>
    ''' <remarks>Ritorna una stringa di connessione nel seguente formato:
    ''' <para>      Server={DBServer};Database={DBName};User ID={DBUserName};Pwd={DBUserPwd};ConnectTimeout={ConnTimeOut};MaxPoolSize={PoolSize}</para></remarks>
    Public Function GetConnString(ByVal DBServer As String, ByVal DBName As String, ByVal DBUserName As String, ByVal DBUserPwd As String, Optional ByVal PoolSize As Short = 200, Optional ByVal ConnTimeOut As Short = 60) As String

        ' The password is not validated, so an empty password is accepted.
        If DBServer Is Nothing OrElse DBServer.Trim.Equals(String.Empty) Then Throw New ArgumentException("Stringa nulla oppure vuota.", "DBServer")
        If DBName Is Nothing OrElse DBName.Trim.Equals(String.Empty) Then Throw New ArgumentException("Stringa nulla oppure vuota.", "DBName")
        If DBUserName Is Nothing OrElse DBUserName.Trim.Equals(String.Empty) Then Throw New ArgumentException("Stringa nulla oppure vuota.", "DBUserName")


        Dim csb As Data.SqlClient.SqlConnectionStringBuilder
        Dim connString As String
        ' Each value is set on the builder, which writes its own keywords, such as Data Source,
        ' Initial Catalog and Password, and quotes values that hold ';', '=' or quotes.
        csb = New Data.SqlClient.SqlConnectionStringBuilder()
        csb.DataSource = DBServer
        csb.InitialCatalog = DBName
        csb.UserID = DBUserName
        csb.Password = If(DBUserPwd, String.Empty)

        ' This forces SQL Server authentication with the given user and password.
        csb.IntegratedSecurity = False
        csb.ConnectTimeout = ConnTimeOut
        csb.MaxPoolSize = PoolSize

        connString = csb.ConnectionString

        ' Masking is done on a separate builder, so the returned string keeps the real password.
        Dim logCsb As New Data.SqlClient.SqlConnectionStringBuilder(connString)
        ' Only the password is hidden; server, database and user name are logged as they are.
        If Not String.IsNullOrEmpty(logCsb.Password) Then logCsb.Password = "*****"
        ' Every call writes one Info line to the file log.
        TPCommon.Log.WriteLog(TPCommon.Log.LogType.Production, TPCommon.Log.LevelType.Info, TPCommon.Log.LoggerType.File, "DB Connection string: '" & logCsb.ConnectionString & "'.", Nothing, Nothing)

        Return connString

    End Function

    ''' <summary>Costruisce la stringa di connessione per i parametri passati.</summary>
    ''' <param name="DBParams">Set di parametri</param>
    ''' <returns>Una stringa di connessione</returns>
    ''' <remarks></remarks>
    Public Function GetConnString(ByVal DBParams As DBParameters) As String

        ' This overload takes the GetConnString defaults of 200 pooled connections and 60 seconds.
        ' The OpenDBConn overloads default to 400 and 120, so the same DBParameters can give two
        ' different pool settings.
        Return GetConnString(DBParams.DBServer, DBParams.DBName, DBParams.DBUserName, DBParams.DBUserPwd)

    End Function

    ''' <summary>Apre una connessione ad un DBMS.</summary>
    ''' <param name="ConnectionString">Stringa di connessione formattata</param>
    ''' <returns>Una connessione</returns>
    ''' <remarks>Se possibile è opportuno utilizzare la stringa di connessione costruita tramite il metodo <see cref="GetConnString">GetConnString</see>. E' necessario comunque verificarne i valori solo dopo che la connessione è stata aperta con successo.</remarks>
    Public Function OpenDBConn(ByVal ConnectionString As String) As SqlConnection

        ' Open throws when the connection fails, so a returned connection is always open. The
        ' caller owns it and must close it.
        OpenDBConn = New SqlClient.SqlConnection(ConnectionString)
        OpenDBConn.Open()

    End Function

    ''' <summary>Apre una connessione ad un DBMS.</summary>
    ''' <param name="DBServer">Il nome fisico dell'istanza</param>
    ''' <param name="DBName">Il nome del database a cui connettersi</param>
    ''' <param name="DBUserName">Il nome dell'utenza autorizzate al DBMS per l'accesso al data base.</param>
    ''' <param name="DBUserPwd">La passwrrd dell'utenza.</param>
    ''' <param name="PoolSize">Specifica il numero massimo di connessione disponibili nell'istanza di connessione.</param>
    ''' <param name="ConnTimeOut">Specifica il tempo massimo, in secondi, per l'ottenimento di una connessione. Acronimo di connection.target</param>
    ''' <returns></returns>
    ''' <remarks>Apre una connessione ai parametri passati (Opzionali: vedi nel sorgente il valore di default).</remarks>
    Public Function OpenDBConn(ByVal DBServer As String, ByVal DBName As String, ByVal DBUserName As String, ByVal DBUserPwd As String, Optional ByVal PoolSize As Short = 400, Optional ByVal ConnTimeOut As Short = 120) As SqlConnection

        ' The defaults 400 and 120 are passed on explicitly, overriding the 200 and 60 of
        ' GetConnString. A different pool size makes a different connection string, and so a
        ' separate pool.
        Return OpenDBConn(GetConnString(DBServer, DBName, DBUserName, DBUserPwd, PoolSize, ConnTimeOut))

    End Function

    ''' <summary>Apre una connessione ad un DBMS</summary>
    ''' <param name="DBParameters">Set di parametri</param>
    ''' <returns></returns>
    ''' <remarks>I parametri di default sono gli stessi del metodo <see cref="OpenDBConn(String, String, String, String, Short, Short)">OpenDBConn(String, String, String, String, Short, Short)</see>.</remarks>
    Public Function OpenDBConn(ByVal DBParameters As DBParameters, Optional ByVal PoolSize As Short = 400, Optional ByVal ConnTimeOut As Short = 120) As SqlConnection

        Return OpenDBConn(DBParameters.DBServer, DBParameters.DBName, DBParameters.DBUserName, DBParameters.DBUserPwd, PoolSize, ConnTimeOut)

    End Function

    ''' <summary>Verifica la connessione al DBMS</summary>
    ''' <param name="DBServer">Il nome fisico dell'istanza</param>
    ''' <param name="DBName">Il nome del database a cui connettersi</param>
    ''' <param name="DBUserName">Il nome dell'utenza autorizzate al DBMS per l'accesso al data base.</param>
    ''' <param name="DBUserPwd">La passwrrd dell'utenza.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function VerConnection(ByVal DBServer As String, ByVal DBName As String, ByVal DBUserName As String, ByVal DBUserPwd As String) As Boolean

        Dim DBConn As SqlConnection = Nothing
        VerConnection = False

        Try
            ' Any exception, including the ArgumentException from GetConnString for an empty name,
            ' turns into False.
            DBConn = OpenDBConn(DBServer, DBName, DBUserName, DBUserPwd)
            VerConnection = (DBConn IsNot Nothing AndAlso DBConn.State = ConnectionState.Open)

        Catch ex As Exception
            VerConnection = False
        Finally
            ' The test connection is always closed here, so a successful check leaves nothing open
            ' for the caller.
            If DBConn IsNot Nothing Then
                DBConn.Close()
                DBConn.Dispose()
                DBConn = Nothing
            End If
        End Try

    End Function

    ''' <summary>Metodo che verifica se riesce a connettersi all'istanza del db identicato dalle varribili passate.</summary>
    ''' <param name="DBParameters">Set di parametri di connessione</param>
    ''' <returns>True se la connessione è verificata.</returns>
    ''' <remarks></remarks>
    Public Function VerConnection(ByVal DBParameters As DBParameters) As Boolean
        Return VerConnection(DBParameters.DBServer, DBParameters.DBName, DBParameters.DBUserName, DBParameters.DBUserPwd)
    End Function
#End Region

#Region "Creazione di oggetti"
    ''' <summary>Inizializza un comando per un DBMS.</summary>
    ''' <param name="cmdText">La stringa che contine la query oppure il nome della stored procedure che deve essere eseguita.</param>
    ''' <param name="ConnectionString">Stringa di connessione formattata</param>
    ''' <param name="Type">Il tipo dell'oggetto. Opzionale. Se non specificato viene configurato automaticamente il comando come 'Text' (Vedi <see cref="CommandType.Text">CommandType.Text</see>).</param>
    ''' <param name="Timeout">Il Timeout associta al comando. Opzionale. Se non specificato viene valorizzato a 360.</param>
    ''' <returns>Un comando del tipo supportato dal db passato.</returns>
    ''' <remarks>Questo metodo apre anche una connessione.
    ''' <para>NOTA: L'oggetto restituito deve essere esplicitamente chiuso e distrutto dal programmatore.</para></remarks>
    Public Function CreateCommand(ByVal cmdText As String, _
                                  ByVal ConnectionString As String, _
                                  Optional ByVal Type As CommandType = CommandType.Text, _
                                  Optional ByVal Timeout As Integer = 360) As SqlCommand

        ' The connection opened here can only be reached through the command's Connection.
        ' Disposing the command does not close it, so the caller must close both.
        CreateCommand = New SqlClient.SqlCommand(cmdText, OpenDBConn(ConnectionString))
        CreateCommand.CommandType = Type
        CreateCommand.CommandTimeout = Timeout

    End Function

    ''' <summary>Inizializza un comando per un DBMS.</summary>
    ''' <param name="cmdText">La stringa che contine la query oppure il nome della stored procedure che deve essere eseguita.</param>
    ''' <param name="DBConn">Connessione aperta verso il DBMS necessaria per l'inizializzazione dell'oggetto.</param>
    ''' <param name="Type">Il tipo dell'oggetto. Opzionale. Se non specificato viene configurato automaticamente il comando come 'Text' (Vedi <see cref="CommandType.Text">CommandType.Text</see>).</param>
    ''' <param name="Timeout">Il Timeout associta al comando. Opzionale. Se non specificato viene valorizzato a 360.</param>
    ''' <returns>Un comando del tipo supportato dal db passato.</returns>
    ''' <remarks>
    ''' <para>NOTA: L'oggetto restituito deve essere esplicitamente chiuso e distrutto dal programmatore.</para></remarks>
    Public Function CreateCommand(ByVal cmdText As String, _
                                  ByVal DBConn As SqlConnection, _
                                  Optional ByVal Type As CommandType = CommandType.Text, _
                                  Optional ByVal Timeout As Integer = 360) As SqlCommand

        ' The connection must already be open before the command is executed; it is not opened
        ' here.
        CreateCommand = New SqlClient.SqlCommand(cmdText, DBConn)
        CreateCommand.CommandType = Type
        CreateCommand.CommandTimeout = Timeout

    End Function

    ''' <summary>Crea un parametro</summary>
    ''' <param name="parameterName">Nome del parametro corrispondente al nome atteso dalla store procedure o dai campi della tabella.</param>
    ''' <param name="Value">Valore da associare al parametro.</param>
    ''' <returns>Ritorna un parametro.</returns>
    ''' <remarks>NOTA: Questo metodo è si per qualsiasi tipo di DBMS ma è dipendente dal tipo del DBMS in quanto i tipi associato ai campi Value sono legati al mondo che rappresentano.</remarks>
    Public Function CreateParameter(ByVal parameterName As String, _
                                    ByVal Value As Object) As SqlParameter

        ' The "@" is added only when missing, so "ID" and "@ID" give the same parameter name.
        If Not parameterName.StartsWith("@") Then parameterName = "@" & parameterName
        Return New SqlParameter(parameterName, Value)

    End Function

    ''' <summary>Crea un parametro in ingresso trnate l'inizializzazione del tipo e del size.</summary>
    ''' <param name="parameterName">Nome del parametro corrispondente al nome atteso dalla store procedure o dai campi della tabella.</param>
    ''' <param name="Type">Tipo di data da associare al parametro.</param>
    ''' <param name="Size">Grandezza del parametro in byte.</param>
    ''' <returns>Ritorna un parametro.</returns>
    ''' <remarks>NOTA: Questo metodo è si per qualsiasi tipo di DBMS ma è dipendente dal tipo del DBMS in quanto i tipi associato ai campi Value sono legati al mondo che rappresentano.</remarks>
    Public Function CreateParameter(ByVal parameterName As String, _
                                    ByVal Type As DbType, _
                                    ByVal Size As Integer) As SqlParameter

        If Not parameterName.StartsWith("@") Then parameterName = "@" & parameterName
        Return New SqlParameter(parameterName, GetSqlDbType(Type), Size)

    End Function

    ''' <summary>Associa un parametro ad un oggetto command.</summary>
    ''' <param name="cmd">Comando a cui associare il parametro.</param>
    ''' <param name="Param">Parametro da associare.</param>
    ''' <remarks>Questo metodo utilizza solo le proprietà ParameterName e Value del parametro, le altre proprietà devono essere settate per le specifiche casistiche.
    ''' <para>Nel caso in cui il parametro passato sia già associato al comando il metodo non fa nulla.</para>
    ''' <para>I parametri vengono inseriti nel comando nella stessa ordinarietà della chiamata a questo metodo.</para></remarks>
    Public Sub AddParameter(ByRef cmd As SqlCommand, _
                            ByVal Param As SqlParameter)

        ' The lookup is by name, so a second parameter with the same name is silently dropped
        ' along with its value. "ID" and "@ID" both become "@ID" and so collide.
        If cmd.Parameters.IndexOf(Param.ParameterName).Equals(-1) Then cmd.Parameters.Add(Param)

    End Sub

#End Region

#Region "Gestione stored procedure"
    ''' <summary>Esegue una stored procedure.</summary>
    ''' <param name="SPProperty">Proprietà della stored procedure.</param>
    ''' <param name="DBConn">Connessione ad un database.</param>
    ''' <param name="ReturnValueType">Tipo di ritorno richiesto della stored procedure.</param>
    ''' <param name="CmdTimeOut">Timeout del comando</param>
    ''' <returns>Il valore di ritorno della chiamata alla stored procedure.</returns>
    ''' <remarks></remarks>
    Public Function ExecStoredProcedure(ByRef SPProperty As StoredProcedureProperty, _
                                        ByVal DBConn As Data.SqlClient.SqlConnection, _
                                        ByVal ReturnValueType As ReturnValueType, _
                                        Optional ByVal CmdTimeOut As Integer = 360) As Object


        ' SPProperty is ByRef, so the nulls that Check replaces with empty arrays and strings stay
        ' replaced in the caller's structure.
        If Not SPProperty.Check Then Throw New Exception("Check del parametro 'SPProperty' non superato.")

        'Deve essere utilizzata la connessione passata
        If DBConn.State = ConnectionState.Closed Then DBConn.Open()

        '######################################################
        'Costruzione comando
        Dim cmd As SqlCommand = CreateCommand(SPProperty.StoredProcedureName, DBConn, CommandType.StoredProcedure, CmdTimeOut)
        Dim par As SqlParameter

        'Creo i parametri di ingresso
        If SPProperty.ParametersName.Length > 0 Then
            For i As Integer = 0 To SPProperty.ParametersName.GetUpperBound(0)
                ' Only values whose runtime type is exactly String take this branch. They are sent
                ' as VarChar sized to the current length, e.g. "abc" gives varchar(3). Every other
                ' value is typed by SqlClient from the value itself; Nothing for a non-timestamp
                ' name is sent as NULL.
                If TypeOf SPProperty.ParametersValue(i) Is String Then
                    'Dichiaro un parametro string faccendo riferimento al TYPE e non al VALUE
                    'Per le stringhe la dimensione è necessaria se no lo inserisce ugualmente
                    par = CreateParameter(SPProperty.ParametersName(i), DbType.AnsiString, CType(SPProperty.ParametersValue(i), String).Length)
                    ' The typed overload of CreateParameter takes no value, so the value is set
                    ' after the parameter is built.
                    par.Value = SPProperty.ParametersValue(i)
                ElseIf SPProperty.ParametersValue(i) Is Nothing AndAlso SPProperty.ParametersName(i).Equals(SPProperty.TimeStampFieldName) Then  'AndAlso solo Boolean
                    'Uso la costruzione del parametro tramite il TYPE, ma assegto un valore valido
                    par = CreateParameter(SPProperty.ParametersName(i), 0)
                Else
                    'Uso la costruzione del parametro tramite il VALUE
                    par = CreateParameter(SPProperty.ParametersName(i), If(SPProperty.ParametersValue(i), DBNull.Value))
                End If

                ' The direction test compares against the prefixed name, so IDFieldName and
                ' TimeStampFieldName must be given with the "@" and in the same case, e.g. "@ID";
                ' a plain "ID" leaves the parameter as Input. The null-timestamp branch above
                ' compares the raw name instead, so that branch is taken only when the caller
                ' wrote the name exactly as in ParametersName.
                If par.ParameterName.Equals(SPProperty.IDFieldName) OrElse par.ParameterName.Equals(SPProperty.TimeStampFieldName) Then
                    'Il parametro è dichiarato in uscita
                    par.Direction = ParameterDirection.Output
                Else
                    par.Direction = ParameterDirection.Input
                End If

                AddParameter(cmd, par)
            Next
        End If
        ' Nothing is also the result when no case below matches.
        ExecStoredProcedure = Nothing

        ' A ReturnValueType outside None, Scalar and Reader matches no case. The procedure is then
        ' not run, and Nothing is returned.
        Select Case ReturnValueType
            Case ReturnValueType.None
                ' The boxed Integer is the affected-row count, or -1 when the procedure sets
                ' NOCOUNT ON.
                ExecStoredProcedure = cmd.ExecuteNonQuery
            Case ReturnValueType.Scalar
                ' Nothing when the procedure returns no rows, DBNull when the first value is NULL.
                ExecStoredProcedure = cmd.ExecuteScalar
            Case ReturnValueType.Reader
                ' The caller owns the returned reader and must close it. Until then the connection
                ' cannot run another command.
                If SPProperty.NeedIDFieldValue OrElse SPProperty.NeedTimeStampFieldValue Then
                    ' Output values arrive only when the reader is closed, so the rows are read
                    ' first and handed back in a DataTableReader.
                    Dim dt As New DataTable
                    Using reader As SqlDataReader = cmd.ExecuteReader
                        dt.Load(reader)
                    End Using
                    ExecStoredProcedure = dt.CreateDataReader
                Else
                    ExecStoredProcedure = cmd.ExecuteReader
                End If
        End Select

        'ritorno i valori di ritorno dalla Stored Procedure
        If SPProperty.NeedIDFieldValue Then
            par = cmd.Parameters(SPProperty.IDFieldName)
            ' A procedure that leaves the ID output NULL returns DBNull here, and the cast to Long
            ' then throws.
            SPProperty.IDFieldValue = CType(par.Value, Long)
        End If

        If SPProperty.NeedTimeStampFieldValue Then
            par = cmd.Parameters(SPProperty.TimeStampFieldName)
            SPProperty.TimeStampFieldValue = par.Value
        End If

        ' Disposing the command leaves DBConn open; the caller still owns it.
        cmd.Dispose()
        cmd = Nothing

    End Function

    ''' <summary>Esegue una stored procedure.</summary>
    ''' <param name="SPProperty">Proprietà della stored procedure.</param>
    ''' <param name="DBConn">Connessione ad un database.</param>
    ''' <param name="ReturnScalar">Il valore di ritorno della stored procedure (opzionale. Valore di default : 'False').</param>
    ''' <returns>Il valore di ritorno della chiamata alla stored procedure.</returns>
    ''' <remarks></remarks>
    Public Function ExecStoredProcedure(ByRef SPProperty As StoredProcedureProperty, _
                                        ByVal DBConn As Data.SqlClient.SqlConnection, _
                                        Optional ByVal ReturnScalar As Boolean = False) As Object

        If ReturnScalar Then
            ' Both paths use a fixed timeout of 360 seconds.
            Return ExecStoredProcedure(SPProperty, DBConn, ReturnValueType.Scalar, 360)
        Else
            Return ExecStoredProcedure(SPProperty, DBConn, ReturnValueType.None, 360)
        End If

    End Function

    ''' <summary>Esegue una stored procedure.</summary>
    ''' <param name="SPProperty">Proprietà della stored procedure.</param>
    ''' <param name="DBParameters">Paramentri della connessione al database</param>
    ''' <param name="ReturnScalar">Il valore di ritorno della stored procedure (opzionale. Valore di default : 'False').</param>
    ''' <returns>Il valore di ritorno della chiamata alla stored procedure.</returns>
    ''' <remarks></remarks>
    Public Function ExecStoredProcedure(ByRef SPProperty As StoredProcedureProperty, _
                                        ByVal DBParameters As DBParameters, _
                                        Optional ByVal ReturnScalar As Boolean = False) As Object

        ' The connection is closed when the Using block exits, which also happens after an
        ' exception. This overload can only ask for Scalar or None, so no reader outlives it. The
        ' output values still reach the caller through the ByRef SPProperty.
        Using DBConn As SqlConnection = OpenDBConn(DBParameters)

            Return ExecStoredProcedure(SPProperty, DBConn, ReturnScalar)

        End Using

    End Function
#End Region

    ''' <summary>Ritorna un datareader che rappresenta il risultato della query iniziale.</summary>
    ''' <param name="CmdText">Il testo del comando</param>
    ''' <param name="DBConn">La connessione al db da associare</param>
    ''' <param name="Behavior">Il comportamento da applicare al Datareader</param>
    ''' <param name="CommandTimeOut">Timeout del comando da associare e configurare.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ExecuteReader(ByVal CmdText As String, _
                                  ByVal DBConn As SqlConnection, _
                                  Optional ByVal Behavior As CommandBehavior = CommandBehavior.Default, _
                                  Optional ByVal CommandTimeOut As Integer = 360) As SqlDataReader

        ' The full command text is written to the file log at Info level on every call.
        TPCommon.Log.WriteLog(TPCommon.Log.LogType.Production, TPCommon.Log.LevelType.Info, TPCommon.Log.LoggerType.File, String.Format("ExecuteReader: {0}", CmdText), Nothing, Nothing)

        ' The caller owns the returned reader. The passed connection is not opened here and must
        ' already be open.
        Using DBCmd As SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand(CmdText, DBConn)
            DBCmd.CommandTimeout = CommandTimeOut

            'Eseguo la query
            Return DBCmd.ExecuteReader(Behavior)

        End Using

    End Function

    ''' <summary>Ritorna un datareader che rappresenta il risultato della query iniziale.</summary>
    ''' <param name="CmdText">Il testo del comando</param>
    ''' <param name="ConnectionString">Stringa di connessione formattata</param>
    ''' <param name="Behavior">Il comportamento da applicare al Datareader</param>
    ''' <returns></returns>
    ''' <remarks>Questo metodo apre anche una connessione.</remarks>
    Public Function ExecuteReader(ByVal CmdText As String, _
                                  ByVal ConnectionString As String, _
                                  Optional ByVal Behavior As CommandBehavior = CommandBehavior.Default) As SqlDataReader

        ' The connection opened here can only be reached through the reader, so it is always
        ' closed together with the reader, or here when the query throws.
        Dim DBConn As SqlConnection = OpenDBConn(ConnectionString)
        Try
            Return ExecuteReader(CmdText, DBConn, Behavior Or CommandBehavior.CloseConnection, 360)
        Catch
            DBConn.Dispose()
            Throw
        End Try

    End Function

    ''' <summary>Ritorn il valore scalare della prima proprietà della prima riga di ritorno della query di partenza.</summary>
    ''' <param name="CmdText">La query da eseguire</param>
    ''' <param name="DBConn">Connessione a un db</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ExecuteScalar(ByVal CmdText As String, _
                                  ByVal DBConn As SqlConnection) As Object

        TPCommon.Log.WriteLog(TPCommon.Log.LogType.Production, TPCommon.Log.LevelType.Info, TPCommon.Log.LoggerType.File, String.Format("ExecuteScalar: {0}", CmdText), Nothing, Nothing)

        ' There is no Open here and no timeout is set, so the connection must already be open and
        ' the SqlCommand default of 30 seconds applies.
        Using DBCmd As SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand(CmdText, DBConn)
            'Eseguo la query
            Return DBCmd.ExecuteScalar()
        End Using

    End Function

    ''' <summary>Ritorna il valore scalare della prima proprietà della prima riga di ritorno della query di partenza.</summary>
    ''' <param name="CmdText">La comando o la query da eseguire.</param>
    ''' <param name="DBConn">Connessione a un db</param>
    ''' <param name="Timeout">Imposta il timeout del comando. Secondi. Opzionale.</param>
    ''' <returns>Il record counter di record modificati.</returns>
    ''' <remarks></remarks>
    Public Function ExecuteNonQuery(ByVal CmdText As String, _
                                    ByVal DBConn As SqlConnection, _
                                    Optional ByVal Timeout As Integer = 30) As Integer

        ' The default timeout is 30 seconds, unlike the 360 used by the other query methods.
        TPCommon.Log.WriteLog(TPCommon.Log.LogType.Production, TPCommon.Log.LevelType.Info, TPCommon.Log.LoggerType.File, String.Format("ExecuteNonQuery: {0}", CmdText), Nothing, Nothing)

        'Deve essere utilizzata la connessione passata
        If DBConn.State = ConnectionState.Closed Then DBConn.Open()

        'Eseguo il comando
        Using DBCmd As New SqlClient.SqlCommand(CmdText, DBConn)
            DBCmd.CommandTimeout = Timeout
            Return DBCmd.ExecuteNonQuery
        End Using

    End Function

    ''' <summary>Ritorna un datatable dello schema dal resultato della query iniziale.</summary>
    ''' <param name="CmdText">La query da eseguire.</param>
    ''' <param name="DBConn">Connessione a un db.</param>
    ''' <returns>Un datatable.</returns>
    ''' <remarks>I vincoli non vengono ritornati in quanto tenuti in altre colleghate ai campi della tabella.</remarks>
    Public Function GetDataTableSchema(ByVal CmdText As String, _
                                       ByVal DBConn As SqlConnection) As DataTable

        Dim dt As New DataTable

        Using da As New System.Data.SqlClient.SqlDataAdapter(CmdText, DBConn)
            ' The adapter opens a closed connection and closes it again, but leaves an open
            ' connection open. Only the column structure and keys are read, never rows.
            da.FillSchema(dt, SchemaType.Source)
        End Using

        Return dt

    End Function

    ''' <summary>Ritorna un datatable che rappresenta il risultato della query iniziale.</summary>
    ''' <param name="CmdText">La query da eseguire.</param>
    ''' <param name="DBConn">Connessione a un db.</param>
    ''' <param name="PrimaryKeyColumnName">Il nome del constraints principale (primary key), da settare automaticamente. (facoltativo, default : a capo).</param>
    ''' <param name="CommandTimeOut">Timeout del comando da associare e configurare.</param>
    ''' <returns>Un datatable che rappresenta la query.</returns>
    ''' <remarks></remarks>
    Public Function GetDataTable(ByVal CmdText As String, _
                                 ByVal DBConn As SqlConnection, _
                                 Optional ByVal PrimaryKeyColumnName As String = Nothing, _
                                 Optional ByVal CommandTimeOut As Integer = 360) As DataTable

        Dim dt As New DataTable

        TPCommon.Log.WriteLog(TPCommon.Log.LogType.Production, TPCommon.Log.LevelType.Info, TPCommon.Log.LoggerType.File, String.Format("GetDataTable: {0}", CmdText), Nothing, Nothing)

        Dim da As New System.Data.SqlClient.SqlDataAdapter(CmdText, DBConn)

        Try
            da.SelectCommand.CommandTimeout = CommandTimeOut
            ' As with FillSchema, a closed connection is opened and closed again by Fill. The
            ' timeout must be set on SelectCommand before this call.
            da.Fill(dt)
        Finally
            If da IsNot Nothing Then da.Dispose()
        End Try

        ' Setting PrimaryKey throws if the loaded rows already hold duplicate or NULL values in
        ' that column.
        If PrimaryKeyColumnName IsNot Nothing AndAlso Not PrimaryKeyColumnName.Trim.Equals(String.Empty) Then dt.PrimaryKey = New DataColumn() {dt.Columns(PrimaryKeyColumnName)}

        Return dt

    End Function

    ''' <summary>Ritorna un datatable che rappresenta il risultato della query iniziale.</summary>
    ''' <param name="CmdText">La query da eseguire.</param>
    ''' <param name="DBConn">Connessione a un db.</param>
    ''' <param name="PrimaryKeyColumnsName">Elenco di nomi della chiave primaria (facoltativo, default : a capo).</param>
    ''' <param name="CommandTimeOut">Timeout del comando da associare e configurare.</param>
    ''' <returns>Un datatable che rappresenta la query.</returns>
    ''' <remarks></remarks>
    Public Function GetDataTable(ByVal CmdText As String, _
                                 ByVal DBConn As SqlConnection, _
                                 ByVal PrimaryKeyColumnsName() As String, _
                                 Optional ByVal CommandTimeOut As Integer = 360) As DataTable

        Dim dt As New DataTable

        TPCommon.Log.WriteLog(TPCommon.Log.LogType.Production, TPCommon.Log.LevelType.Info, TPCommon.Log.LoggerType.File, String.Format("GetDataTable: {0}", CmdText), Nothing, Nothing)
        Dim da As New System.Data.SqlClient.SqlDataAdapter(CmdText, DBConn)

        Try
            da.SelectCommand.CommandTimeout = CommandTimeOut
            da.Fill(dt)
        Finally
            If da IsNot Nothing Then da.Dispose()
        End Try

        If PrimaryKeyColumnsName IsNot Nothing AndAlso Not PrimaryKeyColumnsName.Length.Equals(0) Then

            Dim keyPrimaryName As String
            Dim keyColumns(-1) As DataColumn

            For Each keyPrimaryName In PrimaryKeyColumnsName

                ' The array grows by one slot for each name, so the key columns keep the order of
                ' the names, e.g. {"A","B"} gives the key (A, B).
                ReDim Preserve keyColumns(keyColumns.GetUpperBound(0) + 1)
                keyColumns(keyColumns.GetUpperBound(0)) = dt.Columns(keyPrimaryName)

            Next keyPrimaryName

            ' As with the single column, duplicate key values in the loaded rows make this
            ' assignment throw.
            dt.PrimaryKey = keyColumns

        End If

        Return dt

    End Function

    ''' <summary>Ritorna una tabella hash creata a partire da due colonne appartenenti alla query passata come parametro.</summary>
    ''' <param name="CmdText">La query da eseguire.</param>
    ''' <param name="KeyField">Il nome della colonna presa dalla query che costituirà la chiave di ricerca della tabella hash costruita.</param>
    ''' <param name="ValueField">Il nome della chiave a cui associare la elativa chiave (KeyField).</param>
    ''' <param name="DBConn">Connessione da utilizzare.</param>
    ''' <returns>Una hash table.</returns>
    ''' <remarks></remarks>
    Public Function GetHashTable(ByVal CmdText As String, ByVal KeyField As String, ByVal ValueField As String, ByVal DBConn As SqlConnection) As Hashtable

        ' This uses the Default behavior, so the passed connection stays open after the reader is
        ' closed.
        Dim reader As SqlDataReader = ExecuteReader(CmdText, DBConn)
        Dim ht As New Hashtable

        Try
            While reader.Read
                ' Hashtable.Add throws on a repeated key. Keys keep their database type, so an int
                ' column must be looked up with an Integer, not a Long. NULL values are stored as
                ' DBNull.Value.
                ht.Add(reader(KeyField), reader(ValueField))
            End While
        Finally
            reader.Close()
        End Try
        reader = Nothing

        Return ht

    End Function

    ''' <summary>Ritorna il primo valore disponibile dall'analisi dei record della tabella passata.</summary>
    ''' <param name="DBConn">Connessione da utilizzare.</param>
    ''' <param name="TableName">Il nome della tabella dove cercare il primo Id disponibile</param>
    ''' <param name="IDFieldName">Il nome del campo della tabella che tiene il codice univoco.</param>
    ''' <returns>Un Integer che rappresenta il primo valore disponibile (Id + 1) che al momento non è stato ancora usato.</returns>
    ''' <remarks>Implementazione MSSQLServer.</remarks>
    Public Function GetID(ByVal DBConn As SqlConnection, _
                          ByVal TableName As String, _
                          ByVal IDFieldName As String) As Integer

        Dim reader As SqlDataReader
        Dim prevID As Integer
        Dim currentID As Integer
        Dim CmdText As String

        ' The scan relies on the ascending order, since the gap test only looks at consecutive
        ' values.
        CmdText = "SELECT " & IDFieldName & " FROM " & TableName & " ORDER BY " & IDFieldName & " ASC"
        reader = ExecuteReader(CmdText, DBConn, CommandBehavior.SingleResult)

        ' Starting from 0 means the smallest value ever returned is 1.
        prevID = 0
        Try
            Do While reader.Read
                ' CInt throws on a NULL or a non-numeric ID.
                currentID = CInt(reader.Item(IDFieldName))

                ' The first gap in the sorted IDs ends the scan. IDs 1,2,3,5 give 4, IDs 1,2,3 give 4,
                ' an empty table gives 1, and IDs starting at 3 give 1. Repeated IDs differ by 0 and
                ' do not stop the scan.
                If currentID - prevID > 1 Then
                    Exit Do
                Else
                    prevID = currentID
                End If
            Loop
        Finally
            reader.Close()
        End Try
        reader = Nothing

        Return prevID + 1

    End Function

    ''' <summary>
    ''' This is used only by the typed CreateParameter. Unsigned types, VarNumeric and unlisted
    ''' types all map to Variant, and Date and Time both map to DateTime.
    ''' </summary>
    Private Function GetSqlDbType(ByVal dbT As DbType) As SqlDbType

        Select Case dbT
            Case DbType.AnsiString
                Return SqlDbType.VarChar
            Case DbType.AnsiStringFixedLength
                Return SqlDbType.Char
            Case DbType.Binary
                Return SqlDbType.Binary
            Case DbType.Boolean
                Return SqlDbType.Bit
            Case DbType.Byte
                Return SqlDbType.TinyInt
            Case DbType.Currency
                Return SqlDbType.Money
            Case DbType.Date
                Return SqlDbType.DateTime
            Case DbType.DateTime
                Return SqlDbType.DateTime
            Case DbType.Decimal
                Return SqlDbType.Decimal
            Case DbType.Double
                Return SqlDbType.Float
            Case DbType.Guid
                Return SqlDbType.UniqueIdentifier
            Case DbType.Int16
                Return SqlDbType.SmallInt
            Case DbType.Int32
                Return SqlDbType.Int
            Case DbType.Int64
                Return SqlDbType.BigInt
            Case DbType.Object
                Return SqlDbType.Variant
            Case DbType.SByte
                Return SqlDbType.TinyInt
            Case DbType.Single
                Return SqlDbType.Float
            Case DbType.String
                Return SqlDbType.NVarChar
            Case DbType.StringFixedLength
                Return SqlDbType.NChar
            Case DbType.Time
                Return SqlDbType.DateTime
            Case DbType.UInt16
                Return SqlDbType.Variant
            Case DbType.UInt32
                Return SqlDbType.Variant
            Case DbType.UInt64
                Return SqlDbType.Variant
            Case DbType.VarNumeric
                Return SqlDbType.Variant
            Case Else
                Return SqlDbType.Variant
        End Select

    End Function

    ''' <summary>Ritorna la struttura della tabella passata (<paramref name="TableName">TableName</paramref>).</summary>
    ''' <param name="DBConn">Connessione da utilizzare.</param>
    ''' <param name="TableName">Il nome della tabella.</param>
    ''' <returns>Una tabella con la struttura della tabella passata.</returns>
    ''' <remarks></remarks>
    Public Function GetTableSchema(ByVal DBConn As SqlConnection, ByVal TableName As String) As DataTable

        Dim dt As New DataTable

        Using da As New System.Data.SqlClient.SqlDataAdapter(String.Format("SELECT * FROM {0}", TableName), DBConn)
            ' SchemaType.Mapped applies the adapter's table mappings, and this new adapter has
            ' none.
            da.FillSchema(dt, SchemaType.Mapped)
        End Using

        Return dt

    End Function

End Class
