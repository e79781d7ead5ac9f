' Builds the main recording window in code and wires it to the rest of the form's partial class.
' The constructor creates, positions and tab-orders every control, gives most of them Tag strings
' that match the keys passed to Localization.T, and attaches click, change and key handlers. It
' also subscribes to the static LanguageManager.LanguageChanged and FxLiveBus.PreviewGainsChanged
' events, whose delegates reference this form. The helpers below open the scheduler,
' auto-recording and help dialogs, and a language change runs back through OnLanguageChanged to
' retranslate the window.
Imports NAudio.Wave
Imports NAudio.CoreAudioApi
Imports NAudio.Wave.SampleProviders
Imports System.Threading
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports System.Globalization

Partial Public Class Form1
    Inherits Form
    Implements ILanguageAware
    ' Menu contestuale (tre puntini) e voci chiave
    Private WithEvents cmsMain As FriendlyContextMenuStrip

    ' Risolve la lingua effettiva per l'help, in base alle impostazioni UI
    Private Function ResolveHelpLangFolder() As String
        ' An unset or whitespace-only UILanguage setting is treated the same as an explicit
        ' "auto".
        Dim lang As String = If(String.IsNullOrWhiteSpace(My.Settings.UILanguage), "auto", My.Settings.UILanguage)
        ' Normalizes the tag so "pt_BR" and "PT-br" both become "pt-br" before the prefix is cut.
        lang = lang.Replace("_"c, "-"c).ToLowerInvariant()

        If lang = "auto" Then
            ' In auto mode the operating system UI culture decides, e.g. "it-IT" becomes "it-it";
            ' an empty culture name ends up as "en" through the Case Else below.
            lang = Globalization.CultureInfo.CurrentUICulture.Name.ToLowerInvariant()
        End If

        Dim tag As String = lang
        Dim dashIndex As Integer = lang.IndexOf("-"c)
        ' Keeps only the language part: "pt-br" gives "pt", while "fr-fr" gives "fr", which the
        ' Select below turns into "en".
        If dashIndex > 0 Then
            tag = lang.Substring(0, dashIndex)
        End If

        ' Only these four languages have help folders; every other tag, including the empty
        ' string, falls back to English.
        Select Case tag
            Case "it", "en", "es", "pt"
                Return tag
            Case Else
                Return "en"
        End Select
    End Function

    ' Scheduler
    Private ReadOnly schedules As New List(Of ScheduleItem)
    Private ReadOnly skippedSchedulesThisSession As New HashSet(Of String)
    Private ReadOnly skippedSchedulesThisMinute As New HashSet(Of String)

    Private isAutomaticRecording As Boolean = False
    Private isExitingFromTray As Boolean = False
    Private hasShownTrayMessage As Boolean = False

    Private initDepth As Integer = 0

    ' Tracking impostazioni form
    Private isTestUI As Boolean = False

    Private ReadOnly engine As New AudioEngine()

    Private ReadOnly sr As New ScreenReaderManager()
    Private lastFormat As String = ""
    Private lastMode As String = ""
    Private ReadOnly lastSpeak As New Dictionary(Of String, Date)
    Private lastAnnounce As String = ""
    Private recordingStartTime As Date = Date.MinValue
    Private pauseStartTime As Date = Date.MinValue
    Private totalPausedTime As TimeSpan = TimeSpan.Zero
    Private testStartTime As Date = Date.MinValue
    Private isRecordingUI As Boolean = False
    Private isMonitoringUI As Boolean = False
    ''' <summary>
    ''' The -1 start values match the ComboBox convention for "no selection".
    ''' </summary>
    Private prevMicIndex As Integer = -1, prevOutIndex As Integer = -1
    Private prevFormatoIndex As Integer = -1, prevBitrateIndex As Integer = -1
    ''' <summary>
    ''' True matches optUnito being checked by default in the constructor.
    ''' </summary>
    Private prevUnito As Boolean = True
    ''' <summary>
    ''' Bitrate choices in kbps for each encoder. The lists differ in length, so an index is valid
    ''' only for its own list: index 7 is 384 in the AC3 list but is out of range for MP3, which
    ''' stops at index 6 (320).
    ''' </summary>
    Private ReadOnly mp3Bitrates() As Integer = {96, 128, 160, 192, 224, 256, 320}
    Private ReadOnly aacBitrates() As Integer = {96, 128, 160, 192, 224, 256, 320}
    Private ReadOnly wmaBitrates() As Integer = {64, 96, 128, 160, 192, 224, 256}
    Private ReadOnly opusBitrates() As Integer = {64, 96, 128, 160, 192, 256}
    Private ReadOnly ac3Bitrates() As Integer = {96, 128, 160, 192, 224, 256, 320, 384, 448, 512, 640}

    ' Handler per la live preview dei guadagni

    Public Sub New()
        InitializeComponent()
        ' The static event keeps a reference to this form for as long as the handler stays
        ' attached.
        AddHandler LanguageManager.LanguageChanged, AddressOf Me.HandleLanguageChanged
        Me.Text = "DORRALIX Recorder"
        StartPosition = FormStartPosition.CenterScreen
        ' The size is set before menuBtn is placed, because its position below is computed from
        ' ClientSize.
        Width = 900 : Height = 720
        ' KeyPreview lets Form1_KeyDown see keys before the focused control does, so shortcuts
        ' such as the Ctrl+R, Ctrl+P and Ctrl+S shown on the buttons work from anywhere on the
        ' form.
        KeyPreview = True

        lblMic = New Label() With {.Text = "Dispositivo Microfono:", .Left = 20, .Top = 20, .AutoSize = True, .AccessibleName = "Etichetta Microfono"}
        cboMic = New ComboBox() With {.Left = 260, .Top = 16, .Width = 440, .DropDownStyle = ComboBoxStyle.DropDownList, .AccessibleName = "Selettore Microfono"}
        ' The button shows only "+", so the localized AccessibleName is what screen readers
        ' announce for it.
        btnConfigMultiMic = New Button With {.Text = "+", .Left = 710, .Top = 14, .Width = 30, .Height = 26, .AccessibleName = Localization.T("Btn_ConfigMultiMic"), .Tag = "Btn_ConfigMultiMic", .Font = New Font(Font.FontFamily, 12, FontStyle.Bold)}
        AddHandler btnConfigMultiMic.Click, AddressOf BtnConfigMultiMic_Click

        ' The indicator starts gray, and its AccessibleName is set from the inactive-state key.
        lblMultiMicIndicator = New Label With {.Text = "●", .Left = 750, .Top = 18, .Width = 20, .Height = 20, .ForeColor = Color.Gray, .Font = New Font(Font.FontFamily, 16, FontStyle.Bold), .AccessibleName = Localization.T("Lbl_MultiMicInactive"), .Cursor = Cursors.Hand}
        ' Clicking the indicator opens the same multi-mic dialog as the "+" button, because it
        ' shares BtnConfigMultiMic_Click.
        AddHandler lblMultiMicIndicator.Click, AddressOf BtnConfigMultiMic_Click
        lblInputMode = New Label() With {.Text = Localization.T("Lbl_InputMode"), .Left = 740, .Top = 20, .AutoSize = True, .AccessibleName = Localization.T("Lbl_InputMode"), .Tag = "Lbl_InputMode"}
        cboInputMode = New ComboBox() With {.Left = 800, .Top = 16, .Width = 80, .DropDownStyle = ComboBoxStyle.DropDownList, .AccessibleName = "", .Tag = "Cbo_InputMode"}
        AddHandler cboInputMode.SelectedIndexChanged, AddressOf CboInputMode_SelectedIndexChanged

        lblOut = New Label() With {.Text = "Dispositivo Uscita (loopback):", .Left = 20, .Top = 56, .AutoSize = True, .AccessibleName = "Etichetta Uscita"}
        cboOut = New ComboBox() With {.Left = 260, .Top = 52, .Width = 600, .DropDownStyle = ComboBoxStyle.DropDownList, .AccessibleName = "Selettore Uscita"}

        lblFormato = New Label() With {.Text = "Formato finale:", .Left = 20, .Top = 92, .AutoSize = True, .AccessibleName = "Etichetta Formato"}
        cboFormato = New ComboBox() With {.Left = 260, .Top = 88, .Width = 220, .DropDownStyle = ComboBoxStyle.DropDownList, .AccessibleName = "Selettore Formato"}

        lblBitrate = New Label() With {.Text = "Bitrate (kbps):", .Left = 500, .Top = 92, .AutoSize = True, .AccessibleName = "Etichetta Bitrate"}
        cboBitrate = New ComboBox() With {.Left = 620, .Top = 88, .Width = 120, .DropDownStyle = ComboBoxStyle.DropDownList, .AccessibleName = "Selettore Bitrate"}

        grpSalvataggio = New GroupBox() With {.Text = "Modalità di salvataggio", .Left = 20, .Top = 124, .Width = 840, .Height = 80, .AccessibleName = "Gruppo Modalità Salvataggio", .Visible = True}
        ' Checked here so that the saving mode starts as merged, which agrees with prevUnito.
        optUnito = New RadioButton() With {.Text = "Unito (mic + loopback in un unico file)", .Left = 20, .Top = 30, .Width = 360, .Checked = True, .AccessibleName = "Opzione Unito", .Visible = True}
        optSeparato = New RadioButton() With {.Text = "Separato (due file distinti)", .Left = 420, .Top = 30, .Width = 240, .AccessibleName = "Opzione Separato", .Visible = True}
        ' Because both radio buttons sit inside the group box, they form their own mutually
        ' exclusive set.
        grpSalvataggio.Controls.Add(optUnito)
        grpSalvataggio.Controls.Add(optSeparato)

        lblCartella = New Label() With {.Text = "Cartella di destinazione:", .Left = 20, .Top = 220, .AutoSize = True, .AccessibleName = "Etichetta Cartella"}
        txtCartella = New TextBox() With {.Left = 260, .Top = 216, .Width = 500}
        btnSfoglia = New Button() With {.Text = "Sfoglia…", .Left = 770, .Top = 214, .Width = 90, .AccessibleName = "Pulsante Sfoglia"}

        btnRicarica = New Button() With {.Text = "Ricarica dispositivi", .Left = 20, .Top = 260, .Width = 180, .AccessibleName = "Pulsante Ricarica dispositivi"}
        btnAvvia = New Button() With {.Text = "Avvia registrazione (Ctrl+R)", .Left = 220, .Top = 260, .Width = 220, .Height = 36, .AccessibleName = "Pulsante Avvia registrazione"}
        btnPausa = New Button() With {.Text = "Pausa (Ctrl+P)", .Left = 450, .Top = 260, .Width = 140, .Height = 36, .Enabled = False, .AccessibleName = "Pulsante Pausa"}
        btnStop = New Button() With {.Text = "Ferma (Ctrl+S)", .Left = 600, .Top = 260, .Width = 260, .Height = 36, .Enabled = False, .AccessibleName = "Pulsante Ferma registrazione"}

        btnTestRec = New Button() With {.Text = Localization.T("Btn_StartTestRec"), .Tag = "Btn_StartTestRec", .Left = 20, .Top = 360, .Width = 260, .Height = 36, .AccessibleName = Localization.T("Acc_Btn_TestRec")}

        lblMicLevel = New Label() With {.Text = "Livello mic: -- dBFS", .Left = 20, .Top = 310, .AutoSize = True, .AccessibleName = "Livello microfono"}
        lblLoopLevel = New Label() With {.Text = "Livello loopback: -- dBFS", .Left = 20, .Top = 336, .AutoSize = True, .AccessibleName = "Livello loopback"}

        grpRecGain = New GroupBox() With {.Text = "Guadagni registrazione (influiscono sul file finale)", .Left = 20, .Top = 372, .Width = 840, .Height = 90, .AccessibleName = "Guadagni registrazione"}
        lblRecMicGain = New Label() With {.Text = "Mic (%)", .Left = 20, .Top = 30, .AutoSize = True}
        ' Gains are percentages from 0 to 200 in steps of 5; the live-preview handler clamps
        ' settings values to these same bounds.
        numRecMicGain = New NumericUpDown() With {.Left = 80, .Top = 26, .Width = 80, .Minimum = 0, .Maximum = 200, .Increment = 5, .AccessibleName = "Volume microfono"}
        lblRecLoopGain = New Label() With {.Text = "Loop (%)", .Left = 200, .Top = 30, .AutoSize = True}
        numRecLoopGain = New NumericUpDown() With {.Left = 270, .Top = 26, .Width = 80, .Minimum = 0, .Maximum = 200, .Increment = 5, .AccessibleName = "Volume Loopback"}
        lblRecBgGain = New Label() With {.Text = "BG (%)", .Left = 380, .Top = 30, .AutoSize = True}
        numRecBgGain = New NumericUpDown() With {.Left = 430, .Top = 26, .Width = 80, .Minimum = 0, .Maximum = 200, .Increment = 5, .AccessibleName = "Volume Sottofondo"}
        grpRecGain.Controls.AddRange(New Control() {lblRecMicGain, numRecMicGain, lblRecLoopGain, numRecLoopGain, lblRecBgGain, numRecBgGain})

        menuBtn = New Button() With {
            .Text = Localization.T("Menu_ButtonText"),
            .Tag = "Menu_ButtonText",
            .Width = 100,
            .Height = 32,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        }
        ' Places the button 20 px from the bottom-right of the client area; the Bottom|Right
        ' anchor then keeps that offset when the form is resized. For example, a client width of
        ' 884 gives Left = 884 - 100 - 20 = 764.
        menuBtn.Left = ClientSize.Width - menuBtn.Width - 20
        menuBtn.Top = ClientSize.Height - menuBtn.Height - 20
        menuBtn.AccessibleName = Localization.T("Menu_ButtonText")

        ' Menu contestuale (tre puntini)
        cmsMain = New FriendlyContextMenuStrip()
        ' Each item's Tag matches the key used for its text, so the item text can be looked up
        ' again by key.
        miPrefs = New ToolStripMenuItem(Localization.T("Menu_Preferences")) With {.Tag = "Menu_Preferences"}
        miChannelStrip = New ToolStripMenuItem(Localization.T("Menu_ChannelStrip")) With {.Tag = "Menu_ChannelStrip"}
        miAutoRecording = New ToolStripMenuItem(Localization.T("Menu_AutoRecording")) With {.Tag = "Menu_AutoRecording"}
        miScheduler = New ToolStripMenuItem(Localization.T("Menu_Scheduler")) With {.Tag = "Menu_Scheduler"}
        miHelp = New ToolStripMenuItem(Localization.T("Menu_Help")) With {.Tag = "Menu_Help"}
        miDonate = New ToolStripMenuItem(Localization.T("Menu_Donate")) With {.Tag = "Menu_Donate"}
        miCheckUpdates = New ToolStripMenuItem(Localization.T("Menu_CheckUpdates")) With {.Tag = "Menu_CheckUpdates"}
        miContact = New ToolStripMenuItem(Localization.T("Menu_Contact")) With {.Tag = "Menu_Contact"}
        miAbout = New ToolStripMenuItem(Localization.T("Menu_About")) With {.Tag = "Menu_About"}
        miExit = New ToolStripMenuItem(Localization.T("Menu_Exit")) With {.Tag = "Menu_Exit"}
        ' The order in this array is the order shown in the menu; Check Updates comes before Help
        ' here.
        cmsMain.Items.AddRange(New ToolStripItem() {miPrefs, miChannelStrip, miAutoRecording, miScheduler, miCheckUpdates, miHelp, miDonate, miContact, miAbout, miExit})
        ' Assigning the strip as the button's ContextMenuStrip also lets a right-click open it.
        menuBtn.ContextMenuStrip = cmsMain

        ' AddHandler menu
        AddHandler menuBtn.Click, AddressOf ShowMainMenu
        ' Opening fires whenever the strip is shown, whether it opens by click, by right-click or
        ' by the keyboard path below.
        AddHandler cmsMain.Opening, AddressOf PlayOpenMenuSound
        AddHandler menuBtn.KeyDown, Sub(s, e)
                                        ' Shift+F10 and the Apps key are the usual keyboard ways
                                        ' to open a context menu. The strip opens just under the
                                        ' button at (0, Height), the first item is selected so
                                        ' arrow keys start at the top, and Handled stops the key
                                        ' from going any further.
                                        If (e.Shift AndAlso e.KeyCode = Keys.F10) OrElse e.KeyCode = Keys.Apps Then
                                            cmsMain.Show(menuBtn, New Point(0, menuBtn.Height))
                                            If cmsMain.Items.Count > 0 Then cmsMain.Items(0).Select()
                                            e.Handled = True
                                        End If
                                    End Sub
        AddHandler miPrefs.Click, AddressOf MenuOpenSettings
        AddHandler miChannelStrip.Click, AddressOf MenuOpenChannelStrip
        AddHandler miAutoRecording.Click, AddressOf MenuOpenAutoRecording
        AddHandler miScheduler.Click, AddressOf MenuOpenScheduler
        AddHandler miCheckUpdates.Click, AddressOf MenuCheckForUpdates
        AddHandler miHelp.Click, AddressOf MenuOpenManual
        AddHandler miDonate.Click, AddressOf MenuOpenDonatePage
        AddHandler miContact.Click, AddressOf MenuOpenContactForm
        AddHandler miAbout.Click, AddressOf MenuShowAbout
        AddHandler miExit.Click, AddressOf MenuExitApp
        ' Only the menu button is added here; every other top-level control is added in one
        ' AddRange further down.
        Me.Controls.Add(menuBtn)

        Me.Tag = "App_Title"
        lblMic.Tag = "Lbl_Mic"
        lblInputMode.Tag = "Lbl_InputMode"
        cboInputMode.Tag = "Cbo_InputMode"
        lblOut.Tag = "Lbl_Out"
        lblFormato.Tag = "Lbl_Formato"
        lblBitrate.Tag = "Lbl_Bitrate"
        grpSalvataggio.Tag = "Grp_Salvataggio"
        optUnito.Tag = "Opt_Unito"
        optSeparato.Tag = "Opt_Separato"
        lblCartella.Tag = "Lbl_Cartella"
        btnSfoglia.Tag = "Btn_Sfoglia"
        btnRicarica.Tag = "Btn_Ricarica"
        btnAvvia.Tag = "Btn_Avvia"
        btnPausa.Tag = "Btn_Pausa"
        btnStop.Tag = "Btn_Stop"
        lblMicLevel.Tag = "Lbl_MicLevel"
        lblLoopLevel.Tag = "Lbl_LoopLevel"

        chkMuteMic = New CheckBox() With {
            .Text = Localization.T("Chk_MuteMic"),
            .Left = 250,
            .Top = 310,
            .AutoSize = True,
            .AccessibleName = Localization.T("Acc_MuteMic")
        }
        chkMuteLoop = New CheckBox() With {
            .Text = Localization.T("Chk_MuteLoop"),
            .Left = 250,
            .Top = 336,
            .AutoSize = True,
            .AccessibleName = Localization.T("Acc_MuteLoop")
        }
        chkMuteBg = New CheckBox() With {
            .Text = Localization.T("Chk_MuteBg"),
            .Left = 400,
            .Top = 336,
            .AutoSize = True,
            .AccessibleName = Localization.T("Acc_MuteBg")
        }
        AddHandler chkMuteMic.CheckedChanged, AddressOf ChkMuteMic_Changed
        AddHandler chkMuteLoop.CheckedChanged, AddressOf ChkMuteLoop_Changed
        AddHandler chkMuteBg.CheckedChanged, AddressOf ChkMuteBg_Changed

        grpRecGain.Tag = "Grp_RecGain"
        lblRecMicGain.Tag = "Lbl_RecMicGain"
        lblRecLoopGain.Tag = "Lbl_RecLoopGain"
        lblRecBgGain.Tag = "Lbl_RecBgGain"
        numRecBgGain.Tag = "Main_Num_RecBgGain"
        cboMic.Tag = "Cbo_Mic"
        cboOut.Tag = "Cbo_Out"
        cboFormato.Tag = "Cbo_Formato"
        cboBitrate.Tag = "Cbo_Bitrate"
        chkMuteMic.Tag = "Chk_MuteMic"
        chkMuteLoop.Tag = "Chk_MuteLoop"
        chkMuteBg.Tag = "Chk_MuteBg"

        Controls.AddRange(New Control() {lblInputMode, cboInputMode, lblMic, cboMic, btnConfigMultiMic, lblMultiMicIndicator, lblOut, cboOut, lblFormato, cboFormato, lblBitrate, cboBitrate,
                                      grpSalvataggio, lblCartella, txtCartella, btnSfoglia, btnRicarica, btnAvvia, btnPausa, btnStop,
                                      lblMicLevel, lblLoopLevel, chkMuteMic, chkMuteLoop, chkMuteBg, btnTestRec, grpRecGain})

        ' BringToFront puts the group box at the top of the z-order, so it draws over any sibling
        ' it overlaps.
        grpSalvataggio.Visible = True : grpSalvataggio.BringToFront()

        ' Form1_Load runs after this constructor, when the form is first shown.
        AddHandler Me.Load, AddressOf Form1_Load
        AddHandler btnSfoglia.Click, AddressOf BtnSfoglia_Click
        AddHandler btnRicarica.Click, AddressOf BtnRicarica_Click
        AddHandler btnAvvia.Click, AddressOf BtnAvvia_Click
        AddHandler btnPausa.Click, AddressOf BtnPausa_Click
        AddHandler btnStop.Click, AddressOf BtnStop_Click
        AddHandler btnTestRec.Click, AddressOf BtnTestRec_Click
        AddHandler Me.FormClosing, AddressOf Form1_FormClosing
        AddHandler Me.KeyDown, AddressOf Form1_KeyDown
        ' The combo boxes hold no items yet, so none of these selection handlers can fire from the
        ' constructor itself.
        AddHandler cboFormato.SelectedIndexChanged, AddressOf cboFormato_SelectedIndexChanged
        AddHandler cboMic.SelectedIndexChanged, AddressOf CboMic_SelectedIndexChanged
        AddHandler cboOut.SelectedIndexChanged, AddressOf CboOut_SelectedIndexChanged
        AddHandler cboBitrate.SelectedIndexChanged, AddressOf cboBitrate_SelectedIndexChanged
        ' No handler is needed on optSeparato: checking it unchecks optUnito, which raises
        ' optUnito.CheckedChanged.
        AddHandler optUnito.CheckedChanged, AddressOf OptMode_CheckedChanged
        AddHandler numRecMicGain.ValueChanged, AddressOf NumRecMicGain_Changed
        AddHandler numRecLoopGain.ValueChanged, AddressOf NumRecLoopGain_Changed
        AddHandler numRecBgGain.ValueChanged, AddressOf NumRecBgGain_Changed

        ' Live preview subscription
        ' Kept in a field because RemoveHandler only detaches the same delegate instance that was
        ' added, which an inline lambda cannot provide.
        previewGainsHandler = Sub()
                                  ' The event may be raised off the UI thread, so the update is
                                  ' posted with BeginInvoke, which needs a created handle. The
                                  ' empty Catch absorbs the exception thrown if the form is
                                  ' disposed between that check and the call.
                                  Try
                                      If Me.IsHandleCreated AndAlso Not Me.IsDisposed Then
                                          Me.BeginInvoke(Sub()
                                                             ' Skipped while IsInitializing is True. Assigning
                                                             ' Value raises ValueChanged whenever the value
                                                             ' actually changes, so the NumRec*_Changed handlers
                                                             ' run for these updates too.
                                                             If Not IsInitializing Then
                                                                 ' Clamp values to control ranges before assignment
                                                                 numRecMicGain.Value = Math.Max(numRecMicGain.Minimum, Math.Min(numRecMicGain.Maximum, CDec(My.Settings.RecMicGainPercent)))
                                                                 ' For example, a stored 250 becomes 200 and a stored
                                                                 ' -10 becomes 0, so Value is never set outside its
                                                                 ' range.
                                                                 numRecLoopGain.Value = Math.Max(numRecLoopGain.Minimum, Math.Min(numRecLoopGain.Maximum, CDec(My.Settings.RecLoopGainPercent)))
                                                                 numRecBgGain.Value = Math.Max(numRecBgGain.Minimum, Math.Min(numRecBgGain.Maximum, CDec(My.Settings.RecBgGainPercent)))
                                                             End If
                                                         End Sub)
                                      End If
                                  Catch
                                  End Try
                              End Sub

        ' Attaching the stored delegate allows it to be detached later with RemoveHandler using
        ' the same instance.
        AddHandler FxLiveBus.PreviewGainsChanged, previewGainsHandler

        ' TabIndex values follow the top-to-bottom reading order. Labels cannot take focus, so Tab
        ' moves through the inputs and buttons only.
        lblMic.TabIndex = 0
        cboMic.TabIndex = 1
        cboInputMode.TabIndex = 2
        lblOut.TabIndex = 3
        cboOut.TabIndex = 4
        lblFormato.TabIndex = 5
        cboFormato.TabIndex = 6
        lblBitrate.TabIndex = 7
        cboBitrate.TabIndex = 8
        grpSalvataggio.TabIndex = 9
        ' These radio buttons and the numeric inputs below live inside group boxes, where tab
        ' order is counted among their own container's children.
        optUnito.TabIndex = 10
        optSeparato.TabIndex = 11
        lblCartella.TabIndex = 12
        txtCartella.TabIndex = 13
        btnSfoglia.TabIndex = 14
        btnRicarica.TabIndex = 15
        btnAvvia.TabIndex = 16
        btnPausa.TabIndex = 17
        btnStop.TabIndex = 18
        lblMicLevel.TabIndex = 19
        lblLoopLevel.TabIndex = 20
        chkMuteMic.TabIndex = 21
        chkMuteLoop.TabIndex = 22
        chkMuteBg.TabIndex = 23
        grpRecGain.TabIndex = 24
        numRecMicGain.TabIndex = 25
        numRecLoopGain.TabIndex = 26
        numRecBgGain.TabIndex = 27
    End Sub

    Private Sub OpenScheduler()
        ' The dialog receives the schedules list itself.
        Using dlg As New FormScheduler(schedules)
            dlg.ShowDialog(Me)
            ' Saving runs after the dialog closes whatever DialogResult it returns, because the
            ' result is not checked.
            SaveSchedulesToSettings()
        End Using
    End Sub

    Private Sub OpenAutoRecording()
        Using form As New FormAutoRecording()
            ' The dialog is given SafeSpeak so its announcements go through this form's speech
            ' helper.
            form.SpeakAction = AddressOf SafeSpeak
            form.Owner = Me
            ' Settings are checked again only when the dialog was confirmed with OK.
            If form.ShowDialog(Me) = DialogResult.OK Then
                Try
                    Dim config As New AutoRecordingConfiguration()
                    ' The configuration is read back from settings rather than taken from the
                    ' dialog object.
                    config.LoadFromSettings()
                    ' An immediate start happens only when a mode is enabled and the start
                    ' behavior is Automatic; any other combination just closes the dialog.
                    If config.CurrentMode <> AutoRecordingConfiguration.Mode.Disabled AndAlso config.StartBehaviorMode = AutoRecordingConfiguration.StartBehavior.Automatic Then
                        Logger.Info("Modalità automatica attivata, avvio immediato", "AutoRec")

                        ' Both a microphone and an output device must be selected before an
                        ' automatic start; otherwise the user gets both a message box and a spoken
                        ' warning.
                        If cboMic.SelectedItem IsNot Nothing AndAlso cboOut.SelectedItem IsNot Nothing Then
                            SafeSpeak(Localization.T("Say_AutoModeActivated"))
                            ' AutoStartRecordingDelayed waits on a pool thread, not the UI thread,
                            ' and then starts the recording through BtnAvvia_Click.
                            ThreadPool.QueueUserWorkItem(Sub() AutoStartRecordingDelayed())
                        Else
                            MessageBox.Show(Me, Localization.T("FormAutoRec_MsgNeedDevices"), Localization.T("App_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            SafeSpeak(Localization.T("FormAutoRec_MsgNeedDevices"))
                        End If
                    End If
                Catch ex As Exception
                    ' A failure here is only logged, and the dialog's outcome stays as it was.
                    Logger.Error($"Errore controllo avvio automatico: {ex.Message}", "AutoRec")
                End Try
            End If
        End Using
    End Sub

    Private Sub OpenManual(Optional sectionId As String = Nothing)
        Try
            ' Help files are looked up next to the executable, not in the working directory.
            Dim baseDir As String = AppDomain.CurrentDomain.BaseDirectory

            Dim activeLang As String = ResolveHelpLangFolder()

            ' Controlla Docs/<lang>/index.hidx, con fallback it/en
            Dim docsActive As String = IO.Path.Combine(baseDir, "Docs", activeLang, "index.hidx")
            Dim docsIt As String = IO.Path.Combine(baseDir, "Docs", "it", "index.hidx")
            Dim docsEng As String = IO.Path.Combine(baseDir, "Docs", "en", "index.hidx")
            ' If any of the three index files exists, FormHelp takes over with the same section
            ' id. The legacy HTML path below is reached only when none of them exist.
            If IO.File.Exists(docsActive) OrElse IO.File.Exists(docsIt) OrElse IO.File.Exists(docsEng) Then
                FormHelp.ShowHelp(Me, sectionId)
                Return
            End If

            ' Fallback legacy: Help/<lang>/index.html
            Dim manualPath As String = IO.Path.Combine(baseDir, "Help", activeLang, "index.html")
            ' The legacy path falls back to "it" only; it never tries "en".
            If Not IO.File.Exists(manualPath) Then
                manualPath = IO.Path.Combine(baseDir, "Help", "it", "index.html")
                If Not IO.File.Exists(manualPath) Then
                    ' The path shown is the Italian one, because that was the last location tried.
                    MessageBox.Show(Me, Localization.T("Msg_ManualNotFound", manualPath), Localization.T("App_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
            End If

            Dim uri As String = manualPath
            If Not String.IsNullOrEmpty(sectionId) Then
                ' The section id is appended as a URL fragment so the page can open at that
                ' anchor; it goes on the file's URL, since a path with a fragment names no file.
                uri = New Uri(manualPath).AbsoluteUri & "#" & sectionId
            End If

            ' UseShellExecute lets the system's default handler open the file path or file URI,
            ' since neither is an executable.
            Process.Start(New ProcessStartInfo(uri) With {.UseShellExecute = True})
        Catch ex As Exception
            ' Any failure, such as a missing handler for the file type, is reported with the
            ' exception message.
            MessageBox.Show(Me, Localization.T("Msg_CannotOpenManual", ex.Message), Localization.T("App_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the static LanguageManager.LanguageChanged event is raised and routes it to the
    ''' interface method.
    ''' </summary>
    Private Sub HandleLanguageChanged()
        OnLanguageChanged()
    End Sub

    Public Sub OnLanguageChanged() Implements ILanguageAware.OnLanguageChanged
        ' Tag-keyed texts are applied first, then the runtime-filled content, then the tray texts.
        ' Layout and refresh come last so that auto-sized labels are measured with their new text.
        Localization.ApplyToForm(Me, True)
        RepopulateRuntimeUiForLocalization()
        UpdateTrayLocalization()
        UpdateTrayTooltip()
        Me.PerformLayout()
        Me.Refresh()
    End Sub
End Class
