Imports System.Globalization

''' <summary>
''' Rappresenta un elemento della nomenclatura file con logica di generazione
''' </summary>
Public Class FileNamingToken

    ''' <summary>
    ''' Identificatore univoco del token
    ''' </summary>
    Public Property Id As String

    ''' <summary>
    ''' Chiave localizzazione della categoria
    ''' </summary>
    Public Property CategoryKey As String

    ''' <summary>
    ''' Chiave localizzazione del nome
    ''' </summary>
    Public Property DisplayNameKey As String

    ''' <summary>
    ''' Determina se il token è attualmente selezionato
    ''' </summary>
    Public Property IsSelected As Boolean

    ''' <summary>
    ''' Tipo di token per categorizzazione
    ''' </summary>
    Public Property TokenType As TokenType

    ''' <summary>
    ''' Valore personalizzato (per "Nome Personalizzato")
    ''' </summary>
    Public Property CustomValue As String

    ''' <summary>
    ''' Crea un nuovo FileNamingToken
    ''' </summary>
    Public Sub New(id As String, categoryKey As String, displayNameKey As String, tokenType As TokenType)
        ' CustomValue starts as an empty string, not Nothing, and IsSelected as False.
        Me.Id = id
        Me.CategoryKey = categoryKey
        Me.DisplayNameKey = displayNameKey
        Me.IsSelected = False
        Me.TokenType = tokenType
        ' Valore custom vuoto per default
        Me.CustomValue = ""
    End Sub

    ''' <summary>
    ''' Ottiene il nome visualizzato localizzato, aggiungendo il valore custom se presente
    ''' </summary>
    Public Function GetDisplayName() As String
        Dim baseName As String = Localization.T(DisplayNameKey)

        ' Only Custom tokens with a non-blank value show it, as "Name: value".
        If TokenType = TokenType.Custom AndAlso Not String.IsNullOrWhiteSpace(CustomValue) Then
            Return $"{baseName}: {CustomValue}"
        End If

        Return baseName
    End Function

    ''' <summary>
    ''' Genera il valore per questo token in base al tipo e riferimento orario
    ''' </summary>
    Public Function GenerateValue(Optional referenceTime As DateTime? = Nothing) As String
        Dim timestamp As DateTime = If(referenceTime.HasValue, referenceTime.Value, DateTime.Now)

        ' The value is chosen by Id, not by TokenType; an unknown id yields an empty string and
        ' adds nothing to the name.
        Select Case Id
            ' Basic
            Case "custom_name"
                ' A blank custom name falls back to "MyRecording", matching the default
                ' configuration.
                Return If(String.IsNullOrWhiteSpace(CustomValue), "MyRecording", CustomValue)
            Case "mode"
                ' Compared case-insensitively; any other LastMode, including Nothing, gives the
                ' merged label.
                Return If(String.Equals(My.Settings.LastMode, "Separate", StringComparison.OrdinalIgnoreCase),
                         Localization.T("FileNaming_Mode_Separate"),
                         Localization.T("FileNaming_Mode_Merged"))
            Case "counter"
                Return "001" ' Placeholder

            ' DateTime
            Case "date_numeric"
                ' Formats without a culture argument use the current culture; the text ones use
                ' CurrentUICulture, so month and weekday names follow the UI language.
                Return timestamp.ToString("yyyyMMdd")
            Case "date_text"
                Return timestamp.ToString("dd MMMM yyyy", CultureInfo.CurrentUICulture)
            Case "time_12h"
                ' Gives six digits, a space and the AM/PM designator, e.g. "023005 PM"; a culture
                ' with an empty designator leaves a trailing space.
                Return timestamp.ToString("hhmmss tt", CultureInfo.CurrentUICulture)
            Case "time_24h"
                Return timestamp.ToString("HHmmss")
            Case "weekday_full"
                Return timestamp.ToString("dddd", CultureInfo.CurrentUICulture)
            Case "weekday_short"
                Return timestamp.ToString("ddd", CultureInfo.CurrentUICulture)
            Case "hour_24"
                Return timestamp.ToString("HH")
            Case "hour_12"
                Return timestamp.ToString("hh tt", CultureInfo.CurrentUICulture)
            Case "minutes"
                Return timestamp.ToString("mm")
            Case "seconds"
                Return timestamp.ToString("ss")

            ' Separatori
            Case "separator_underscore"
                Return "_"
            Case "separator_dash"
                Return "-"
            Case "separator_space"
                Return " "
            Case "separator_dot"
                Return "."

            Case Else
                Return ""
        End Select
    End Function

End Class
