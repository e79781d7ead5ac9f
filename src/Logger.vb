Imports System.IO

''' <summary>
''' Log dell'applicazione: righe con data e ora nel file MiriLor.log accanto all'eseguibile,
''' scritte a partire dal livello impostato con Initialize.
''' </summary>
Public Class Logger

    ''' <summary>
    ''' _lock guards creating, writing to and disposing _writer, so lines from different threads
    ''' never interleave and Cleanup cannot dispose the writer in the middle of a write.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object()
    Private Shared _writer As StreamWriter
    Private Shared _minLevel As LogLevel = LogLevel.Info

    ''' <summary>
    ''' Initialize can be called again: the level is always updated, but the file is opened only
    ''' once. It is opened in append mode with AutoFlush, so each line reaches the file at once. If
    ''' opening fails, _writer stays Nothing and every later write is dropped.
    ''' </summary>
    Public Shared Sub Initialize(minLevel As LogLevel)
        SyncLock _lock
            _minLevel = minLevel
            If _writer IsNot Nothing Then Return
            Try
                _writer = New StreamWriter(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MiriLor.log"), True) With {.AutoFlush = True}
            Catch
                ' Senza file di log l'applicazione continua
            End Try
        End SyncLock
    End Sub

    Public Shared Sub Info(message As String, category As String)
        Write(LogLevel.Info, message, category)
    End Sub

    Public Shared Sub Warning(message As String, category As String)
        Write(LogLevel.Warning, message, category)
    End Sub

    Public Shared Sub [Error](message As String, category As String)
        Write(LogLevel.Error, message, category)
    End Sub

    Private Shared Sub Write(level As LogLevel, message As String, category As String)
        ' Levels below _minLevel, by the numeric order of LogLevel, return here before taking the
        ' lock.
        If level < _minLevel Then Return
        SyncLock _lock
            _writer?.WriteLine($"{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff} [{level}] [{category}] {message}")
        End SyncLock
    End Sub

    ''' <summary>
    ''' After Cleanup, writes are dropped until Initialize opens the file again.
    ''' </summary>
    Public Shared Sub Cleanup()
        SyncLock _lock
            _writer?.Dispose()
            _writer = Nothing
        End SyncLock
    End Sub

End Class
