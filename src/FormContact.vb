Imports System.Text

''' <summary>
''' Form per mostrare la pagina di contatto e supporto
''' Implementa ILanguageAware per localizzazione runtime
''' </summary>
Partial Public Class FormContact
    Implements ILanguageAware

    ''' <summary>
    ''' Costruttore del form
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' SetupForm must run first, because the next two calls use controls it creates and would
        ' throw NullReferenceException otherwise.
        SetupForm()
        LoadLocalizedStrings()
        PopulateCategories()

        ' Sottoscrivi agli eventi di cambio lingua
        AddHandler LanguageManager.LanguageChanged, AddressOf HandleLanguageChanged
    End Sub

    ''' <summary>
    ''' Configurazione layout e controlli del form
    ''' </summary>
    Private Sub SetupForm()
        ' Configurazione WCAG 2.1: Non impostare AccessibleName statici per label visuali
        ' gli screen reader usano automaticamente il testo visibile del Control.Text

        ' Label e TextBox per nome
        lblName = New Label()
        With lblName
            .Text = Localization.T("Contact_Lbl_Name")
            .Left = 16
            .Top = 20
            .AutoSize = True
            ' The Tag holds the same key used for Text, so the control can be translated again at
            ' runtime.
            .Tag = "Contact_Lbl_Name"
        End With

        txtName = New TextBox()
        With txtName
            .Left = 16
            .Top = 45
            .Width = 470
            .Height = 23
            .TabIndex = 0
        End With

        ' Label e TextBox per email
        lblEmail = New Label()
        With lblEmail
            .Text = Localization.T("Contact_Lbl_Email")
            .Left = 16
            .Top = 85
            .AutoSize = True
            .Tag = "Contact_Lbl_Email"
        End With

        txtEmail = New TextBox()
        With txtEmail
            .Left = 16
            .Top = 110
            .Width = 470
            .Height = 23
            .TabIndex = 1
        End With

        ' Categoria del messaggio
        lblCategory = New Label()
        With lblCategory
            .Text = Localization.T("Contact_Lbl_Category")
            .Left = 16
            .Top = 150
            .AutoSize = True
            .Tag = "Contact_Lbl_Category"
        End With

        cboCategory = New ComboBox()
        With cboCategory
            .Left = 16
            .Top = 175
            .Width = 200
            .Height = 23
            ' DropDownList allows only listed entries, so SelectedItem is always one of the
            ' categories.
            .DropDownStyle = ComboBoxStyle.DropDownList
            .TabIndex = 2
        End With

        ' Messaggio
        lblMessage = New Label()
        With lblMessage
            .Text = Localization.T("Contact_Lbl_Message")
            .Left = 16
            .Top = 215
            .AutoSize = True
            .Tag = "Contact_Lbl_Message"
        End With

        txtMessage = New TextBox()
        With txtMessage
            .Left = 16
            .Top = 240
            .Width = 470
            .Height = 120
            .Multiline = True
            .ScrollBars = ScrollBars.Vertical
            .TabIndex = 3
        End With

        ' Informazioni di sistema
        chkSystemInfo = New CheckBox()
        With chkSystemInfo
            .Text = Localization.T("Contact_Lbl_SystemInfo")
            .Left = 16
            .Top = 375
            .AutoSize = True
            ' System details are included unless the user clears this box.
            .Checked = True
            .Tag = "Contact_Lbl_SystemInfo"
            .TabIndex = 4
        End With

        ' Privacy
        chkPrivacy = New CheckBox()
        With chkPrivacy
            .Text = Localization.T("Contact_Privacy")
            .Left = 16
            .Top = 400
            .AutoSize = True
            .Tag = "Contact_Privacy"
            .TabIndex = 5
        End With

        ' Pulsanti
        btnSend = New Button()
        With btnSend
            .Text = Localization.T("Contact_Btn_Send")
            .Left = 300
            .Top = 430
            .Width = 90
            .Height = 30
            .Tag = "Contact_Btn_Send"
            .TabIndex = 6
        End With

        btnCancel = New Button()
        With btnCancel
            .Text = Localization.T("Contact_Btn_Cancel")
            .Left = 400
            .Top = 430
            .Width = 90
            .Height = 30
            .Tag = "Contact_Btn_Cancel"
            .DialogResult = DialogResult.Cancel
            .TabIndex = 7
        End With

        ' Aggiungi controlli al form
        Me.Controls.AddRange(New Control() {lblName, txtName, lblEmail, txtEmail, lblCategory, cboCategory,
                             lblMessage, txtMessage, chkSystemInfo, chkPrivacy, btnSend, btnCancel})

        ' Gestione eventi
        AddHandler btnSend.Click, AddressOf BtnSend_Click
        AddHandler btnCancel.Click, AddressOf BtnCancel_Click

        ' Configurazione pulsanti predefiniti
        Me.AcceptButton = btnSend
        ' Escape presses Cancel. Because txtMessage keeps AcceptsReturn False, Enter there presses
        ' Send; Ctrl+Enter inserts a new line.
        Me.CancelButton = btnCancel
    End Sub

    ''' <summary>
    ''' Carica le stringhe localizzate
    ''' </summary>
    Private Sub LoadLocalizedStrings()
        ' Applica la localizzazione automatica a tutti i controlli via Tag
        Call Localization.ApplyToForm(Me, True)
    End Sub

    ''' <summary>
    ''' Popola la combo delle categorie
    ''' </summary>
    Private Sub PopulateCategories()
        ' This runs again on every language change, so clearing first keeps entries from being
        ' duplicated.
        cboCategory.Items.Clear()

        ' Aggiungi categorie traducibili
        cboCategory.Items.AddRange(New Object() {
            Localization.T("Contact_Cat_Bug"),
            Localization.T("Contact_Cat_Feature"),
            Localization.T("Contact_Cat_Feedback"),
            Localization.T("Contact_Cat_Other")
        })

        ' Seleziona Feedback come default
        If cboCategory.Items.Count > 0 Then
            ' Index 2 is the third entry added above, so it must follow the AddRange order. Each
            ' repopulation also replaces the user's earlier choice with this default.
            cboCategory.SelectedIndex = 2 ' Feedback
        End If
    End Sub

    ''' <summary>
    ''' Gestisce il click su Invia
    ''' </summary>
    Private Sub BtnSend_Click(sender As Object, e As EventArgs)
        ' Validazione del messaggio
        If String.IsNullOrEmpty(txtMessage.Text.Trim()) Then
            ' Because of Trim, a whitespace-only message counts as empty. The field is highlighted
            ' and focused, with no message box.
            txtMessage.BackColor = Color.LightPink
            txtMessage.Focus()
            Return
        End If
        ' This resets the highlight left by an earlier failed attempt.
        txtMessage.BackColor = SystemColors.Window

        ' Validazione privacy
        If Not chkPrivacy.Checked Then
            ' The privacy check is reached only after the message passes, so one click highlights
            ' at most one field.
            chkPrivacy.BackColor = Color.LightPink
            chkPrivacy.Focus()
            Return
        End If
        chkPrivacy.BackColor = SystemColors.Control

        Try
            ' Feedback visivo durante l'apertura email
            btnSend.Text = Localization.T("Contact_Btn_Opening")
            ' The button is disabled before DoEvents pumps messages, so a click queued meanwhile
            ' cannot start a second send.
            btnSend.Enabled = False
            Application.DoEvents()

            ' Apri il client email predefinito
            OpenEmailClient()

            ' Chiudi il form
            DialogResult = DialogResult.OK
            ' The form closes only when OpenEmailClient returned without throwing.
            Close()

        Catch ex As Exception
            ' Ripristina stato in caso di errore
            btnSend.Text = Localization.T("Contact_Btn_Send")
            ' On failure the form stays open with its text intact, and Send is restored so the
            ' user can retry; the reason is shown.
            btnSend.Enabled = True
            MessageBox.Show(Me, Localization.T("Contact_Msg_OpenError", ex.Message), Localization.T("Contact_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Apre il client email predefinito con il messaggio precompilato
    ''' </summary>
    Private Sub OpenEmailClient()
        ' SelectedItem is the translated text, so the subject follows the UI language.
        Dim subject As String = $"DORRALIX Recorder - {cboCategory.SelectedItem}"

        ' The whole body is escaped into the URI, so each AppendLine CRLF becomes %0D%0A.
        Dim body As New StringBuilder()
        body.AppendLine($"Categoria: {cboCategory.SelectedItem}")
        ' A blank or whitespace-only name is replaced by a placeholder rather than sent empty.
        body.AppendLine($"Nome: {If(String.IsNullOrWhiteSpace(txtName.Text), "Non specificato", txtName.Text.Trim())}")
        body.AppendLine($"Email: {If(String.IsNullOrWhiteSpace(txtEmail.Text), "Non specificata", txtEmail.Text.Trim())}")
        body.AppendLine()
        body.AppendLine("Messaggio:")
        ' Trim removes only leading and trailing blanks. Line breaks inside the message are kept.
        body.AppendLine(txtMessage.Text.Trim())

        If chkSystemInfo.Checked Then
            body.AppendLine()
            body.AppendLine("=== INFORMAZIONI DI SISTEMA ===")
            body.AppendLine($"Software: DORRALIX Recorder v{Application.ProductVersion}")
            body.AppendLine($"Sistema Operativo: {Environment.OSVersion}")
            body.AppendLine($"Versione .NET: {Environment.Version}")
            body.AppendLine($"Lingua UI: {My.Settings.UILanguage}")
            ' This is local time in 24-hour format, with no time zone shown.
            body.AppendLine($"Data/Ora: {DateTime.Now:yyyy-MM-dd HH:mm:ss}")
        End If

        ' Crea il link mailto
        Dim mailtoLink As String = $"mailto:support@contact.example?subject={Uri.EscapeDataString(subject)}&body={Uri.EscapeDataString(body.ToString())}"

        ' Apri il client email
        Dim processInfo As New ProcessStartInfo(mailtoLink) With {.UseShellExecute = True}
        ' UseShellExecute lets Windows pass the mailto URI to the registered mail handler. A
        ' failure here, such as no handler being registered, propagates to BtnSend_Click.
        Process.Start(processInfo)
    End Sub

    ''' <summary>
    ''' Gestisce il click su Annulla
    ''' </summary>
    Private Sub BtnCancel_Click(sender As Object, e As EventArgs)
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    ''' <summary>
    ''' Cleanup risorse al closing del form
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' The event outlives this form. Without this removal, the handler would keep the closed
        ' form reachable and still be called on language changes.
        RemoveHandler LanguageManager.LanguageChanged, AddressOf HandleLanguageChanged
        MyBase.OnFormClosed(e)
    End Sub

    ''' <summary>
    ''' Gestisce il cambio lingua
    ''' </summary>
    Private Sub HandleLanguageChanged()
        OnLanguageChanged()
    End Sub

    ''' <summary>
    ''' Implementazione interface ILanguageAware
    ''' </summary>
    Public Sub OnLanguageChanged() Implements ILanguageAware.OnLanguageChanged
        ' PopulateCategories rebuilds the list after localization, so the entries match the new
        ' language.
        LoadLocalizedStrings()
        PopulateCategories()
    End Sub
End Class
