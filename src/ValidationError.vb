''' <summary>
''' Rappresenta un singolo errore di validazione delle impostazioni
''' </summary>
Public Class ValidationError
    ''' <summary>
    ''' Impostazione che ha generato l'errore
    ''' </summary>
    Public Property [Setting] As String

    ''' <summary>
    ''' Messaggio descrittivo dell'errore
    ''' </summary>
    Public Property ErrorMessage As String

    ''' <summary>
    ''' Both values are stored exactly as passed; null or empty text is accepted.
    ''' </summary>
    Public Sub New(setting As String, errorMessage As String)
        Me.Setting = setting
        Me.ErrorMessage = errorMessage
    End Sub
End Class
