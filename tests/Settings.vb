''' <summary>Connection settings for the tests, from the environment, with defaults for this machine.</summary>
Module Settings
    ''' <summary>
    ''' Empty and unset variables both fall back to the default, so an empty variable cannot clear a
    ''' value.
    ''' </summary>
    Function Setting(ByVal Name As String, ByVal DefaultValue As String) As String
        Dim value As String = Environment.GetEnvironmentVariable(Name)
        Return If(String.IsNullOrEmpty(value), DefaultValue, value)
    End Function

    ReadOnly Property MySqlServer As String = Setting("JALRELOR_MYSQL_SERVER", "localhost")
    ''' <summary>
    ''' Only the port comes from the environment; the host is fixed, with a comma before the port.
    ''' </summary>
    ReadOnly Property SqlServerInstance As String = "127.0.0.1," & Setting("JALRELOR_TDS_PORT", "14330")
    ReadOnly Property DBName As String = Setting("JALRELOR_DB_NAME", "jalrelor")
    ReadOnly Property DBUser As String = Setting("JALRELOR_DB_USER", "jalrelor")
    ReadOnly Property DBPwd As String = Setting("JALRELOR_DB_PWD", "jalrelor")
End Module
