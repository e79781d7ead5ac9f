''' <summary>
''' Defines an exception hierarchy rooted at DORRALIXException, so a caller can catch all of these
''' errors with one handler or catch only one area's errors. Each derived type keeps the message and
''' optional inner exception of Exception and adds settable properties for context: device type and
''' id, FFmpeg path and exit code, a recording or preview state, or an export format and output
''' path. The constructors only store their arguments and never check them.
''' </summary>
Public Class DORRALIXException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class

Public Class AudioDeviceException
    Inherits DORRALIXException

    Public Property DeviceType As String
    Public Property DeviceId As String

    ''' <summary>
    ''' When deviceId is omitted it is an empty string, the same value the overload at the end of
    ''' this class stores, so an empty DeviceId means no id was given.
    ''' </summary>
    Public Sub New(message As String, deviceType As String, Optional deviceId As String = "")
        MyBase.New(message)
        Me.DeviceType = deviceType
        Me.DeviceId = deviceId
    End Sub

    Public Sub New(message As String, deviceType As String, deviceId As String, innerException As Exception)
        MyBase.New(message, innerException)
        Me.DeviceType = deviceType
        Me.DeviceId = deviceId
    End Sub

    Public Sub New(message As String, deviceType As String, innerException As Exception)
        MyBase.New(message, innerException)
        Me.DeviceType = deviceType
        Me.DeviceId = ""
    End Sub
End Class

Public Class FFmpegException
    Inherits DORRALIXException

    Public Property FFmpegPath As String
    Public Property ExitCode As Integer

    ''' <summary>
    ''' ExitCode is -1 when the caller supplies no exit code.
    ''' </summary>
    Public Sub New(message As String, ffmpegPath As String, Optional exitCode As Integer = -1)
        MyBase.New(message)
        Me.FFmpegPath = ffmpegPath
        Me.ExitCode = exitCode
    End Sub

    ''' <summary>
    ''' This overload never sets ExitCode, so it stays at the Integer default of 0 rather than -1,
    ''' and a 0 here does not show that the process exited with code 0.
    ''' </summary>
    Public Sub New(message As String, ffmpegPath As String, innerException As Exception)
        MyBase.New(message, innerException)
        Me.FFmpegPath = ffmpegPath
    End Sub
End Class

Public Class RecordingException
    Inherits DORRALIXException

    Public Property RecordingState As String

    ''' <summary>
    ''' RecordingState is a free-form string that is stored as given.
    ''' </summary>
    Public Sub New(message As String, recordingState As String)
        MyBase.New(message)
        Me.RecordingState = recordingState
    End Sub

    Public Sub New(message As String, recordingState As String, innerException As Exception)
        MyBase.New(message, innerException)
        Me.RecordingState = recordingState
    End Sub
End Class

Public Class PreviewException
    Inherits DORRALIXException

    Public Property PreviewState As String

    Public Sub New(message As String, previewState As String)
        MyBase.New(message)
        Me.PreviewState = previewState
    End Sub

    Public Sub New(message As String, previewState As String, innerException As Exception)
        MyBase.New(message, innerException)
        Me.PreviewState = previewState
    End Sub
End Class

Public Class ExportException
    Inherits DORRALIXException

    Public Property ExportFormat As String
    Public Property OutputPath As String

    ''' <summary>
    ''' Both values are stored unchanged, Nothing included.
    ''' </summary>
    Public Sub New(message As String, exportFormat As String, outputPath As String)
        MyBase.New(message)
        Me.ExportFormat = exportFormat
        Me.OutputPath = outputPath
    End Sub

    Public Sub New(message As String, exportFormat As String, outputPath As String, innerException As Exception)
        MyBase.New(message, innerException)
        Me.ExportFormat = exportFormat
        Me.OutputPath = outputPath
    End Sub
End Class
