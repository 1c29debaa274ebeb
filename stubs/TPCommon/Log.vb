' Stand-in for the maker's common library TPCommon (not in this repository and not to be had):
' only the members that JalreLor calls. WriteLog appends one timestamped line to the file
' TPCommon.log beside the running program (AppContext.BaseDirectory).

''' <summary>Scrive righe di log su file.</summary>
Public Module Log

    Public Enum LogType
        Production
    End Enum

    Public Enum LevelType
        Info
    End Enum

    Public Enum LoggerType
        File
    End Enum

    ''' <summary>Percorso del file di log.</summary>
    Private ReadOnly LogFile As String = IO.Path.Combine(AppContext.BaseDirectory, "TPCommon.log")

    Private ReadOnly LogLock As New Object

    ''' <summary>Aggiunge una riga al log: data e ora, tipo, livello e messaggio.</summary>
    Public Sub WriteLog(ByVal Type As LogType, ByVal Level As LevelType, ByVal Logger As LoggerType,
                        ByVal Message As String, ByVal Ex As Exception, ByVal Source As Object)
        Dim line As String = String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1} {2} {3}", Date.Now, Type, Level, Message)
        SyncLock LogLock
            IO.File.AppendAllText(LogFile, line & Environment.NewLine)
        End SyncLock
    End Sub

End Module
