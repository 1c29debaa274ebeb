' Stand-in for SQL Server, which is not to be had here: listens on a loopback port and speaks as
' much TDS (MS-TDS 7.4) as System.Data.SqlClient needs for JalreLor's MSSQLServer, handing each
' login, batch and stored-procedure call on to MariaDB. It translates no T-SQL: the SQL it is sent
' must be SQL that MariaDB runs. Settings: JALRELOR_TDS_PORT (14330) and JALRELOR_MYSQL_SERVER
' (localhost), the MariaDB server that logins are handed on to.
Imports System.Net
Imports System.Net.Sockets

Module Program
    Function Setting(ByVal Name As String, ByVal DefaultValue As String) As String
        Dim value As String = Environment.GetEnvironmentVariable(Name)
        Return If(String.IsNullOrEmpty(value), DefaultValue, value)
    End Function

    Sub Main()
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim port As Integer = CInt(Setting("JALRELOR_TDS_PORT", "14330"))
        Dim mariaDb As String = Setting("JALRELOR_MYSQL_SERVER", "localhost")
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:{0}, handing on to MariaDB at {1}", port, mariaDb)
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient(), mariaDb)
            Dim worker As New Threading.Thread(AddressOf session.Run) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub
End Module
