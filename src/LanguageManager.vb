''' <summary>
''' Cambio lingua a runtime: carica la nuova lingua in Localization e avvisa le finestre aperte,
''' che si iscrivono a LanguageChanged e si tolgono alla chiusura.
''' </summary>
Public Class LanguageManager

    ''' <summary> Alzato dopo che la nuova lingua è stata caricata. </summary>
    Public Shared Event LanguageChanged()

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Applica il codice lingua ("auto", "it", "en", "es", "pt") e alza LanguageChanged.
    ''' Ogni iscritto è chiamato a parte: un errore in una finestra non ferma le altre.
    ''' </summary>
    Public Shared Sub ChangeLanguage(code As String)
        Localization.SetLanguage(code)

        Dim handlers = LanguageChangedEvent
        If handlers Is Nothing Then Return

        For Each handler As LanguageChangedEventHandler In handlers.GetInvocationList()
            Try
                handler.Invoke()
            Catch ex As Exception
                Logger.Error($"Errore aggiornamento lingua: {ex.Message}", "Localization")
            End Try
        Next
    End Sub

End Class
