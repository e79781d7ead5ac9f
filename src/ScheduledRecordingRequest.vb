''' <summary>
''' Queued scheduled recording request.
''' </summary>
Public Class ScheduledRecordingRequest
    ''' <summary>
    ''' Plain data holder; nothing here checks that StartTime lies ahead or that ScheduleName is
    ''' set.
    ''' </summary>
    Public Property ScheduleName As String
    Public Property StartTime As Date
    Public Property SilentMode As Boolean
    Public Property PreNotification As Boolean
End Class
