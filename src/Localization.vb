Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Text

''' <summary>
''' Testi dell'interfaccia nelle lingue supportate (it, en, es, pt).
''' Ogni lingua è un file di testo UTF-8 in Lang\&lt;codice&gt;.txt accanto all'exe, una riga per
''' testo nella forma Chiave=Testo; le righe vuote e quelle che iniziano con # sono ignorate e
''' nel testo i due caratteri \n stanno per un a capo.
''' </summary>
''' <remarks>
''' È una Class e non un Module: la funzione T di un Module sarebbe visibile senza prefisso in
''' tutto il progetto e catturerebbe le variabili chiamate t (es. For Each t in FormHelp).
''' </remarks>
Public Class Localization

    Private Shared ReadOnly SupportedLanguages As String() = {"it", "en", "es", "pt"}

    Private Const FallbackLanguage As String = "en"

    ' I dizionari vengono sostituiti interi, mai modificati: T può essere chiamata dai thread
    ' audio mentre la UI cambia lingua, e legge sempre un dizionario completo.
    Private Shared _texts As Dictionary(Of String, String)
    Private Shared _fallback As Dictionary(Of String, String)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Testo della chiave nella lingua corrente, poi in inglese, altrimenti la chiave stessa.
    ''' Con argomenti il testo è passato a String.Format; senza argomenti torna il modello così
    ''' com'è (alcuni chiamanti lo formattano da sé).
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        If String.IsNullOrEmpty(key) Then Return ""

        Dim text As String = Nothing
        If Not TryGetText(key, text) Then Return key

        If args Is Nothing OrElse args.Length = 0 Then Return text

        Return String.Format(CultureInfo.CurrentCulture, text, args)
    End Function

    ''' <summary>
    ''' Carica la lingua indicata: "auto" o vuoto = lingua dell'interfaccia del sistema; un codice
    ''' non supportato diventa "en".
    ''' </summary>
    Public Shared Sub SetLanguage(code As String)
        Dim lang As String = NormalizeCode(code)

        Dim fallback As Dictionary(Of String, String) = LoadFile(FallbackLanguage)
        Dim texts As Dictionary(Of String, String) =
            If(lang = FallbackLanguage, fallback, LoadFile(lang))

        _fallback = fallback
        _texts = texts
    End Sub

    ''' <summary>
    ''' Imposta il Text del form e dei suoi controlli (ricorsivamente, insieme alle voci dei menu
    ''' collegati) dalla chiave nel loro Tag, quando esiste un testo per quella chiave. I campi di
    ''' input (TextBox, ComboBox, NumericUpDown, liste, slider, date) hanno un Tag ma il loro Text
    ''' è un valore dell'utente e resta com'è. Tutti i chiamanti passano useTagMap:=True; con False
    ''' non cambia nulla.
    ''' </summary>
    Public Shared Sub ApplyToForm(form As Form, useTagMap As Boolean)
        If form Is Nothing OrElse Not useTagMap Then Return

        Try
            Dim title As String = Nothing
            If TryGetTagText(form.Tag, title) Then form.Text = title

            ApplyToMenu(form.ContextMenuStrip)
            ApplyToControls(form.Controls)
        Catch ex As Exception
            Logger.Warning($"ApplyToForm {form.Name}: {ex.Message}", "Localization")
        End Try
    End Sub

    Private Shared Sub ApplyToControls(controls As Control.ControlCollection)
        For Each ctrl As Control In controls
            Dim text As String = Nothing
            If Not KeepsOwnText(ctrl) AndAlso TryGetTagText(ctrl.Tag, text) Then
                ctrl.Text = text
            End If

            ' Menu (MenuStrip, ContextMenuStrip dei pulsanti) con le chiavi nel Tag delle voci
            If TypeOf ctrl Is ToolStrip Then ApplyToItems(DirectCast(ctrl, ToolStrip).Items)
            ApplyToMenu(ctrl.ContextMenuStrip)

            If ctrl.HasChildren Then ApplyToControls(ctrl.Controls)
        Next
    End Sub

    Private Shared Sub ApplyToMenu(menu As ContextMenuStrip)
        If menu IsNot Nothing Then ApplyToItems(menu.Items)
    End Sub

    Private Shared Sub ApplyToItems(items As ToolStripItemCollection)
        For Each item As ToolStripItem In items
            Dim text As String = Nothing
            If TryGetTagText(item.Tag, text) Then item.Text = text

            Dim dropDown = TryCast(item, ToolStripDropDownItem)
            If dropDown IsNot Nothing AndAlso dropDown.HasDropDownItems Then
                ApplyToItems(dropDown.DropDownItems)
            End If
        Next
    End Sub

    ' Controlli il cui Text è un valore (testo digitato, voce scelta, numero, data)
    Private Shared Function KeepsOwnText(ctrl As Control) As Boolean
        Return TypeOf ctrl Is TextBoxBase OrElse
               TypeOf ctrl Is ListControl OrElse
               TypeOf ctrl Is UpDownBase OrElse
               TypeOf ctrl Is DateTimePicker OrElse
               TypeOf ctrl Is TrackBar OrElse
               TypeOf ctrl Is ListView
    End Function

    ' Solo un Tag String che è una chiave nota conta; altri Tag (oggetti, marcatori) no.
    Private Shared Function TryGetTagText(tag As Object, ByRef text As String) As Boolean
        Dim key = TryCast(tag, String)
        If String.IsNullOrEmpty(key) Then Return False
        Return TryGetText(key, text)
    End Function

    Private Shared Function TryGetText(key As String, ByRef text As String) As Boolean
        ' Prima chiamata senza SetLanguage (es. costruttori): lingua salvata nelle impostazioni
        If _texts Is Nothing Then SetLanguage(SavedLanguage())

        Dim texts = _texts
        Dim fallback = _fallback
        If texts IsNot Nothing AndAlso texts.TryGetValue(key, text) Then Return True
        If fallback IsNot Nothing AndAlso fallback.TryGetValue(key, text) Then Return True
        Return False
    End Function

    Private Shared Function SavedLanguage() As String
        Try
            Return My.Settings.UILanguage
        Catch
            Return "auto"
        End Try
    End Function

    Private Shared Function NormalizeCode(code As String) As String
        Dim lang As String = If(code, "").Trim()
        If lang = "" OrElse String.Equals(lang, "auto", StringComparison.OrdinalIgnoreCase) Then
            lang = CultureInfo.CurrentUICulture.TwoLetterISOLanguageName
        End If

        If Array.IndexOf(SupportedLanguages, lang) < 0 Then lang = FallbackLanguage
        Return lang
    End Function

    ''' <summary> Legge Lang\&lt;code&gt;.txt; un file mancante o illeggibile dà un dizionario vuoto. </summary>
    Private Shared Function LoadFile(code As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Dim filePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Lang", code & ".txt")

        Try
            If Not File.Exists(filePath) Then
                Logger.Warning($"File lingua non trovato: {filePath}", "Localization")
                Return result
            End If

            For Each line In File.ReadAllLines(filePath, Encoding.UTF8)
                If line.Trim() = "" OrElse line.TrimStart().StartsWith("#") Then Continue For

                ' Il testo dopo il primo "=" è preso com'è (spazi compresi)
                Dim eq = line.IndexOf("="c)
                If eq <= 0 Then Continue For

                Dim key = line.Substring(0, eq).Trim()
                result(key) = line.Substring(eq + 1).Replace("\n", Environment.NewLine)
            Next
        Catch ex As Exception
            Logger.Warning($"Errore lettura {filePath}: {ex.Message}", "Localization")
        End Try

        Return result
    End Function

End Class
