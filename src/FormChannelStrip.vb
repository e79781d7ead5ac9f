''' <summary>
''' Edits the microphone effect chain and the master limiter in a fixed-size dialog, keeping every
''' value in My.Settings and announcing each change through FxLiveBus. The constructor builds all
''' controls in code, loads the stored values with clamping, and then wires per-control handlers
''' that save and notify on each edit. A nesting counter, initDepth, silences those handlers while
''' values are set in bulk during loading, presets and reset; after a bulk change, SaveAllAndNotify
''' writes every value and raises one notification. The mic switch decides which mic controls are
''' enabled, and the form re-applies localized text when the language changes, unsubscribing when it
''' closes.
''' </summary>
Public Class FormChannelStrip
    Implements MiriLor.ILanguageAware

    ' Initialisierungsschutz
    Private initDepth As Integer = 0
    ''' <summary>
    ''' Reads initDepth, which is a nesting counter rather than a flag, so a guarded method that
    ''' calls another guarded method keeps the guard up until the outermost EndInit; every change
    ''' handler wired in WireSaveHandlers skips its save while this is True.
    ''' </summary>
    Private ReadOnly Property IsInitializing As Boolean
        Get
            Return initDepth > 0
        End Get
    End Property
    ''' <summary>
    ''' Must be paired with EndInit in a Finally block, as LoadFromSettings, LoadPreset and
    ''' BtnReset_Click do; an unmatched call would leave the handlers silenced for the life of the
    ''' form.
    ''' </summary>
    Private Sub BeginInit()
        initDepth += 1
    End Sub
    Private Sub EndInit()
        ' Stops at zero so an extra EndInit cannot make the counter negative; at -1 the next
        ' BeginInit would bring it only to 0, leaving IsInitializing False and letting handlers
        ' save in the middle of a bulk update.
        If initDepth > 0 Then
            initDepth -= 1
        End If
    End Sub

    ''' <summary>
    ''' The steps run in a fixed order: controls must exist before tags are set and values loaded,
    ''' values are loaded before the save handlers are wired so the loaded values are not written
    ''' straight back, and localization runs once every tag key is in place.
    ''' </summary>
    Public Sub New()
        ' Subscribes before anything else; OnFormClosed removes the same handler, so the
        ' LanguageManager event no longer refers to this form after it closes.
        AddHandler LanguageManager.LanguageChanged, AddressOf HandleLanguageChanged
        ' Standardwerte zuerst setzen
        Me.Tag = "ChannelStrip_Title"
        ' The title gets its key in Tag, like every localized control here, and English text that
        ' stays in place until localization runs.
        Me.Text = "Channel Strip"

        ' Formattribute setzen
        StartPosition = FormStartPosition.CenterParent
        ' Fixed border, with no minimize or maximize: CreateControls places everything at absolute
        ' pixel positions derived from this size.
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False
        MaximizeBox = False
        ' ClientSize, which CreateControls reads for group widths and button positions, follows
        ' from these outer dimensions, so they must be set before CreateControls runs.
        Width = 520
        Height = 680
        KeyPreview = True

        ' Controls erstellen
        CreateControls()

        ' Tags für Lokalisierung zuweisen
        AssignTags()

        ' Initiale Einstellungen laden
        LoadFromSettings()

        ' Speicherhandler registrieren nach der Initialisierung
        WireSaveHandlers()

        ' Anwenden der Lokalisierung
        Localization.ApplyToForm(Me, True)

        ComboDefaults.WireDefaultComboBehavior(Me)
    End Sub

    ''' <summary>
    ''' Builds every control in code from top to bottom, using a running y offset for the rows
    ''' inside each group; fields such as grpMicFx and numHpfFreq are assigned here, so any method
    ''' that uses them must run after this one. The Minimum and Maximum of each NumericUpDown are
    ''' the ranges that LoadFromSettings clamps stored values into, and its Value is the starting
    ''' default that BtnReset_Click restores.
    ''' </summary>
    Private Sub CreateControls()
        ' Mic Chain Group
        grpMicFx = New GroupBox() With {
            .Text = "Microphone FX Chain",
            .Left = 10,
            .Top = 10,
            .Width = Me.ClientSize.Width - 20,
            .Height = 480,
            .Tag = "ChannelStrip_Grp_MicChain"
        }

        ' Row cursor, measured from the top of grpMicFx. Traced: 30 mic switch, 65 HPF title, 90
        ' HPF row, 130 gate title, 155 gate switch, 185 gate values, 235 compressor title, 260
        ' compressor switch, 290 threshold and ratio, 325 attack and release, 360 makeup, all well
        ' inside the group's 480 pixel height.
        Dim y As Integer = 30

        chkMicEnable = New CheckBox() With {
            .Text = "Enable microphone processing",
            .Left = 20,
            .Top = y,
            .AutoSize = True,
            .Tag = "ChannelStrip_Chk_MicEnable"
        }
        grpMicFx.Controls.Add(chkMicEnable)

        ' High-Pass Filter
        y += 35
        ' Section headings are locals in a bold copy of the form font; no method refers to them
        ' after this, and AssignTags does not touch them.
        Dim lblHpfTitle As New Label() With {
            .Text = "High-Pass Filter:",
            .Left = 20,
            .Top = y,
            .AutoSize = True,
            .Font = New Drawing.Font(Me.Font, FontStyle.Bold),
            .Tag = "ChannelStrip_Lbl_HpfTitle"
        }
        grpMicFx.Controls.Add(lblHpfTitle)

        y += 25
        chkHpfEnable = New CheckBox() With {
            .Text = "Enable HPF",
            .Left = 40,
            .Top = y,
            .AutoSize = True,
            .Tag = "ChannelStrip_Chk_HpfEnable"
        }

        ' Value labels sit at y + 3 so their text lines up with the taller NumericUpDown box on
        ' the same row.
        lblHpfFreq = New Label() With {
            .Text = "Frequency (Hz):",
            .Left = 200,
            .Top = y + 3,
            .AutoSize = True,
            .Tag = "ChannelStrip_Lbl_HpfFreq"
        }

        ' Cutoff ranges from 20 to 200 Hz in steps of 5; LoadFromSettings clamps the stored cutoff
        ' into this range, and the handler writes it back with CInt.
        numHpfFreq = New NumericUpDown() With {
            .Left = 320,
            .Top = y,
            .Width = 80,
            .Minimum = 20,
            .Maximum = 200,
            .Increment = 5,
            .Value = 80,
            .Tag = "ChannelStrip_Num_HpfFreq"
        }

        grpMicFx.Controls.AddRange(New Control() {chkHpfEnable, lblHpfFreq, numHpfFreq})

        ' Gate
        y += 40
        Dim lblGateTitle As New Label() With {
            .Text = "Gate:",
            .Left = 20,
            .Top = y,
            .AutoSize = True,
            .Font = New Drawing.Font(Me.Font, FontStyle.Bold),
            .Tag = "ChannelStrip_Lbl_GateTitle"
        }
        grpMicFx.Controls.Add(lblGateTitle)

        y += 25
        chkGateEnable = New CheckBox() With {
            .Text = "Enable Gate",
            .Left = 40,
            .Top = y,
            .AutoSize = True,
            .Tag = "ChannelStrip_Chk_GateEnable"
        }
        grpMicFx.Controls.Add(chkGateEnable)

        y += 30
        lblGateThreshold = New Label() With {
            .Text = "Threshold (dBFS):",
            .Left = 40,
            .Top = y + 3,
            .AutoSize = True,
            .Tag = "ChannelStrip_Lbl_GateThreshold"
        }

        ' Gate threshold spans -90 to 0 dBFS with a default of -55, which is also the value
        ' BtnReset_Click restores.
        numGateThreshold = New NumericUpDown() With {
            .Left = 170,
            .Top = y,
            .Width = 80,
            .Minimum = -90,
            .Maximum = 0,
            .Increment = 1,
            .Value = -55,
            .Tag = "ChannelStrip_Num_GateThreshold"
        }

        lblGateRelease = New Label() With {
            .Text = "Release (ms):",
            .Left = 270,
            .Top = y + 3,
            .AutoSize = True,
            .Tag = "ChannelStrip_Lbl_GateRelease"
        }

        ' Gate release ranges from 10 to 1000 ms in 10 ms steps; the compressor release below has
        ' the same upper bound but a minimum of 20.
        numGateRelease = New NumericUpDown() With {
            .Left = 370,
            .Top = y,
            .Width = 80,
            .Minimum = 10,
            .Maximum = 1000,
            .Increment = 10,
            .Value = 120,
            .Tag = "ChannelStrip_Num_GateRelease"
        }

        grpMicFx.Controls.AddRange(New Control() {lblGateThreshold, numGateThreshold, lblGateRelease, numGateRelease})

        ' Compressor
        y += 50
        Dim lblCompTitle As New Label() With {
            .Text = "Compressor:",
            .Left = 20,
            .Top = y,
            .AutoSize = True,
            .Font = New Drawing.Font(Me.Font, FontStyle.Bold),
            .Tag = "ChannelStrip_Lbl_CompTitle"
        }
        grpMicFx.Controls.Add(lblCompTitle)

        y += 25
        chkCompEnable = New CheckBox() With {
            .Text = "Enable Compressor",
            .Left = 40,
            .Top = y,
            .AutoSize = True,
            .Tag = "ChannelStrip_Chk_CompEnable"
        }
        grpMicFx.Controls.Add(chkCompEnable)

        ' Compressor Threshold
        y += 30
        lblCompThreshold = New Label() With {
            .Text = "Threshold (dBFS):",
            .Left = 40,
            .Top = y + 3,
            .AutoSize = True,
            .Tag = "ChannelStrip_Lbl_CompThreshold"
        }

        ' The compressor threshold range is narrower than the gate's: -40 to 0 dBFS.
        numCompThreshold = New NumericUpDown() With {
            .Left = 170,
            .Top = y,
            .Width = 80,
            .Minimum = -40,
            .Maximum = 0,
            .Increment = 1,
            .Value = -18,
            .Tag = "ChannelStrip_Num_CompThreshold"
        }

        lblCompRatio = New Label() With {
            .Text = "Ratio:",
            .Left = 270,
            .Top = y + 3,
            .AutoSize = True,
            .Tag = "ChannelStrip_Lbl_CompRatio"
        }

        ' The only fractional control, with one decimal place and 0.1 steps from 1.0 to 12.0;
        ' unlike every other numeric value it is stored without CInt, so a value such as the voice
        ' preset's 2.5 reaches My.Settings intact.
        numCompRatio = New NumericUpDown() With {
            .Left = 320,
            .Top = y,
            .Width = 80,
            .Minimum = 1D,
            .Maximum = 12D,
            .Increment = 0.1D,
            .DecimalPlaces = 1,
            .Value = 3D,
            .Tag = "ChannelStrip_Num_CompRatio"
        }

        grpMicFx.Controls.AddRange(New Control() {lblCompThreshold, numCompThreshold, lblCompRatio, numCompRatio})

        ' Compressor Attack & Release
        y += 35
        lblCompAttack = New Label() With {
            .Text = "Attack (ms):",
            .Left = 40,
            .Top = y + 3,
            .AutoSize = True,
            .Tag = "ChannelStrip_Lbl_CompAttack"
        }

        ' Attack may go down to 0 ms, as may the limiter look-ahead; every other time control has
        ' a minimum above zero.
        numCompAttack = New NumericUpDown() With {
            .Left = 130,
            .Top = y,
            .Width = 80,
            .Minimum = 0,
            .Maximum = 100,
            .Increment = 1,
            .Value = 10,
            .Tag = "ChannelStrip_Num_CompAttack"
        }

        lblCompRelease = New Label() With {
            .Text = "Release (ms):",
            .Left = 230,
            .Top = y + 3,
            .AutoSize = True,
            .Tag = "ChannelStrip_Lbl_CompRelease"
        }

        numCompRelease = New NumericUpDown() With {
            .Left = 320,
            .Top = y,
            .Width = 80,
            .Minimum = 20,
            .Maximum = 1000,
            .Increment = 10,
            .Value = 120,
            .Tag = "ChannelStrip_Num_CompRelease"
        }

        grpMicFx.Controls.AddRange(New Control() {lblCompAttack, numCompAttack, lblCompRelease, numCompRelease})

        ' Compressor Makeup Gain
        y += 35
        lblCompMakeup = New Label() With {
            .Text = "Makeup Gain (dB):",
            .Left = 40,
            .Top = y + 3,
            .AutoSize = True,
            .Tag = "ChannelStrip_Lbl_CompMakeup"
        }

        ' Makeup gain can only add level: 0 to 24 dB.
        numCompMakeup = New NumericUpDown() With {
            .Left = 170,
            .Top = y,
            .Width = 80,
            .Minimum = 0,
            .Maximum = 24,
            .Increment = 1,
            .Value = 0,
            .Tag = "ChannelStrip_Num_CompMakeup"
        }

        grpMicFx.Controls.AddRange(New Control() {lblCompMakeup, numCompMakeup})

        ' Added to the form after all its children. The mic group spans tops 10 to 490, and the
        ' master group starts at 500, leaving a 10 pixel gap.
        Me.Controls.Add(grpMicFx)

        ' Master Limiter Group
        grpMasterFx = New GroupBox() With {
            .Text = "Master Limiter",
            .Left = 10,
            .Top = 500,
            .Width = Me.ClientSize.Width - 20,
            .Height = 120,
            .Tag = "ChannelStrip_Grp_MasterLimiter"
        }

        ' Reset to 30 because row positions are relative to each GroupBox, not to the form.
        y = 30
        chkLimiterEnable = New CheckBox() With {
            .Text = "Enable Master Limiter",
            .Left = 20,
            .Top = y,
            .AutoSize = True,
            .Tag = "ChannelStrip_Chk_LimiterEnable"
        }
        grpMasterFx.Controls.Add(chkLimiterEnable)

        ' Limiter Threshold
        y += 35
        lblLimiterThreshold = New Label() With {
            .Text = "Threshold (dBFS):",
            .Left = 20,
            .Top = y + 3,
            .AutoSize = True,
            .Tag = "ChannelStrip_Lbl_LimiterThreshold"
        }

        ' Limiter threshold ranges from -12 to 0 dBFS with a default of -1; only the music preset
        ' lowers it, to -2.
        numLimiterThreshold = New NumericUpDown() With {
            .Left = 150,
            .Top = y,
            .Width = 80,
            .Minimum = -12,
            .Maximum = 0,
            .Increment = 1,
            .Value = -1,
            .Tag = "ChannelStrip_Num_LimiterThreshold"
        }

        lblLimiterLookahead = New Label() With {
            .Text = "Look-ahead (ms):",
            .Left = 250,
            .Top = y + 3,
            .AutoSize = True,
            .Tag = "ChannelStrip_Lbl_LimiterLookahead"
        }

        ' Look-ahead ranges from 0 to 10 ms with a default of 3; the stream and music presets
        ' raise it to 5.
        numLimiterLookahead = New NumericUpDown() With {
            .Left = 360,
            .Top = y,
            .Width = 80,
            .Minimum = 0,
            .Maximum = 10,
            .Increment = 1,
            .Value = 3,
            .Tag = "ChannelStrip_Num_LimiterLookahead"
        }

        grpMasterFx.Controls.AddRange(New Control() {lblLimiterThreshold, numLimiterThreshold, lblLimiterLookahead, numLimiterLookahead})

        Me.Controls.Add(grpMasterFx)

        ' Presets Button and Menu
        btnPresets = New Button() With {
            .Text = "Presets",
            .Left = 10,
            .Top = Me.ClientSize.Height - 40,
            .Width = 100,
            .Height = 30,
            .Tag = "ChannelStrip_Btn_Presets",
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        }

        btnReset = New Button() With {
            .Text = "Reset to Default",
            .Left = 120,
            .Top = Me.ClientSize.Height - 40,
            .Width = 120,
            .Height = 30,
            .Tag = "ChannelStrip_Btn_Reset",
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        }

        ' Each button sits 40 pixels above the bottom of the client area and is 30 high, leaving a
        ' 10 pixel margin; Close is placed 110 from the right edge with a width of 100, giving the
        ' same margin on the right, and its anchor keeps it against that edge.
        btnClose = New Button() With {
            .Text = "Close",
            .Left = Me.ClientSize.Width - 110,
            .Top = Me.ClientSize.Height - 40,
            .Width = 100,
            .Height = 30,
            .Tag = "ChannelStrip_Btn_Close",
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        }

        Me.Controls.AddRange(New Control() {btnPresets, btnReset, btnClose})

        ' Set up Presets Menu
        cmsPresets = New FriendlyContextMenuStrip()

        ' Each preset item keeps its localization key in Tag; OnLanguageChanged reads these keys
        ' itself because ToolStripMenuItems are not controls and do not appear in the form's
        ' Controls collection.
        Dim presetVoice As New ToolStripMenuItem("Voice Recording")
        ' Setze das Tag für später
        presetVoice.Tag = "ChannelStrip_Preset_Voice"

        Dim presetPodcast As New ToolStripMenuItem("Podcast")
        ' Setze das Tag für später
        presetPodcast.Tag = "ChannelStrip_Preset_Podcast"

        Dim presetStream As New ToolStripMenuItem("Streaming")
        ' Setze das Tag für später
        presetStream.Tag = "ChannelStrip_Preset_Stream"

        Dim presetMusic As New ToolStripMenuItem("Music/Instrument")
        ' Setze das Tag für später
        presetMusic.Tag = "ChannelStrip_Preset_Music"

        ' Add click handlers
        AddHandler presetVoice.Click, Sub() LoadPreset("Voice")
        ' Each item passes a fixed preset name; LoadPreset upper-cases it before matching, so
        ' these names only have to match regardless of case.
        AddHandler presetPodcast.Click, Sub() LoadPreset("Podcast")
        AddHandler presetStream.Click, Sub() LoadPreset("Stream")
        AddHandler presetMusic.Click, Sub() LoadPreset("Music")

        cmsPresets.Items.AddRange(New ToolStripItem() {presetVoice, presetPodcast, presetStream, presetMusic})
        ' Setting the menu as the button's ContextMenuStrip also opens it on a right-click, in
        ' addition to the left-click handler below.
        btnPresets.ContextMenuStrip = cmsPresets

        ' Button events
        AddHandler btnPresets.Click, Sub()
                                         ' Position und zeige das Kontextmenü anstelle des Dropdowns
                                         cmsPresets.Show(btnPresets, New System.Drawing.Point(0, btnPresets.Height))
                                         ' Fokus auf das erste Element setzen für Tastaturnavigation
                                         If cmsPresets.Items.Count > 0 Then
                                             ' Selecting the first item after Show lets the arrow
                                             ' keys and Enter work at once, which matters when
                                             ' Ctrl+P opens the menu from the keyboard.
                                             cmsPresets.Items(0).Select()
                                         End If
                                     End Sub
        ' Reset uses a named handler so that ProcessCmdKey can also call it for Ctrl+R.
        AddHandler btnReset.Click, AddressOf BtnReset_Click
        AddHandler btnClose.Click, Sub() Me.Close()

        ' Set close button as default and cancel
        Me.AcceptButton = btnClose
        ' Enter and Escape both close the dialog; nothing is pending at that point, because every
        ' edit has already been saved by its change handler or by SaveAllAndNotify.
        Me.CancelButton = btnClose
    End Sub

    ''' <summary>
    ''' Reapplies the Tag keys of the fifteen settings-bound controls, using the same strings
    ''' CreateControls gave them; labels, headings, groups, buttons and preset items keep only the
    ''' tags set at creation.
    ''' </summary>
    Private Sub AssignTags()
        ' Tags für Mic-Kanal-Controls
        chkMicEnable.Tag = "ChannelStrip_Chk_MicEnable"
        chkHpfEnable.Tag = "ChannelStrip_Chk_HpfEnable"
        numHpfFreq.Tag = "ChannelStrip_Num_HpfFreq"
        chkGateEnable.Tag = "ChannelStrip_Chk_GateEnable"
        numGateThreshold.Tag = "ChannelStrip_Num_GateThreshold"
        numGateRelease.Tag = "ChannelStrip_Num_GateRelease"
        chkCompEnable.Tag = "ChannelStrip_Chk_CompEnable"
        numCompThreshold.Tag = "ChannelStrip_Num_CompThreshold"
        numCompRatio.Tag = "ChannelStrip_Num_CompRatio"
        numCompAttack.Tag = "ChannelStrip_Num_CompAttack"
        numCompRelease.Tag = "ChannelStrip_Num_CompRelease"
        numCompMakeup.Tag = "ChannelStrip_Num_CompMakeup"

        ' Master Limiter Controls
        chkLimiterEnable.Tag = "ChannelStrip_Chk_LimiterEnable"
        numLimiterThreshold.Tag = "ChannelStrip_Num_LimiterThreshold"
        numLimiterLookahead.Tag = "ChannelStrip_Num_LimiterLookahead"
    End Sub

    ''' <summary>
    ''' Copies every stored setting into its control while the guard is up, so that no change
    ''' handler writes the values straight back. Each numeric value is clamped first, because
    ''' setting NumericUpDown.Value outside Minimum to Maximum throws: a stored HPF cutoff of 250
    ''' becomes Min(200, 250) = 200 and then Max(20, 200) = 200, while a stored 5 becomes Max(20, 5)
    ''' = 20.
    ''' </summary>
    Private Sub LoadFromSettings()
        BeginInit()
        Try
            ' Mic
            chkMicEnable.Checked = My.Settings.Fx_Mic_Enable
            chkHpfEnable.Checked = My.Settings.Fx_Mic_Hpf_Enable
            numHpfFreq.Value = Math.Max(numHpfFreq.Minimum, Math.Min(numHpfFreq.Maximum, CDec(My.Settings.Fx_Mic_Hpf_Hz)))

            chkGateEnable.Checked = My.Settings.Fx_Mic_Gate_Enable
            numGateThreshold.Value = Math.Max(numGateThreshold.Minimum, Math.Min(numGateThreshold.Maximum, CDec(My.Settings.Fx_Mic_Gate_ThresholdDb)))
            numGateRelease.Value = Math.Max(numGateRelease.Minimum, Math.Min(numGateRelease.Maximum, CDec(My.Settings.Fx_Mic_Gate_ReleaseMs)))

            chkCompEnable.Checked = My.Settings.Fx_Mic_Comp_Enable
            numCompThreshold.Value = Math.Max(numCompThreshold.Minimum, Math.Min(numCompThreshold.Maximum, CDec(My.Settings.Fx_Mic_Comp_ThresholdDb)))
            ' The ratio goes in without CDec, matching how its handler writes it back without
            ' CInt.
            numCompRatio.Value = Math.Max(numCompRatio.Minimum, Math.Min(numCompRatio.Maximum, My.Settings.Fx_Mic_Comp_Ratio))
            numCompAttack.Value = Math.Max(numCompAttack.Minimum, Math.Min(numCompAttack.Maximum, CDec(My.Settings.Fx_Mic_Comp_AttackMs)))
            numCompRelease.Value = Math.Max(numCompRelease.Minimum, Math.Min(numCompRelease.Maximum, CDec(My.Settings.Fx_Mic_Comp_ReleaseMs)))
            numCompMakeup.Value = Math.Max(numCompMakeup.Minimum, Math.Min(numCompMakeup.Maximum, CDec(My.Settings.Fx_Mic_Comp_MakeupDb)))

            ' Master
            chkLimiterEnable.Checked = My.Settings.Fx_Master_Limiter_Enable
            numLimiterThreshold.Value = Math.Max(numLimiterThreshold.Minimum, Math.Min(numLimiterThreshold.Maximum, CDec(My.Settings.Fx_Master_Limiter_ThresholdDb)))
            numLimiterLookahead.Value = Math.Max(numLimiterLookahead.Minimum, Math.Min(numLimiterLookahead.Maximum, CDec(My.Settings.Fx_Master_Limiter_LookAheadMs)))

            ' Called here because the mic switch handler, which normally refreshes the enabled
            ' states, is not yet wired during construction and would be suppressed by the guard
            ' anyway.
            UpdateControlsState()
        Finally
            ' Placed in Finally so the counter drops back even if a conversion or assignment above
            ' throws.
            EndInit()
        End Try
    End Sub

    ''' <summary>
    ''' The single point from which this form raises the FxLiveBus event; every save path calls it
    ''' after My.Settings.Save().
    ''' </summary>
    Private Sub NotifyFxChanged()
        FxLiveBus.RaiseFxSettingsChanged()
    End Sub

    ''' <summary>
    ''' Wires one handler for each of the fifteen settings-bound controls. Unless the guard is up,
    ''' each handler writes its single value to My.Settings, saves, and only then notifies, so the
    ''' new value is already stored when the FxLiveBus event goes out.
    ''' </summary>
    Private Sub WireSaveHandlers()
        ' Event-Handler für Checkboxen und numerische Werte
        AddHandler chkMicEnable.CheckedChanged, Sub()
                                                    ' This guard check lets bulk updates in LoadPreset
                                                    ' and BtnReset_Click save once through
                                                    ' SaveAllAndNotify instead of once per control.
                                                    If Not IsInitializing Then
                                                        My.Settings.Fx_Mic_Enable = chkMicEnable.Checked
                                                        My.Settings.Save()
                                                        NotifyFxChanged()
                                                        ' Only the mic switch changes which controls are
                                                        ' enabled, so only its handler refreshes them.
                                                        UpdateControlsState()
                                                    End If
                                                End Sub
        AddHandler chkHpfEnable.CheckedChanged, Sub()
                                                    If Not IsInitializing Then
                                                        My.Settings.Fx_Mic_Hpf_Enable = chkHpfEnable.Checked
                                                        My.Settings.Save()
                                                        NotifyFxChanged()
                                                    End If
                                                End Sub
        AddHandler numHpfFreq.ValueChanged, Sub()
                                                If Not IsInitializing Then
                                                    My.Settings.Fx_Mic_Hpf_Hz = CInt(numHpfFreq.Value)
                                                    My.Settings.Save()
                                                    NotifyFxChanged()
                                                End If
                                            End Sub
        AddHandler chkGateEnable.CheckedChanged, Sub()
                                                     If Not IsInitializing Then
                                                         My.Settings.Fx_Mic_Gate_Enable = chkGateEnable.Checked
                                                         My.Settings.Save()
                                                         NotifyFxChanged()
                                                     End If
                                                 End Sub
        AddHandler numGateThreshold.ValueChanged, Sub()
                                                      If Not IsInitializing Then
                                                          My.Settings.Fx_Mic_Gate_ThresholdDb = CInt(numGateThreshold.Value)
                                                          My.Settings.Save()
                                                          NotifyFxChanged()
                                                      End If
                                                  End Sub
        AddHandler numGateRelease.ValueChanged, Sub()
                                                    If Not IsInitializing Then
                                                        My.Settings.Fx_Mic_Gate_ReleaseMs = CInt(numGateRelease.Value)
                                                        My.Settings.Save()
                                                        NotifyFxChanged()
                                                    End If
                                                End Sub
        AddHandler chkCompEnable.CheckedChanged, Sub()
                                                     If Not IsInitializing Then
                                                         My.Settings.Fx_Mic_Comp_Enable = chkCompEnable.Checked
                                                         My.Settings.Save()
                                                         NotifyFxChanged()
                                                     End If
                                                 End Sub
        AddHandler numCompThreshold.ValueChanged, Sub()
                                                      If Not IsInitializing Then
                                                          My.Settings.Fx_Mic_Comp_ThresholdDb = CInt(numCompThreshold.Value)
                                                          My.Settings.Save()
                                                          NotifyFxChanged()
                                                      End If
                                                  End Sub
        AddHandler numCompRatio.ValueChanged, Sub()
                                                  If Not IsInitializing Then
                                                      My.Settings.Fx_Mic_Comp_Ratio = numCompRatio.Value
                                                      My.Settings.Save()
                                                      NotifyFxChanged()
                                                  End If
                                              End Sub
        AddHandler numCompAttack.ValueChanged, Sub()
                                                   If Not IsInitializing Then
                                                       My.Settings.Fx_Mic_Comp_AttackMs = CInt(numCompAttack.Value)
                                                       My.Settings.Save()
                                                       NotifyFxChanged()
                                                   End If
                                               End Sub
        AddHandler numCompRelease.ValueChanged, Sub()
                                                    If Not IsInitializing Then
                                                        My.Settings.Fx_Mic_Comp_ReleaseMs = CInt(numCompRelease.Value)
                                                        My.Settings.Save()
                                                        NotifyFxChanged()
                                                    End If
                                                End Sub
        AddHandler numCompMakeup.ValueChanged, Sub()
                                                   If Not IsInitializing Then
                                                       My.Settings.Fx_Mic_Comp_MakeupDb = CInt(numCompMakeup.Value)
                                                       My.Settings.Save()
                                                       NotifyFxChanged()
                                                   End If
                                               End Sub

        ' Master limiter
        AddHandler chkLimiterEnable.CheckedChanged, Sub()
                                                        ' The limiter handlers do not call
                                                        ' UpdateControlsState; the limiter controls stay
                                                        ' enabled whatever the mic switch says.
                                                        If Not IsInitializing Then
                                                            My.Settings.Fx_Master_Limiter_Enable = chkLimiterEnable.Checked
                                                            My.Settings.Save()
                                                            NotifyFxChanged()
                                                        End If
                                                    End Sub
        AddHandler numLimiterThreshold.ValueChanged, Sub()
                                                         If Not IsInitializing Then
                                                             My.Settings.Fx_Master_Limiter_ThresholdDb = CInt(numLimiterThreshold.Value)
                                                             My.Settings.Save()
                                                             NotifyFxChanged()
                                                         End If
                                                     End Sub
        AddHandler numLimiterLookahead.ValueChanged, Sub()
                                                         If Not IsInitializing Then
                                                             My.Settings.Fx_Master_Limiter_LookAheadMs = CInt(numLimiterLookahead.Value)
                                                             My.Settings.Save()
                                                             NotifyFxChanged()
                                                         End If
                                                     End Sub
    End Sub

    ''' <summary>
    ''' Writes every control's value to My.Settings in one pass and saves once, for use after a
    ''' guarded bulk change in which the per-control handlers were skipped. It does not check the
    ''' guard itself, so it writes even while IsInitializing is True.
    ''' </summary>
    Private Sub SaveAllAndNotify()
        My.Settings.Fx_Mic_Enable = chkMicEnable.Checked
        My.Settings.Fx_Mic_Hpf_Enable = chkHpfEnable.Checked
        My.Settings.Fx_Mic_Hpf_Hz = CInt(numHpfFreq.Value)
        My.Settings.Fx_Mic_Gate_Enable = chkGateEnable.Checked
        My.Settings.Fx_Mic_Gate_ThresholdDb = CInt(numGateThreshold.Value)
        My.Settings.Fx_Mic_Gate_ReleaseMs = CInt(numGateRelease.Value)
        My.Settings.Fx_Mic_Comp_Enable = chkCompEnable.Checked
        My.Settings.Fx_Mic_Comp_ThresholdDb = CInt(numCompThreshold.Value)
        My.Settings.Fx_Mic_Comp_Ratio = numCompRatio.Value
        My.Settings.Fx_Mic_Comp_AttackMs = CInt(numCompAttack.Value)
        My.Settings.Fx_Mic_Comp_ReleaseMs = CInt(numCompRelease.Value)
        My.Settings.Fx_Mic_Comp_MakeupDb = CInt(numCompMakeup.Value)

        My.Settings.Fx_Master_Limiter_Enable = chkLimiterEnable.Checked
        My.Settings.Fx_Master_Limiter_ThresholdDb = CInt(numLimiterThreshold.Value)
        My.Settings.Fx_Master_Limiter_LookAheadMs = CInt(numLimiterLookahead.Value)

        My.Settings.Save()
        NotifyFxChanged()
        ' The mic switch may have changed under the guard, so its enable state is applied here.
        UpdateControlsState()
    End Sub

    ''' <summary>
    ''' Only the mic switch controls availability: when it is off, all eleven mic controls are
    ''' disabled, while the HPF, gate and compressor switches never disable their own fields and the
    ''' three limiter controls are never touched. Disabled controls keep their values, and nothing
    ''' is written to My.Settings here.
    ''' </summary>
    Private Sub UpdateControlsState()
        ' Enable/disable effect controls based on enable checkboxes
        Dim processingEnabled As Boolean = chkMicEnable.Checked

        chkHpfEnable.Enabled = processingEnabled
        numHpfFreq.Enabled = processingEnabled

        chkGateEnable.Enabled = processingEnabled
        numGateThreshold.Enabled = processingEnabled
        numGateRelease.Enabled = processingEnabled

        chkCompEnable.Enabled = processingEnabled
        numCompThreshold.Enabled = processingEnabled
        numCompRatio.Enabled = processingEnabled
        numCompAttack.Enabled = processingEnabled
        numCompRelease.Enabled = processingEnabled
        numCompMakeup.Enabled = processingEnabled
    End Sub

    ''' <summary>
    ''' Applies a named preset under the guard, then saves everything once. The name is upper-cased
    ''' with the invariant culture, so "voice" and "Voice" both match; an unknown name matches no
    ''' Case, leaves the controls as they are, and still reaches SaveAllAndNotify, which rewrites
    ''' the current values and notifies.
    ''' </summary>
    Private Sub LoadPreset(presetName As String)
        BeginInit()
        Try
            Select Case presetName.ToUpperInvariant()
                Case "VOICE"
                    LoadVoicePreset()
                Case "PODCAST"
                    LoadPodcastPreset()
                Case "STREAM"
                    LoadStreamPreset()
                Case "MUSIC"
                    LoadMusicPreset()
            End Select
        Finally
            ' Both calls run in Finally, so if a preset stops partway, the values it already set
            ' are still saved and announced; the guard is lowered before the notification goes
            ' out.
            EndInit()
            SaveAllAndNotify()
        End Try
    End Sub

    ''' <summary>
    ''' Each preset sets all fifteen controls, including the mic switch, so the result does not
    ''' depend on the previous state; every value lies inside the ranges set in CreateControls,
    ''' since an out-of-range Value would throw.
    ''' </summary>
    Private Sub LoadVoicePreset()
        ' Mic
        chkMicEnable.Checked = True
        chkHpfEnable.Checked = True : numHpfFreq.Value = 80
        chkGateEnable.Checked = True : numGateThreshold.Value = -60 : numGateRelease.Value = 100
        chkCompEnable.Checked = True : numCompThreshold.Value = -20 : numCompRatio.Value = 2.5D : numCompAttack.Value = 15 : numCompRelease.Value = 150 : numCompMakeup.Value = 2

        ' Master
        chkLimiterEnable.Checked = True : numLimiterThreshold.Value = -1 : numLimiterLookahead.Value = 3
    End Sub

    Private Sub LoadPodcastPreset()
        ' Mic
        chkMicEnable.Checked = True
        chkHpfEnable.Checked = True : numHpfFreq.Value = 100
        chkGateEnable.Checked = True : numGateThreshold.Value = -55 : numGateRelease.Value = 80
        chkCompEnable.Checked = True : numCompThreshold.Value = -18 : numCompRatio.Value = 4 : numCompAttack.Value = 8 : numCompRelease.Value = 120 : numCompMakeup.Value = 4

        ' Master
        chkLimiterEnable.Checked = True : numLimiterThreshold.Value = -1 : numLimiterLookahead.Value = 3
    End Sub

    ''' <summary>
    ''' Compresses hardest of the presets, with ratio 6, 5 ms attack and 6 dB makeup, and pairs this
    ''' with the 5 ms limiter look-ahead.
    ''' </summary>
    Private Sub LoadStreamPreset()
        ' Mic
        chkMicEnable.Checked = True
        chkHpfEnable.Checked = True : numHpfFreq.Value = 90
        chkGateEnable.Checked = True : numGateThreshold.Value = -50 : numGateRelease.Value = 60
        chkCompEnable.Checked = True : numCompThreshold.Value = -16 : numCompRatio.Value = 6 : numCompAttack.Value = 5 : numCompRelease.Value = 100 : numCompMakeup.Value = 6

        ' Master
        chkLimiterEnable.Checked = True : numLimiterThreshold.Value = -1 : numLimiterLookahead.Value = 5
    End Sub

    Private Sub LoadMusicPreset()
        ' Mic
        chkMicEnable.Checked = True
        chkHpfEnable.Checked = True : numHpfFreq.Value = 40
        ' The music preset turns the gate and compressor off but still writes their values, so
        ' they start from these settings if switched back on.
        chkGateEnable.Checked = False : numGateThreshold.Value = -70 : numGateRelease.Value = 200
        chkCompEnable.Checked = False : numCompThreshold.Value = -25 : numCompRatio.Value = 2 : numCompAttack.Value = 20 : numCompRelease.Value = 200 : numCompMakeup.Value = 0

        ' Master
        chkLimiterEnable.Checked = True : numLimiterThreshold.Value = -2 : numLimiterLookahead.Value = 5
    End Sub

    ''' <summary>
    ''' Restores the starting values from CreateControls (HPF 80 Hz; gate -55 dBFS and 120 ms;
    ''' compressor -18 dBFS, ratio 3, 10 ms, 120 ms and 0 dB; limiter -1 dBFS and 3 ms) with mic
    ''' processing off, HPF and limiter on, and gate and compressor off. Like LoadPreset, it runs
    ''' under the guard and saves once in Finally; because the mic switch goes off, the
    ''' UpdateControlsState call inside SaveAllAndNotify then disables the mic controls.
    ''' </summary>
    Private Sub BtnReset_Click(sender As Object, e As EventArgs)
        ' Reset to default settings
        BeginInit()
        Try
            ' Mic
            chkMicEnable.Checked = False  ' Default: microphone processing disabled
            chkHpfEnable.Checked = True : numHpfFreq.Value = 80
            chkGateEnable.Checked = False : numGateThreshold.Value = -55 : numGateRelease.Value = 120
            chkCompEnable.Checked = False : numCompThreshold.Value = -18 : numCompRatio.Value = 3 : numCompAttack.Value = 10 : numCompRelease.Value = 120 : numCompMakeup.Value = 0

            ' Master
            chkLimiterEnable.Checked = True : numLimiterThreshold.Value = -1 : numLimiterLookahead.Value = 3
        Finally
            EndInit()
            SaveAllAndNotify()
        End Try
    End Sub

    ''' <summary>
    ''' Handles keys before the focused control does: Escape closes, Ctrl+R resets, and Ctrl+P opens
    ''' the presets menu through PerformClick, which runs the Click handler; returning True marks
    ''' the key as consumed. keyData must equal the combination exactly, so Ctrl+Shift+R falls
    ''' through to the base class.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If keyData = Keys.Escape Then
            Me.Close()
            Return True
        ElseIf keyData = (Keys.R Or Keys.Control) Then
            ' Called directly with btnReset as the sender; the handler does not read its
            ' arguments.
            BtnReset_Click(btnReset, EventArgs.Empty)
            Return True
        ElseIf keyData = (Keys.P Or Keys.Control) Then
            btnPresets.PerformClick()
            Return True
        End If

        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Removes the handler added in the constructor; AddressOf on the same method and instance
    ''' yields an equal delegate, which RemoveHandler needs to find the subscription.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        RemoveHandler LanguageManager.LanguageChanged, AddressOf HandleLanguageChanged
        MyBase.OnFormClosed(e)
    End Sub

    ''' <summary>
    ''' A parameterless bridge that forwards the LanguageManager event to the interface method; the
    ''' constructor and OnFormClosed both refer to this method, so the subscription can be removed.
    ''' </summary>
    Private Sub HandleLanguageChanged()
        OnLanguageChanged()
    End Sub

    ''' <summary>
    ''' Re-translates the form and then the preset menu items on their own, because those items sit
    ''' outside the form's Controls collection; each item's text is looked up with the key stored in
    ''' its Tag.
    ''' </summary>
    Public Sub OnLanguageChanged() Implements MiriLor.ILanguageAware.OnLanguageChanged
        Localization.ApplyToForm(Me, True)

        ' Kontextmenüs aktualisieren
        For Each item In cmsPresets.Items.OfType(Of ToolStripMenuItem)()
            ' Items without a Tag keep their current text.
            If item.Tag IsNot Nothing Then
                item.Text = Localization.T(item.Tag.ToString())
            End If
        Next

        ' Layout neu berechnen und aktualisieren
        Me.PerformLayout()
        ' Lays out and repaints after the texts change length, since the labels and check boxes
        ' are AutoSize and resize to fit their new text.
        Me.Refresh()
    End Sub

End Class
