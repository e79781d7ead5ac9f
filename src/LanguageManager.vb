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
    ''' </summary>
    Public Shared Sub ChangeLanguage(code As String)
        Localization.SetLanguage(code)
        RaiseEvent LanguageChanged()
    End Sub

End Class
