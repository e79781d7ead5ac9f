' Stores an ordered list of file-name tokens in two user settings and builds file names from them.
' SaveConfiguration writes the token ids joined by "|" into FileNamingPattern, and the non-empty
' custom values as "id:value" items joined by ";" into FileNamingCustomValues. LoadConfiguration
' reverses this against a catalog of available tokens and keeps only ids found in that catalog.
' GenerateFileName loads the settings with its own fixed catalog, joins each token's GenerateValue
' and appends the last format as the extension. When the settings are empty or a step throws, it
' falls back to a default token list or a fixed name-date-time pattern.
Imports System.Text

''' <summary>
''' Gestisce la configurazione della nomenclatura file: salvataggio, caricamento e generazione
''' </summary>
Public Class FileNamingConfiguration

    ''' <summary>
    ''' Salva la configurazione della nomenclatura nelle impostazioni utente
    ''' </summary>
    Public Shared Sub SaveConfiguration(tokens As List(Of FileNamingToken))
        Try
            ' Salva la lista dei token selezionati in ordine
            Dim selectedTokenIds = New List(Of String)()
            Dim customValues = New Dictionary(Of String, String)()

            ' List order is file-name order. Repeated ids, such as two underscore separators, each
            ' stay in the pattern, but they share one dictionary key, so the last custom value
            ' wins.
            For Each token In tokens
                selectedTokenIds.Add(token.Id)
                ' Only non-empty custom values are written; on load, a missing entry leaves the
                ' token's value empty.
                If Not String.IsNullOrEmpty(token.CustomValue) Then
                    customValues(token.Id) = token.CustomValue
                End If
            Next

            ' Salva in formato serializzato semplice
            ' Separiamo perché ApplicationSettings non supporta lista di oggetti complessi
            My.Settings.FileNamingPattern = String.Join("|", selectedTokenIds)

            ' Serializza i valori custom come stringa key:value separata da ;
            If customValues.Count > 0 Then
                Dim customList = New List(Of String)()
                For Each kvp In customValues
                    ' For example, custom_name with the value "Take" becomes the item
                    ' "custom_name:Take".
                    customList.Add($"{kvp.Key}:{kvp.Value}")
                Next
                My.Settings.FileNamingCustomValues = String.Join(";", customList)
            Else
                ' The setting is cleared so that custom values from an earlier save don't come
                ' back on load.
                My.Settings.FileNamingCustomValues = ""
            End If

            ' Errors are logged and rethrown, so the caller learns that the save failed.
            My.Settings.Save()
        Catch ex As Exception
            Logger.Error($"Errore salvataggio configurazione nomenclatura: {ex.Message}", "FileNaming")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Carica la configurazione della nomenclatura dalle impostazioni utente
    ''' </summary>
    Public Shared Function LoadConfiguration(availableTokens As List(Of FileNamingToken)) As List(Of FileNamingToken)
        Try
            Dim selectedTokens = New List(Of FileNamingToken)()

            ' Carica i pattern salvati
            Dim patternString = My.Settings.FileNamingPattern
            ' An empty pattern is treated as "nothing saved". Saving an empty token list also
            ' produces an empty pattern, so it loads as the default layout.
            If String.IsNullOrEmpty(patternString) Then
                Return GetDefaultConfiguration(availableTokens)
            End If

            ' Carica i valori custom
            Dim customValuesString = My.Settings.FileNamingCustomValues
            Dim customValues = New Dictionary(Of String, String)()

            If Not String.IsNullOrEmpty(customValuesString) Then
                ' Split only at a ";" that starts the next "id:" item, so a value holding ";"
                ' (the ":" is replaced in custom names) is kept whole.
                For Each item In RegularExpressions.Regex.Split(customValuesString, ";(?=[^;:]+:)")
                    ' Items without ":" are skipped. Splitting with a count of 2 keeps any later
                    ' ":" inside the value, so "custom_name:a:b" gives the key custom_name and the
                    ' value "a:b".
                    If item.Contains(":") Then
                        Dim parts = item.Split(New Char() {":"c}, 2)
                        ' A repeated id overwrites the earlier entry.
                        customValues(parts(0)) = parts(1)
                    End If
                Next
            End If

            ' Ricostruisci i token selezionati in ordine
            Dim tokenIds = patternString.Split("|"c)
            For Each tokenId In tokenIds
                ' Ids missing from availableTokens are dropped without error, so ids the catalog
                ' no longer holds simply vanish from the result.
                Dim sourceToken = availableTokens.FirstOrDefault(Function(t) t.Id = tokenId)
                If sourceToken IsNot Nothing Then
                    ' A fresh token is built from the catalog entry, so the result can hold the
                    ' same id several times, and setting IsSelected or CustomValue here leaves
                    ' availableTokens unchanged.
                    Dim token As New FileNamingToken(sourceToken.Id, sourceToken.CategoryKey,
                                                   sourceToken.DisplayNameKey, sourceToken.TokenType)
                    token.IsSelected = True

                    ' Applica valore custom se presente
                    If customValues.ContainsKey(tokenId) Then
                        ' Every occurrence of the same id receives the same custom value.
                        token.CustomValue = customValues(tokenId)
                    End If

                    selectedTokens.Add(token)
                End If
            Next

            Return selectedTokens
        Catch ex As Exception
            Logger.Error($"Errore caricamento configurazione nomenclatura: {ex.Message}", "FileNaming")
            ' Unlike SaveConfiguration, a failure here is logged and answered with the default
            ' layout instead of an exception.
            Return GetDefaultConfiguration(availableTokens)
        End Try
    End Function

    ''' <summary>
    ''' Restituisce una configurazione predefinita semplice
    ''' </summary>
    Private Shared Function GetDefaultConfiguration(availableTokens As List(Of FileNamingToken)) As List(Of FileNamingToken)
        Try
            ' Configurazione predefinita: NomePersonalizzato_DataNumerica_Orario
            Dim defaultTokenIds = New String() {"custom_name", "separator_underscore", "date_numeric", "separator_underscore", "time_24h"}
            Dim defaultTokens = New List(Of FileNamingToken)()

            For Each tokenId In defaultTokenIds
                Dim sourceToken = availableTokens.FirstOrDefault(Function(t) t.Id = tokenId)
                If sourceToken IsNot Nothing Then
                    Dim token As New FileNamingToken(sourceToken.Id, sourceToken.CategoryKey,
                                                   sourceToken.DisplayNameKey, sourceToken.TokenType)
                    token.IsSelected = True

                    ' Imposta nome personalizzato di default
                    If tokenId = "custom_name" Then
                        ' Only custom_name gets a starting value; the other default tokens take
                        ' their text from the clock or are fixed separators.
                        token.CustomValue = "MyRecording"
                    End If

                    defaultTokens.Add(token)
                End If
            Next

            Return defaultTokens
        Catch ex As Exception
            ' An empty list makes GenerateFileName skip its token path and use
            ' GenerateDefaultFileName.
            Return New List(Of FileNamingToken)()
        End Try
    End Function

    ''' <summary>
    ''' Genera un nome file basato sulla configurazione corrente
    ''' </summary>
    Public Shared Function GenerateFileName(Optional useCurrentSettings As Boolean = True,
                                          Optional referenceTime As DateTime? = Nothing) As String
        Try
            ' Passing False skips the saved layout and goes straight to the fixed default pattern.
            If useCurrentSettings Then
                ' Carica la configurazione salvata usando dummy tokens
                Dim availableTokens As New List(Of FileNamingToken)()
                ' The catalog is built here so that generation needs no UI. Saved ids not listed
                ' in InitializeDummyTokens are ignored by LoadConfiguration.
                InitializeDummyTokens(availableTokens)
                Dim selectedTokens = LoadConfiguration(availableTokens)

                If selectedTokens.Count > 0 Then
                    ' Genera nome file basato sui token
                    Dim fileNameBuilder = New StringBuilder()

                    For Each token In selectedTokens
                        ' Token texts are appended in saved order with nothing added between them,
                        ' so separators come only from separator tokens. For example, custom_name
                        ' "Take", separator_underscore and time_24h at 14:07:09 give
                        ' "Take_140709".
                        fileNameBuilder.Append(token.GenerateValue(referenceTime))
                    Next

                    ' Aggiungi estensione
                    Dim extension As String = "wav"
                    Try
                        ' A null LastFormat falls back to WAV, and the result is lowercased, so
                        ' "MP3" ends the name with ".mp3". A failing settings read keeps "wav".
                        extension = If(My.Settings.LastFormat, "WAV").ToLowerInvariant()
                    Catch
                        extension = "wav"
                    End Try

                    fileNameBuilder.Append(".")
                    fileNameBuilder.Append(extension)

                    Return fileNameBuilder.ToString()
                End If
            End If

            ' Fallback alla generazione predefinita esistente
            Return GenerateDefaultFileName(referenceTime)

        Catch ex As Exception
            ' Any error while loading or generating still yields a name, through the fixed
            ' pattern.
            Logger.Error($"Errore generazione nome file: {ex.Message}", "FileNaming")
            Return GenerateDefaultFileName(referenceTime)
        End Try
    End Function

    ''' <summary>
    ''' Inizializza una lista di dummy tokens per generazione nomi
    ''' Usata per calcolare GenerateValue senza dipendenze da UI
    ''' </summary>
    Private Shared Sub InitializeDummyTokens(tokenList As List(Of FileNamingToken))
        ' The list is cleared first so it holds exactly this catalog, with no leftover entries.
        tokenList.Clear()
        ' Basic
        tokenList.Add(New FileNamingToken("custom_name", "FileNaming_Cat_Basic", "FileNaming_Item_CustomName", TokenType.Custom))
        tokenList.Add(New FileNamingToken("mode", "FileNaming_Cat_Basic", "FileNaming_Item_Mode", TokenType.Basic))
        tokenList.Add(New FileNamingToken("counter", "FileNaming_Cat_Basic", "FileNaming_Item_Counter", TokenType.Basic))

        ' Date/Time
        tokenList.Add(New FileNamingToken("date_numeric", "FileNaming_Cat_DateTime", "FileNaming_Item_DateNumeric", TokenType.DateTime))
        tokenList.Add(New FileNamingToken("date_text", "FileNaming_Cat_DateTime", "FileNaming_Item_DateText", TokenType.DateTime))
        tokenList.Add(New FileNamingToken("time_24h", "FileNaming_Cat_DateTime", "FileNaming_Item_Time24h", TokenType.DateTime))
        tokenList.Add(New FileNamingToken("time_12h", "FileNaming_Cat_DateTime", "FileNaming_Item_Time12h", TokenType.DateTime))
        tokenList.Add(New FileNamingToken("weekday_full", "FileNaming_Cat_DateTime", "FileNaming_Item_WeekdayFull", TokenType.DateTime))
        tokenList.Add(New FileNamingToken("weekday_short", "FileNaming_Cat_DateTime", "FileNaming_Item_WeekdayShort", TokenType.DateTime))
        tokenList.Add(New FileNamingToken("hour_24", "FileNaming_Cat_DateTime", "FileNaming_Item_Hour24", TokenType.DateTime))
        tokenList.Add(New FileNamingToken("hour_12", "FileNaming_Cat_DateTime", "FileNaming_Item_Hour12", TokenType.DateTime))
        tokenList.Add(New FileNamingToken("minutes", "FileNaming_Cat_DateTime", "FileNaming_Item_Minutes", TokenType.DateTime))
        tokenList.Add(New FileNamingToken("seconds", "FileNaming_Cat_DateTime", "FileNaming_Item_Seconds", TokenType.DateTime))

        ' Separatori
        tokenList.Add(New FileNamingToken("separator_underscore", "FileNaming_Cat_Separators", "FileNaming_Item_SepUnderscore", TokenType.Separator))
        tokenList.Add(New FileNamingToken("separator_dash", "FileNaming_Cat_Separators", "FileNaming_Item_SepDash", TokenType.Separator))
        tokenList.Add(New FileNamingToken("separator_space", "FileNaming_Cat_Separators", "FileNaming_Item_SepSpace", TokenType.Separator))
        tokenList.Add(New FileNamingToken("separator_dot", "FileNaming_Cat_Separators", "FileNaming_Item_SepDot", TokenType.Separator))
    End Sub

    ''' <summary>
    ''' Genera nome file con formato predefinito
    ''' </summary>
    Private Shared Function GenerateDefaultFileName(Optional referenceTime As DateTime? = Nothing) As String
        Try
            ' The timestamp is written as yyyyMMdd, then HHmmss, with underscores between the
            ' parts; for example, 14:07:09 gives "140709" as the time part.
            Dim timestamp As DateTime = If(referenceTime.HasValue, referenceTime.Value, DateTime.Now)

            ' Formato predefinito: MyRecording_YYYYMMDD_HHMMSS.ext
            Dim fileNameBuilder = New StringBuilder()
            fileNameBuilder.Append("MyRecording")
            fileNameBuilder.Append("_")
            fileNameBuilder.Append(timestamp.ToString("yyyyMMdd"))
            fileNameBuilder.Append("_")
            fileNameBuilder.Append(timestamp.ToString("HHmmss"))

            ' Aggiungi estensione
            Dim extension As String = "wav"
            Try
                ' Same extension rule as GenerateFileName: LastFormat lowercased, or "wav" when it
                ' is null or cannot be read.
                extension = If(My.Settings.LastFormat, "WAV").ToLowerInvariant()
            Catch
                extension = "wav"
            End Try

            fileNameBuilder.Append(".")
            fileNameBuilder.Append(extension)

            Return fileNameBuilder.ToString()
        Catch ex As Exception
            ' Fallback molto semplice
            Dim timestamp As DateTime = If(referenceTime.HasValue, referenceTime.Value, DateTime.Now)
            ' This last-resort name reads no settings and always uses the wav extension.
            Return $"DORRALIX_rec_{timestamp:yyyyMMdd_HHmmss}.wav"
        End Try
    End Function

End Class
