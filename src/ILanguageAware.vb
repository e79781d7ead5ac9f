''' <summary>
''' No language is passed; implementers read the current setting themselves.
''' </summary>
Public Interface ILanguageAware
    ' Chiamato SUBITO DOPO aver cambiato My.Settings.UILanguage e prima di qualunque
    ' ridisegno. L'implementazione deve applicare le risorse della lingua corrente.
    Sub OnLanguageChanged()
End Interface
