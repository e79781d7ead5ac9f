' Shows a modal help window that reads a per-language index from the Docs folder beside the
' executable, lists its topics and displays the chosen topic's text without its leading metadata
' lines. FormHelp_Load resolves the language folder, LoadIndex fills topics and mapById, and
' PopulateTopicsList shows them sorted; selecting an item goes through LoadTopic, which reads the
' file once and keeps it in the topic's Content. PerformSearch records matching list positions
' that F3 and Shift+F3 step through with wrap-around. A language change rebuilds the list from the
' new folder and restores the selection by Id, and the subscription made in the constructor is
' removed when the form closes.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Public Class FormHelp
    Inherits Form
    Implements ILanguageAware

#Region "Modello dati interno"
    ''' <summary>
    ''' One valid index entry. Content stays empty until the topic is first shown or searched, and
    ''' then serves as a cache; ToString gives the ListBox the text it displays for each item.
    ''' </summary>
    Private Class HelpTopic
        Public Property Order As Integer
        Public Property Id As String
        Public Property FileName As String
        Public Property Title As String
        Public Property Keywords As String
        Public Property FullPath As String
        Public Property Content As String

        Public Overrides Function ToString() As String
            Return If(Title, String.Empty)
        End Function
    End Class
#End Region

#Region "Campi privati"

    Private docsRoot As String              ' cartella Docs della cartella dell'applicazione
    Private langCode As String              ' tipo "it", "en", eccetera
    Private langFolder As String            ' cartella specifica per la lingua
    Private topics As New List(Of HelpTopic)     ' contiene tutti gli argomenti della cartella selezionata
    ''' <summary>
    ''' Lookups ignore case, so "Intro" and "intro" count as the same Id and only the first one
    ''' found in the index is kept.
    ''' </summary>
    Private mapById As New Dictionary(Of String, HelpTopic)(StringComparer.OrdinalIgnoreCase) ' Associa l'Id di ciascun argomento al relativo argomento.

    ' Memorizza l'ultima frase cercata e gli argomenti trovati.
    Private lastSearchQuery As String = ""
    ''' <summary>
    ''' Positions in lstTopics.Items as sorted when the search ran, with title and keyword hits
    ''' first and then body hits.
    ''' </summary>
    Private lastSearchResults As New List(Of Integer)() ' Contiene gli indici degli argomenti trovati
    ''' <summary>
    ''' -1 means no result is current yet; PerformSearch sets it to 0 as soon as a search finds
    ''' something.
    ''' </summary>
    Private currentSearchResultIndex As Integer = -1
    Private ReadOnly linkRegex As New Regex("\[(?<id>[a-z0-9_\-]+)\]", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

#End Region

#Region "Costruttore e impostazione della finestra"

    ''' <summary>
    ''' The subscription to LanguageManager.LanguageChanged made here is matched by the
    ''' RemoveHandler in OnFormClosed.
    ''' </summary>
    Public Sub New()
        BuildUi()
        AddHandler LanguageManager.LanguageChanged, AddressOf HandleLanguageChanged
    End Sub

    Private Sub BuildUi()
        ' Each Tag holds a localization key that Localization.ApplyToForm uses to translate the
        ' control again when the language changes.
        Tag = "Help_Title"
        Text = Localization.T("Help_Title")
        StartPosition = FormStartPosition.CenterParent
        Width = 1000
        Height = 700
        MinimizeBox = False
        MaximizeBox = False
        ' Lets FormHelp_KeyDown see Escape and F3 before the focused control gets them.
        KeyPreview = True

        ' IntegralHeight False lets the list fill its docked height exactly instead of snapping to
        ' whole rows.
        lstTopics = New ListBox With {
            .Dock = DockStyle.Left,
            .Width = 300,
            .IntegralHeight = False,
            .AccessibleName = Localization.T("Help_TopicsList"),
            .Font = New Drawing.Font("Segoe UI", 10.0F),
            .TabIndex = 0,
            .Tag = "Help_TopicsList"
        }
        Controls.Add(lstTopics)

        panelTop = New Panel With {.Dock = DockStyle.Top, .Height = 35, .Padding = New Padding(5)}
        Controls.Add(panelTop)

        txtSearch = New TextBox With {
            .Dock = DockStyle.Fill,
            .AccessibleName = Localization.T("Help_SearchField"),
            .Font = New Drawing.Font("Segoe UI", 10.0F),
            .TabIndex = 1,
            .Tag = "Help_SearchField"
        }
        panelTop.Controls.Add(txtSearch)

        btnSearch = New Button With {
            .Text = Localization.T("Help_SearchButton"),
            .Dock = DockStyle.Right,
            .Width = 80,
            .AccessibleName = Localization.T("Help_SearchAction"),
            .TabIndex = 2,
            .Tag = "Help_SearchButton"
        }
        panelTop.Controls.Add(btnSearch)

        ' DetectUrls False keeps the help text plain, and ReadOnly stops the reader from changing
        ' it.
        txtContent = New RichTextBox With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .ScrollBars = RichTextBoxScrollBars.Vertical,
            .WordWrap = False,
            .AccessibleName = Localization.T("Help_Content"),
            .Font = New Drawing.Font("Segoe UI", 11.0F, Drawing.FontStyle.Regular),
            .DetectUrls = False,
            .Margin = New Padding(5),
            .TabIndex = 3,
            .Tag = "Help_Content"
        }
        Controls.Add(txtContent)
        ' Docking runs from the last control added to the first, so the Fill box goes to the
        ' front to fill only what the list and the search bar leave.
        txtContent.BringToFront()

        ' Added last, the button docks first, so it spans the full bottom edge beneath both the
        ' list and the content box.
        btnClose = New Button With {
            .Text = Localization.T("Help_CloseButton"),
            .Dock = DockStyle.Bottom,
            .Height = 40,
            .AccessibleName = Localization.T("Help_CloseAction"),
            .TabIndex = 4,
            .Tag = "Help_CloseButton"
        }
        Controls.Add(btnClose)

        ' Handlers added here run before any Load handler added later, which ShowHelp relies on.
        AddHandler Load, AddressOf FormHelp_Load
        AddHandler Activated, AddressOf FormHelp_Activated
        AddHandler lstTopics.SelectedIndexChanged, AddressOf LstTopics_SelectedIndexChanged
        AddHandler btnSearch.Click, AddressOf BtnSearch_Click
        AddHandler txtSearch.KeyDown, AddressOf TxtSearch_KeyDown
        AddHandler btnClose.Click, AddressOf BtnClose_Click
        ' ESC
        AddHandler Me.KeyDown, AddressOf FormHelp_KeyDown
        ' Enter su lista argomenti
        AddHandler lstTopics.KeyDown, AddressOf LstTopics_KeyDown
    End Sub
#End Region

#Region "Caricamento"
    ''' <summary>
    ''' If the index file is missing, the form still opens with an empty list after the message. Any
    ''' other error during loading is reported in a message box and does not stop the form from
    ''' showing.
    ''' </summary>
    Private Sub FormHelp_Load(sender As Object, e As EventArgs)
        Try
            langCode = ResolveUiLangCode()
            docsRoot = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Docs")
            ' May return a fallback folder or even docsRoot itself, so the index is looked for
            ' wherever that call ends up.
            langFolder = ResolveExistingLangFolder(docsRoot, langCode)

            Dim indexPath As String = Path.Combine(langFolder, "index.hidx")
            If Not File.Exists(indexPath) Then
                MessageBox.Show(Me, Localization.T("Help_IndexNotFound", indexPath), Localization.T("Help_Error"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            LoadIndex(indexPath)
            PopulateTopicsList()

            If lstTopics.Items.Count > 0 Then
                ' Selecting an item raises SelectedIndexChanged, so the first topic is shown at
                ' once.
                lstTopics.SelectedIndex = 0
            End If

        Catch ex As Exception
            MessageBox.Show(Me, Localization.T("Help_ErrorLoading", ex.Message), Localization.T("Help_Error"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Focus returns to the topic list every time the window is activated, including when it is
    ''' reactivated after another window.
    ''' </summary>
    Private Sub FormHelp_Activated(sender As Object, e As EventArgs)
        If lstTopics.Items.Count > 0 Then
            lstTopics.Focus()
            lstTopics.Select()
        End If
    End Sub

    ''' <summary>
    ''' Each data line has the form Order;Id;File;Title[;Keywords]. For example,
    ''' "10;intro;intro.txt;Introduction;start" gives Order 10, Id "intro" and keywords "start".
    ''' Blank lines, lines starting with "#", and lines with fewer than four fields are skipped. A
    ''' ';' inside a title or keywords splits the field, so text after a fifth ';' is dropped.
    ''' </summary>
    Private Sub LoadIndex(indexPath As String)
        topics.Clear()
        mapById.Clear()

        ' A read error propagates to the caller. FormHelp_Load reports it, and OnLanguageChanged
        ' ignores it.
        Dim lines = File.ReadAllLines(indexPath, Encoding.UTF8)
        For Each ln In lines
            Dim t = ln.Trim()
            If t.Length = 0 OrElse t.StartsWith("#") Then Continue For

            Dim parts = t.Split(";"c)
            If parts.Length < 4 Then Continue For ' Order;Id;File;Titolo[;Keywords]
            Dim order = parts(0).Trim()
            Dim id = parts(1).Trim()
            Dim topicFile = parts(2).Trim()
            Dim title = parts(3).Trim()
            Dim keywords = If(parts.Length >= 5, parts(4).Trim(), "")

            If String.IsNullOrEmpty(id) OrElse String.IsNullOrEmpty(topicFile) OrElse String.IsNullOrEmpty(title) Then Continue For

            Dim ord As Integer
            ' When parsing fails, ord stays 0, so such topics sort together with explicit 0
            ' entries, ahead of positive orders.
            Integer.TryParse(order, ord)

            If mapById.ContainsKey(id) Then Continue For

            ' Topic paths are relative to the index's own folder. Entries whose file does not
            ' exist are dropped without a message.
            Dim fullPath = Path.Combine(Path.GetDirectoryName(indexPath), topicFile)
            If Not File.Exists(fullPath) Then Continue For

            Dim topic As New HelpTopic With {
            .Order = ord,
            .Id = id,
            .FileName = topicFile,
            .Title = title,
            .Keywords = keywords,
            .FullPath = fullPath
        }

            topics.Add(topic)
            mapById.Add(topic.Id, topic)
        Next
    End Sub

    ''' <summary>
    ''' Sorting is by Order, then by Title. EndUpdate sits in Finally so redrawing resumes even if
    ''' filling the list throws.
    ''' </summary>
    Private Sub PopulateTopicsList()
        lstTopics.BeginUpdate()
        Try
            lstTopics.Items.Clear()
            For Each t In topics.OrderBy(Function(x) x.Order).ThenBy(Function(x) x.Title)
                lstTopics.Items.Add(t)
            Next
        Finally
            lstTopics.EndUpdate()
        End Try
    End Sub

    Private Sub LstTopics_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim topic As HelpTopic = TryCast(lstTopics.SelectedItem, HelpTopic)
        ' Nothing when no item is selected, for example while the list is being cleared.
        If topic Is Nothing Then Return
        LoadTopic(topic)
    End Sub

    ''' <summary>
    ''' The file is read only when Content is empty, so an empty topic file is read again on every
    ''' display. A read error is shown in the content box instead of being raised.
    ''' </summary>
    Private Sub LoadTopic(topic As HelpTopic)
        Try
            If String.IsNullOrEmpty(topic.Content) Then
                topic.Content = File.ReadAllText(topic.FullPath, Encoding.UTF8)
            End If

            ' Formatta il testo migliorando la visualizzazione senza modificare il file
            txtContent.Text = FormatContentForDisplay(topic.Content)
        Catch ex As Exception
            txtContent.Text = Localization.T("Help_ErrorTopic", ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Drops the metadata header before display. While still in the header, lines starting with
    ''' "Id:", "Order:", "Keywords:" or "# " are skipped and blank lines are kept. The first other
    ''' non-blank line ends the header, and every line after it is kept, including later "# " lines.
    ''' For example, "# Intro", "Id: intro", "", "Welcome" yields "Welcome" once the final Trim
    ''' removes the kept blank line.
    ''' </summary>
    Private Function FormatContentForDisplay(rawContent As String) As String
        If String.IsNullOrEmpty(rawContent) Then Return ""

        ' Environment.NewLine is listed first so a Windows line ending splits once rather than
        ' leaving a stray carriage return. Files with bare LF endings split on vbLf.
        Dim lines() As String = rawContent.Split(New String() {Environment.NewLine, vbLf}, StringSplitOptions.None)
        Dim contentBuilder As New StringBuilder()
        Dim inHeader As Boolean = True

        For Each ln In lines
            Dim trimmedLine As String = ln.Trim()

            ' Salta l'intestazione iniziale con metadati
            If inHeader Then
                If trimmedLine.StartsWith("Id:") OrElse
               trimmedLine.StartsWith("Order:") OrElse
               trimmedLine.StartsWith("Keywords:") OrElse
               trimmedLine.StartsWith("# ") Then Continue For
                If Not String.IsNullOrEmpty(trimmedLine) Then inHeader = False
            End If

            ' The untrimmed line is appended, so indentation in the body is preserved.
            contentBuilder.AppendLine(ln)
        Next

        ' Rimuove spazi eccessivi all'inizio e alla fine
        Return contentBuilder.ToString().Trim()
    End Function

#End Region

#Region "Ricerca"

    Private Sub BtnSearch_Click(sender As Object, e As EventArgs)
        PerformSearch()
    End Sub
    Private Sub TxtSearch_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            e.Handled = True
            PerformSearch()
        End If
    End Sub
    ''' <summary>
    ''' An empty query returns early and leaves earlier results untouched. Title and keyword matches
    ''' are collected first, then body matches for the remaining items. For example, "print" in the
    ''' title of item 3 and in the body of item 1 gives results [3, 1], so item 3 is shown first.
    ''' </summary>
    Private Sub PerformSearch()
        Dim query = txtSearch.Text.Trim()
        If String.IsNullOrEmpty(query) Then Return

        lastSearchQuery = query
        lastSearchResults.Clear()
        currentSearchResultIndex = -1

        ' Prima cerca nei titoli e nelle parole chiave
        For i As Integer = 0 To lstTopics.Items.Count - 1
            Dim topic As HelpTopic = TryCast(lstTopics.Items(i), HelpTopic)
            If topic Is Nothing Then Continue For

            Dim match As Boolean = False

            If Not String.IsNullOrEmpty(topic.Title) AndAlso
           topic.Title.IndexOf(query, StringComparison.OrdinalIgnoreCase) >= 0 Then match = True

            If Not match AndAlso Not String.IsNullOrEmpty(topic.Keywords) AndAlso
           topic.Keywords.IndexOf(query, StringComparison.OrdinalIgnoreCase) >= 0 Then match = True

            If match Then lastSearchResults.Add(i)
        Next

        ' Poi cerca nel contenuto (per gli argomenti non già trovati)
        For i As Integer = 0 To lstTopics.Items.Count - 1
            If lastSearchResults.Contains(i) Then Continue For ' Saltiamo quelli già trovati

            Dim topic As HelpTopic = TryCast(lstTopics.Items(i), HelpTopic)
            If topic Is Nothing Then Continue For

            Try
                ' Carica il contenuto se non è già caricato
                If String.IsNullOrEmpty(topic.Content) Then
                    ' Bodies read here stay cached in Content, so later searches and displays do
                    ' not read the file again. A file that cannot be read is simply not a match.
                    topic.Content = File.ReadAllText(topic.FullPath, Encoding.UTF8)
                End If

                If topic.Content.IndexOf(query, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    lastSearchResults.Add(i)
                End If
            Catch
                ' Ignora errori di lettura durante la ricerca
            End Try
        Next

        ' Se abbiamo risultati, naviga al primo
        If lastSearchResults.Count > 0 Then
            currentSearchResultIndex = 0
            ' Assigning SelectedIndex inside the call raises SelectedIndexChanged, which displays
            ' the matched topic.
            NavigateToSearchResult(0)
        Else
            MessageBox.Show(Me, Localization.T("Help_NoResults"), Localization.T("Help_Search"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub
    ' Navigazione nei risultati della ricerca (direzione: 0 = risultato corrente, 1 = avanti, -1 = indietro)
    Private Sub NavigateToSearchResult(Optional direction As Integer = 0)
        ' Without a completed search this does nothing. Wrap-around with 3 results: from index 2,
        ' F3 gives 3, which becomes 0; from index 0, Shift+F3 gives -1, which becomes 2.
        If lastSearchResults.Count = 0 Then Return

        Dim newIndex As Integer = currentSearchResultIndex + direction

        ' Gestisci il wrapping
        If newIndex < 0 Then
            newIndex = lastSearchResults.Count - 1
        ElseIf newIndex >= lastSearchResults.Count Then
            newIndex = 0
        End If

        currentSearchResultIndex = newIndex
        ' Seleziona l'argomento trovato.
        lstTopics.SelectedIndex = lastSearchResults(currentSearchResultIndex)
        lstTopics.Focus()
    End Sub
    ''' <summary>
    ''' Reached through KeyPreview whichever control has focus.
    ''' </summary>
    Private Sub FormHelp_KeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Escape
                Me.Close()
            ' Navigazione tra i risultati della ricerca con F3
            Case Keys.F3
                If e.Shift Then
                    ' Shift+F3 - risultato precedente
                    NavigateToSearchResult(-1)
                Else
                    ' F3 - risultato successivo
                    NavigateToSearchResult(1)
                End If
                ' Only F3 is marked handled, so Escape is not marked handled after the close.
                e.Handled = True
        End Select
    End Sub
    Private Sub LstTopics_KeyDown(sender As Object, e As KeyEventArgs)
        ' Enter moves focus from the list into the content box so the reader can scroll the text
        ' with the keyboard.
        If e.KeyCode = Keys.Enter Then
            e.Handled = True
            txtContent.Focus()
        End If
    End Sub
#End Region

#Region "Scorciatoie e utilità"

    Private Sub BtnClose_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

#End Region

#Region "Localizzazione"
    ''' <summary>
    ''' Forwards the shared language event to the interface method.
    ''' </summary>
    Private Sub HandleLanguageChanged()
        OnLanguageChanged()
    End Sub

    ''' <summary>
    ''' The selected Id is saved before LoadIndex replaces every HelpTopic, then matched again in
    ''' the rebuilt list. New objects also mean cached bodies are discarded and reread from the new
    ''' folder. If the new folder has no index, the current list stays as it is, and errors during
    ''' the reload are ignored.
    ''' </summary>
    Public Sub OnLanguageChanged() Implements ILanguageAware.OnLanguageChanged
        ' Applica traduzioni ai controlli che hanno Tag impostato
        Localization.ApplyToForm(Me, True)

        ' Aggiorna titolo della finestra
        Me.Text = Localization.T("Help_Title")

        ' Ricarica la lista degli argomenti con la nuova lingua
        Try
            ' Aggiorna langCode e langFolder in base alle nuove impostazioni linguistiche
            langCode = ResolveUiLangCode()
            langFolder = ResolveExistingLangFolder(docsRoot, langCode)

            ' Carica l'index con la nuova lingua
            Dim indexPath As String = Path.Combine(langFolder, "index.hidx")
            If File.Exists(indexPath) Then
                ' Salva la selezione corrente se possibile
                Dim currentTopicId As String = Nothing
                If lstTopics.SelectedItem IsNot Nothing Then
                    Dim selectedTopic = TryCast(lstTopics.SelectedItem, HelpTopic)
                    If selectedTopic IsNot Nothing Then
                        currentTopicId = selectedTopic.Id
                    End If
                End If

                ' Ricarica gli argomenti
                LoadIndex(indexPath)
                PopulateTopicsList()

                ' Ripristina la selezione se possibile
                If Not String.IsNullOrEmpty(currentTopicId) Then
                    For i As Integer = 0 To lstTopics.Items.Count - 1
                        Dim topic = TryCast(lstTopics.Items(i), HelpTopic)
                        If topic IsNot Nothing AndAlso topic.Id = currentTopicId Then
                            lstTopics.SelectedIndex = i
                            Exit For
                        End If
                    Next
                ElseIf lstTopics.Items.Count > 0 Then
                    lstTopics.SelectedIndex = 0
                End If
            End If
        Catch
            ' Ignora errori durante l'aggiornamento
        End Try

        ' Forza l'aggiornamento grafico
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' The shared event's handler list refers to this form, so removing it keeps a closed form from
    ''' reacting to later language changes.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Rimuove l'event handler per evitare memory leak
        RemoveHandler LanguageManager.LanguageChanged, AddressOf HandleLanguageChanged
        MyBase.OnFormClosed(e)
    End Sub

    ' Lingua dell'interfaccia e cartella specifica per la lingua
    Private Shared Function ResolveUiLangCode() As String
        ' A UILanguage setting such as "en-US" gives "en". A blank value, "auto", a first part
        ' shorter than two letters, or any exception while reading the setting falls back to the
        ' current UI culture's two-letter name.
        Try
            Dim raw As String = TryCast(My.Settings("UILanguage"), String)
            If Not String.IsNullOrWhiteSpace(raw) AndAlso
            Not String.Equals(raw, "auto", StringComparison.OrdinalIgnoreCase) Then
                Dim parts() As String = raw.Split("-"c)
                If parts.Length > 0 AndAlso parts(0).Length >= 2 Then
                    Return parts(0).Substring(0, 2).ToLowerInvariant()
                End If
            End If
        Catch
        End Try
        Return System.Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName.ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Folders are tried in this order: the requested language, then "it", then "en". If none
    ''' exists, the "it" folder is created, and docsRoot is returned if that fails. A newly created
    ''' folder has no index, so FormHelp_Load then reports it as missing.
    ''' </summary>
    Private Shared Function ResolveExistingLangFolder(baseDocs As String, lang As String) As String
        Dim p As String = Path.Combine(baseDocs, lang)
        If Directory.Exists(p) Then Return p

        Dim itFolder = Path.Combine(baseDocs, "it")
        If Directory.Exists(itFolder) Then Return itFolder

        Dim enFolder = Path.Combine(baseDocs, "en")
        If Directory.Exists(enFolder) Then Return enFolder

        Try
            Directory.CreateDirectory(itFolder)
            Return itFolder
        Catch
            Return baseDocs
        End Try
    End Function

    Public Shared Sub ShowHelp(owner As IWin32Window, Optional startId As String = Nothing)
        ' The dialog is disposed when ShowDialog returns. The startId lookup ignores case, and an
        ' unknown Id leaves the first topic selected.
        Using dlg As New FormHelp()
            ' After FormHelp_Load has listed the topics, the requested one is selected.
            If startId IsNot Nothing Then AddHandler dlg.Load, Sub() If dlg.mapById.ContainsKey(startId) Then dlg.lstTopics.SelectedItem = dlg.mapById(startId)
            dlg.ShowDialog(owner)
        End Using
    End Sub
#End Region

End Class
