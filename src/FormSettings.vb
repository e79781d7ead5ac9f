' Implements the application's settings dialog. The constructor builds six tab pages in code, and
' LoadFromSettings copies each stored value into its control. WireSaveHandlers then attaches
' handlers that write every change straight back to My.Settings and save it, so the dialog has no
' pending state and closing it discards nothing. LoadFromSettings runs before the handlers are
' attached, so loading values does not trigger saves or auto-start file writes. Preview control
' reaches the caller only through the Action and Func properties, with isPreviewActive as the
' local mirror of the caller's preview state. Shortcuts come from the KeyboardShortcutManager
' singleton, auto-start is a script in the Startup folder, and language changes arrive through
' LanguageManager.LanguageChanged, which is subscribed last and removed when the form closes.
Imports System.Text
Imports System.IO
Imports Microsoft.Win32
Imports System.Speech.Synthesis
Imports NAudio.CoreAudioApi
Imports NAudio.Wave

Public Class FormSettings
    Implements ILanguageAware

    ' Delegate per controllo preascolto dalla dashboard
    Public Property StartPreviewAction As Action
    Public Property StopPreviewAction As Action

    Public Property NotifyPreviewStateChanged As Action(Of Boolean)

    ' Delegate per ottenere lo stato corrente del preascolto dalla dashboard
    Public Property GetCurrentPreviewState As Func(Of Boolean)

    ' Action per riallineare i gain del preascolto subito (senza rifare start/stop)
    Public Property RefreshPreviewGainsAction As Action

    ''' <summary>
    ''' Invoked, when set, after saving the ducking loopback, auto-mute microphone, monitor loopback
    ''' and applied latency options; it is called unconditionally, so whether anything actually
    ''' restarts is decided by the supplied delegate.
    ''' </summary>
    Public Property RestartPreviewAction As Action

    ' Callback for TTS announcements
    Public Property SpeakAction As Action(Of String)

    Private Const DEFAULT_PATTERN As String = "DORRALIX_rec_{yyyyMMdd_HHmmss}_{mode}"

    'AssignRuntimeControlTags assegna i tag e le descrizioni accessibili ai controlli runtime creati dinamicamente
    Private Sub AssignRuntimeControlTags()

        ' Tab Sottofondo e Ducking
        numOffset.Tag = "Settings_Num_BgOffset"
        ' The numeric fields, the monitor combo and the latency controls get their Tag only in
        ' this method; the constructor calls it right before Localization.ApplyToForm with
        ' useTagMap, which uses these tags as translation keys.
        numVol.Tag = "Settings_Num_BgVolume"
        numSoglia.Tag = "Settings_Num_DuckingThreshold"
        numAtt.Tag = "Settings_Num_DuckingAttenuation"
        numAtk.Tag = "Settings_Num_DuckingAttack"
        numRel.Tag = "Settings_Num_DuckingRelease"

        ' Tab File e Esportazione
        numFadeIn.Tag = "Settings_Num_FadeIn"
        numFadeOut.Tag = "Settings_Num_FadeOut"

        ' Tab Audio
        cboMonOut.Tag = "Settings_Cbo_MonitorOut"

        sldPreviewLatency.Tag = "Settings_Sld_PreviewLatency"
        lblPreviewLatency.Tag = "Settings_Lbl_PreviewLatency"

        btnTestLatency.Tag = "Settings_Btn_TestLatency"
        btnApplyLatency.Tag = "Settings_Btn_ApplyLatency"

        ' Tab Generale
        chkAutoMuteMic.Tag = "Settings_Chk_AutoMuteMic"
        chkMinimizeToTray.Tag = "Settings_Chk_MinimizeToTray"
        chkAutoStartWindows.Tag = "Settings_Chk_AutoStart"
        chkStartInTrayWindows.Tag = "Settings_Chk_StartInTrayWindows"
        chkStartInTrayManual.Tag = "Settings_Chk_StartInTrayManual"

    End Sub

    ' Prevent duplicate toggle handling and ensure synchronization
    Private isPreviewActive As Boolean = False

    ''' <summary>
    ''' Builds the whole form in code, with no designer file. After the tabs come, in order: the
    ''' runtime tags, the tag-based localization, the verbosity items, the stored values, the save
    ''' handlers and the language subscription. Later steps depend on earlier ones, as noted below.
    ''' </summary>
    Public Sub New()

        ' Tag e titolo iniziali
        Me.Tag = "Settings_Title"
        ' Placeholder caption only; ApplyToForm replaces it through the Settings_Title tag.
        Me.Text = "Impostazioni"

        ' Dimensioni iniziali coerenti con AutoSize
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        MinimizeBox = False
        MaximizeBox = False
        ' With a 760 by 560 window, the tab control is sized from ClientSize minus 20 horizontally
        ' and minus 70 vertically. That leaves a strip at the bottom where the Close button sits
        ' at ClientSize.Height - 50.
        Width = 760
        Height = 560

        ' Abilita KeyPreview per gestire le scorciatoie da tastiera
        Me.KeyPreview = True

        ' Tab principale
        tabs = New TabControl() With {.Left = 10, .Top = 10}
        ' Both tabs and the Close button are anchored, so the layout computed here from ClientSize
        ' keeps holding if the client area changes.
        tabs.Width = ClientSize.Width - 20
        tabs.Height = ClientSize.Height - 70
        tabs.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(tabs)

        ' Imposta comportamento standard Enter/Esc per tutte le combobox del form
        ComboDefaults.WireDefaultComboBehavior(Me)

#Region "Tab Generale"
        ' Tab Generale
        tabGen = New TabPage() With {.Text = "Generale"}
        tabGen.Tag = "Settings_Tab_General"
        tabs.TabPages.Add(tabGen)

        ' Lingua interfaccia
        lblUILang = New Label() With {.Text = "Lingua interfaccia:", .Left = 16, .Top = 20, .AutoSize = True}
        lblUILang.Tag = "Settings_Lbl_UILanguage"
        ' Filled with LangItem objects by PopulateLanguageCombo; DropDownList means the user can
        ' only pick one of those entries, never type a code.
        cboUILang = New ComboBox() With {.Left = 160, .Top = 16, .Width = 220, .DropDownStyle = ComboBoxStyle.DropDownList}
        cboUILang.AccessibleDescription = Localization.T("AccDesc_Settings_Cbo_Language")
        ' Changing the combo alone changes nothing; the language is saved and applied only through
        ' this button after a confirmation.
        btnApplyLang = New Button() With {.Text = "Applica ora", .Left = 400, .Top = 14, .Width = 140}
        btnApplyLang.Tag = "Settings_Btn_ApplyLanguage"
        btnApplyLang.AccessibleName = Localization.T("AccName_Settings_Btn_ApplyLanguage")
        ' Checkbox "chiudi nella barra delle applicazioni"
        chkMinimizeToTray = New CheckBox() With {
            .Text = Localization.T("Settings_Chk_MinimizeToTray"),
            .Left = 16, .Top = 60, .Width = 500, .AutoSize = True}
        chkMinimizeToTray.Tag = "Settings_Chk_MinimizeToTray"
        chkMinimizeToTray.AccessibleName = Localization.T("AccName_Settings_Chk_MinimizeToTray")
        chkMinimizeToTray.AccessibleDescription = Localization.T("AccDesc_Settings_Chk_MinimizeToTray")
        tabGen.Controls.Add(chkMinimizeToTray)

        ' Checkbox "Avvia automaticamente con Windows"
        chkAutoStartWindows = New CheckBox() With {
            .Text = Localization.T("Settings_Chk_AutoStart"),
            .Left = 16, .Top = 90, .Width = 500, .AutoSize = True}
        chkAutoStartWindows.Tag = "Settings_Chk_AutoStart"
        chkAutoStartWindows.AccessibleName = Localization.T("AccName_Settings_Chk_AutoStart")
        chkAutoStartWindows.AccessibleDescription = Localization.T("AccDesc_Settings_Chk_AutoStart")
        tabGen.Controls.Add(chkAutoStartWindows)

        ' Checkbox "Avvia ridotto a icona all'avvio di Windows"
        chkStartInTrayWindows = New CheckBox() With {
            .Text = Localization.T("Settings_Chk_StartInTrayWindows"),
            .Left = 16, .Top = 120, .Width = 500, .AutoSize = True}
        chkStartInTrayWindows.Tag = "Settings_Chk_StartInTrayWindows"
        chkStartInTrayWindows.AccessibleName = Localization.T("AccName_Settings_Chk_StartInTrayWindows")
        chkStartInTrayWindows.AccessibleDescription = Localization.T("AccDesc_Settings_Chk_StartInTrayWindows")

        ' Checkbox "Avvia ridotto a icona all'avvio manuale"
        chkStartInTrayManual = New CheckBox() With {
            .Text = Localization.T("Settings_Chk_StartInTrayManual"),
            .Left = 16, .Top = 150, .Width = 500, .AutoSize = True}
        chkStartInTrayManual.Tag = "Settings_Chk_StartInTrayManual"
        chkStartInTrayManual.AccessibleName = Localization.T("AccName_Settings_Chk_StartInTrayManual")
        chkStartInTrayManual.AccessibleDescription = Localization.T("AccDesc_Settings_Chk_StartInTrayManual")

        ' Aggiungi controlli al tab Generale
        tabGen.Controls.Add(chkStartInTrayWindows)
        tabGen.Controls.Add(chkStartInTrayManual)
        PopulateLanguageCombo()
        ' A blank or whitespace UILanguage is treated as "auto", which is the first combo entry;
        ' LoadFromSettings repeats this same selection later.
        SelectLanguageByCode(If(String.IsNullOrWhiteSpace(My.Settings.UILanguage), "auto", My.Settings.UILanguage))
        AddHandler btnApplyLang.Click, AddressOf BtnApplyLang_Click
        tabGen.Controls.AddRange(New Control() {lblUILang, cboUILang, btnApplyLang})

#End Region

#Region "Tab Background e Ducking"
        ' Tab Background e Ducking
        tabBg = New TabPage() With {.Text = "Sottofondo & Ducking"}
        tabBg.Tag = "Settings_Tab_BackgroundDucking"
        tabs.TabPages.Add(tabBg)

        lblFile = New Label() With {.Text = "File sottofondo:", .Left = 16, .Top = 20, .AutoSize = True}
        lblFile.Tag = "Settings_Lbl_BgFile"
        ' Free-text path field; SavePath validates and stores it when focus leaves, while the
        ' browse button stores its pick directly.
        txtFile = New TextBox() With {.Left = 160, .Top = 16, .Width = 460}
        btnSfoglia = New Button() With {.Text = "Scegli…", .Left = 630, .Top = 14, .Width = 90}
        btnSfoglia.Tag = "Settings_Btn_Browse"
        AddHandler btnSfoglia.Click, AddressOf BtnSfoglia_Click

        chkRememberBgPath = New CheckBox() With {
            .Text = "Ricorda l'ultimo file di sottofondo al riavvio",
            .Left = 16, .Top = 44, .AutoSize = True
        }
        chkRememberBgPath.Tag = "Settings_Chk_RememberBgPath"

        chkLoop = New CheckBox() With {.Text = "Ripeti in loop se finisce prima", .Left = 16, .Top = 56, .AutoSize = True}
        chkLoop.Tag = "Settings_Chk_LoopBg"
        lblOffset = New Label() With {.Text = "Offset avvio (ms):", .Left = 360, .Top = 58, .AutoSize = True}
        lblOffset.Tag = "Settings_Lbl_OffsetMs"
        ' The offset is limited to 0..600000 ms, that is at most 10 minutes, in steps of 100 ms;
        ' LoadFromSettings clamps the stored value into this range.
        numOffset = New NumericUpDown() With {.Left = 480, .Top = 54, .Width = 120, .Minimum = 0, .Maximum = 600000, .Increment = 100, .Value = 0}
        numOffset.AccessibleName = Localization.T("AccName_Settings_Num_BgOffset")
        numOffset.AccessibleDescription = Localization.T("AccDesc_Settings_Num_BgOffset")

        lblVol = New Label() With {.Text = "Volume sottofondo (%):", .Left = 16, .Top = 92, .AutoSize = True}
        lblVol.Tag = "Settings_Lbl_BgVolume"
        ' No initial Value is set here because LoadFromSettings always assigns the stored
        ' percentage, clamped to 0..100.
        numVol = New NumericUpDown() With {.Left = 176, .Top = 88, .Width = 80, .Minimum = 0, .Maximum = 100, .Increment = 5}
        numVol.AccessibleName = Localization.T("AccName_Settings_Num_BgVolume")
        numVol.AccessibleDescription = Localization.T("AccDesc_Settings_Num_BgVolume")

        chkDucking = New CheckBox() With {.Text = "Abilita ducking sul sottofondo", .Left = 16, .Top = 128, .AutoSize = True}
        chkDucking.Tag = "Settings_Chk_EnableDucking"

        chkDuckingIncludeLoopback = New CheckBox() With {.Text = "Usa anche il loopback per attivare il ducking", .Left = 16, .Top = 148, .AutoSize = True}
        chkDuckingIncludeLoopback.Tag = "Settings_Chk_DuckingIncludeLoopback"
        chkDuckingIncludeLoopback.AccessibleName = Localization.T("AccName_Settings_Chk_DuckingIncludeLoopback")
        chkDuckingIncludeLoopback.AccessibleDescription = Localization.T("AccDesc_Settings_Chk_DuckingIncludeLoopback")

        lblSoglia = New Label() With {.Text = "Soglia voce (dBFS):", .Left = 16, .Top = 164, .AutoSize = True}
        lblSoglia.Tag = "Settings_Lbl_ThresholdDb"
        ' The threshold range is -90..0 dBFS. The -30 here and the defaults on the next three
        ' fields are overwritten by the clamped stored values in LoadFromSettings.
        numSoglia = New NumericUpDown() With {.Left = 160, .Top = 160, .Width = 80, .Minimum = -90, .Maximum = 0, .Increment = 1, .Value = -30}
        numSoglia.AccessibleName = Localization.T("AccName_Settings_Num_DuckingThreshold")
        numSoglia.AccessibleDescription = Localization.T("AccDesc_Settings_Num_DuckingThreshold")

        lblAtt = New Label() With {.Text = "Attenuazione (dB):", .Left = 260, .Top = 164, .AutoSize = True}
        lblAtt.Tag = "Settings_Lbl_AttenuationDb"
        ' The attenuation range is -60..0 dB, so stored gains above 0 dB or below -60 dB are
        ' clamped on load.
        numAtt = New NumericUpDown() With {.Left = 380, .Top = 160, .Width = 80, .Minimum = -60, .Maximum = 0, .Increment = 1, .Value = -12}
        numAtt.AccessibleName = Localization.T("AccName_Settings_Num_DuckingAttenuation")
        numAtt.AccessibleDescription = Localization.T("AccDesc_Settings_Num_DuckingAttenuation")

        lblAtk = New Label() With {.Text = "Attack (ms):", .Left = 16, .Top = 200, .AutoSize = True}
        lblAtk.Tag = "Settings_Lbl_AttackMs"
        ' Attack and release share the same 0..5000 ms range with 10 ms steps.
        numAtk = New NumericUpDown() With {.Left = 100, .Top = 196, .Width = 80, .Minimum = 0, .Maximum = 5000, .Increment = 10, .Value = 50}
        numAtk.AccessibleName = Localization.T("AccName_Settings_Num_DuckingAttack")
        numAtk.AccessibleDescription = Localization.T("AccDesc_Settings_Num_DuckingAttack")

        lblRel = New Label() With {.Text = "Release (ms):", .Left = 200, .Top = 200, .AutoSize = True}
        lblRel.Tag = "Settings_Lbl_ReleaseMs"
        numRel = New NumericUpDown() With {.Left = 290, .Top = 196, .Width = 80, .Minimum = 0, .Maximum = 5000, .Increment = 10, .Value = 300}
        numRel.AccessibleName = Localization.T("AccName_Settings_Num_DuckingRelease")
        numRel.AccessibleDescription = Localization.T("AccDesc_Settings_Num_DuckingRelease")

        ' The ducking loopback checkbox sits in this tab, while the preview loopback checkbox
        ' (chkIncludeLoop) is a separate option on the Audio tab.
        tabBg.Controls.AddRange(New Control() {
            lblFile, txtFile, btnSfoglia, chkRememberBgPath,
            chkLoop, lblOffset, numOffset,
            lblVol, numVol, chkDucking, chkDuckingIncludeLoopback,
            lblSoglia, numSoglia, lblAtt, numAtt, lblAtk, numAtk, lblRel, numRel
        })
#End Region

#Region "Tab Accessibilità & Annunci"
        ' Tab Accessibilità & Annunci
        tabAcc = New TabPage() With {.Text = "Accessibilità & Annunci"}
        tabAcc.Tag = "Settings_Tab_Accessibility"
        tabs.TabPages.Add(tabAcc)

        ' Gruppo "Suoni dell'interfaccia"
        grpStartup = New GroupBox() With {.Text = "Suoni dell'interfaccia", .Left = 16, .Top = 16, .Width = 680, .Height = 100}
        grpStartup.Tag = "Settings_Grp_UISounds"

        chkEnableSounds = New CheckBox() With {
            .Text = "Abilita suoni dell'interfaccia",
            .Left = 16, .Top = 28, .AutoSize = True
        }
        chkEnableSounds.Tag = "Settings_Chk_EnableUISounds"

        ' Checkbox per annunciare errori delle scorciatoie globali
        chkHotkeyErrors = New CheckBox() With {
            .Text = "Annuncia errori nella registrazione delle scorciatoie globali",
            .Left = 16, .Top = 54, .AutoSize = True
        }
        chkHotkeyErrors.Tag = "Settings_Chk_AnnounceHotkeyErrors"

        lblHotkeyListNote = New Label() With {
            .Text = "Nota: l'elenco delle scorciatoie NON viene annunciato all'avvio.",
            .Left = 16, .Top = 76, .AutoSize = True
        }
        lblHotkeyListNote.Tag = "Settings_Lbl_HotkeyNote"

        grpStartup.Controls.AddRange(New Control() {chkEnableSounds, chkHotkeyErrors, lblHotkeyListNote})
        tabAcc.Controls.Add(grpStartup)

        ' Gruppo "Durante la registrazione"
        grpDuringRec = New GroupBox() With {.Text = "Durante la registrazione", .Left = 16, .Top = 130, .Width = 680, .Height = 70}
        grpDuringRec.Tag = "Settings_Grp_DuringRec"

        chkSuspendDuringRec = New CheckBox() With {.Text = "Sospendi annunci durante la registrazione", .Left = 16, .Top = 28, .AutoSize = True}
        chkSuspendDuringRec.Tag = "Settings_Chk_SuspendDuringRec"

        grpDuringRec.Controls.Add(chkSuspendDuringRec)
        tabAcc.Controls.Add(grpDuringRec)

        ' Gruppo "Verbosità"
        grpVerb = New GroupBox() With {.Text = "Verbosità", .Left = 16, .Top = 210, .Width = 680, .Height = 80}
        grpVerb.Tag = "Settings_Grp_Verbosity"

        lblVerb = New Label() With {.Text = "Livello:", .Left = 16, .Top = 34, .AutoSize = True}
        lblVerb.Tag = "Settings_Lbl_VerbosityLevel"
        ' Left empty here; PopulateVerbosityCombo adds exactly two items, where index 0 means
        ' "Essenziale" and index 1 means "Dettagliata" in the stored setting.
        cboVerb = New ComboBox() With {.Left = 80, .Top = 30, .Width = 160, .DropDownStyle = ComboBoxStyle.DropDownList}

        grpVerb.Controls.Add(lblVerb)
        grpVerb.Controls.Add(cboVerb)
        tabAcc.Controls.Add(grpVerb)
#End Region

#Region "Tab File & Esportazione"
        ' Tab File & Esportazione
        tabExp = New TabPage() With {.Text = "File & Esportazione"}
        tabExp.Tag = "Settings_Tab_Export"
        tabs.TabPages.Add(tabExp)

        ' Gruppo "Al termine dell'esportazione"
        grpAfter = New GroupBox() With {.Text = "Al termine dell'esportazione", .Left = 16, .Top = 16, .Width = 680, .Height = 80}
        grpAfter.Tag = "Settings_Grp_AfterExport"

        chkOpenFolder = New CheckBox() With {.Text = "Apri la cartella di destinazione", .Left = 16, .Top = 28, .AutoSize = True}
        chkOpenFolder.Tag = "Settings_Chk_OpenFolder"
        chkPlayChime = New CheckBox() With {.Text = "Riproduci un suono", .Left = 320, .Top = 28, .AutoSize = True}
        chkPlayChime.Tag = "Settings_Chk_PlayChime"

        grpAfter.Controls.AddRange(New Control() {chkOpenFolder, chkPlayChime})
        tabExp.Controls.Add(grpAfter)

        ' Gruppo "Nomenclatura file"
        grpNaming = New GroupBox() With {.Text = "Nomenclatura file", .Left = 16, .Top = 110, .Width = 680, .Height = 80}
        grpNaming.Tag = "Settings_Grp_Naming"

        lblPreview = New Label() With {.Text = "Anteprima:", .Left = 16, .Top = 30, .AutoSize = True}
        lblPreview.Tag = "Settings_Lbl_PreviewName"
        ' Read-only. It shows only the sample name produced by UpdatePatternPreview and is never
        ' read back into settings.
        txtPreview = New TextBox() With {.Left = 96, .Top = 26, .Width = 450, .ReadOnly = True, .BackColor = SystemColors.Control}
        txtPreview.AccessibleName = Localization.T("AccName_Settings_Txt_FilePreview")
        txtPreview.AccessibleDescription = Localization.T("AccDesc_Settings_Txt_FilePreview")
        ' This button is a local variable, not a field, so it cannot be reached from
        ' AssignRuntimeControlTags and its tag is set right here.
        Dim btnAdvancedNaming As New Button() With {
            .Text = Localization.T("Settings_Btn_AdvancedNaming"),
            .Left = 560, .Top = 24, .Width = 100
        }
        btnAdvancedNaming.Tag = "Settings_Btn_AdvancedNaming"
        AddHandler btnAdvancedNaming.Click, AddressOf BtnAdvancedNaming_Click

        grpNaming.Controls.AddRange(New Control() {lblPreview, txtPreview, btnAdvancedNaming})
        tabExp.Controls.Add(grpNaming)

        ' Gruppo "Fade"
        grpFade = New GroupBox() With {.Text = "Fade In / Fade Out", .Left = 16, .Top = 240, .Width = 680, .Height = 150}
        grpFade.Tag = "Settings_Grp_Fade"

        chkFadeIn = New CheckBox() With {.Text = "Abilita Fade-In", .Left = 16, .Top = 28, .AutoSize = True}
        chkFadeIn.Tag = "Settings_Chk_EnableFadeIn"
        lblFadeIn = New Label() With {.Text = "Durata Fade-In (ms):", .Left = 180, .Top = 30, .AutoSize = True}
        lblFadeIn.Tag = "Settings_Lbl_FadeInMs"
        ' Fade durations allow 0..30000 ms; the enable checkboxes and the durations are saved
        ' independently of each other.
        numFadeIn = New NumericUpDown() With {.Left = 330, .Top = 26, .Width = 120, .Minimum = 0, .Maximum = 30000, .Increment = 100}
        numFadeIn.AccessibleName = Localization.T("AccName_Settings_Num_FadeIn")
        numFadeIn.AccessibleDescription = Localization.T("AccDesc_Settings_Num_FadeIn")

        chkFadeOut = New CheckBox() With {.Text = "Abilita Fade-Out", .Left = 16, .Top = 68, .AutoSize = True}
        chkFadeOut.Tag = "Settings_Chk_EnableFadeOut"
        lblFadeOut = New Label() With {.Text = "Durata Fade-Out (ms):", .Left = 180, .Top = 70, .AutoSize = True}
        lblFadeOut.Tag = "Settings_Lbl_FadeOutMs"
        numFadeOut = New NumericUpDown() With {.Left = 330, .Top = 66, .Width = 120, .Minimum = 0, .Maximum = 30000, .Increment = 100}
        numFadeOut.AccessibleName = Localization.T("AccName_Settings_Num_FadeOut")
        numFadeOut.AccessibleDescription = Localization.T("AccDesc_Settings_Num_FadeOut")

        chkSoftStopFade = New CheckBox() With {.Text = "Fade-out dopo lo stop (soft stop)", .Left = 16, .Top = 104, .AutoSize = True}
        chkSoftStopFade.Tag = "Settings_Chk_SoftStopFade"

        grpFade.Controls.AddRange(New Control() {chkFadeIn, lblFadeIn, numFadeIn, chkFadeOut, lblFadeOut, numFadeOut, chkSoftStopFade})
        tabExp.Controls.Add(grpFade)
#End Region

#Region "Tab Audio"
        ' Tab Audio
        tabAudio = New TabPage() With {.Text = "Audio"}
        tabAudio.Tag = "Settings_Tab_Audio"
        tabs.TabPages.Add(tabAudio)

        ' Gruppo "Preascolto / Monitor"
        grpMonitor = New GroupBox() With {.Text = "Preascolto / Monitor", .Left = 16, .Top = 16, .Width = 680, .Height = 350}
        grpMonitor.Tag = "Settings_Grp_Monitor"

        chkIncludeLoop = New CheckBox() With {.Text = "Includi loopback nel preascolto (rischio feedback)", .Left = 16, .Top = 30, .AutoSize = True}
        chkIncludeLoop.Tag = "Settings_Chk_IncludeLoop"

        ' Muta microfono durante sottofondo
        chkAutoMuteMic = New CheckBox() With {.Text = "Muta automaticamente il microfono quando c'è un file di sottofondo",
                                              .Left = 16, .Top = 82, .AutoSize = True}
        chkAutoMuteMic.Tag = "Settings_Chk_AutoMuteMic"

        ' One button serves as both start and stop: UpdatePreviewButtonState swaps its text, tag
        ' and accessible name according to isPreviewActive.
        btnStartPreview = New Button() With {.Text = Localization.T("Settings_Btn_StartPreview"), .Left = 16, .Top = 120, .Width = 160}
        btnStartPreview.Tag = "Settings_Btn_StartPreview"
        btnStartPreview.AccessibleName = Localization.T("AccName_Settings_Btn_StartPreview")
        AddHandler btnStartPreview.Click, AddressOf BtnTogglePreview_Click

        lblMonOut = New Label() With {.Text = "Uscita monitor:", .Left = 16, .Top = 160, .AutoSize = True}
        lblMonOut.Tag = "Settings_Lbl_MonitorOut"
        ' Each item is an FSDeviceItem holding the endpoint ID. Only a selection change saves
        ' MonitorOutputDeviceId.
        cboMonOut = New ComboBox() With {.Left = 140, .Top = 156, .Width = 400, .DropDownStyle = ComboBoxStyle.DropDownList}
        cboMonOut.AccessibleName = Localization.T("AccName_Settings_Cbo_MonitorOut")
        cboMonOut.AccessibleDescription = Localization.T("AccDesc_Settings_Cbo_MonitorOut")


        lblPreviewLatency = New Label() With {.Text = Localization.T("Settings_Lbl_PreviewLatency"), .Left = 16, .Top = 250, .AutoSize = True}
        lblPreviewLatency.Tag = "Settings_Lbl_PreviewLatency"
        ' The 0..100 slider maps linearly to 5..500 ms through MapSliderToLatency. For example, 0
        ' gives 5 ms, 50 gives 252 ms and 100 gives 500 ms.
        sldPreviewLatency = New TrackBar() With {.Left = 180, .Top = 245, .Width = 280, .Height = 45, .Minimum = 0, .Maximum = 100, .TickFrequency = 10, .SmallChange = 1, .LargeChange = 5}

        ' Has no text until LoadFromSettings or the slider's ValueChanged handler formats the
        ' current latency into it.
        lblLatencyValue = New Label() With {.Left = 470, .Top = 250, .Width = 60, .AutoSize = True, .Font = New Font(Me.Font, FontStyle.Bold)}

        btnTestLatency = New Button() With {.Text = Localization.T("Settings_Btn_TestLatency"), .Left = 540, .Top = 245, .Width = 100, .Height = 25}
        btnTestLatency.Tag = "Settings_Btn_TestLatency"

        btnApplyLatency = New Button() With {.Text = Localization.T("Settings_Btn_ApplyLatency"), .Left = 540, .Top = 275, .Width = 100, .Height = 25}
        btnApplyLatency.Tag = "Settings_Btn_ApplyLatency"


        ' This handler is attached before LoadFromSettings, so loading the stored latency already
        ' runs it. SpeakAction is still Nothing at that point, because properties are assigned
        ' only after the constructor returns.
        AddHandler sldPreviewLatency.ValueChanged, AddressOf SldPreviewLatency_ValueChanged
        AddHandler btnTestLatency.Click, AddressOf BtnTestLatency_Click
        AddHandler btnApplyLatency.Click, AddressOf BtnApplyLatency_Click


        grpMonitor.Controls.AddRange(New Control() {
            chkIncludeLoop, chkAutoMuteMic, btnStartPreview, lblMonOut, cboMonOut,
            lblPreviewLatency, sldPreviewLatency, lblLatencyValue, btnTestLatency, btnApplyLatency
        })

        tabAudio.Controls.Add(grpMonitor)
#End Region

#Region "Tab Tastiera"
        ' Tab Scorciatoie da Tastiera
        Dim tabKeyboard = New TabPage() With {.Text = "Tastiera"}
        tabKeyboard.Tag = "Settings_Tab_Keyboard"
        tabs.TabPages.Add(tabKeyboard)

        ' Etichetta informazioni
        Dim lblShortcutsInfo As New Label() With {
            .Text = "Personalizza le scorciatoie da tastiera dell'applicazione:",
            .Left = 16, .Top = 16, .AutoSize = True
        }
        lblShortcutsInfo.Tag = "Settings_Lbl_KeyboardInfo"

        ' Lista delle scorciatoie - sostituito ListView con TreeView per evitare problemi con ListView nativa
        tvShortcuts = New TreeView() With {
            .Left = 16, .Top = 48, .Width = 680, .Height = 280,
            .ShowLines = True, .ShowPlusMinus = True,
            .HotTracking = True, .FullRowSelect = True,
            .AccessibleRole = AccessibleRole.None,
            .AccessibleName = "",
            .AccessibleDescription = ""
        }

        ' Pulsanti di gestione
        btnEditShortcut = New Button() With {.Text = "Modifica...", .Left = 16, .Top = 340, .Width = 100}
        ' The click handlers for these buttons and for the tree's double-click are attached later
        ' in WireSaveHandlers, not here.
        btnEditShortcut.Tag = "Settings_Btn_EditShortcut"
        btnResetShortcut = New Button() With {.Text = "Reset", .Left = 130, .Top = 340, .Width = 80}
        btnResetShortcut.Tag = "Settings_Btn_ResetShortcut"
        btnResetAllShortcuts = New Button() With {.Text = "Reset Tutto", .Left = 220, .Top = 340, .Width = 100}
        btnResetAllShortcuts.Tag = "Settings_Btn_ResetAllShortcuts"

        ' Sezione scorciatoie globali
        chkEnableGlobalShortcuts = New CheckBox() With {
            .Text = "Abilita scorciatoie globali (funzionano anche quando l'app non ha il focus)",
            .Left = 16, .Top = 375, .AutoSize = True
        }
        ' Its value is loaded in LoadFromSettings. Toggling it immediately unregisters and
        ' re-registers global hotkeys through the shortcut manager.
        chkEnableGlobalShortcuts.Tag = "Settings_Chk_EnableGlobalShortcuts"

        tabKeyboard.Controls.AddRange(New Control() {lblShortcutsInfo, tvShortcuts, btnEditShortcut, btnResetShortcut, btnResetAllShortcuts, chkEnableGlobalShortcuts})
#End Region

        ' chiudi: ancoraggio a destra-bottom (stesso profilo delle OK/Cancel standard)
        btnChiudi = New Button() With {
          .Text = "Chiudi",
          .Left = ClientSize.Width - 120,
          .Top = ClientSize.Height - 50,
          .Width = 100,
          .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        }
        ' The Close button is both AcceptButton and CancelButton, so Enter and Esc both close the
        ' dialog.
        btnChiudi.Tag = "Settings_Btn_Close"
        AddHandler btnChiudi.Click, AddressOf BtnChiudi_Click
        AcceptButton = btnChiudi           ' Enter = Chiudi
        ' When the form is shown modally, this DialogResult closes it and returns Cancel. Since
        ' every option has already been saved, the result carries no meaning about the changes
        ' made.
        btnChiudi.DialogResult = DialogResult.Cancel
        CancelButton = btnChiudi
        Controls.Add(btnChiudi)

        '---- Assegna Tag ai controlli runtime
        AssignRuntimeControlTags()

        ' Must run after AssignRuntimeControlTags, because the tag map only translates controls
        ' whose Tag is already set.
        Localization.ApplyToForm(Me, useTagMap:=True)
        ' The verbosity items must exist before LoadFromSettings assigns cboVerb.SelectedIndex 0
        ' or 1; on an empty combo that assignment throws ArgumentOutOfRangeException.
        PopulateVerbosityCombo()
        ' Loading before WireSaveHandlers keeps the loaded values from firing the save handlers.
        ' Otherwise the auto-start checkbox would rewrite the launcher and every field would be
        ' saved again.
        LoadFromSettings()

        'Collega handler di salvataggio IMMEDIATO
        WireSaveHandlers()

        'DOPO CARICAMENTO, subscrive agli aggiornamenti di linguaggio
        AddHandler LanguageManager.LanguageChanged, AddressOf HandleLanguageChanged
    End Sub

#Region "Carica le impostazioni salvate"
    ''' <summary>  Carica le impostazioni salvate negli appositi controlli all' apertura della finestra </summary>
    Private Sub LoadFromSettings()
        'carica Impostazione chiudi nella barra delle applicazioni
        Try
            ' Each read that sits in its own Try falls back to a fixed default when the setting
            ' cannot be read. The defaults differ: tray and auto-start fall back to False, while
            ' ducking loopback, auto-mute and global shortcuts fall back to True.
            chkMinimizeToTray.Checked = My.Settings.MinimizeToTrayOnClose
        Catch
            chkMinimizeToTray.Checked = False
        End Try

        'Carica impostazione avvio con Windows e la sincronizza con la cartella Startup
        Try
            ' The Startup folder, not the stored setting, decides this checkbox. If the two
            ' disagree, for example the setting is True but the launcher file was deleted by hand,
            ' the setting is rewritten to False and saved before the box is shown unchecked.
            Dim startupFolderEnabled As Boolean = IsAutoStartEnabled()
            Dim settingsEnabled As Boolean = My.Settings.AutoStartWithWindows

            If startupFolderEnabled <> settingsEnabled Then
                My.Settings.AutoStartWithWindows = startupFolderEnabled
                My.Settings.Save()
            End If

            chkAutoStartWindows.Checked = startupFolderEnabled

        Catch
            chkAutoStartWindows.Checked = False
        End Try

        'Carica impostazione minimizzazione in tray all'avvio Windows
        Try
            chkStartInTrayWindows.Checked = My.Settings.StartInTrayOnWindowsStartup
        Catch
            chkStartInTrayWindows.Checked = False
        End Try

        'Carica impostazione minimizzazione in tray all'avvio manuale
        Try
            chkStartInTrayManual.Checked = My.Settings.StartInTrayOnManualStartup
        Catch
            chkStartInTrayManual.Checked = False
        End Try

        'Background File
        txtFile.Text = My.Settings.BgFilePath
        ' These reads have no Try, so an unreadable setting here propagates out of the
        ' constructor.
        chkRememberBgPath.Checked = My.Settings.RememberBgFilePath

        chkLoop.Checked = My.Settings.BgLoop
        ' The Math.Max/Math.Min pair clamps stored values to the control's range, because
        ' assigning an out-of-range Value to a NumericUpDown throws. For example, 700000 becomes
        ' 600000 and -5 becomes 0.
        numOffset.Value = Math.Max(numOffset.Minimum,
                                   Math.Min(numOffset.Maximum, My.Settings.BgOffsetMs))
        ' A stored gain of 150 becomes 100 here, and -20 becomes 0.
        numVol.Value = Math.Max(numVol.Minimum, Math.Min(numVol.Maximum, My.Settings.RecBgGainPercent))

        chkDucking.Checked = My.Settings.DuckingEnabled


        ' Includi loopback nella rilevazione voce per il ducking (tab Sottofondo & Ducking)
        Try
            chkDuckingIncludeLoopback.Checked = My.Settings.DuckingIncludeLoopback
        Catch
            chkDuckingIncludeLoopback.Checked = True
        End Try

        ' A stored threshold of -120 dB is shown as -90, and +3 is shown as 0. The setting itself
        ' is rewritten only when the user changes the field.
        numSoglia.Value = Math.Max(numSoglia.Minimum, Math.Min(numSoglia.Maximum, My.Settings.DuckingThresholdDb))
        numAtt.Value = Math.Max(numAtt.Minimum, Math.Min(numAtt.Maximum, My.Settings.DuckingAttenuationDb))
        numAtk.Value = Math.Max(numAtk.Minimum, Math.Min(numAtk.Maximum, My.Settings.DuckingAttackMs))
        numRel.Value = Math.Max(numRel.Minimum, Math.Min(numRel.Maximum, My.Settings.DuckingReleaseMs))

        chkEnableSounds.Checked = My.Settings.EnableSounds
        chkHotkeyErrors.Checked = My.Settings.AnnounceHotkeyFailures
        chkSuspendDuringRec.Checked = My.Settings.SuspendDuringRec
        ' Only the stored value "Dettagliata", compared case-insensitively, selects index 1; any
        ' other value, including empty, selects index 0.
        cboVerb.SelectedIndex = If(String.Equals(My.Settings.Verbosity, "Dettagliata", StringComparison.OrdinalIgnoreCase), 1, 0)

        ' Carica impostazioni esportazione
        chkOpenFolder.Checked = My.Settings.OpenFolderAfterExport
        chkPlayChime.Checked = My.Settings.PlayChimeOnExport
        ' Fills the read-only sample name shown in the naming group from the current naming
        ' configuration.
        UpdatePatternPreview()

        ' Carica impostazioni fade
        chkFadeIn.Checked = My.Settings.FadeInEnabled
        numFadeIn.Value = Math.Max(numFadeIn.Minimum, Math.Min(numFadeIn.Maximum, My.Settings.FadeInMs))
        chkFadeOut.Checked = My.Settings.FadeOutEnabled
        numFadeOut.Value = Math.Max(numFadeOut.Minimum, Math.Min(numFadeOut.Maximum, My.Settings.FadeOutMs))
        chkSoftStopFade.Checked = My.Settings.FadeOutSoftStop

        ' Carica impostazioni monitor
        Dim IncludeLoop As Boolean
        Try
            ' The monitor loopback option falls back to False here, unlike the ducking loopback
            ' option, which falls back to True.
            IncludeLoop = My.Settings.EnableLoopbackInMonitor
        Catch
            IncludeLoop = False
        End Try
        chkIncludeLoop.Checked = IncludeLoop

        ' Carica impostazione per mutare automaticamente il microfono
        Try
            chkAutoMuteMic.Checked = My.Settings.AutoMuteMicWithBackground
        Catch
            chkAutoMuteMic.Checked = True
        End Try

        ' The list must be filled before either ID can be matched. MonitorOutputDeviceId takes
        ' precedence over LastOutId, and if neither matches an active device, the first item
        ' chosen by PopulateMonitorOutputs stays selected. That choice is not saved, because the
        ' change handler is not attached yet.
        PopulateMonitorOutputs()
        If Not String.IsNullOrEmpty(My.Settings.MonitorOutputDeviceId) Then
            SelectMonitorOutById(My.Settings.MonitorOutputDeviceId)
        Else
            If Not String.IsNullOrEmpty(My.Settings.LastOutId) Then SelectMonitorOutById(My.Settings.LastOutId)
        End If


        ' === carica valore latenza preview ===
        Try
            ' Prova a caricare dal settings, se non riesce usa un valore di default
            Dim savedLatency As Integer = My.Settings.PreviewLatencyMs
            ' Se il valore salvato è troppo basso o alto, usa default
            If savedLatency < 5 Then savedLatency = 50
            ' Stored values outside 5..500 ms are replaced, not clamped: below 5 becomes 50 and
            ' above 500 becomes 100.
            If savedLatency > 500 Then savedLatency = 100

            ' Setting the slider fires its ValueChanged handler, which writes the label from the
            ' slider position. The next line then overwrites the label with the exact stored
            ' value, because the mapping rounds down. For example, 50 ms gives slider 9, which
            ' would read back as 49 ms.
            sldPreviewLatency.Value = MapLatencyToSlider(savedLatency)
            lblLatencyValue.Text = String.Format(Localization.T("Settings_Lbl_LatencyValue"), savedLatency)
            sldPreviewLatency.AccessibleName = String.Format("Latenza preascolto: {0} millisecondi", savedLatency)
        Catch
            ' If anything in the block fails, the slider and label show 50 ms; the stored setting
            ' is left as it was.
            sldPreviewLatency.Value = MapLatencyToSlider(50)
            lblLatencyValue.Text = String.Format(Localization.T("Settings_Lbl_LatencyValue"), 50)
        End Try

        ' Carica impostazione lingua
        SelectLanguageByCode(If(String.IsNullOrWhiteSpace(My.Settings.UILanguage), "auto", My.Settings.UILanguage))

        ' Imposta comportamento standard Enter/Esc per tutte le combobox del form (dopo il caricamento delle impostazioni)
        ComboDefaults.WireDefaultComboBehavior(Me)


        ' Inizializza KeyboardShortcutManager se non già fatto
        keyboardManager = KeyboardShortcutManager.Instance
        ' The singleton is reloaded from settings every time the dialog opens, so the tree shows
        ' the stored shortcuts rather than any unsaved state held by the manager.
        keyboardManager.LoadFromSettings()
        PopulateShortcutsList()

        ' Carica impostazione scorciatoie globali
        Try
            ' Assigning Checked here does not register hotkeys, because the handler that does so
            ' is attached only afterwards.
            chkEnableGlobalShortcuts.Checked = My.Settings.EnableGlobalShortcuts
        Catch
            chkEnableGlobalShortcuts.Checked = True ' Default abilitato
        End Try

        ' Inizializza stato preascolto e sincronizza con dashboard
        isPreviewActive = False
        ' The button always starts in the "start" state. The caller must call
        ' SynchronizePreviewState or UpdatePreviewStateFromExternal to reflect a preview that is
        ' already running.
        UpdatePreviewButtonState()
    End Sub

    ''' <summary> Sincronizza lo stato del preascolto con quello attuale della dashboard </summary>
    Public Sub SynchronizePreviewState()
        ' Copies the caller's preview state into isPreviewActive and refreshes the button. If
        ' GetCurrentPreviewState is Nothing or throws, the local state is left untouched.
        Try
            If GetCurrentPreviewState IsNot Nothing Then
                isPreviewActive = GetCurrentPreviewState.Invoke()
                UpdatePreviewButtonState()
            End If
        Catch
            ' Se non riesce a sincronizzare, mantiene lo stato locale
        End Try
    End Sub

#End Region

#Region "Naming"
    'BtnAdvancedNaming_Click apre il form di personalizzazione della nomenclatura
    Private Sub BtnAdvancedNaming_Click(sender As Object, e As EventArgs)
        ' The naming dialog shares this form's speech callback. The sample name is refreshed only
        ' when that dialog returns OK.
        Using frm As New FormFileNaming()
            ' callback TTS condivisa
            frm.SpeakAction = Me.SpeakAction

            If frm.ShowDialog(Me) = DialogResult.OK Then
                UpdatePatternPreview()
            End If
        End Using
    End Sub
#End Region

#Region "Scorciatoie da tastiera"

    ''' <summary> Manager delle scorciatoie da tastiera </summary>
    Private keyboardManager As KeyboardShortcutManager

    ''' <summary> Popola la TreeView delle scorciatoie con una struttura adatta agli screen reader</summary>
    Private Sub PopulateShortcutsList()
        ' Rebuilds the tree from scratch. It remembers the selected shortcut's ActionId first,
        ' because the old nodes are discarded. Category nodes carry the category string in Tag and
        ' shortcut nodes carry the KeyboardShortcut object, and the other handlers tell the two
        ' apart by that type test.
        If tvShortcuts Is Nothing Then Return

        Dim currentSelectionActionId As String = Nothing
        If tvShortcuts.SelectedNode IsNot Nothing AndAlso TypeOf tvShortcuts.SelectedNode.Tag Is KeyboardShortcut Then
            currentSelectionActionId = DirectCast(tvShortcuts.SelectedNode.Tag, KeyboardShortcut).ActionId
        End If

        ' BeginUpdate suppresses redrawing during the rebuild; EndUpdate sits in Finally so the
        ' tree repaints again even if building throws.
        tvShortcuts.BeginUpdate()
        Try
            tvShortcuts.Nodes.Clear()

            ' Categories appear in this fixed order, and one with no shortcuts gets no node.
            ' Shortcuts whose category is not in this array are not shown at all.
            Dim categorie() As String = {"Recording", "Preview", "Audio", "Interface", "System", "Global"}

            For Each categoria In categorie
                Dim shortcuts = keyboardManager.GetShortcutsByCategory(categoria)
                If shortcuts.Count > 0 Then
                    ' Nodo categoria con testo descrittivo
                    Dim categoryNode As New TreeNode(Localization.T("ShortcutCategory_" & categoria))
                    categoryNode.Tag = categoria ' tag per ritradurre dopo cambio lingua

                    For Each shortcut In shortcuts
                        ' Formato della voce: "Azione (Tasti)"

                        Dim actionKey As String = "Shortcut_" & shortcut.ActionId
                        ' The code treats a translation that is empty or equal to its own key as
                        ' missing, and then uses the shortcut's DisplayName.
                        Dim actionTranslation As String = Localization.T(actionKey)

                        ' fallback se traduzione mancante o uguale alla chiave (resiste al cambio lingua)
                        If String.IsNullOrEmpty(actionTranslation) OrElse actionTranslation = actionKey Then
                            actionTranslation = shortcut.DisplayName
                        End If

                        ' Crea voce pulita senza informazioni duplicate
                        Dim displayText As String = $"{actionTranslation} ({shortcut.CurrentKeysText})"

                        ' Aggiungi stato modificato solo se necessario
                        If shortcut.IsModified Then
                            ' Markers are appended in a fixed order. A modified, non-customizable
                            ' action named A with keys K is shown as "A (K) * [fisso]".
                            displayText &= " *"
                        End If

                        ' Se non è personalizzabile, aggiungi annotazione
                        If Not shortcut.IsCustomizable Then
                            displayText &= " [fisso]"
                        End If

                        Dim shortcutNode As New TreeNode(displayText)
                        shortcutNode.Tag = shortcut

                        ' Colorazione migliorata
                        If shortcut.IsModified Then
                            ' The gray color is applied after the blue one, so a shortcut that is
                            ' both modified and non-customizable ends up gray.
                            shortcutNode.ForeColor = Color.Blue
                        End If
                        If Not shortcut.IsCustomizable Then
                            shortcutNode.ForeColor = Color.Gray
                        End If

                        categoryNode.Nodes.Add(shortcutNode)
                    Next
                    tvShortcuts.Nodes.Add(categoryNode)
                End If
            Next

            tvShortcuts.ExpandAll()

            ' Ripristina selezione quando possibile
            If Not String.IsNullOrEmpty(currentSelectionActionId) Then
                ' Restores the earlier selection by ActionId. With no earlier selection, it picks
                ' the first shortcut of the first category, never a category node.
                SelectShortcutByActionId(currentSelectionActionId)
            ElseIf tvShortcuts.Nodes.Count > 0 AndAlso tvShortcuts.Nodes(0).Nodes.Count > 0 Then
                tvShortcuts.SelectedNode = tvShortcuts.Nodes(0).Nodes(0)
            End If

        Finally
            tvShortcuts.EndUpdate()
        End Try
    End Sub
#End Region

#Region "Helper Popolazione Combo"
    ''' <summary> Popola combo della verbosità con testi localizzati </summary>
    Private Sub PopulateVerbosityCombo()
        ' Clearing and re-adding leaves no selection, so every caller has to set SelectedIndex
        ' again afterwards.
        cboVerb.Items.Clear()
        cboVerb.Items.Add(Localization.T("Settings_Cbo_Verbosity_Essential"))
        cboVerb.Items.Add(Localization.T("Settings_Cbo_Verbosity_Detailed"))
    End Sub
#End Region

#Region "Gestione combo lingue"
    'Rappresenta un elemento della combo (Codice + Descrizione)
    Private Class LangItem
        ''' <summary>
        ''' Pairs the language code that is stored in UILanguage with the localized name shown in
        ''' the combo.
        ''' </summary>
        Public ReadOnly Property Code As String
        Public ReadOnly Property Display As String
        Public Sub New(code As String, display As String)

            Me.Code = code
            Me.Display = display
        End Sub
        ''' <summary>
        ''' The combo displays items through ToString, so the user sees Display while the code reads
        ''' Code from SelectedItem.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Display
        End Function
    End Class

    'Popola la combo lingue
    Private Sub PopulateLanguageCombo()

        ' Five entries, with "auto" first; that first position is what SelectLanguageByCode falls
        ' back to.
        cboUILang.Items.Clear()
        cboUILang.Items.Add(New LangItem("auto", Localization.T("Lang_auto")))
        cboUILang.Items.Add(New LangItem("it", Localization.T("Lang_it")))
        cboUILang.Items.Add(New LangItem("en", Localization.T("Lang_en")))
        cboUILang.Items.Add(New LangItem("es", Localization.T("Lang_es")))
        cboUILang.Items.Add(New LangItem("pt", Localization.T("Lang_pt")))
    End Sub

    'Seleziona l'elemento della combo in base al codice lingua corrente
    Private Sub SelectLanguageByCode(code As String)

        ' A blank code is searched as "en". A code with no entry, such as "fr", ends at the
        ' fallback and selects "auto".
        If String.IsNullOrWhiteSpace(code) Then code = "en"
        For i As Integer = 0 To cboUILang.Items.Count - 1
            Dim li = TryCast(cboUILang.Items(i), LangItem)
            If li IsNot Nothing AndAlso li.Code.Equals(code, StringComparison.OrdinalIgnoreCase) Then
                cboUILang.SelectedIndex = i
                Return
            End If
        Next
        ' fallback: prima voce
        If cboUILang.Items.Count > 0 Then cboUILang.SelectedIndex = 0

    End Sub

    'Applica la nuova lingua all'interfaccia
    Private Sub ApplyLanguageToUI(langCode As String)

        ' Esegue il cambio lingua tramite Localization
        Localization.SetLanguage(langCode)

        ' Ripopola i testi dinamici
        PopulateLanguageCombo()
        ' Reselects from the saved setting, not from whatever was selected before the combo was
        ' rebuilt.
        SelectLanguageByCode(If(String.IsNullOrWhiteSpace(My.Settings.UILanguage), "auto", My.Settings.UILanguage))
        PopulateVerbosityCombo()

        ' Riapplica eventuali testi specifici calcolati a runtime
        Localization.ApplyToForm(Me, useTagMap:=True)

        ' Assicura rilayout/refresh dopo included property changes
        Me.PerformLayout()
        Me.Refresh()
    End Sub

    ' Aggiorna testi ed etichette dopo cambio lingua senza ricostruire la UI
    Private Sub RefreshLocalizationAfterLanguageChange_Settings()
        ' Unlike ApplyLanguageToUI, this keeps the language currently picked in the combo and uses
        ' the saved setting only when nothing is picked.
        Localization.ApplyToForm(Me, useTagMap:=True)

        ' Aggiorna la combo della lingua
        Dim currentUiCode As String = If(TryCast(cboUILang.SelectedItem, LangItem)?.Code, My.Settings.UILanguage)
        PopulateLanguageCombo()
        SelectLanguageByCode(If(String.IsNullOrWhiteSpace(currentUiCode), My.Settings.UILanguage, currentUiCode))

        ' Ripopola la combo delle modalità di verbosità con i testi localizzati
        Dim wasDetailed = String.Equals(My.Settings.Verbosity, "Dettagliata", StringComparison.OrdinalIgnoreCase)
        PopulateVerbosityCombo()
        cboVerb.SelectedIndex = If(wasDetailed, 1, 0)

        Me.PerformLayout()
        tabs.Refresh()
        cboUILang.Refresh()
        cboVerb.Refresh()
    End Sub

#End Region

#Region "Gestore salvataggio immediato"

    ''' <summary> Collega i gestori di eventi per applicare SUBITO le modifiche </summary>
    Private Sub WireSaveHandlers()

        'Tab Generale
        AddHandler chkMinimizeToTray.CheckedChanged,
            Sub()
                ' Every handler in this method saves as soon as the value changes, so there is
                ' nothing to commit or roll back when the dialog closes.
                My.Settings.MinimizeToTrayOnClose = chkMinimizeToTray.Checked
                My.Settings.Save()
            End Sub


        ' Gestione avvio con Windows (launcher nella cartella Startup)
        AddHandler chkAutoStartWindows.CheckedChanged,
          Sub()
              Try
                  ' EnableAutoStart rethrows its errors, while DisableAutoStart only logs them, so
                  ' this Catch is reached mainly when enabling fails.
                  If chkAutoStartWindows.Checked Then
                      EnableAutoStart()
                  Else
                      DisableAutoStart()
                  End If
                  My.Settings.AutoStartWithWindows = chkAutoStartWindows.Checked
                  My.Settings.Save()
              Catch ex As Exception
                  ' Reverting the checkbox fires CheckedChanged again and runs the opposite
                  ' branch. For example, a failed enable unchecks the box, which runs
                  ' DisableAutoStart and saves False, and then the error message appears.
                  chkAutoStartWindows.Checked = Not chkAutoStartWindows.Checked
                  MessageBox.Show(Me, Localization.T("Msg_AutoStart_Error", ex.Message),
                                  Localization.T("Settings_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
              End Try
          End Sub

        AddHandler chkStartInTrayWindows.CheckedChanged,
          Sub()
              My.Settings.StartInTrayOnWindowsStartup = chkStartInTrayWindows.Checked
              My.Settings.Save()
          End Sub

        AddHandler chkStartInTrayManual.CheckedChanged,
          Sub()
              My.Settings.StartInTrayOnManualStartup = chkStartInTrayManual.Checked
              My.Settings.Save()
          End Sub

        'Tab Background e Ducking
        AddHandler txtFile.Leave, AddressOf SavePath
        ' Both focus exit and validation route to the same SavePath routine.
        AddHandler txtFile.Validated, AddressOf SavePath

        'Impostazione per Abilitare/Disabilitare "Ricorda percorso ultimo file di sottofondo"
        AddHandler chkRememberBgPath.CheckedChanged,
          Sub()
              My.Settings.RememberBgFilePath = chkRememberBgPath.Checked
              My.Settings.Save()
          End Sub


        AddHandler chkLoop.CheckedChanged, AddressOf ChkLoop_CheckedChanged
        AddHandler numOffset.ValueChanged, AddressOf NumOffset_ValueChanged
        AddHandler numVol.ValueChanged, AddressOf NumVol_ValueChanged
        AddHandler chkDucking.CheckedChanged, AddressOf ChkDucking_CheckedChanged
        ' Salva opzione "includi loopback" per il ducking
        AddHandler chkDuckingIncludeLoopback.CheckedChanged,
          Sub()
              ' Saved before the restart, so the restarted preview reads the new ducking source
              ' from settings.
              My.Settings.DuckingIncludeLoopback = chkDuckingIncludeLoopback.Checked
              My.Settings.Save()
              ' Aggiorna live: riavvia preview se attiva per applicare subito la source di ducking diversa
              If RestartPreviewAction IsNot Nothing Then RestartPreviewAction.Invoke()
          End Sub

        AddHandler numSoglia.ValueChanged, AddressOf NumSoglia_ValueChanged
        AddHandler numAtt.ValueChanged, AddressOf NumAtt_ValueChanged
        AddHandler numAtk.ValueChanged, AddressOf NumAtk_ValueChanged
        AddHandler numRel.ValueChanged, AddressOf NumRel_ValueChanged

        ' Tab Accessibilità & Annunci
        AddHandler chkEnableSounds.CheckedChanged,
          Sub()
              My.Settings.EnableSounds = chkEnableSounds.Checked
              My.Settings.Save()
          End Sub
        AddHandler chkHotkeyErrors.CheckedChanged, AddressOf ChkHotkeyErrors_CheckedChanged
        AddHandler chkSuspendDuringRec.CheckedChanged, AddressOf ChkSuspendDuringRec_CheckedChanged
        ' Index 1 stores "Dettagliata"; any other index, including -1, stores "Essenziale".
        AddHandler cboVerb.SelectedIndexChanged,
          Sub()
              My.Settings.Verbosity = If(cboVerb.SelectedIndex = 1, "Dettagliata", "Essenziale")
              My.Settings.Save()
          End Sub

        ' Gestore salvataggio immediato per opzioni esportazione
        AddHandler chkOpenFolder.CheckedChanged, AddressOf ChkOpenFolder_CheckedChanged
        ' The two export options are written through separately named handlers defined below.
        AddHandler chkPlayChime.CheckedChanged, AddressOf ChkPlayChime_CheckedChanged

        'Tab Fade
        AddHandler chkFadeIn.CheckedChanged,
          Sub()
              My.Settings.FadeInEnabled = chkFadeIn.Checked
              My.Settings.Save()
          End Sub
        AddHandler numFadeIn.ValueChanged,
          Sub()
              My.Settings.FadeInMs = Convert.ToInt32(numFadeIn.Value)
              My.Settings.Save()
          End Sub
        AddHandler chkFadeOut.CheckedChanged,
          Sub()
              My.Settings.FadeOutEnabled = chkFadeOut.Checked
              My.Settings.Save()
          End Sub
        AddHandler numFadeOut.ValueChanged,
          Sub()
              My.Settings.FadeOutMs = Convert.ToInt32(numFadeOut.Value)
              My.Settings.Save()
          End Sub
        AddHandler chkSoftStopFade.CheckedChanged,
                   Sub()
                       My.Settings.FadeOutSoftStop = chkSoftStopFade.Checked
                       My.Settings.Save()
                   End Sub

        'Tab Audio
        AddHandler chkIncludeLoop.CheckedChanged, AddressOf ChkIncludeLoop_CheckedChanged

        ' Salvataggio immediato per mute automatico microfono
        AddHandler chkAutoMuteMic.CheckedChanged,
            Sub()
                ' Saved before RestartPreviewAction runs, for the same reason as the ducking
                ' loopback option.
                My.Settings.AutoMuteMicWithBackground = chkAutoMuteMic.Checked
                My.Settings.Save()
                ' Aggiorna live: riavvia preview se attiva per applicare subito la mutua auto durante preview
                If RestartPreviewAction IsNot Nothing Then RestartPreviewAction.Invoke()
            End Sub

        'come secondaria anche:
        AddHandler cboMonOut.SelectedIndexChanged,
            Sub()
                ' Only a real FSDeviceItem is saved. A cleared selection leaves
                ' MonitorOutputDeviceId unchanged, and LastOutId is never written here.
                Dim it = TryCast(cboMonOut.SelectedItem, FSDeviceItem)
                If it IsNot Nothing Then
                    My.Settings.MonitorOutputDeviceId = it.Id
                    My.Settings.Save()
                End If
            End Sub

        ' Tab Tastiera
        AddHandler btnEditShortcut.Click, AddressOf BtnEditShortcut_Click
        AddHandler btnResetShortcut.Click, AddressOf BtnResetShortcut_Click
        AddHandler btnResetAllShortcuts.Click, AddressOf BtnResetAllShortcuts_Click

        ' Gestore salvataggio immediato per scorciatoie globali
        AddHandler chkEnableGlobalShortcuts.CheckedChanged,
          Sub()
              ' The new state is saved before registering. Hotkeys are always unregistered first,
              ' so enabling twice never registers the same set twice.
              Dim newState = chkEnableGlobalShortcuts.Checked
              My.Settings.EnableGlobalShortcuts = newState
              My.Settings.Save()

              ' Gestione immediata delle scorciatoie globali
              Try
                  keyboardManager.UnregisterGlobalHotkeys()
                  If newState Then
                      keyboardManager.RegisterGlobalHotkeys()
                      ' Annuncia attivazione scorciatoie globali
                      If SpeakAction IsNot Nothing Then
                          SpeakAction.Invoke(Localization.T("Say_GlobalShortcuts_On"))
                      End If
                  Else
                      ' Annuncia disattivazione scorciatoie globali
                      If SpeakAction IsNot Nothing Then
                          SpeakAction.Invoke(Localization.T("Say_GlobalShortcuts_Off"))
                      End If
                  End If
              Catch ex As Exception
                  ' Unchecking here re-enters this handler with newState False: it unregisters,
                  ' announces "off" and saves False. Control then returns here, which saves False
                  ' again and shows the warning.
                  chkEnableGlobalShortcuts.Checked = False
                  My.Settings.EnableGlobalShortcuts = False
                  My.Settings.Save()
                  MessageBox.Show(Me, String.Format(Localization.T("Msg_GlobalHotkeys_RegisterFail"), ex.Message), Localization.T("Settings_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
              End Try
          End Sub

        ' A double-click goes through the same checks as the Modifica button, so double-clicking a
        ' category node does nothing.
        AddHandler tvShortcuts.DoubleClick, AddressOf TvShortcuts_DoubleClick

    End Sub

#End Region


#Region "Event handlers"

    ''' <summary> Seleziona la scorciatoia nella TreeView per ActionId</summary>
    Private Sub SelectShortcutByActionId(actionId As String)
        ' Searches only two levels, categories and then their shortcuts, and stops at the first
        ' node with an ordinal ActionId match. It also expands that category and moves keyboard
        ' focus to the tree.
        If String.IsNullOrEmpty(actionId) OrElse tvShortcuts Is Nothing Then Return
        For Each catNode As TreeNode In tvShortcuts.Nodes
            For Each shortcutNode As TreeNode In catNode.Nodes
                If TypeOf shortcutNode.Tag Is KeyboardShortcut AndAlso DirectCast(shortcutNode.Tag, KeyboardShortcut).ActionId = actionId Then
                    catNode.Expand()
                    tvShortcuts.SelectedNode = shortcutNode
                    shortcutNode.EnsureVisible()
                    tvShortcuts.Focus()
                    Exit Sub
                End If
            Next
        Next
    End Sub

    ''' <summary> Gestisce il click sul pulsante Modifica</summary>
    Private Sub BtnEditShortcut_Click(sender As Object, e As EventArgs)
        ' A selected category node has a String Tag, so the type test fails and nothing happens.
        Dim selectedNode As TreeNode = tvShortcuts.SelectedNode
        If selectedNode IsNot Nothing AndAlso selectedNode.Tag IsNot Nothing AndAlso TypeOf selectedNode.Tag Is KeyboardShortcut Then
            Dim shortcut As KeyboardShortcut = DirectCast(selectedNode.Tag, KeyboardShortcut)
            If Not shortcut.IsCustomizable Then
                MessageBox.Show(Me, "Questa scorciatoia non può essere modificata.", "Scorciatoia Non Modificabile", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            ' The ActionId is kept because PopulateShortcutsList replaces every node. The shortcut
            ' object itself is still used afterwards for the IsGlobal check.
            Dim keepActionId As String = shortcut.ActionId
            Using dialog As New EditShortcutDialog(shortcut, keyboardManager)
                If dialog.ShowDialog(Me) = DialogResult.OK Then
                    ' The edit is persisted through the manager before the tree is rebuilt from
                    ' it.
                    keyboardManager.SaveToSettings()
                    PopulateShortcutsList()
                    SelectShortcutByActionId(keepActionId)
                    ' Global hotkeys are re-registered only when the edited shortcut is global,
                    ' and registration errors are ignored here.
                    If shortcut.IsGlobal Then
                        Try
                            keyboardManager.UnregisterGlobalHotkeys()
                            keyboardManager.RegisterGlobalHotkeys()
                        Catch
                        End Try
                    End If
                End If
            End Using
        End If
    End Sub

    ''' <summary> Gestisce il click sul pulsante Reset</summary>
    Private Sub BtnResetShortcut_Click(sender As Object, e As EventArgs)
        ' A non-customizable shortcut is ignored without any message, unlike the edit button,
        ' which explains the refusal.
        Dim selectedNode As TreeNode = tvShortcuts.SelectedNode
        If selectedNode IsNot Nothing AndAlso selectedNode.Tag IsNot Nothing AndAlso TypeOf selectedNode.Tag Is KeyboardShortcut Then
            Dim shortcut As KeyboardShortcut = DirectCast(selectedNode.Tag, KeyboardShortcut)
            If shortcut.IsCustomizable Then
                Dim keepActionId As String = shortcut.ActionId
                ' The confirmation uses the shortcut's DisplayName, not the localized action text
                ' shown in the tree.
                If MessageBox.Show(Me, String.Format(Localization.T("Msg_ResetShortcut_BodyWithName"), shortcut.DisplayName), Localization.T("Msg_ResetShortcut_Title"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then

                    keyboardManager.ResetShortcut(shortcut.ActionId)
                    keyboardManager.SaveToSettings()
                    PopulateShortcutsList()
                    SelectShortcutByActionId(keepActionId)
                    If shortcut.IsGlobal Then
                        Try
                            keyboardManager.UnregisterGlobalHotkeys()
                            keyboardManager.RegisterGlobalHotkeys()
                        Catch
                        End Try
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub BtnResetAllShortcuts_Click(sender As Object, e As EventArgs)
        ' Unlike the single-shortcut handlers, this one runs on any selection or none, and it
        ' always re-registers global hotkeys after the reset.
        Dim keepActionId As String = Nothing
        Dim selectedNode As TreeNode = tvShortcuts.SelectedNode
        If selectedNode IsNot Nothing AndAlso TypeOf selectedNode.Tag Is KeyboardShortcut Then
            keepActionId = DirectCast(selectedNode.Tag, KeyboardShortcut).ActionId
        End If
        If MessageBox.Show(Me, Localization.T("Msg_ResetAllShortcuts_Body"), Localization.T("Msg_ResetAllShortcuts_Title"), MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then

            ' The reset is persisted before the tree is rebuilt from the manager.
            keyboardManager.ResetAllShortcuts()
            keyboardManager.SaveToSettings()
            PopulateShortcutsList()
            If Not String.IsNullOrEmpty(keepActionId) Then
                SelectShortcutByActionId(keepActionId)
            Else
                'Prova a selezionare il primo elemento disponibile
                If tvShortcuts.Nodes.Count > 0 AndAlso tvShortcuts.Nodes(0).Nodes.Count > 0 Then
                    tvShortcuts.SelectedNode = tvShortcuts.Nodes(0).Nodes(0)
                    tvShortcuts.Focus()
                End If
            End If
            Try
                keyboardManager.UnregisterGlobalHotkeys()
                keyboardManager.RegisterGlobalHotkeys()
            Catch
            End Try
        End If
    End Sub

    ''' <summary> Gestisce il doppio-click per modificare una scorciatoia</summary>
    Private Sub TvShortcuts_DoubleClick(sender As Object, e As EventArgs)
        ' Passes the tree as sender; BtnEditShortcut_Click reads only the tree's selection, so the
        ' sender is irrelevant.
        BtnEditShortcut_Click(sender, e)
    End Sub

#End Region

#Region "Event Handlers"
    Private Sub SavePath(sender As Object, e As EventArgs)
        ' The path is trimmed first. An empty result clears the stored path, an existing file is
        ' stored, and a missing file shows a warning and returns focus to the box while the
        ' previous stored path is kept.
        Dim p As String = txtFile.Text.Trim()
        If p.Length = 0 Then
            ' consenti di svuotare il path
            My.Settings.BgFilePath = ""
            My.Settings.Save()
            Return
        End If

        If IO.File.Exists(p) Then
            My.Settings.BgFilePath = p
            My.Settings.Save()
        Else
            MessageBox.Show(Me, Localization.T("Msg_FileNotExist"), Localization.T("Settings_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtFile.Focus()
        End If
    End Sub

    ''' <summary>
    ''' These handlers each copy one control value to one setting and save at once.
    ''' </summary>
    Private Sub ChkLoop_CheckedChanged(sender As Object, e As EventArgs)
        My.Settings.BgLoop = chkLoop.Checked
        My.Settings.Save()
    End Sub

    Private Sub NumOffset_ValueChanged(sender As Object, e As EventArgs)
        My.Settings.BgOffsetMs = Convert.ToInt32(numOffset.Value)
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Volume is the only background value that notifies the live preview through FxLiveBus; the
    ''' ducking values below are saved without any notification.
    ''' </summary>
    Private Sub NumVol_ValueChanged(sender As Object, e As EventArgs)
        My.Settings.RecBgGainPercent = Convert.ToInt32(numVol.Value)
        My.Settings.Save()

        ' Applica il volume immediato al preascolto se attivo
        FxLiveBus.RaisePreviewGainsChanged()
    End Sub

    Private Sub ChkDucking_CheckedChanged(sender As Object, e As EventArgs)
        My.Settings.DuckingEnabled = chkDucking.Checked
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Threshold, attenuation, attack and release are stored as whole numbers through
    ''' Convert.ToInt32 of the NumericUpDown's Decimal value.
    ''' </summary>
    Private Sub NumSoglia_ValueChanged(sender As Object, e As EventArgs)
        My.Settings.DuckingThresholdDb = Convert.ToInt32(numSoglia.Value)
        My.Settings.Save()
    End Sub

    Private Sub NumAtt_ValueChanged(sender As Object, e As EventArgs)
        My.Settings.DuckingAttenuationDb = Convert.ToInt32(numAtt.Value)
        My.Settings.Save()
    End Sub

    Private Sub NumAtk_ValueChanged(sender As Object, e As EventArgs)
        My.Settings.DuckingAttackMs = Convert.ToInt32(numAtk.Value)
        My.Settings.Save()
    End Sub

    Private Sub NumRel_ValueChanged(sender As Object, e As EventArgs)
        My.Settings.DuckingReleaseMs = Convert.ToInt32(numRel.Value)
        My.Settings.Save()
    End Sub

    Private Sub ChkHotkeyErrors_CheckedChanged(sender As Object, e As EventArgs)
        My.Settings.AnnounceHotkeyFailures = chkHotkeyErrors.Checked
        My.Settings.Save()
    End Sub

    Private Sub ChkSuspendDuringRec_CheckedChanged(sender As Object, e As EventArgs)
        My.Settings.SuspendDuringRec = chkSuspendDuringRec.Checked
        My.Settings.Save()
    End Sub

    ' Gestore salvataggio opzioni esportazione
    Private Sub ChkOpenFolder_CheckedChanged(sender As Object, e As EventArgs)
        My.Settings.OpenFolderAfterExport = chkOpenFolder.Checked
        My.Settings.Save()
    End Sub

    Private Sub ChkPlayChime_CheckedChanged(sender As Object, e As EventArgs)
        My.Settings.PlayChimeOnExport = chkPlayChime.Checked
        My.Settings.Save()
    End Sub
#End Region

#Region "Naming"
    ''' <summary>
    ''' The normal sample comes from FileNamingConfiguration.GenerateFileName(True). If that throws,
    ''' a sample is built as "MyRecording_" plus the date as yyyyMMdd, "_", the time as HHmmss and
    ''' the last used format as a lowercase extension. If even that fails, a fixed sample is shown.
    ''' </summary>
    Private Sub UpdatePatternPreview()
        Try
            ' esempio realistico con data/ora definita dal motore unico
            txtPreview.Text = FileNamingConfiguration.GenerateFileName(True)
        Catch ex As Exception
            ' Fallback per sicurezza con caricamento ultimo formato utilizzato
            Try
                Dim sb As New StringBuilder()
                sb.Append("MyRecording")
                sb.Append("_")  ' Separatore data
                sb.Append(DateTime.Now.ToString("yyyyMMdd"))  ' Data corrente
                sb.Append("_")  ' Separatore ora
                sb.Append(DateTime.Now.ToString("HHmmss"))  ' Ora corrente

                'Utilizza l'ultimo formato utilizzato 
                Dim extension As String = If(My.Settings.LastFormat, "WAV").ToUpperInvariant()
                sb.Append(".")
                ' The extension comes from LastFormat, or "WAV" when it is Nothing, and is
                ' lowercased: "Mp3" becomes ".mp3" and Nothing becomes ".wav".
                sb.Append(extension.ToLowerInvariant())

                txtPreview.Text = sb.ToString()
            Catch
                ' default finale, improbabile ma possibile
                txtPreview.Text = "MyRecording_esempio.wav"
            End Try
        End Try
    End Sub
#End Region

#Region "Anteprima/Preascolto"
    ''' <summary> Gestore salvataggio immediato per loopback preascolto </summary>
    Private Sub ChkIncludeLoop_CheckedChanged(sender As Object, e As EventArgs)

        ' Saved before the restart, so a running preview comes back with the new loopback choice.
        My.Settings.EnableLoopbackInMonitor = chkIncludeLoop.Checked
        My.Settings.Save()

        If RestartPreviewAction IsNot Nothing Then
            RestartPreviewAction.Invoke()
        End If
    End Sub

    ''' <summary> Gestisce il click del pulsante Start/Stop Preview </summary>
    Private Sub BtnTogglePreview_Click(sender As Object, e As EventArgs)
        ' isPreviewActive changes only after the delegate returns, so a delegate that throws
        ' leaves the button and the state as they were. When the delegate is missing, only a
        ' message is shown.
        If Not isPreviewActive Then
            ' Avvia il preascolto
            If StartPreviewAction IsNot Nothing Then
                StartPreviewAction.Invoke()
                isPreviewActive = True
                UpdatePreviewButtonState()
            Else
                MessageBox.Show(Me, Localization.T("Msg_PreviewNotAvailable"),
                  Localization.T("Settings_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Else
            ' Ferma il preascolto
            If StopPreviewAction IsNot Nothing Then
                StopPreviewAction.Invoke()
                isPreviewActive = False
                UpdatePreviewButtonState()
            Else
                MessageBox.Show(Me, Localization.T("Msg_PreviewNotAvailable"),
                 Localization.T("Settings_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If
    End Sub

    ''' <summary> Aggiorna il testo e l'accessibilità del pulsante preview </summary>
    Private Sub UpdatePreviewButtonState()
        ' The Tag is swapped too, so a later tag-based localization pass translates the button
        ' into its current start or stop text instead of resetting it.
        If isPreviewActive Then
            btnStartPreview.Text = Localization.T("Settings_Btn_StopPreview")
            btnStartPreview.Tag = "Settings_Btn_StopPreview"
            btnStartPreview.AccessibleName = Localization.T("AccName_Settings_Btn_StopPreview")
        Else
            btnStartPreview.Text = Localization.T("Settings_Btn_StartPreview")
            btnStartPreview.Tag = "Settings_Btn_StartPreview"
            btnStartPreview.AccessibleName = Localization.T("AccName_Settings_Btn_StartPreview")

        End If
    End Sub

    ''' <summary> Override per gestire quando il form viene mostrato </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
    End Sub

    ''' <summary> Override per gestire la chiusura del form </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' The same handler added in the constructor is removed here, so a language change after
        ' the form closes no longer calls into it.
        RemoveHandler LanguageManager.LanguageChanged, AddressOf HandleLanguageChanged
        MyBase.OnFormClosed(e)
    End Sub
#End Region

#Region "Monitor Out List"
    ' Rappresenta un elemento della combo (WASAPI output)
    Private Class FSDeviceItem
        ''' <summary>
        ''' Copies the endpoint's ID and friendly name when the item is created, so the combo holds
        ''' no live reference to the device.
        ''' </summary>
        Public ReadOnly Property Id As String
        Public ReadOnly Property Name As String
        Public Sub New(dev As MMDevice)
            Id = dev.ID
            Name = dev.FriendlyName
        End Sub
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class
    ''' <summary>
    ''' Created on first use and shared by PopulateMonitorOutputs and DetectMinimumLatency.
    ''' </summary>
    Private mmEnum As MMDeviceEnumerator

    Private Sub PopulateMonitorOutputs()
        Try
            ' Any enumeration error is swallowed, which can leave the combo empty. In that case
            ' DetectMinimumLatency falls back to the default endpoint.
            If mmEnum Is Nothing Then mmEnum = New MMDeviceEnumerator()
            cboMonOut.Items.Clear()
            ' Only active render endpoints are listed, so a saved ID for an unplugged or disabled
            ' device finds no item to select.
            For Each dev In mmEnum.EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active)
                cboMonOut.Items.Add(New FSDeviceItem(dev))
            Next
            ' Items.Clear resets the selection, so after a non-empty enumeration the first device
            ' is always selected at this point.
            If cboMonOut.Items.Count > 0 AndAlso cboMonOut.SelectedIndex < 0 Then cboMonOut.SelectedIndex = 0
        Catch
        End Try
    End Sub

    Private Sub SelectMonitorOutById(id As String)
        If Not String.IsNullOrEmpty(id) Then
            For i As Integer = 0 To cboMonOut.Items.Count - 1
                Dim it = TryCast(cboMonOut.Items(i), FSDeviceItem)
                ' IDs are compared case-insensitively. When nothing matches, the current selection
                ' is left as it is.
                If it IsNot Nothing AndAlso String.Equals(it.Id, id, StringComparison.OrdinalIgnoreCase) Then
                    cboMonOut.SelectedIndex = i
                    Return
                End If
            Next
        End If
    End Sub

    ''' <summary> Aggiorna l'anteprima dei nomi file dopo cambio lingua </summary>
    Private Sub RefreshPreviewAfterLanguageChange()
        ' UpdatePatternPreview already catches its own errors; this wrapper only adds an outer
        ' guard for the language-change path.
        Try
            UpdatePatternPreview()
        Catch
            ' fallback silenzioso
        End Try
    End Sub

    Private Sub BtnSfoglia_Click(sender As Object, e As EventArgs)
        ' CheckFileExists makes the dialog accept only existing files, so the pick is stored
        ' directly without SavePath's check. Setting txtFile.Text here does not raise Leave.
        Using ofd As New OpenFileDialog()
            ofd.Title = Localization.T("Msg_SelectBgFileTitle")
            ofd.Filter = Localization.T("Filter_BgAudio")
            ofd.CheckFileExists = True
            If ofd.ShowDialog(Me) = DialogResult.OK Then
                txtFile.Text = ofd.FileName
                My.Settings.BgFilePath = ofd.FileName
                My.Settings.Save()
            End If
        End Using
    End Sub
#End Region

#Region "Chiudi e cambia lingue"
    Private Sub BtnChiudi_Click(sender As Object, e As EventArgs)
        ' Only closes the form; there is nothing left to save at this point.
        Me.Close()
    End Sub

    Private Sub BtnApplyLang_Click(sender As Object, e As EventArgs)

        ' Returns without any message when nothing is selected. If the user declines the
        ' confirmation, neither the setting nor the interface changes.
        Dim item = TryCast(cboUILang.SelectedItem, LangItem)
        If item Is Nothing Then Return

        ' Dialog di conferma usando Localization (niente hard-coded)
        Dim confirm = Localization.T("Msg_ConfirmChangeLanguage")
        Dim title = Localization.T("Settings_Title")

        If MessageBox.Show(Me, confirm, title, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub

        ' Salva la scelta in My.Settings
        My.Settings.UILanguage = item.Code
        My.Settings.Save()

        ' Applica immediatamente attraverso LanguageManager (che può ricaricare risorse, tag, ecc.)
        LanguageManager.ChangeLanguage(item.Code)

        ' Messaggio di conferma "localizzato per il nuovo codice" usando la chiave dinamica
        ' es: "Lang_it" / "Lang_en"
        Dim displayNow = Localization.T("Lang_" & item.Code.ToLowerInvariant())
        ' The language name and the message are looked up after ChangeLanguage has run.
        MessageBox.Show(Me, String.Format(Localization.T("Msg_LanguageApplied"), displayNow),
                Localization.T("Settings_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

#End Region

#Region "Metodi per gestire avvio automatico con Windows"

    ''' <summary> Abilita l'avvio automatico con Windows usando cartella Startup (COM-free)</summary>
    Private Sub EnableAutoStart()
        ' Writes a script into the current user's Startup folder. The script waits 5000 ms, sets
        ' the working folder to the executable's folder, and starts the executable with the
        ' /autostart argument in a hidden window without waiting (Run ..., 0, False). Any older
        ' launcher, the legacy .lnk file and the Run registry value are removed. Errors are logged
        ' and rethrown as a new Exception that includes the original message.
        Try

            Dim startupFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.Startup)
            ' IsAutoStartEnabled and DisableAutoStart look for the same file name, so the three
            ' methods must keep it in step.
            Dim shortcutPath As String = Path.Combine(startupFolder, "MiriLor_Launcher.vbs")

            ' Log per debug
            Logger.Info($"Creazione launcher in: {shortcutPath}", "AutoStart")

            ' Rimuovi eventuali launcher esistenti
            If File.Exists(shortcutPath) Then
                File.Delete(shortcutPath)
                Logger.Info("Launcher esistente eliminato", "AutoStart")
            End If

            ' The executable path is inserted between doubled quotes inside the script text. At
            ' run time the script wraps it in Chr(34), so a path containing spaces still reaches
            ' Run as a single argument.
            Dim exePath As String = Application.ExecutablePath
            Dim workingDirectory As String = Path.GetDirectoryName(exePath)

            Logger.Info($"EXE Path: {exePath}", "AutoStart")
            Logger.Info($"EXE Dir: {workingDirectory}", "AutoStart")


            ' Codice VBS del launcher
            Dim vbsCode As String = "' DORRALIX Recorder Launcher
' Aspetta 5 secondi e poi avvia l'applicazione
WScript.Sleep 5000

Dim objShell
Set objShell = CreateObject(""WScript.Shell"")

' Imposta la cartella di lavoro
objShell.CurrentDirectory = """ & workingDirectory & """

' Avvia DORRALIX Recorder usando Chr(34) per le virgolette
objShell.Run Chr(34) & """ & exePath & """ & Chr(34) & "" /autostart"", 0, False

Set objShell = Nothing"

            ' Scrivi il file VBS in UTF-16 con BOM, che Windows Script Host legge con ogni carattere del percorso
            File.WriteAllText(shortcutPath, vbsCode, System.Text.Encoding.Unicode)

            ' Success is logged only after the file write returns; a write error jumps to the
            ' Catch and is rethrown.
            Logger.Info("File launcher VBS creato con successo", "AutoStart")


            ' Rimuovi vecchio collegamento .lnk se esiste
            Dim oldLnkPath As String = Path.Combine(startupFolder, "DORRALIX Recorder.lnk")
            ' Removing the old .lnk ensures a single launcher remains in the Startup folder.
            If File.Exists(oldLnkPath) Then
                File.Delete(oldLnkPath)
                Logger.Info("Vecchio collegamento .lnk rimosso", "AutoStart")
            End If

            ' Rimuovi eventuali voci registry residue (pulizia)
            DisableAutoStartRegistry()

        Catch ex As Exception
            Logger.Error($"Errore in EnableAutoStart: {ex.Message}", "AutoStart")
            Logger.Error($"Stack trace: {ex.StackTrace}", "AutoStart")
            ' The rethrown exception keeps only the message text; the original exception type is
            ' lost.
            Throw New Exception("Impossibile creare il launcher di avvio automatico: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Annulla la creazione del launcher nella cartella Startup
    ''' Elimina eventuali file collegati precedentemente creati
    ''' </summary>
    Private Sub DisableAutoStart()
        ' Errors are logged and swallowed. The checkbox handler therefore saves False even if a
        ' deletion failed, and the next LoadFromSettings reconciles the setting with whatever
        ' files remain.
        Try

            Dim startupFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.Startup)
            Dim launcherPath As String = Path.Combine(startupFolder, "MiriLor_Launcher.vbs")
            Logger.Info($"Tentativo rimozione launcher: {launcherPath}", "AutoStart")

            ' Rimuovi file launcher VBS
            If File.Exists(launcherPath) Then
                ' A missing file is not an error; the method only logs that there was nothing to
                ' remove.
                File.Delete(launcherPath)
                Logger.Info("Launcher VBS rimosso con successo", "AutoStart")
            Else
                Logger.Info("Launcher non presente, nessuna azione necessaria", "AutoStart")
            End If

            ' Rimuovi vecchio collegamento .lnk se esiste
            Dim oldLnkPath As String = Path.Combine(startupFolder, "DORRALIX Recorder.lnk")
            If File.Exists(oldLnkPath) Then
                File.Delete(oldLnkPath)
                Logger.Info("Vecchio collegamento .lnk rimosso", "AutoStart")
            End If

            ' Rimuovi eventuali voci registry residue
            DisableAutoStartRegistry()

        Catch ex As Exception
            Logger.Error($"Errore in DisableAutoStart: {ex.Message}", "AutoStart")
            Logger.Error($"Stack trace: {ex.StackTrace}", "AutoStart")
            ' Non lanciare eccezione per disable - è meglio non bloccare l'utente
        End Try
    End Sub

    ''' <summary>
    ''' Verifica se la cartella Startup presenta file collegato all'applicazione
    ''' </summary>
    ''' <returns>True se l'auto-start è attivo, False altrimenti</returns>
    Private Function IsAutoStartEnabled() As Boolean
        ' Reports auto-start as on when either the new launcher script or the old .lnk file
        ' exists. Any error reports off.
        Try

            Dim startupFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.Startup)

            ' Controlla la presenza del NUOVO launcher VBS
            Dim newLauncherExists As Boolean = File.Exists(Path.Combine(startupFolder, "MiriLor_Launcher.vbs"))

            ' Controlla anche vecchio .lnk per compatibilità
            Dim oldLnkExists As Boolean = File.Exists(Path.Combine(startupFolder, "DORRALIX Recorder.lnk"))

            Dim isEnabled As Boolean = newLauncherExists OrElse oldLnkExists

            ' Log dello stato
            Logger.Info($"Stato auto-start - VBS: {newLauncherExists}, LNK: {oldLnkExists}, Totale: {isEnabled}", "AutoStart")

            Return isEnabled

        Catch ex As Exception
            Logger.Error($"Errore in IsAutoStartEnabled: {ex.Message}", "AutoStart")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Pulisce eventuali voci legacy di registry (gestione errori silenziosa)
    ''' </summary>
    Private Sub DisableAutoStartRegistry()
        ' Opens the current user's Run key for writing. DeleteValue with throwOnMissing False
        ' ignores an absent value, and the outer Catch covers a key that cannot be opened.
        Try
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
                If key IsNot Nothing Then
                    Try
                        key.DeleteValue("DORRALIX Recorder", False)
                        Logger.Info("Chiave registry obsoleta rimossa", "AutoStart")
                    Catch
                        ' Nessun problema se non esiste
                    End Try
                End If
            End Using
        Catch ex As Exception
            Logger.Warning($"Impossibile pulire registry: {ex.Message}", "AutoStart")
            ' Non fatale - continuiamo
        End Try
    End Sub

    ''' <summary> Ottiene il percorso di avvio automatico dal registry </summary>
    Private Function GetAutoStartPathFromRegistry() As String
        ' Reads the same Run value without write access and trims double quotes from both ends: a
        ' stored "C:\App\rec.exe" with quotes comes back without them. It returns "" when the key
        ' or value is absent or the read fails.
        Try
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", False)
                If key IsNot Nothing Then
                    Dim startupPath As Object = key.GetValue("DORRALIX Recorder", Nothing)
                    If startupPath IsNot Nothing Then

                        ' rimuove eventuali virgolette attorno al percorso
                        Return startupPath.ToString().Trim(""""c)
                    End If
                End If
            End Using
        Catch
        End Try
        Return ""
    End Function

#End Region

#Region "Gestione Latenza Preview"

    'usato per mapping lineare percé tastiera non un tastierino facilita operazioni e non ci sono troppi valori da immettere per latenza
    Private Sub SldPreviewLatency_ValueChanged(sender As Object, e As EventArgs)
        ' Runs for every slider change, including ones made by code such as the latency test. It
        ' updates the visible label and the accessible name and, when SpeakAction is set, speaks
        ' the new value. Moving the slider does not save anything; only the apply button does.
        If sldPreviewLatency IsNot Nothing AndAlso lblLatencyValue IsNot Nothing Then
            Dim latencyMs As Integer = MapSliderToLatency(sldPreviewLatency.Value)
            lblLatencyValue.Text = String.Format(Localization.T("Settings_Lbl_LatencyValue"), latencyMs)

            ' Aggiorna accessibilità con valore corrente
            sldPreviewLatency.AccessibleName = String.Format("Latenza preascolto: {0} millisecondi", latencyMs)

            ' Annuncia ogni cambiamento importante 
            If SpeakAction IsNot Nothing Then
                SpeakAction.Invoke(String.Format("{0} millisecondi", latencyMs))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Integer division truncates: slider 9 gives 5 + 4455 \ 100 = 49 ms, and slider 50 gives 5 +
    ''' 24750 \ 100 = 252 ms.
    ''' </summary>
    Private Function MapSliderToLatency(sliderValue As Integer) As Integer
        ' Range personalizzato: 5ms (minimo funzionante) fino a 500ms (compatibilità hardware ostile)
        ' 50ms da default è ottimo per la maggioranza delle schede audio e hardware moderno
        Dim minLatency As Integer = 5     ' Minimo utile (no underrun con formato sicuro)
        Dim maxLatency As Integer = 500   ' Massimo (hardware vecchio/USB problematico)

        Return minLatency + (sliderValue * (maxLatency - minLatency) \ 100)
    End Function

    ''' <summary>
    ''' The inverse of MapSliderToLatency, also truncating, so a round trip can lose a millisecond:
    ''' 50 ms gives 4500 \ 495 = 9, which maps back to 49 ms. Inputs outside 5..500 give values
    ''' outside 0..100, so callers keep the input in range or clamp the result.
    ''' </summary>
    Private Function MapLatencyToSlider(latencyMs As Integer) As Integer
        Dim minLatency As Integer = 5
        Dim maxLatency As Integer = 500

        Return (latencyMs - minLatency) * 100 \ (maxLatency - minLatency)
    End Function


    ''' <summary>
    ''' The probe runs on the UI thread and blocks it. Application.DoEvents lets the disabled button
    ''' and its new text paint before the probe starts. Finally restores the button even when the
    ''' test fails.
    ''' </summary>
    Private Sub BtnTestLatency_Click(sender As Object, e As EventArgs)
        Try
            btnTestLatency.Enabled = False
            btnTestLatency.Text = Localization.T("Msg_LatencyTest_Start")
            Application.DoEvents()

            ' Algoritmo di test: parti da 20ms e aumenta gradualmente (restituisce già il valore dello slider)
            Dim sliderValue As Integer = DetectMinimumLatency()

            ' Latenza reale corrispondente al valore dello slider
            Dim minSafeLatency As Integer = MapSliderToLatency(sliderValue)
            ' Assigning the slider fires ValueChanged, which updates the label and announces the
            ' value. The result is not stored until the apply button is used.
            sldPreviewLatency.Value = Math.Max(sldPreviewLatency.Minimum, Math.Min(sldPreviewLatency.Maximum, sliderValue))

            ' The message reports the value mapped back from the slider, not the probed one. For
            ' example, a probe that succeeds at 20 ms gives slider 1500 \ 495 = 3, which is
            ' reported as 19 ms.
            MessageBox.Show(Me, String.Format(Localization.T("Msg_LatencyTest_Result"), minSafeLatency),
               Localization.T("Settings_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            MessageBox.Show(Me, String.Format(Localization.T("Msg_LatencyTest_Error"), ex.Message),
               Localization.T("Settings_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            btnTestLatency.Enabled = True
            btnTestLatency.Text = Localization.T("Settings_Btn_TestLatency")
        End Try
    End Sub

    Private Sub BtnApplyLatency_Click(sender As Object, e As EventArgs)
        Try
            ' This is the only place PreviewLatencyMs is written, from the current slider
            ' position. RestartPreviewAction runs after saving, so a restarted preview uses the
            ' new value.
            Dim selectedLatency As Integer = MapSliderToLatency(sldPreviewLatency.Value)

            ' Salva nel settings
            My.Settings.PreviewLatencyMs = selectedLatency
            My.Settings.Save()

            ' Applica subito al preview se attivo
            If RestartPreviewAction IsNot Nothing Then
                RestartPreviewAction.Invoke()
            End If

            If SpeakAction IsNot Nothing Then
                SpeakAction.Invoke($"Latenza applicata: {selectedLatency} millisecondi")
            End If

            MessageBox.Show(Me, $"Nuova latenza applicata: {selectedLatency} ms", Localization.T("Settings_Title"),
                          MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            MessageBox.Show(Me, $"Errore nell'applicare la latenza: {ex.Message}", Localization.T("Settings_Title"),
                          MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary> Rileva automaticamente la minima latenza stabile supportata dall'hardware specifico </summary>
    ''' <remarks> Algoritmo di probing reale per trovare valori funzionanti su qualunque macchina</remarks>
    Private Function DetectMinimumLatency() As Integer
        ' Chooses the selected monitor output, or the default multimedia render endpoint when
        ' nothing is selected or the selected ID is no longer active. It then tries latencies from
        ' low to high and returns the slider position of the first one that works. If no attempt
        ' succeeds, or an error occurs outside the attempts, it returns the position for 80 ms,
        ' which is 7500 \ 495 = 15.
        Try
            If mmEnum Is Nothing Then mmEnum = New MMDeviceEnumerator()

            'Tenta di usare l'uscita monitor selezionata, fallback al default
            Dim targetDevice As MMDevice = Nothing

            If cboMonOut.SelectedItem IsNot Nothing Then
                ' Every combo item is an FSDeviceItem, and the ID is looked up again because
                ' WasapiOut needs a live MMDevice rather than the stored snapshot.
                Dim selectedItem = DirectCast(cboMonOut.SelectedItem, FSDeviceItem)
                For Each dev In mmEnum.EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active)
                    If dev.ID = selectedItem.Id Then
                        targetDevice = dev
                        Exit For
                    End If
                Next
            Else
                ' Fallback al dispositivo predefinito
                targetDevice = mmEnum.GetDefaultAudioEndpoint(DataFlow.Render, Role.Multimedia)
            End If

            If targetDevice Is Nothing Then
                targetDevice = mmEnum.GetDefaultAudioEndpoint(DataFlow.Render, Role.Multimedia)
            End If

            'sweep: parti da 20ms e aumenta fino a 200ms
            Dim testLatency As Integer = 20

            While testLatency <= 200
                Try
                    ' Each attempt opens a shared-mode WASAPI output with the given latency in ms,
                    ' plays 48 kHz stereo float silence, holds for 300 ms and stops. An attempt
                    ' counts as working when none of these steps throws.
                    Using wasapiOut = New WasapiOut(targetDevice, AudioClientShareMode.Shared, False, testLatency)
                        Dim testFormat = NAudio.Wave.WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)
                        Dim silenceProvider = New NAudio.Wave.SilenceProvider(testFormat)

                        wasapiOut.Init(silenceProvider)
                        wasapiOut.Play()

                        ' Attende 300 ms per verificare stabilità
                        Threading.Thread.Sleep(300)


                        wasapiOut.Stop()

                        ' Se arriviamo qui, questa latenza funziona

                        Return MapLatencyToSlider(testLatency)
                    End Using
                Catch
                    ' Latenza troppo bassa, prova la successiva
                End Try

                ' The first sweep tries 20, 30 ... 200 ms, which is 19 attempts in steps of 10.
                testLatency += 10
            End While

            ' The second sweep tries 200, 220 ... 400 ms in steps of 20 with a shorter 200 ms
            ' hold. It runs only when every value in the first sweep threw.
            Dim fallbackLatency As Integer = 200
            While fallbackLatency <= 400
                Try
                    Using wasapiOut = New WasapiOut(targetDevice, AudioClientShareMode.Shared, False, fallbackLatency)
                        Dim testFormat = NAudio.Wave.WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)
                        Dim silenceProvider = New NAudio.Wave.SilenceProvider(testFormat)

                        wasapiOut.Init(silenceProvider)
                        wasapiOut.Play()

                        ' Attesa più breve per alta latenza
                        Threading.Thread.Sleep(200)
                        wasapiOut.Stop()

                        Return MapLatencyToSlider(fallbackLatency)
                    End Using
                Catch
                End Try

                fallbackLatency += 20
            End While

            ' Reached when every attempt in both sweeps threw.
            Return MapLatencyToSlider(80)

        Catch
            Return MapLatencyToSlider(80)
        End Try
    End Function
#End Region

#Region "Gestione eventi dal LanguageManager"

    'Gestore evento interno che chiama OnLanguageChanged
    Private Sub HandleLanguageChanged()
        ' Adapts the event to OnLanguageChanged. The same method is given to AddHandler and
        ' RemoveHandler, so the unsubscription on close matches the subscription.
        OnLanguageChanged()
    End Sub

    ''' <summary> Gestore evento lingua cambiata OnLanguageChanged aggiorna tutti i testi della finestra di configurazione in base alla nuova lingua</summary>
    Public Sub OnLanguageChanged() Implements ILanguageAware.OnLanguageChanged
        ' Preserva stato
        Dim currentUiCode As String = TryCast(cboUILang.SelectedItem, LangItem)?.Code
        ' Layout is suspended while texts and combo items are replaced, then resumed with a forced
        ' layout pass at the end.
        Me.SuspendLayout()

        ' Aggiorna UI
        Localization.ApplyToForm(Me, useTagMap:=True)
        PopulateLanguageCombo()
        ' The combo's code is read before ApplyToForm and the rebuild, so the user's current pick
        ' survives. Only an empty pick falls back to the saved language.
        SelectLanguageByCode(If(String.IsNullOrWhiteSpace(currentUiCode), My.Settings.UILanguage, currentUiCode))

        ' Cambiano verbosità e testi dinamici
        PopulateVerbosityCombo()
        ' Unlike LoadFromSettings, this check also accepts the stored value "Detailed" as index 1.
        Dim isDetailed As Boolean = String.Equals(My.Settings.Verbosity, "Dettagliata", StringComparison.OrdinalIgnoreCase) OrElse
                           String.Equals(My.Settings.Verbosity, "Detailed", StringComparison.OrdinalIgnoreCase)
        cboVerb.SelectedIndex = If(isDetailed, 1, 0)

        ' Aggiorna components dinamici
        UpdatePatternPreview() ' Preview nomi file
        ' The shortcut tree and the preview button are rebuilt because their texts come from
        ' Localization.T calls at build time, which the tag-based pass does not redo.
        RefreshPreviewAfterLanguageChange()
        PopulateShortcutsList() ' TreeView tasti
        PopulateShortcutsList() ' TreeView tasti
        ' The button's text and accessible name are set again for the current preview state after
        ' the tag-based pass.
        UpdatePreviewButtonState() ' Bottone preview

        Me.ResumeLayout(True)
    End Sub

    ''' <summary> Aggiorna lo stato del pulsante preview dall'esterno (per sincronizzazione) </summary>
    ''' <param name="isActive">True se il preview è attivo, False altrimenti</param>
    Public Sub UpdatePreviewStateFromExternal(isActive As Boolean)
        ' Can be called from a non-UI thread. Invoke re-enters this method synchronously on the UI
        ' thread, and that second call takes the branch below and updates the button.
        If Me.InvokeRequired Then
            Me.Invoke(New Action(Of Boolean)(AddressOf UpdatePreviewStateFromExternal), isActive)
            Return
        End If

        isPreviewActive = isActive
        UpdatePreviewButtonState()
    End Sub
#End Region

End Class
