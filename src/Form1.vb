' Helpers for the main form's device, format and bitrate combos, for screen reader announcements,
' and for the settings dialog's live preview. A nesting counter (BeginInit/EndInit, read through
' IsInitializing) lets code refill combos without the selection-change handlers saving settings or
' announcing. A format chosen in cboFormato is saved as a short token and then drives
' PopolaBitratePer, which in turn picks a bitrate. Engine log lines are matched to announcement
' keys and rate-limited per key through CanSpeak before SafeSpeak queues the speech.
' OpenSettingsDialog hands the settings form lambdas that start, stop, restart and re-gain the
' RealTimeMonitor held in rtMon, the same instance RefreshRealTimeMonitorGains adjusts.
Imports NAudio.Wave
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Runtime.InteropServices
Imports NAudio.CoreAudioApi
Imports System.Threading
Imports System.Security.Permissions
Imports System.ComponentModel
Imports Newtonsoft.Json.Linq

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1
	Inherits Form
	Implements ILanguageAware
	' =========================
	' SUPPORTI E ENUM
	' =========================

	Private scheduleTimer As System.Windows.Forms.Timer
	Private processBeepTimer As System.Threading.Timer

	' === VARIABILI PER TRAY ===
	Private notifyIcon As NotifyIcon
	Private trayMenu As ContextMenuStrip
	Private miTrayShow As ToolStripMenuItem
	Private miTraySettings As ToolStripMenuItem
	Private miTrayExit As ToolStripMenuItem

	' === MENÙ IN ALTO A DESTRA (hamburger) ===
	Private menuBtn As Button
	' ORDINE voci (dall’alto):
	Private miPrefs As ToolStripMenuItem
	Private miChannelStrip As ToolStripMenuItem
	Private previewGainsHandler As FxLiveBus.PreviewGainsChangedEventHandler
	Private miScheduler As ToolStripMenuItem
	Private miHelp As ToolStripMenuItem
	Private miAutoRecording As ToolStripMenuItem
	Private miContact As ToolStripMenuItem
	Private miAbout As ToolStripMenuItem
	Private miDonate As ToolStripMenuItem
	Private miCheckUpdates As ToolStripMenuItem
	Private miExit As ToolStripMenuItem
	' ====== Initialization helper ======

	Private ReadOnly Property IsInitializing As Boolean
		Get
			' True while any BeginInit call still lacks its matching EndInit; handlers check this
			' to ignore selection changes made by code.
			Return initDepth > 0
		End Get
	End Property

	Private Sub BeginInit()
		' A counter rather than a flag, so nested fills stack: PopolaBitratePer runs inside the
		' format handler and may itself sit inside another fill. Callers pair it with EndInit in a
		' Finally.
		initDepth += 1
	End Sub

	Private Sub EndInit()
		' Extra EndInit calls stop at zero instead of going negative.
		If initDepth > 0 Then initDepth -= 1
	End Sub

	Private shortcutManager As KeyboardShortcutManager

	Private currentSettingsForm As FormSettings

	Private components As System.ComponentModel.IContainer

	<DllImport("user32.dll", EntryPoint:="RegisterHotKey", SetLastError:=True)>
	Private Shared Function RegisterHotKey(hWnd As IntPtr, id As Integer, fsModifiers As Integer, vk As Integer) As Boolean
	End Function

	<DllImport("user32.dll", EntryPoint:="UnregisterHotKey", SetLastError:=True)>
	Private Shared Function UnregisterHotKey(hWnd As IntPtr, id As Integer) As Boolean
	End Function

	''' <summary>
	''' WM_HOTKEY identifies hotkey messages, the MOD_ flags are OR-ed into fsModifiers for
	''' RegisterHotKey (Ctrl+Shift gives &amp;H6), and the HK_ ids tell the registered hotkeys
	''' apart.
	''' </summary>
	Private Const WM_HOTKEY As Integer = &H312
	Private Const MOD_ALT As Integer = &H1
	Private Const MOD_CONTROL As Integer = &H2
	Private Const MOD_SHIFT As Integer = &H4
	Private Const MOD_NOREPEAT As Integer = &H4000
	Private Const HK_START As Integer = 1001
	Private Const HK_STOP As Integer = 1002
	Private Const HK_PAUSE As Integer = 1003
	Private Const HK_PREVIEW As Integer = 1004
	Private Const HK_SHOW_APP As Integer = 1022
	Private Const HK_GLOBAL_TEST As Integer = 1023

	Private Function CurrentVerbosity() As VerbosityLevel
		' Only "Dettagliata", in any letter case, gives the detailed level; any other value,
		' including empty or Nothing, gives Essenziale.
		Return If(String.Equals(My.Settings.Verbosity, "Dettagliata", StringComparison.OrdinalIgnoreCase), VerbosityLevel.Dettagliata, VerbosityLevel.Essenziale)
	End Function

	' ===== Conversione attenuazione dB → lineare =====
	Private Function AttenuationDbToLin(ByVal attDb As Integer) As Single
		' Negative input is clamped to 0, so the gain never exceeds 1. For example, 0 dB gives
		' 1.0, 6 dB gives 10^-0.3 ≈ 0.501, and 20 dB gives 0.1.
		Dim db As Single = Math.Max(0, attDb)             ' dB positivi (attenuazione)
		Return CSng(Math.Pow(10.0, (-db) / 20.0))           ' → gain lineare in [0..1]
	End Function

	''' <summary>
	''' Default rate-limit window, in seconds, used by CanSpeak for repeated announcements.
	''' </summary>
	Private Const DEBOUNCE_SEC As Integer = 10

	Private Sub NotifySettingsPreviewState(ByVal isActive As Boolean)
		' Nothing happens when no settings dialog is open or it has been disposed; errors from the
		' dialog are swallowed.
		If currentSettingsForm Is Nothing OrElse currentSettingsForm.IsDisposed Then Exit Sub
		Try
			currentSettingsForm.UpdatePreviewStateFromExternal(isActive)
		Catch
			' ignora errori di sincronizzazione
		End Try
	End Sub

	Private Sub RefreshRealTimeMonitorGains()
		' Only an active monitor is touched. The three source gains come from the recording
		' settings and the master is pinned at 100 percent.
		If rtMon Is Nothing OrElse Not rtMon.IsActive Then Exit Sub
		rtMon.SetMicVolumePercent(My.Settings.RecMicGainPercent)
		rtMon.SetLoopVolumePercent(My.Settings.RecLoopGainPercent)
		rtMon.SetBgVolumePercent(My.Settings.RecBgGainPercent)
		rtMon.SetMasterVolumePercent(100)
	End Sub

	Private Function GetMonitorOutputDeviceOrFallback() As MMDevice
		Try
			' The enumerator is created on first use and kept in the shared field.
			If enumerator Is Nothing Then enumerator = New MMDeviceEnumerator()
			Dim depId = My.Settings.MonitorOutputDeviceId
			' Fallback order: the saved monitor device ID, matched case-insensitively among active
			' render endpoints; then the device selected in cboOut; then the default multimedia
			' render endpoint. Any exception returns Nothing, so callers can receive Nothing.
			If Not String.IsNullOrEmpty(depId) Then
				For Each dev In enumerator.EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active)
					If String.Equals(dev.ID, depId, StringComparison.OrdinalIgnoreCase) Then Return dev
				Next
			End If
			If cboOut.SelectedItem IsNot Nothing Then Return DirectCast(cboOut.SelectedItem, DeviceItem).Device
			Return enumerator.GetDefaultAudioEndpoint(DataFlow.Render, Role.Multimedia)
		Catch
			Return Nothing
		End Try
	End Function

	' Testo localizzato (usato senza prefisso in un'altra parte di Form1)
	Private Shared Function T(key As String, ParamArray args() As Object) As String
		Return Localization.T(key, args)
	End Function

	' Sintesi vocale con screen reader
	Private Sub SafeSpeak(text As String)
		' lastAnnounce is updated even when the screen reader is off.
		lastAnnounce = text
		If My.Settings.UseSR Then
			Try
				' Speech runs on a thread-pool thread so the UI thread does not wait; the Try
				' covers only the queuing.
				ThreadPool.QueueUserWorkItem(Sub() sr.SayString(text))
			Catch
			End Try
		End If
	End Sub


	' Helper: controllo se si può inviare un annuncio
	Private Function CanSpeak(key As String, Optional seconds As Integer = DEBOUNCE_SEC) As Boolean
		' The first call for a key returns True and stamps it. Later calls inside the window
		' return False without moving the stamp, so the window counts from the last accepted
		' announcement. For example, accepted at t=0, a call at t=5 is refused and a call at t=12
		' is accepted and restamps.
		Dim nowUtc = DateTime.UtcNow
		If lastSpeak.ContainsKey(key) Then
			If (nowUtc - lastSpeak(key)).TotalSeconds < seconds Then Return False
			lastSpeak(key) = nowUtc
		Else
			lastSpeak(key) = nowUtc
		End If
		Return True
	End Function


	Private Sub HandleEngineLog(msg As String)
		' Every message is logged. Speech additionally needs the screen reader on, no suspension
		' during recording, and detailed verbosity.
		Log(msg)
		If Not My.Settings.UseSR Then Exit Sub
		If isRecordingUI AndAlso My.Settings.SuspendDuringRec Then Exit Sub

		If CurrentVerbosity() = VerbosityLevel.Essenziale Then Exit Sub

		' Mappa messaggio → chiave debounce + annuncio
		Dim announce As String = Nothing
		Dim key As String = Nothing
		' Matching is lowercase substring search for Italian engine phrases, and the first
		' matching branch wins.
		Dim low As String = msg.ToLowerInvariant()

		If low.Contains("attenzione: clip microfono") Then
			key = "clip_mic_on" : announce = Localization.T("Say_ClipMicOn")
		ElseIf low.Contains("clip microfono terminato") Then
			key = "clip_mic_off" : announce = Localization.T("Say_ClipMicOff")
		ElseIf low.Contains("attenzione: clip loopback") Then
			key = "clip_loop_on" : announce = Localization.T("Say_ClipLoopOn")
		ElseIf low.Contains("clip loopback terminato") Then
			key = "clip_loop_off" : announce = Localization.T("Say_ClipLoopOff")
		ElseIf low.Contains("silenzio prolungato microfono") Then
			key = "silence_mic_on" : announce = Localization.T("Say_SilenceMicOn")
		ElseIf low.Contains("fine silenzio microfono") Then
			key = "silence_mic_off" : announce = Localization.T("Say_SilenceMicOff")
		ElseIf low.Contains("silenzio prolungato loopback") Then
			key = "silence_loop_on" : announce = Localization.T("Say_SilenceLoopOn")
		ElseIf low.Contains("fine silenzio loopback") Then
			key = "silence_loop_off" : announce = Localization.T("Say_SilenceLoopOff")
		End If

		' Unrecognized messages leave announce empty, so nothing is spoken. Each on/off state has
		' its own key, so an "end" announcement is not held back by the matching "start".
		If Not String.IsNullOrEmpty(announce) AndAlso CanSpeak(key, DEBOUNCE_SEC) Then
			SafeSpeak(announce)
		End If
	End Sub


	Private Shared Function ExtractFormatToken(displayText As String) As String
		' Empty or Nothing defaults to WAV.
		If String.IsNullOrEmpty(displayText) Then Return "WAV"
		Dim s = displayText.Trim()
		' Usa il primo spazio e/o la prima parentesi come separatori
		Dim iSpace = s.IndexOf(" "c)
		Dim iParen = s.IndexOf("("c)
		Dim cut As Integer

		' The token is the text before the first space or opening parenthesis, whichever comes
		' first, after trimming and uppercasing. For example, "mp3 (lossy)" gives "MP3" and
		' "FLAC(x)" gives "FLAC"; text with neither separator is returned whole.
		If iSpace = -1 AndAlso iParen = -1 Then
			cut = s.Length
		ElseIf iSpace = -1 Then
			cut = iParen
		ElseIf iParen = -1 Then
			cut = iSpace
		Else
			cut = Math.Min(iSpace, iParen)
		End If

		Return s.Substring(0, cut).ToUpperInvariant()
	End Function

	' ---- Helper per la gestione delle tracce mic
	Private Sub PopulateInputModeCombo()
		If cboInputMode Is Nothing Then Return
		' Clearing and refilling the items would otherwise fire the combo's handlers as real user
		' changes.
		BeginInit()
		Try
			Dim wasStereo As Boolean = False
			Try
				' The saved mode is read before the items are cleared. A failed read counts as
				' Mono. Stereo selects index 1 and anything else selects index 0.
				wasStereo = String.Equals(My.Settings.MicInputMode, "Stereo", StringComparison.OrdinalIgnoreCase)
			Catch
				wasStereo = False
			End Try

			cboInputMode.Items.Clear()
			cboInputMode.Items.Add(Localization.T("Cbo_InputMode_Mono"))
			cboInputMode.Items.Add(Localization.T("Cbo_InputMode_Stereo"))
			cboInputMode.AccessibleName = Localization.T("Cbo_InputMode")

			If cboInputMode.Items.Count >= 2 Then
				cboInputMode.SelectedIndex = If(wasStereo, 1, 0)
			End If
		Finally
			EndInit()
		End Try
	End Sub

	Private lblMic As Label
	Private cboMic As ComboBox
	Private btnConfigMultiMic As Button
	Private lblMultiMicIndicator As Label
	Private multiMicConfig As MultiMicConfiguration
	' Un solo tooltip per l'indicatore e il bottone multi-mic, aggiornato a ogni cambio
	Private ReadOnly multiMicToolTip As New ToolTip()
	Private lblInputMode As Label
	Private cboInputMode As ComboBox
	Private lblOut As Label
	Private cboOut As ComboBox
	Private lblFormato As Label
	Private cboFormato As ComboBox
	Private lblBitrate As Label
	Private cboBitrate As ComboBox
	Private grpSalvataggio As GroupBox
	Private optUnito As RadioButton
	Private optSeparato As RadioButton
	Private lblCartella As Label
	Private txtCartella As TextBox
	Private btnSfoglia As Button
	' In un campo perché RemoveHandler stacchi lo stesso delegato aggiunto da BtnSfoglia_Click
	Private ReadOnly folderValidatedHandler As EventHandler = Sub(s, a) SaveFolderIfValid()
	Private btnRicarica As Button
	Private btnAvvia As Button
	Private btnPausa As Button
	Private btnStop As Button
	Private btnTestRec As Button
	Private testPlaybackOut As WasapiOut
	Private testPlaybackReader As WaveStream
	Private lblMicLevel As System.Windows.Forms.Label
	Private lblLoopLevel As System.Windows.Forms.Label
	Private grpRecGain As System.Windows.Forms.GroupBox
	Private lblRecMicGain As System.Windows.Forms.Label
	Private numRecMicGain As System.Windows.Forms.NumericUpDown
	Private lblRecLoopGain As System.Windows.Forms.Label
	Private numRecLoopGain As System.Windows.Forms.NumericUpDown
	Private lblRecBgGain As System.Windows.Forms.Label
	Private numRecBgGain As System.Windows.Forms.NumericUpDown
	Private enumerator As MMDeviceEnumerator
	Private rtMon As RealTimeMonitor
	Private chkMuteMic As System.Windows.Forms.CheckBox
	Private chkMuteLoop As System.Windows.Forms.CheckBox
	Private chkMuteBg As System.Windows.Forms.CheckBox
	Private formatsList As String()

	''' <summary>
	''' This fill does not call BeginInit itself, so the selection it makes reaches
	''' cboFormato_SelectedIndexChanged unless the caller has already begun initialization.
	''' </summary>
	Private Sub PopolaFormati()
		cboFormato.Items.Clear()
		For Each f In formatsList
			cboFormato.Items.Add(f)
		Next

		' ricorda il formato precedente
		Dim lastToken = (If(My.Settings.LastFormat, "")).Trim()
		' With no saved token WAV is tried. If nothing matches, the first format is selected.
		If String.IsNullOrEmpty(lastToken) Then lastToken = "WAV"
		SelezionaFormatoPerToken(lastToken)

		If cboFormato.SelectedIndex < 0 AndAlso cboFormato.Items.Count > 0 Then
			cboFormato.SelectedIndex = 0
		End If
	End Sub

	Private Sub SelezionaFormatoPerToken(token As String)
		If String.IsNullOrEmpty(token) Then Return
		Dim t = token.ToUpperInvariant()
		For i As Integer = 0 To cboFormato.Items.Count - 1
			Dim itm = cboFormato.Items(i).ToString().ToUpperInvariant()
			' This is a prefix match on uppercased text, and the first hit wins; token "MP3"
			' selects an item such as "MP3 (...)".
			If itm.StartsWith(t) Then
				cboFormato.SelectedIndex = i
				Exit For
			End If
		Next
	End Sub

	Private Sub PopolaBitratePer(formatText As String)
		BeginInit()
		Try
			Dim f = (If(formatText, "")).ToUpperInvariant()
			Dim list As Integer() = Nothing
			' The prefix checks are independent Ifs. A format that matches none leaves list
			' Nothing, which produces an enabled but empty combo with nothing selected.
			If f.StartsWith("MP3") Then list = mp3Bitrates
			If f.StartsWith("AAC") Then list = aacBitrates
			If f.StartsWith("WMA") Then list = wmaBitrates
			If f.StartsWith("OPUS") Then list = opusBitrates
			If f.StartsWith("AC3") Then list = ac3Bitrates

			cboBitrate.Items.Clear()

			' WAV and FLAC disable the bitrate controls and show the not-applicable text instead
			' of any items.
			If f.StartsWith("WAV") OrElse f.StartsWith("FLAC") Then
				cboBitrate.Enabled = False
				lblBitrate.Enabled = False
				cboBitrate.Text = Localization.T("Lbl_NotApplicable")
			Else
				cboBitrate.Enabled = True
				lblBitrate.Enabled = True
				If list IsNot Nothing Then
					For Each v In list
						cboBitrate.Items.Add(v.ToString())
					Next
				End If

				' Preferisci l'ultimo bitrate salvato
				Dim want = If(My.Settings.LastBitrate <= 0, 192, My.Settings.LastBitrate)
				Dim selected = False
				' Items are the numeric strings added above, so CInt converts them back. A saved
				' bitrate of 0 or less is treated as 192.
				For i As Integer = 0 To cboBitrate.Items.Count - 1
					If CInt(cboBitrate.Items(i)) = want Then
						cboBitrate.SelectedIndex = i
						selected = True
						Exit For
					End If
				Next

				' Fallback intelligente
				If Not selected AndAlso cboBitrate.Items.Count > 0 Then
					' When the saved value is not offered, the item nearest the per-format target
					' is chosen. For example, with items 64, 96, 160 and 256 and a target of 192,
					' the differences are 128, 96, 32 and 64, so 160 is picked. Ties keep the
					' earlier item because the comparison is strict.
					Dim target As Integer = 192
					If f.StartsWith("WMA") Then target = 160
					If f.StartsWith("OPUS") Then target = 128
					If f.StartsWith("AC3") Then target = 384

					Dim bestIdx As Integer = 0
					Dim bestDiff As Integer = Integer.MaxValue
					For i As Integer = 0 To cboBitrate.Items.Count - 1
						Dim v = CInt(cboBitrate.Items(i))
						Dim d = Math.Abs(v - target)
						If d < bestDiff Then
							bestDiff = d
							bestIdx = i
						End If
					Next
					cboBitrate.SelectedIndex = bestIdx
				End If
			End If
		Finally
			EndInit()
		End Try
	End Sub

	Private Sub cboFormato_SelectedIndexChanged(sender As Object, e As EventArgs)
		If IsInitializing Then Return
		' During recording the change is undone by restoring the last accepted index, and the user
		' is told.
		If Me.IfRecordingBlockChange() Then
			SafeSpeak(Localization.T("Say_FormatChangeBlocked"))
			cboFormato.SelectedIndex = prevFormatoIndex
			Exit Sub
		End If
		prevFormatoIndex = cboFormato.SelectedIndex
		' Only the token is saved, because SelezionaFormatoPerToken matches it as a prefix at the
		' next fill.
		Dim formatToken As String = ExtractFormatToken(cboFormato.SelectedItem.ToString())
		My.Settings.LastFormat = formatToken
		My.Settings.Save()
		' PopolaBitratePer runs under BeginInit, so its own bitrate selection does not reach
		' cboBitrate_SelectedIndexChanged and does not overwrite LastBitrate.
		PopolaBitratePer(cboFormato.SelectedItem.ToString())
		SafeSpeak(Localization.T("Say_Format", cboFormato.SelectedItem.ToString()))
	End Sub

	Private Sub cboBitrate_SelectedIndexChanged(sender As Object, e As EventArgs)
		If IsInitializing Then Exit Sub
		' A blocked bitrate change is reverted silently, unlike a blocked format change.
		If IfRecordingBlockChange() Then
			cboBitrate.SelectedIndex = prevBitrateIndex
			Exit Sub
		End If
		prevBitrateIndex = cboBitrate.SelectedIndex

		' A disabled combo (WAV or FLAC) saves nothing, so the last real bitrate is kept for the
		' next lossy format.
		If cboBitrate.SelectedItem IsNot Nothing AndAlso cboBitrate.Enabled Then
			My.Settings.LastBitrate = Integer.Parse(cboBitrate.SelectedItem.ToString())
			My.Settings.Save()
		End If
	End Sub


	'Finestra Info e Aiuto
	Private Sub ShowAboutBox()
		Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(
			System.Reflection.Assembly.GetExecutingAssembly().Location)
		' The version shown is major.minor.build from the executable's file version.
		Dim versionString As String = fvi.FileMajorPart & "." & fvi.FileMinorPart & "." & fvi.FileBuildPart
		MessageBox.Show(Me,
						Localization.T("About_Body", versionString),
						Localization.T("About_Title"),
						MessageBoxButtons.OK, MessageBoxIcon.Information)
	End Sub

	Private Sub OpenContactForm()
		Using frm As New FormContact()
			frm.ShowDialog(Me)
		End Using
		' The menu caption is localized again after the dialog closes.
		miContact.Text = Localization.T("Menu_Contact")
	End Sub

	Private Sub OpenSettingsDialog()
		Using frm As New FormSettings()
			' currentSettingsForm is set only while the modal dialog is open, so
			' NotifySettingsPreviewState can reach it.
			currentSettingsForm = frm

			' ================================================================
			'              PREVIEW AUDIO - Start/Stop/Refresh gains
			' ================================================================
			frm.StartPreviewAction = Sub()
										 ' Start does nothing if a preview is already running, and
										 ' it warns when either the microphone or the output is
										 ' not selected.
										 If rtMon Is Nothing OrElse Not rtMon.IsActive Then
											 If cboMic.SelectedItem Is Nothing OrElse cboOut.SelectedItem Is Nothing Then
												 MessageBox.Show(Me, Localization.T("Msg_SelectMicOutBeforePreview"), Localization.T("App_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
												 Exit Sub
											 End If
											 Dim sourceMic As MMDevice = DirectCast(cboMic.SelectedItem, DeviceItem).Device
											 Dim monitorOut As MMDevice = GetMonitorOutputDeviceOrFallback()

											 Dim bgPath As String = ""
											 Try
												 bgPath = My.Settings.BgFilePath
											 Catch
												 bgPath = ""
											 End Try

											 rtMon = New RealTimeMonitor()
											 ' Each start builds a new RealTimeMonitor and
											 ' replaces the instance held in rtMon.
											 rtMon.StartMonitor(sourceMic, monitorOut, bgPath, My.Settings.PreviewLatencyMs, multiMicConfig)
											 rtMon.RefreshGainsFromSettings()

											 Dim bgReady As Boolean = Not String.IsNullOrWhiteSpace(bgPath) AndAlso System.IO.File.Exists(bgPath)
											 ' The microphone starts muted only when the
											 ' background file path is set and exists. An empty
											 ' path gives bgReady False and leaves the microphone
											 ' live.
											 rtMon.SetMicMute(bgReady)

											 SafeSpeak(Localization.T("Say_PreviewOn"))
											 NotifySettingsPreviewState(True)
										 End If
									 End Sub

			frm.StopPreviewAction = Sub()
										If rtMon IsNot Nothing AndAlso rtMon.IsActive Then
											rtMon.StopMonitor()
											SafeSpeak(Localization.T("Say_PreviewOff"))
											NotifySettingsPreviewState(False)
										End If
									End Sub

			frm.RefreshPreviewGainsAction = Sub()
												If rtMon IsNot Nothing AndAlso rtMon.IsActive Then
													rtMon.RefreshGainsFromSettings()
												End If
											End Sub

			' ================================================================
			' RESTART ATOMICO PREVIEW
			' ================================================================
			frm.RestartPreviewAction = Sub()
										   ' A restart applies only to a running preview. The mute
										   ' states are read from the form's checkboxes before the
										   ' stop and reapplied to the new instance after its
										   ' gains are loaded.
										   If rtMon IsNot Nothing AndAlso rtMon.IsActive Then
											   ' Salva stato mute attuale
											   Dim micWasMuted As Boolean = chkMuteMic.Checked
											   Dim loopWasMuted As Boolean = chkMuteLoop.Checked
											   Dim bgWasMuted As Boolean = chkMuteBg.Checked

											   ' Risolvi device
											   Dim sourceMic As MMDevice = DirectCast(cboMic.SelectedItem, DeviceItem).Device
											   Dim monitorOut As MMDevice = GetMonitorOutputDeviceOrFallback()
											   Dim bgPath As String = ""
											   Try
												   bgPath = My.Settings.BgFilePath
											   Catch
												   bgPath = ""
											   End Try

											   ' Stop + Start atomico
											   rtMon.StopMonitor()

											   ' A fresh instance is created rather than restarting
											   ' the stopped one.
											   rtMon = New RealTimeMonitor()
											   rtMon.StartMonitor(sourceMic, monitorOut, bgPath, My.Settings.PreviewLatencyMs, multiMicConfig)
											   rtMon.RefreshGainsFromSettings()

											   ' Ripristina stato mute
											   Try
												   rtMon.SetMicMute(micWasMuted)
												   rtMon.SetLoopMute(loopWasMuted)
												   rtMon.SetBgMute(bgWasMuted)
											   Catch
												   ' Ignora se fallisce
											   End Try

										   End If
									   End Sub

			' The dialog speaks through the same screen reader path and debounce-free SafeSpeak.
			frm.SpeakAction = AddressOf SafeSpeak

			' Evaluated at each call, so the dialog sees whatever rtMon holds at that moment.
			frm.GetCurrentPreviewState = Function() rtMon IsNot Nothing AndAlso rtMon.IsActive

			' The dialog's preview state is aligned with any preview already running before the
			' dialog is shown.
			frm.SynchronizePreviewState()
			frm.ShowDialog(Me)
			' Cleared once the dialog closes, turning NotifySettingsPreviewState into a no-op; the
			' Using block then disposes the form.
			currentSettingsForm = Nothing
		End Using
	End Sub

End Class
