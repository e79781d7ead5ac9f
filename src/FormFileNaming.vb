' Provides a dialog where the user builds an output file name from an ordered sequence of tokens
' and sees a live preview of the result. A tree lists template tokens grouped by category. Picking
' one inserts a copy into the selected list, which keeps a token list and a parallel ListBox of
' display strings in step, index for index. Moves, removals, pastes and custom-name edits change
' both together and then rebuild the preview. The isInitializing and isUpdating flags make the
' event handlers ignore changes the code makes itself. OK writes the sequence through
' FileNamingConfiguration; the constructor loads it the same way, or falls back to a default
' sequence.
Imports System.IO
Imports System.Text

Public Class FormFileNaming
    Implements ILanguageAware

    ''' <summary>
    ''' Optional callback that receives spoken feedback text for each add, move, copy, paste,
    ''' removal or edit; every call site checks it for Nothing first, so leaving it unset just
    ''' silences the announcements.
    ''' </summary>
    Public Property SpeakAction As Action(Of String)

    ''' <summary>
    ''' Template tokens shown in the tree; they are never placed in the selected list themselves,
    ''' only copied, so editing a selected token cannot change the catalogue.
    ''' </summary>
    Private availableTokens As List(Of FileNamingToken)
    ''' <summary>
    ''' The selected sequence in file-name order. Index i here always matches item i of
    ''' lstSelectedOrder, and the preview is built from this list, not from the ListBox strings.
    ''' </summary>
    Private selectedTokens As List(Of FileNamingToken)

    ''' <summary>
    ''' True only while the constructor runs, so tree and list handlers ignore events raised while
    ''' the controls are being created and filled.
    ''' </summary>
    Private isInitializing As Boolean = False

    ''' <summary>
    ''' Set around every programmatic change to the selected list, so the KeyDown,
    ''' SelectedIndexChanged and button handlers do not react to the changes the code is making
    ''' itself.
    ''' </summary>
    Private isUpdating As Boolean = False

    ' Variabile per gestire copia/incolla
    Private copiedToken As FileNamingToken = Nothing

    ''' <summary>
    ''' Inizializza una nuova istanza della classe FormFileNaming.
    ''' </summary>
    Public Sub New()
        ' The order matters: controls must exist before the tokens are listed in the tree, and the
        ' templates must exist before LoadFromSettings can match saved entries against them. The
        ' preview comes last because it reads the loaded selection.
        isInitializing = True
        Try
            InitializeComponent()
            SetupForm()
            InitializeTokens()
            PopulateCategories()
            LoadFromSettings()
            UpdatePreview()

            ' Sottoscrivi il cambio lingua a fine inizializzazione
            AddHandler LanguageManager.LanguageChanged, AddressOf HandleLanguageChanged
        Finally
            ' Cleared in Finally, so a failure in any setup step does not leave the handlers
            ' permanently disabled.
            isInitializing = False
        End Try
    End Sub


    Private Sub SetupForm()
        ' Proprietà del form con traduzione
        Me.Text = Localization.T("FileNaming_Title")
        ' Each localized control stores its resource key in Tag, the same key passed to
        ' Localization.T, so the form can be translated again when the language changes.
        Me.Tag = "FileNaming_Title"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Width = 800
        Height = 600
        KeyPreview = True

        ' Controlli UI
        lblCategories = New Label() With {
            .Text = Localization.T("FileNaming_Categories"),
            .Left = 16,
            .Top = 16,
            .Width = 200,
            .Height = 20,
            .Tag = "FileNaming_Categories"
        }

        ' Category nodes and token nodes live in the same tree; ProcessTreeNodeSelection tells
        ' them apart by the type of their Tag.
        tvCategories = New TreeView() With {
            .Left = 16,
            .Top = 42,
            .Width = 250,
            .Height = 350,
            .CheckBoxes = False,
            .ShowLines = True,
            .ShowPlusMinus = True,
            .HideSelection = False,
            .TabIndex = 0
        }

        lblSelectedOrder = New Label() With {
            .Text = Localization.T("FileNaming_SelectedOrder"),
            .Left = 280,
            .Top = 16,
            .Width = 200,
            .Height = 20,
            .Tag = "FileNaming_SelectedOrder"
        }

        ' Holds only display strings. The matching token objects are in selectedTokens at the same
        ' index.
        lstSelectedOrder = New ListBox() With {
            .Left = 280,
            .Top = 42,
            .Width = 300,
            .Height = 350,
            .TabIndex = 1
        }

        btnMoveUp = New Button() With {
            .Text = "▲",
            .Left = 600,
            .Top = 42,
            .Width = 30,
            .Height = 30,
            .TabIndex = 2
        }

        btnMoveDown = New Button() With {
            .Text = "▼",
            .Left = 600,
            .Top = 82,
            .Width = 30,
            .Height = 30,
            .TabIndex = 3
        }

        btnRemove = New Button() With {
            .Text = Localization.T("FileNaming_Btn_Remove"),
            .Left = 640,
            .Top = 42,
            .Width = 120,
            .Height = 30,
            .Tag = "FileNaming_Btn_Remove",
            .TabIndex = 4
        }

        btnReset = New Button() With {
            .Text = Localization.T("FileNaming_Btn_Reset"),
            .Left = 640,
            .Top = 82,
            .Width = 120,
            .Height = 30,
            .Tag = "FileNaming_Btn_Reset",
            .TabIndex = 5
        }

        btnEditCustom = New Button() With {
            .Text = Localization.T("FileNaming_Btn_EditCustom"),
            .Left = 640,
            .Top = 122,
            .Width = 120,
            .Height = 30,
            .Tag = "FileNaming_Btn_EditCustom",
            .TabIndex = 6
        }

        lblPreview = New Label() With {
            .Text = Localization.T("FileNaming_Preview"),
            .Left = 16,
            .Top = 410,
            .Width = 200,
            .Height = 20,
            .Tag = "FileNaming_Preview"
        }

        txtPreview = New TextBox() With {
            .Left = 16,
            .Top = 435,
            .Width = 705,
            .Height = 25,
            .ReadOnly = True,
            .BackColor = SystemColors.Control,
            .TabIndex = 9
        }

        ' The OK button sets no DialogResult, so the dialog stays open until BtnOK_Click has saved
        ' successfully.
        btnOK = New Button() With {
            .Text = Localization.T("FileNaming_Btn_OK"),
            .Left = 540,
            .Top = 480,
            .Width = 80,
            .Height = 35,
            .Tag = "FileNaming_Btn_OK",
            .TabIndex = 10
        }

        ' Cancel closes the dialog through DialogResult alone. Nothing is saved, and the edits
        ' made in this session are discarded with the form.
        btnCancel = New Button() With {
            .Text = Localization.T("FileNaming_Btn_Cancel"),
            .Left = 640,
            .Top = 480,
            .Width = 80,
            .Height = 35,
            .Tag = "FileNaming_Btn_Cancel",
            .TabIndex = 11,
            .DialogResult = DialogResult.Cancel
        }

        ' Aggiungi controlli alla finestra
        Controls.AddRange(New Control() {
            lblCategories, tvCategories, lblSelectedOrder, lstSelectedOrder,
            btnMoveUp, btnMoveDown, btnRemove, btnReset, btnEditCustom, lblPreview, txtPreview, btnOK, btnCancel
        })

        ' Gestione eventi
        AddHandler tvCategories.NodeMouseClick, AddressOf TvCategories_NodeMouseClick
        AddHandler tvCategories.KeyDown, AddressOf TvCategories_KeyDown
        AddHandler lstSelectedOrder.SelectedIndexChanged, AddressOf LstSelectedOrder_SelectedIndexChanged
        AddHandler btnMoveUp.Click, AddressOf BtnMoveUp_Click
        AddHandler btnMoveDown.Click, AddressOf BtnMoveDown_Click
        AddHandler lstSelectedOrder.KeyDown, AddressOf LstSelectedOrder_KeyDown
        AddHandler btnRemove.Click, AddressOf BtnRemove_Click
        AddHandler btnReset.Click, AddressOf BtnReset_Click
        AddHandler btnOK.Click, AddressOf BtnOK_Click
        AddHandler btnEditCustom.Click, AddressOf BtnEditCustom_Click
        AddHandler lstSelectedOrder.DoubleClick, AddressOf LstSelectedOrder_DoubleClick

        ' Impostazioni finali
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
    End Sub

    ''' <summary>
    ''' Keyboard editing of the selected list: Ctrl+C, Ctrl+V, Delete, Alt+Up and Alt+Down. Every
    ''' branch acts relative to the current selection.
    ''' </summary>
    Private Sub LstSelectedOrder_KeyDown(sender As Object, e As KeyEventArgs)
        ' SKIP DURANTE INIZIALIZZAZIONE
        If isInitializing Then Return
        If isUpdating Then Return

        Try
            Dim currentIndex As Integer = lstSelectedOrder.SelectedIndex
            ' Every shortcut, paste included, needs a selected row. With nothing selected the key
            ' passes through unhandled.
            If currentIndex < 0 Then Return

            ' CTRL+C - Copia elemento selezionato
            If e.Control AndAlso e.KeyCode = Keys.C Then
                e.Handled = True

                If currentIndex >= 0 AndAlso currentIndex < selectedTokens.Count Then
                    ' Copies only Id, category, display key, type and CustomValue into a new
                    ' token. Later edits to the row it came from therefore do not change the
                    ' copied token.
                    Dim tokenToCopy As FileNamingToken = selectedTokens(currentIndex)

                    ' Crea una copia indipendente dell'elemento
                    copiedToken = New FileNamingToken(
                    tokenToCopy.Id,
                    tokenToCopy.CategoryKey,
                    tokenToCopy.DisplayNameKey,
                    tokenToCopy.TokenType
                ) With {
                    .IsSelected = True,
                    .CustomValue = tokenToCopy.CustomValue
                }

                    If SpeakAction IsNot Nothing Then
                        SpeakAction.Invoke(String.Format(Localization.T("FileNaming_Say_ItemCopied"), tokenToCopy.GetDisplayName()))
                    End If
                End If

                ' CTRL+V - Incolla elemento copiato
            ElseIf e.Control AndAlso e.KeyCode = Keys.V Then
                e.Handled = True

                If copiedToken IsNot Nothing Then
                    isUpdating = True

                    Try
                        ' The paste lands just below the selection. For example, with row 0
                        ' selected the new token goes in at index 1, and the announcement says
                        ' position 2.
                        Dim pasteIndex As Integer = currentIndex + 1

                        ' Crea una nuova copia dell'elemento copiato
                        Dim newToken As New FileNamingToken(
                        copiedToken.Id,
                        copiedToken.CategoryKey,
                        copiedToken.DisplayNameKey,
                        copiedToken.TokenType
                    ) With {
                        .IsSelected = True,
                        .CustomValue = copiedToken.CustomValue
                    }

                        ' The token and its display string are inserted at the same index to keep
                        ' the two lists aligned.
                        selectedTokens.Insert(pasteIndex, newToken)
                        lstSelectedOrder.Items.Insert(pasteIndex, newToken.GetDisplayName())
                        lstSelectedOrder.SelectedIndex = pasteIndex
                        UpdatePreview()

                        If SpeakAction IsNot Nothing Then
                            SpeakAction.Invoke(String.Format(Localization.T("FileNaming_Say_ItemPasted"), pasteIndex + 1))
                        End If

                    Finally
                        isUpdating = False
                    End Try
                Else
                    If SpeakAction IsNot Nothing Then
                        SpeakAction.Invoke(Localization.T("FileNaming_Say_NothingToCopy"))
                    End If
                End If

                ' CANC - Rimuovi elemento selezionato
            ElseIf e.KeyCode = Keys.Delete Then
                e.Handled = True

                If currentIndex >= 0 AndAlso currentIndex < selectedTokens.Count Then
                    ' Imposta isUpdating per evitare eventi durante la modifica
                    isUpdating = True

                    Try
                        ' Salva info sull'elemento che verrà rimosso
                        Dim wasLastItem As Boolean = (currentIndex = selectedTokens.Count - 1)

                        ' Esegui la rimozione
                        selectedTokens.RemoveAt(currentIndex)
                        lstSelectedOrder.Items.RemoveAt(currentIndex)

                        ' Gestione intelligente della selezione post-cancellazione
                        If lstSelectedOrder.Items.Count > 0 Then
                            Dim newSelectionIndex As Integer

                            ' With rows A, B, C, deleting C (index 2) selects B at index 1, and
                            ' deleting A (index 0) selects the new row 0, which is B. In the
                            ' middle case the Min never clamps, because a row that was not last
                            ' still has a successor at the same index.
                            If wasLastItem Then
                                ' Se abbiamo cancellato l'ultimo elemento, seleziona il nuovo ultimo
                                newSelectionIndex = lstSelectedOrder.Items.Count - 1
                            Else
                                ' Se abbiamo cancellato un elemento in mezzo, seleziona la stessa posizione
                                ' ma assicurati che non superi i nuovi limiti
                                newSelectionIndex = Math.Min(currentIndex, lstSelectedOrder.Items.Count - 1)
                            End If

                            ' Imposta la nuova selezione
                            lstSelectedOrder.SelectedIndex = newSelectionIndex
                        End If

                        UpdatePreview()

                        If SpeakAction IsNot Nothing Then
                            SpeakAction.Invoke(Localization.T("FileNaming_Say_ItemRemoved"))
                        End If

                    Finally
                        ' Reset del flag sempre
                        isUpdating = False
                    End Try
                End If


                ' ALT+FRECCIA SU - Sposta elemento verso l'alto
            ElseIf e.Alt AndAlso e.KeyCode = Keys.Up Then
                ' Alt+Up on the first row is left unhandled, so the ListBox's own key handling
                ' still runs.
                If currentIndex > 0 Then
                    e.Handled = True
                    isUpdating = True

                    Try
                        Dim token As FileNamingToken = selectedTokens(currentIndex)
                        selectedTokens.RemoveAt(currentIndex)
                        selectedTokens.Insert(currentIndex - 1, token)

                        ' The existing display string is moved rather than rebuilt, so the ListBox
                        ' text stays exactly as it was.
                        Dim itemText = lstSelectedOrder.Items(currentIndex)
                        lstSelectedOrder.Items.RemoveAt(currentIndex)
                        lstSelectedOrder.Items.Insert(currentIndex - 1, itemText)
                        lstSelectedOrder.SelectedIndex = currentIndex - 1
                        UpdatePreview()

                        If SpeakAction IsNot Nothing Then
                            ' currentIndex is the moved row's new 1-based position. For example,
                            ' moving index 2 up lands at index 1, which is announced as position
                            ' 2.
                            SpeakAction.Invoke(String.Format(Localization.T("FileNaming_Say_ItemMovedUp"), currentIndex))
                        End If
                    Finally
                        isUpdating = False
                    End Try
                End If

                ' ALT+FRECCIA GIÙ - Sposta elemento verso il basso
            ElseIf e.Alt AndAlso e.KeyCode = Keys.Down Then
                ' Alt+Down on the last row is left unhandled, so the ListBox's own key handling
                ' still runs.
                If currentIndex < lstSelectedOrder.Items.Count - 1 Then
                    e.Handled = True
                    isUpdating = True

                    Try
                        Dim token As FileNamingToken = selectedTokens(currentIndex)
                        selectedTokens.RemoveAt(currentIndex)
                        selectedTokens.Insert(currentIndex + 1, token)

                        Dim itemText = lstSelectedOrder.Items(currentIndex)
                        lstSelectedOrder.Items.RemoveAt(currentIndex)
                        lstSelectedOrder.Items.Insert(currentIndex + 1, itemText)
                        lstSelectedOrder.SelectedIndex = currentIndex + 1
                        UpdatePreview()

                        If SpeakAction IsNot Nothing Then
                            ' currentIndex + 2 is the new 1-based position. For example, index 2
                            ' moves to index 3 and is announced as position 4.
                            SpeakAction.Invoke(String.Format(Localization.T("FileNaming_Say_ItemMovedDown"), currentIndex + 2))
                        End If
                    Finally
                        isUpdating = False
                    End Try
                End If
            End If

        Catch ex As Exception
            ' In caso di errore, ripristina stato consistente
            isUpdating = False
            ' After a failure part way through, the ListBox is rebuilt from selectedTokens, which
            ' is treated as the source of truth.
            SyncListWithTokens()
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the ListBox from selectedTokens, keeps the previous selection index when it is
    ''' still in range and otherwise selects the first row. If the rebuild itself throws, it empties
    ''' both lists instead.
    ''' </summary>
    Private Sub SyncListWithTokens()
        Try
            isUpdating = True
            Dim currentIndex As Integer = lstSelectedOrder.SelectedIndex

            ' Ricostruisci la ListBox dalla lista selectedTokens
            lstSelectedOrder.Items.Clear()
            ' Display strings are regenerated from the tokens, so any drift between the two lists
            ' is corrected.
            For Each token As FileNamingToken In selectedTokens
                lstSelectedOrder.Items.Add(token.GetDisplayName())
            Next

            ' Ripristina selezione
            If currentIndex >= 0 AndAlso currentIndex < lstSelectedOrder.Items.Count Then
                lstSelectedOrder.SelectedIndex = currentIndex
            ElseIf lstSelectedOrder.Items.Count > 0 Then
                lstSelectedOrder.SelectedIndex = 0
            End If

            UpdatePreview()
        Catch ex As Exception
            ' Se anche questo fallisce, resetta completamente
            isUpdating = False
            ' Last-resort recovery: both the token list and the ListBox are emptied so they cannot
            ' disagree, and the preview shows only the extension.
            selectedTokens.Clear()

            lstSelectedOrder.Items.Clear()
            UpdatePreview()
        Finally
            isUpdating = False
        End Try
    End Sub

    ''' <summary>
    ''' Builds the fixed catalogue of templates in display order and starts with an empty selection.
    ''' The Ids set here are the ones SetDefaultConfiguration and the custom-name checks look up.
    ''' </summary>
    Private Sub InitializeTokens()
        availableTokens = New List(Of FileNamingToken)()
        selectedTokens = New List(Of FileNamingToken)()

        ' Token Personalizzati.

        availableTokens.Add(New FileNamingToken("custom_name", "FileNaming_Cat_Basic", "FileNaming_Item_CustomName", TokenType.Custom))

        ' Token base
        availableTokens.Add(New FileNamingToken("mode", "FileNaming_Cat_Basic", "FileNaming_Item_Mode", TokenType.Basic))
        availableTokens.Add(New FileNamingToken("counter", "FileNaming_Cat_Basic", "FileNaming_Item_Counter", TokenType.Basic))

        ' Data e ora
        availableTokens.Add(New FileNamingToken("date_numeric", "FileNaming_Cat_DateTime", "FileNaming_Item_DateNumeric", TokenType.DateTime))
        availableTokens.Add(New FileNamingToken("date_text", "FileNaming_Cat_DateTime", "FileNaming_Item_DateText", TokenType.DateTime))
        availableTokens.Add(New FileNamingToken("time_24h", "FileNaming_Cat_DateTime", "FileNaming_Item_Time24h", TokenType.DateTime))
        availableTokens.Add(New FileNamingToken("time_12h", "FileNaming_Cat_DateTime", "FileNaming_Item_Time12h", TokenType.DateTime))
        availableTokens.Add(New FileNamingToken("weekday_full", "FileNaming_Cat_DateTime", "FileNaming_Item_WeekdayFull", TokenType.DateTime))
        availableTokens.Add(New FileNamingToken("weekday_short", "FileNaming_Cat_DateTime", "FileNaming_Item_WeekdayShort", TokenType.DateTime))
        availableTokens.Add(New FileNamingToken("hour_24", "FileNaming_Cat_DateTime", "FileNaming_Item_Hour24", TokenType.DateTime))
        availableTokens.Add(New FileNamingToken("hour_12", "FileNaming_Cat_DateTime", "FileNaming_Item_Hour12", TokenType.DateTime))
        availableTokens.Add(New FileNamingToken("minutes", "FileNaming_Cat_DateTime", "FileNaming_Item_Minutes", TokenType.DateTime))
        availableTokens.Add(New FileNamingToken("seconds", "FileNaming_Cat_DateTime", "FileNaming_Item_Seconds", TokenType.DateTime))

        ' Separatori
        availableTokens.Add(New FileNamingToken("separator_underscore", "FileNaming_Cat_Separators", "FileNaming_Item_SepUnderscore", TokenType.Separator))
        availableTokens.Add(New FileNamingToken("separator_dash", "FileNaming_Cat_Separators", "FileNaming_Item_SepDash", TokenType.Separator))
        availableTokens.Add(New FileNamingToken("separator_space", "FileNaming_Cat_Separators", "FileNaming_Item_SepSpace", TokenType.Separator))
        availableTokens.Add(New FileNamingToken("separator_dot", "FileNaming_Cat_Separators", "FileNaming_Item_SepDot", TokenType.Separator))
    End Sub

    ''' <summary>
    ''' Rebuilds the whole tree. Categories appear in the order their first token occurs in
    ''' availableTokens, and each token goes under its category. The method is called again on a
    ''' language change, so it clears the tree first.
    ''' </summary>
    Private Sub PopulateCategories()
        tvCategories.Nodes.Clear()

        ' Dizionario per tenere traccia delle categorie già create
        Dim categoryNodes As New Dictionary(Of String, TreeNode)

        For Each token As FileNamingToken In availableTokens
            ' The dictionary makes sure only one node exists per CategoryKey, however many tokens
            ' share it.
            If Not categoryNodes.ContainsKey(token.CategoryKey) Then
                Dim categoryNode As New TreeNode(Localization.T(token.CategoryKey)) With {
                    .Tag = token.CategoryKey,
                    .NodeFont = New Font(tvCategories.Font, FontStyle.Bold)
                }
                categoryNodes(token.CategoryKey) = categoryNode
                tvCategories.Nodes.Add(categoryNode)
            End If

            ' Token nodes carry the template token itself in Tag. Category nodes carry only the
            ' key string, so selecting them adds nothing.
            Dim tokenNode As New TreeNode(token.GetDisplayName()) With {
                .Tag = token
            }
            categoryNodes(token.CategoryKey).Nodes.Add(tokenNode)
        Next

        ' Espandi tutte le categorie
        tvCategories.ExpandAll()
    End Sub

    ''' <summary>
    ''' Only left clicks add a token; a right click on a node is ignored.
    ''' </summary>
    Private Sub TvCategories_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs)
        ' SKIP DURANTE INIZIALIZZAZIONE
        If isInitializing Then Return

        If e.Button = MouseButtons.Left Then
            ProcessTreeNodeSelection(e.Node)
        End If
    End Sub

    ''' <summary>
    ''' Enter or Space on the focused node adds it, the keyboard equivalent of a left click. The key
    ''' is marked handled only when a node is selected.
    ''' </summary>
    Private Sub TvCategories_KeyDown(sender As Object, e As KeyEventArgs)
        ' SKIP DURANTE INIZIALIZZAZIONE
        If isInitializing Then Return

        If e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Space Then
            If tvCategories.SelectedNode IsNot Nothing Then
                ProcessTreeNodeSelection(tvCategories.SelectedNode)
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub ProcessTreeNodeSelection(node As TreeNode)
        ' Category nodes fail this test because their Tag is a String, so selecting a category
        ' heading does nothing.
        If node.Tag IsNot Nothing AndAlso TypeOf node.Tag Is FileNamingToken Then
            Dim token As FileNamingToken = CType(node.Tag, FileNamingToken)

            ' Crea una copia indipendente dell'elemento
            Dim tokenCopy As New FileNamingToken(
            token.Id,
            token.CategoryKey,
            token.DisplayNameKey,
            token.TokenType
        )
            ' The copy starts with no CustomValue. For custom_name, one is filled in below before
            ' the copy is inserted.
            tokenCopy.IsSelected = True

            ' Se è un elemento Custom, apri subito la finestra per il valore personalizzato
            If tokenCopy.Id = "custom_name" Then
                ' Prefilled text in the prompt. The user can accept it or replace it.
                Dim defaultValue As String = "MyRecording"
                Dim customValue As String = InputBox(Localization.T("FileNaming_CustomName_Prompt"),
                                                Localization.T("FileNaming_CustomName_Title"),
                                                defaultValue)
                ' InputBox returns an empty string when cancelled. That case, and blank input,
                ' abandon the add entirely, so no token without a value reaches the list this way.
                If String.IsNullOrWhiteSpace(customValue) Then
                    ' Se l'utente annulla, non aggiungere l'elemento
                    Return
                End If
                ' Pulisci il valore personalizzato mantenendo maiuscole/minuscole e spazi
                Dim invalidChars() As Char = IO.Path.GetInvalidFileNameChars()
                ' Each character that is invalid in a file name becomes an underscore, and the
                ' result is then trimmed. For example, the input "a/b " becomes "a_b".
                For Each c As Char In invalidChars
                    customValue = customValue.Replace(c, "_")
                Next
                tokenCopy.CustomValue = customValue.Trim()
            End If

            ' Determina dove inserire la copia: accanto all'elemento selezionato
            Dim insertIndex As Integer = lstSelectedOrder.SelectedIndex + 1
            ' The new token goes right after the selected row, or at the end when nothing is
            ' selected. For example, with row 1 selected it lands at index 2; with no selection
            ' and 3 rows it lands at index 3.
            If lstSelectedOrder.SelectedIndex < 0 Then insertIndex = selectedTokens.Count

            ' Inserisci la copia nella posizione calcolata
            selectedTokens.Insert(insertIndex, tokenCopy)
            ' Inserted at the same index as the token to keep the two lists aligned.
            lstSelectedOrder.Items.Insert(insertIndex, tokenCopy.GetDisplayName())

            ' Seleziona l'elemento appena aggiunto
            lstSelectedOrder.SelectedIndex = insertIndex
            UpdatePreview()

            If SpeakAction IsNot Nothing Then
                SpeakAction.Invoke(String.Format(Localization.T("FileNaming_Say_ItemAdded"), insertIndex + 1))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enables the move and remove buttons from the current position. For example, in a 3-row list
    ''' with row 0 selected, Up is disabled while Down and Remove are enabled.
    ''' </summary>
    Private Sub LstSelectedOrder_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' SKIP DURANTE INIZIALIZZAZIONE 
        If isInitializing Then Return
        If isUpdating Then Return

        Dim hasSelection As Boolean = lstSelectedOrder.SelectedIndex >= 0
        Dim hasPrevious As Boolean = hasSelection AndAlso lstSelectedOrder.SelectedIndex > 0
        ' On the last row, or with no selection, this is False, so the Down button cannot move
        ' past the end.
        Dim hasNext As Boolean = hasSelection AndAlso lstSelectedOrder.SelectedIndex < lstSelectedOrder.Items.Count - 1

        btnMoveUp.Enabled = hasPrevious
        btnMoveDown.Enabled = hasNext
        btnRemove.Enabled = hasSelection

    End Sub

    ''' <summary>
    ''' Same swap as Alt+Up in the KeyDown handler, started from the button.
    ''' </summary>
    Private Sub BtnMoveUp_Click(sender As Object, e As EventArgs)
        If isUpdating Then Return

        Dim index As Integer = lstSelectedOrder.SelectedIndex
        If index > 0 Then
            isUpdating = True
            Try
                Dim token As FileNamingToken = selectedTokens(index)
                selectedTokens.RemoveAt(index)
                selectedTokens.Insert(index - 1, token)

                Dim itemText = lstSelectedOrder.Items(index)
                lstSelectedOrder.Items.RemoveAt(index)
                lstSelectedOrder.Items.Insert(index - 1, itemText)
                lstSelectedOrder.SelectedIndex = index - 1
                UpdatePreview()

                If SpeakAction IsNot Nothing Then
                    ' index equals the moved row's new 1-based position, matching the keyboard
                    ' path.
                    SpeakAction.Invoke(String.Format(Localization.T("FileNaming_Say_ItemMovedUp"), index))
                End If
            Finally
                isUpdating = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same swap as Alt+Down. The range check also rules out the case where nothing is selected.
    ''' </summary>
    Private Sub BtnMoveDown_Click(sender As Object, e As EventArgs)
        If isUpdating Then Return

        Dim index As Integer = lstSelectedOrder.SelectedIndex
        If index >= 0 AndAlso index < lstSelectedOrder.Items.Count - 1 Then
            isUpdating = True
            Try
                Dim token As FileNamingToken = selectedTokens(index)
                selectedTokens.RemoveAt(index)
                selectedTokens.Insert(index + 1, token)

                Dim itemText = lstSelectedOrder.Items(index)
                lstSelectedOrder.Items.RemoveAt(index)
                lstSelectedOrder.Items.Insert(index + 1, itemText)
                lstSelectedOrder.SelectedIndex = index + 1
                UpdatePreview()

                If SpeakAction IsNot Nothing Then
                    ' index + 2 is the new 1-based position, matching the keyboard path.
                    SpeakAction.Invoke(String.Format(Localization.T("FileNaming_Say_ItemMovedDown"), index + 2))
                End If
            Finally
                isUpdating = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same removal and reselection rules as the Delete key.
    ''' </summary>
    Private Sub BtnRemove_Click(sender As Object, e As EventArgs)
        If isUpdating Then Return

        Dim index As Integer = lstSelectedOrder.SelectedIndex
        If index >= 0 AndAlso index < selectedTokens.Count Then
            isUpdating = True
            Try
                ' Salva info sull'elemento che verrà rimosso
                Dim wasLastItem As Boolean = (index = selectedTokens.Count - 1)

                ' The token is removed before its display string, and both removals happen at the
                ' same index.
                selectedTokens.RemoveAt(index)
                lstSelectedOrder.Items.RemoveAt(index)

                ' Gestione intelligente della selezione post-cancellazione
                If lstSelectedOrder.Items.Count > 0 Then
                    Dim newSelectionIndex As Integer

                    ' Example: with 2 rows, removing index 1 selects index 0. If the list becomes
                    ' empty, no selection is set.
                    If wasLastItem Then
                        ' Se abbiamo cancellato l'ultimo elemento, seleziona il nuovo ultimo
                        newSelectionIndex = lstSelectedOrder.Items.Count - 1
                    Else
                        ' Se abbiamo cancellato un elemento in mezzo, seleziona la stessa posizione
                        ' ma assicurati che non superi i nuovi limiti
                        newSelectionIndex = Math.Min(index, lstSelectedOrder.Items.Count - 1)
                    End If

                    ' Imposta la nuova selezione
                    lstSelectedOrder.SelectedIndex = newSelectionIndex
                End If

                UpdatePreview()

                If SpeakAction IsNot Nothing Then
                    SpeakAction.Invoke(Localization.T("FileNaming_Say_ItemRemoved"))
                End If
            Finally
                isUpdating = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Discards the current sequence and rebuilds the default one. Unlike the other edit handlers,
    ''' it runs whether or not isUpdating is already set.
    ''' </summary>
    Private Sub BtnReset_Click(sender As Object, e As EventArgs)
        isUpdating = True
        Try
            selectedTokens.Clear()
            lstSelectedOrder.Items.Clear()

            ' Deseleziona tutti gli elementi
            For Each token As FileNamingToken In availableTokens
                ' The templates are reset as well, but only the copies in selectedTokens are used
                ' to build the file name.
                token.IsSelected = False
            Next

            ' Imposta configurazione predefinita
            SetDefaultConfiguration()
            ' The preview is refreshed after the default sequence has been added.
            UpdatePreview()
        Finally
            isUpdating = False
        End Try
    End Sub

    Private Sub BtnOK_Click(sender As Object, e As EventArgs)
        ' Saving comes before DialogResult and Close; if SaveToSettings throws, neither line runs
        ' and the error is shown with the dialog still open.
        Try
            SaveToSettings()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Localization.T("FileNaming_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Appends the default sequence to whatever is already in the lists; callers clear them first
    ''' when a fresh start is needed. An Id with no matching template is skipped silently.
    ''' </summary>
    Private Sub SetDefaultConfiguration()
        ' Configurazione predefinita: Custom_name + _ + date_numeric + _ + time_24h
        Dim defaultTokens As String() = {"custom_name", "separator_underscore", "date_numeric", "separator_underscore", "time_24h"}

        For Each tokenId As String In defaultTokens
            ' Tokens are looked up by Id, so the default depends on the Ids defined in
            ' InitializeTokens.
            Dim token = availableTokens.FirstOrDefault(Function(t) t.Id = tokenId)
            If token IsNot Nothing Then
                Dim tokenCopy As New FileNamingToken(
                token.Id,
                token.CategoryKey,
                token.DisplayNameKey,
                token.TokenType
            )

                ' Se è l'elemento "custom_name", imposta un valore predefinito
                If tokenId = "custom_name" Then
                    tokenCopy.CustomValue = "MyRecording"
                End If

                tokenCopy.IsSelected = True

                ' The copy is added to both lists so they stay aligned.
                selectedTokens.Add(tokenCopy)
                lstSelectedOrder.Items.Add(tokenCopy.GetDisplayName())
            End If
        Next

    End Sub

    ''' <summary>
    ''' Concatenates each selected token's generated value for the current time and adds the
    ''' extension. It runs after every change so the preview always reflects the current order.
    ''' </summary>
    Private Sub UpdatePreview()

        Dim preview As New StringBuilder()

        For Each token As FileNamingToken In selectedTokens
            ' DateTime.Now is read again for each token.
            preview.Append(token.GenerateValue(DateTime.Now))
        Next

        ' Aggiungi estensione dal settings
        Dim format As String = (If(My.Settings.LastFormat, "WAV")).ToUpperInvariant()
        ' A missing LastFormat falls back to WAV, and the extension is written in lower case. For
        ' example, a setting of "Mp3" gives ".mp3".
        preview.Append(".").Append(format.ToLowerInvariant())

        txtPreview.Text = preview.ToString()
    End Sub

    ''' <summary>
    ''' Replaces the current sequence with the saved one, passing the templates to
    ''' FileNamingConfiguration. Any exception falls back to the default sequence.
    ''' </summary>
    Private Sub LoadFromSettings()
        isUpdating = True
        Try
            ' Carica configurazione da FileNamingConfiguration
            Dim savedTokens As List(Of FileNamingToken) = FileNamingConfiguration.LoadConfiguration(availableTokens)

            selectedTokens.Clear()
            lstSelectedOrder.Items.Clear()

            ' Each loaded token is copied, including its CustomValue, so the form edits its own
            ' instances rather than those it received.
            For Each token In savedTokens
                Dim tokenCopy As New FileNamingToken(
                token.Id,
                token.CategoryKey,
                token.DisplayNameKey,
                token.TokenType
            ) With {
                    .IsSelected = True,
                    .CustomValue = token.CustomValue
                }

                selectedTokens.Add(tokenCopy)
                lstSelectedOrder.Items.Add(tokenCopy.GetDisplayName())
            Next

        Catch ex As Exception
            ' Fallback: configurazione predefinita
            SetDefaultConfiguration()
        Finally
            ' The flag is cleared on both the success path and the fallback path.
            isUpdating = False
        End Try
    End Sub


    Private Sub SaveToSettings()
        Try
            ' Saves the token objects from selectedTokens in their current order.
            FileNamingConfiguration.SaveConfiguration(selectedTokens)

        Catch ex As Exception
            ' A failure is rethrown as a plain Exception carrying the original message, which
            ' BtnOK_Click shows.
            Throw New Exception("Errore nel salvataggio della configurazione: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Gestisce la pulizia delle risorse quando il form viene chiuso.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Rimuovi l'iscrizione all'evento di cambio lingua
        RemoveHandler LanguageManager.LanguageChanged, AddressOf HandleLanguageChanged
        ' Unsubscribing here stops language changes from reaching, and keeping alive, a form that
        ' has been closed.
        MyBase.OnFormClosed(e)
    End Sub

    ''' <summary>
    ''' Gestisce l'evento di cambio lingua a livello globale.
    ''' </summary>
    Private Sub HandleLanguageChanged()
        ' Routes the global language event to the same method used by the ILanguageAware
        ' interface.
        OnLanguageChanged()
    End Sub

    ''' <summary>
    ''' Metodo dell'interfaccia ILanguageAware.
    ''' </summary>
    Public Sub OnLanguageChanged() Implements ILanguageAware.OnLanguageChanged
        ' Retranslates the whole dialog while keeping the current sequence and selection.
        isUpdating = True
        Try
            ' Control captions are reapplied from the resource keys stored in each Tag.
            Localization.ApplyToForm(Me, True)
            ' The tree is rebuilt so category and token names use the new language.
            PopulateCategories()

            ' The ListBox holds strings captured when the rows were added, so it is rebuilt from
            ' the tokens to pick up the new language, and the selected row is restored by index.
            Dim currentIndex As Integer = lstSelectedOrder.SelectedIndex
            lstSelectedOrder.Items.Clear()

            For Each token As FileNamingToken In selectedTokens
                lstSelectedOrder.Items.Add(token.GetDisplayName())
            Next

            If currentIndex >= 0 AndAlso currentIndex < lstSelectedOrder.Items.Count Then
                lstSelectedOrder.SelectedIndex = currentIndex
            ElseIf lstSelectedOrder.Items.Count > 0 Then
                lstSelectedOrder.SelectedIndex = 0
            End If
            UpdatePreview()
        Finally
            isUpdating = False
        End Try
    End Sub

    ''' <summary>
    ''' Edits the CustomValue of the selected custom_name token in place. Blank input or a cancelled
    ''' prompt leaves the value unchanged, and invalid file-name characters are replaced just as
    ''' when adding.
    ''' </summary>
    Private Sub BtnEditCustom_Click(sender As Object, e As EventArgs)
        Try
            Dim currentIndex As Integer = lstSelectedOrder.SelectedIndex

            ' Verifica che ci sia un elemento selezionato
            If currentIndex < 0 OrElse currentIndex >= selectedTokens.Count Then
                ' The message appears when nothing is selected, or when the index is out of range
                ' for selectedTokens.
                MessageBox.Show(Me, Localization.T("FileNaming_Msg_SelectItemFirst"), Localization.T("FileNaming_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' This is the instance held in selectedTokens, so changing its CustomValue changes
            ' what is saved and what the preview shows.
            Dim selectedToken As FileNamingToken = selectedTokens(currentIndex)

            ' Verifica che sia un token Custom
            If selectedToken.TokenType <> TokenType.Custom Then
                ' Non-custom rows are refused with a message. Only custom_name in the catalogue is
                ' of the Custom type.
                MessageBox.Show(Me, Localization.T("FileNaming_Msg_NotCustomizable"), Localization.T("FileNaming_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim newValue As String = Nothing

            ' Se è l'elemento "custom_name", usa il campo InputBox
            If selectedToken.Id = "custom_name" Then
                ' Valore predefinito se non esiste già
                Dim defaultValue As String = If(String.IsNullOrWhiteSpace(selectedToken.CustomValue), "MyRecording", selectedToken.CustomValue)

                ' Mostra il campo InputBox per editing del nome personalizzato
                newValue = InputBox(Localization.T("FileNaming_CustomName_EditPrompt"),
                       Localization.T("FileNaming_CustomName_Title"),
                       defaultValue)


                ' Cancel returns an empty string, so cancelling keeps the old value.
                If String.IsNullOrWhiteSpace(newValue) Then Return

                ' Pulisci il valore personalizzato mantenendo maiuscole/minuscole e spazi
                Dim invalidChars() As Char = IO.Path.GetInvalidFileNameChars()
                For Each c As Char In invalidChars
                    newValue = newValue.Replace(c, "_")
                Next
                selectedToken.CustomValue = newValue.Trim()

                ' Aggiorna la visualizzazione
                isUpdating = True
                Try
                    ' Only this row's text is replaced, using whatever GetDisplayName now returns
                    ' for the updated value.
                    lstSelectedOrder.Items(currentIndex) = selectedToken.GetDisplayName()
                    lstSelectedOrder.SelectedIndex = currentIndex
                    UpdatePreview()

                    If SpeakAction IsNot Nothing Then
                        SpeakAction.Invoke(String.Format(Localization.T("FileNaming_Say_CustomUpdated"), selectedToken.CustomValue))
                    End If

                Finally
                    isUpdating = False
                End Try


            End If

        Catch ex As Exception
            ' Cattura qualsiasi errore che potrebbe causare la chiusura del form
            isUpdating = False
            ' Errors are shown in a message box rather than left to escape the event handler, and
            ' the dialog stays open.
            MessageBox.Show(Me, String.Format(Localization.T("FileNaming_Msg_EditError"), ex.Message), Localization.T("FileNaming_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Evento alternativo per doppio click
    Private Sub LstSelectedOrder_DoubleClick(sender As Object, e As EventArgs)
        ' A double-click on any row goes through the same checks as the edit button, so
        ' double-clicking a non-custom row shows the not-customizable message.
        BtnEditCustom_Click(sender, e)
    End Sub


End Class
