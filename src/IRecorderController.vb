''' <summary>
''' Interfaccia per il controller di registrazione, fornisce accesso alle funzionalità di registrazione audio.
''' </summary>
Public Interface IRecorderController
    ''' <summary>
    ''' Verifica se è in corso una registrazione.
    ''' </summary>
    Function IsCurrentlyRecording() As Boolean

    ''' <summary>
    ''' Arresta la registrazione corrente.
    ''' </summary>
    Sub StopCurrentRecording()

    ''' <summary>
    ''' Pronuncia un messaggio.
    ''' </summary>
    Sub SpeakMessage(ByVal message As String)

    ''' <summary>
    ''' Avvia una registrazione a orario.
    ''' </summary>
    Function StartScheduledRecording(ByVal scheduleName As String) As Boolean
End Interface
