'------------------------------------------------------------------------------
' Impostazioni dell'applicazione (My.Settings), salvate da PortableSettingsProvider
' in user.config accanto all'eseguibile.
'------------------------------------------------------------------------------
Option Strict On
Option Explicit On

Namespace My

    <Global.System.Configuration.SettingsProvider(GetType(Global.MiriLor.PortableSettingsProvider))>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Private Shared addedHandler As Boolean
        Private Shared ReadOnly addedHandlerLockObject As New Object

        Private Shared Sub AutoSaveSettings(sender As Global.System.Object, e As Global.System.EventArgs)
            If My.Application.SaveMySettingsOnExit Then
                My.Settings.Save()
            End If
        End Sub

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                If Not addedHandler Then
                    SyncLock addedHandlerLockObject
                        If Not addedHandler Then
                            AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                            addedHandler = True
                        End If
                    End SyncLock
                End If
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property AnnounceHotkeyFailures() As Boolean
            Get
                Return CType(Me("AnnounceHotkeyFailures"), Boolean)
            End Get
            Set
                Me("AnnounceHotkeyFailures") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property AnnounceStartup() As Boolean
            Get
                Return CType(Me("AnnounceStartup"), Boolean)
            End Get
            Set
                Me("AnnounceStartup") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("True")>
        Public Property AutoMuteMicWithBackground() As Boolean
            Get
                Return CType(Me("AutoMuteMicWithBackground"), Boolean)
            End Get
            Set
                Me("AutoMuteMicWithBackground") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("True")>
        Public Property AutoRecDisableInSchedules() As Boolean
            Get
                Return CType(Me("AutoRecDisableInSchedules"), Boolean)
            End Get
            Set
                Me("AutoRecDisableInSchedules") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("True")>
        Public Property AutoRecEnableAnnouncements() As Boolean
            Get
                Return CType(Me("AutoRecEnableAnnouncements"), Boolean)
            End Get
            Set
                Me("AutoRecEnableAnnouncements") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("True")>
        Public Property AutoRecPlayTriggerSound() As Boolean
            Get
                Return CType(Me("AutoRecPlayTriggerSound"), Boolean)
            End Get
            Set
                Me("AutoRecPlayTriggerSound") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property AutoStartWithWindows() As Boolean
            Get
                Return CType(Me("AutoStartWithWindows"), Boolean)
            End Get
            Set
                Me("AutoStartWithWindows") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property BgLoop() As Boolean
            Get
                Return CType(Me("BgLoop"), Boolean)
            End Get
            Set
                Me("BgLoop") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property DuckingEnabled() As Boolean
            Get
                Return CType(Me("DuckingEnabled"), Boolean)
            End Get
            Set
                Me("DuckingEnabled") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("True")>
        Public Property DuckingIncludeLoopback() As Boolean
            Get
                Return CType(Me("DuckingIncludeLoopback"), Boolean)
            End Get
            Set
                Me("DuckingIncludeLoopback") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("True")>
        Public Property EnableGlobalShortcuts() As Boolean
            Get
                Return CType(Me("EnableGlobalShortcuts"), Boolean)
            End Get
            Set
                Me("EnableGlobalShortcuts") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property EnableLoopbackInMonitor() As Boolean
            Get
                Return CType(Me("EnableLoopbackInMonitor"), Boolean)
            End Get
            Set
                Me("EnableLoopbackInMonitor") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property EnableScheduleConflictWarnings() As Boolean
            Get
                Return CType(Me("EnableScheduleConflictWarnings"), Boolean)
            End Get
            Set
                Me("EnableScheduleConflictWarnings") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property EnableSounds() As Boolean
            Get
                Return CType(Me("EnableSounds"), Boolean)
            End Get
            Set
                Me("EnableSounds") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property FadeInEnabled() As Boolean
            Get
                Return CType(Me("FadeInEnabled"), Boolean)
            End Get
            Set
                Me("FadeInEnabled") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property FadeOutEnabled() As Boolean
            Get
                Return CType(Me("FadeOutEnabled"), Boolean)
            End Get
            Set
                Me("FadeOutEnabled") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property FadeOutSoftStop() As Boolean
            Get
                Return CType(Me("FadeOutSoftStop"), Boolean)
            End Get
            Set
                Me("FadeOutSoftStop") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property Fx_Mic_Enable() As Boolean
            Get
                Return CType(Me("Fx_Mic_Enable"), Boolean)
            End Get
            Set
                Me("Fx_Mic_Enable") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("True")>
        Public Property Fx_Mic_Hpf_Enable() As Boolean
            Get
                Return CType(Me("Fx_Mic_Hpf_Enable"), Boolean)
            End Get
            Set
                Me("Fx_Mic_Hpf_Enable") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property Fx_Mic_Gate_Enable() As Boolean
            Get
                Return CType(Me("Fx_Mic_Gate_Enable"), Boolean)
            End Get
            Set
                Me("Fx_Mic_Gate_Enable") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property Fx_Mic_Comp_Enable() As Boolean
            Get
                Return CType(Me("Fx_Mic_Comp_Enable"), Boolean)
            End Get
            Set
                Me("Fx_Mic_Comp_Enable") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("True")>
        Public Property Fx_Master_Limiter_Enable() As Boolean
            Get
                Return CType(Me("Fx_Master_Limiter_Enable"), Boolean)
            End Get
            Set
                Me("Fx_Master_Limiter_Enable") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property MinimizeToTrayOnClose() As Boolean
            Get
                Return CType(Me("MinimizeToTrayOnClose"), Boolean)
            End Get
            Set
                Me("MinimizeToTrayOnClose") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property MonitorSafetyMode() As Boolean
            Get
                Return CType(Me("MonitorSafetyMode"), Boolean)
            End Get
            Set
                Me("MonitorSafetyMode") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property MultiMicEnabled() As Boolean
            Get
                Return CType(Me("MultiMicEnabled"), Boolean)
            End Get
            Set
                Me("MultiMicEnabled") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property MuteBgDefault() As Boolean
            Get
                Return CType(Me("MuteBgDefault"), Boolean)
            End Get
            Set
                Me("MuteBgDefault") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property MuteLoopDefault() As Boolean
            Get
                Return CType(Me("MuteLoopDefault"), Boolean)
            End Get
            Set
                Me("MuteLoopDefault") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property MuteMicDefault() As Boolean
            Get
                Return CType(Me("MuteMicDefault"), Boolean)
            End Get
            Set
                Me("MuteMicDefault") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property OpenFolderAfterExport() As Boolean
            Get
                Return CType(Me("OpenFolderAfterExport"), Boolean)
            End Get
            Set
                Me("OpenFolderAfterExport") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property PlayChimeOnExport() As Boolean
            Get
                Return CType(Me("PlayChimeOnExport"), Boolean)
            End Get
            Set
                Me("PlayChimeOnExport") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property PreviewUseRecGains() As Boolean
            Get
                Return CType(Me("PreviewUseRecGains"), Boolean)
            End Get
            Set
                Me("PreviewUseRecGains") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property RememberBgFilePath() As Boolean
            Get
                Return CType(Me("RememberBgFilePath"), Boolean)
            End Get
            Set
                Me("RememberBgFilePath") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property StartInTrayOnManualStartup() As Boolean
            Get
                Return CType(Me("StartInTrayOnManualStartup"), Boolean)
            End Get
            Set
                Me("StartInTrayOnManualStartup") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property StartInTrayOnWindowsStartup() As Boolean
            Get
                Return CType(Me("StartInTrayOnWindowsStartup"), Boolean)
            End Get
            Set
                Me("StartInTrayOnWindowsStartup") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property SuspendDuringRec() As Boolean
            Get
                Return CType(Me("SuspendDuringRec"), Boolean)
            End Get
            Set
                Me("SuspendDuringRec") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")>
        Public Property UseSR() As Boolean
            Get
                Return CType(Me("UseSR"), Boolean)
            End Get
            Set
                Me("UseSR") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("10")>
        Public Property AutoRecInactivityTimeoutMin() As Integer
            Get
                Return CType(Me("AutoRecInactivityTimeoutMin"), Integer)
            End Get
            Set
                Me("AutoRecInactivityTimeoutMin") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("500")>
        Public Property AutoRecPreRollMs() As Integer
            Get
                Return CType(Me("AutoRecPreRollMs"), Integer)
            End Get
            Set
                Me("AutoRecPreRollMs") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("2000")>
        Public Property AutoRecStopDelayMs() As Integer
            Get
                Return CType(Me("AutoRecStopDelayMs"), Integer)
            End Get
            Set
                Me("AutoRecStopDelayMs") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("0")>
        Public Property BgOffsetMs() As Integer
            Get
                Return CType(Me("BgOffsetMs"), Integer)
            End Get
            Set
                Me("BgOffsetMs") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("50")>
        Public Property DuckingAttackMs() As Integer
            Get
                Return CType(Me("DuckingAttackMs"), Integer)
            End Get
            Set
                Me("DuckingAttackMs") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("-12")>
        Public Property DuckingAttenuationDb() As Integer
            Get
                Return CType(Me("DuckingAttenuationDb"), Integer)
            End Get
            Set
                Me("DuckingAttenuationDb") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("300")>
        Public Property DuckingReleaseMs() As Integer
            Get
                Return CType(Me("DuckingReleaseMs"), Integer)
            End Get
            Set
                Me("DuckingReleaseMs") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("-30")>
        Public Property DuckingThresholdDb() As Integer
            Get
                Return CType(Me("DuckingThresholdDb"), Integer)
            End Get
            Set
                Me("DuckingThresholdDb") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("0")>
        Public Property FadeInMs() As Integer
            Get
                Return CType(Me("FadeInMs"), Integer)
            End Get
            Set
                Me("FadeInMs") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("0")>
        Public Property FadeOutMs() As Integer
            Get
                Return CType(Me("FadeOutMs"), Integer)
            End Get
            Set
                Me("FadeOutMs") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("80")>
        Public Property Fx_Mic_Hpf_Hz() As Integer
            Get
                Return CType(Me("Fx_Mic_Hpf_Hz"), Integer)
            End Get
            Set
                Me("Fx_Mic_Hpf_Hz") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("-55")>
        Public Property Fx_Mic_Gate_ThresholdDb() As Integer
            Get
                Return CType(Me("Fx_Mic_Gate_ThresholdDb"), Integer)
            End Get
            Set
                Me("Fx_Mic_Gate_ThresholdDb") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("120")>
        Public Property Fx_Mic_Gate_ReleaseMs() As Integer
            Get
                Return CType(Me("Fx_Mic_Gate_ReleaseMs"), Integer)
            End Get
            Set
                Me("Fx_Mic_Gate_ReleaseMs") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("-18")>
        Public Property Fx_Mic_Comp_ThresholdDb() As Integer
            Get
                Return CType(Me("Fx_Mic_Comp_ThresholdDb"), Integer)
            End Get
            Set
                Me("Fx_Mic_Comp_ThresholdDb") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("10")>
        Public Property Fx_Mic_Comp_AttackMs() As Integer
            Get
                Return CType(Me("Fx_Mic_Comp_AttackMs"), Integer)
            End Get
            Set
                Me("Fx_Mic_Comp_AttackMs") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("120")>
        Public Property Fx_Mic_Comp_ReleaseMs() As Integer
            Get
                Return CType(Me("Fx_Mic_Comp_ReleaseMs"), Integer)
            End Get
            Set
                Me("Fx_Mic_Comp_ReleaseMs") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("0")>
        Public Property Fx_Mic_Comp_MakeupDb() As Integer
            Get
                Return CType(Me("Fx_Mic_Comp_MakeupDb"), Integer)
            End Get
            Set
                Me("Fx_Mic_Comp_MakeupDb") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("-1")>
        Public Property Fx_Master_Limiter_ThresholdDb() As Integer
            Get
                Return CType(Me("Fx_Master_Limiter_ThresholdDb"), Integer)
            End Get
            Set
                Me("Fx_Master_Limiter_ThresholdDb") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("3")>
        Public Property Fx_Master_Limiter_LookAheadMs() As Integer
            Get
                Return CType(Me("Fx_Master_Limiter_LookAheadMs"), Integer)
            End Get
            Set
                Me("Fx_Master_Limiter_LookAheadMs") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("192")>
        Public Property LastBitrate() As Integer
            Get
                Return CType(Me("LastBitrate"), Integer)
            End Get
            Set
                Me("LastBitrate") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("0")>
        Public Property MonitorAutoAttenuationDb() As Integer
            Get
                Return CType(Me("MonitorAutoAttenuationDb"), Integer)
            End Get
            Set
                Me("MonitorAutoAttenuationDb") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("100")>
        Public Property MonitorBgGainPercent() As Integer
            Get
                Return CType(Me("MonitorBgGainPercent"), Integer)
            End Get
            Set
                Me("MonitorBgGainPercent") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("100")>
        Public Property MonitorMicGainPercent() As Integer
            Get
                Return CType(Me("MonitorMicGainPercent"), Integer)
            End Get
            Set
                Me("MonitorMicGainPercent") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("100")>
        Public Property PreviewBgGainPercent() As Integer
            Get
                Return CType(Me("PreviewBgGainPercent"), Integer)
            End Get
            Set
                Me("PreviewBgGainPercent") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("50")>
        Public Property PreviewLatencyMs() As Integer
            Get
                Return CType(Me("PreviewLatencyMs"), Integer)
            End Get
            Set
                Me("PreviewLatencyMs") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("100")>
        Public Property RecBgGainPercent() As Integer
            Get
                Return CType(Me("RecBgGainPercent"), Integer)
            End Get
            Set
                Me("RecBgGainPercent") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("100")>
        Public Property RecLoopGainPercent() As Integer
            Get
                Return CType(Me("RecLoopGainPercent"), Integer)
            End Get
            Set
                Me("RecLoopGainPercent") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("100")>
        Public Property RecMicGainPercent() As Integer
            Get
                Return CType(Me("RecMicGainPercent"), Integer)
            End Get
            Set
                Me("RecMicGainPercent") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("-40")>
        Public Property AutoRecStartThresholdDb() As Single
            Get
                Return CType(Me("AutoRecStartThresholdDb"), Single)
            End Get
            Set
                Me("AutoRecStartThresholdDb") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("-50")>
        Public Property AutoRecStopThresholdDb() As Single
            Get
                Return CType(Me("AutoRecStopThresholdDb"), Single)
            End Get
            Set
                Me("AutoRecStopThresholdDb") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("3")>
        Public Property Fx_Mic_Comp_Ratio() As Decimal
            Get
                Return CType(Me("Fx_Mic_Comp_Ratio"), Decimal)
            End Get
            Set
                Me("Fx_Mic_Comp_Ratio") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("Disabled")>
        Public Property AutoRecMode() As String
            Get
                Return CType(Me("AutoRecMode"), String)
            End Get
            Set
                Me("AutoRecMode") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("Manual")>
        Public Property AutoRecStartBehavior() As String
            Get
                Return CType(Me("AutoRecStartBehavior"), String)
            End Get
            Set
                Me("AutoRecStartBehavior") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("Mic")>
        Public Property AutoRecTriggerSource() As String
            Get
                Return CType(Me("AutoRecTriggerSource"), String)
            End Get
            Set
                Me("AutoRecTriggerSource") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property BgFilePath() As String
            Get
                Return CType(Me("BgFilePath"), String)
            End Get
            Set
                Me("BgFilePath") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property CustomKeyboardShortcuts() As String
            Get
                Return CType(Me("CustomKeyboardShortcuts"), String)
            End Get
            Set
                Me("CustomKeyboardShortcuts") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property DonateUrl() As String
            Get
                Return CType(Me("DonateUrl"), String)
            End Get
            Set
                Me("DonateUrl") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property FileNamePattern() As String
            Get
                Return CType(Me("FileNamePattern"), String)
            End Get
            Set
                Me("FileNamePattern") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property FileNamingCustomValues() As String
            Get
                Return CType(Me("FileNamingCustomValues"), String)
            End Get
            Set
                Me("FileNamingCustomValues") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property FileNamingPattern() As String
            Get
                Return CType(Me("FileNamingPattern"), String)
            End Get
            Set
                Me("FileNamingPattern") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property LastFolder() As String
            Get
                Return CType(Me("LastFolder"), String)
            End Get
            Set
                Me("LastFolder") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("WAV")>
        Public Property LastFormat() As String
            Get
                Return CType(Me("LastFormat"), String)
            End Get
            Set
                Me("LastFormat") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property LastMicId() As String
            Get
                Return CType(Me("LastMicId"), String)
            End Get
            Set
                Me("LastMicId") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("Merged")>
        Public Property LastMode() As String
            Get
                Return CType(Me("LastMode"), String)
            End Get
            Set
                Me("LastMode") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property LastOutId() As String
            Get
                Return CType(Me("LastOutId"), String)
            End Get
            Set
                Me("LastOutId") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property LatestReleaseUrl() As String
            Get
                Return CType(Me("LatestReleaseUrl"), String)
            End Get
            Set
                Me("LatestReleaseUrl") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("Mono")>
        Public Property MicInputMode() As String
            Get
                Return CType(Me("MicInputMode"), String)
            End Get
            Set
                Me("MicInputMode") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property MonitorOutputDeviceId() As String
            Get
                Return CType(Me("MonitorOutputDeviceId"), String)
            End Get
            Set
                Me("MonitorOutputDeviceId") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property SkippedSchedules() As String
            Get
                Return CType(Me("SkippedSchedules"), String)
            End Get
            Set
                Me("SkippedSchedules") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property UILanguage() As String
            Get
                Return CType(Me("UILanguage"), String)
            End Get
            Set
                Me("UILanguage") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("Essenziale")>
        Public Property Verbosity() As String
            Get
                Return CType(Me("Verbosity"), String)
            End Get
            Set
                Me("Verbosity") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property Schedule1() As String
            Get
                Return CType(Me("Schedule1"), String)
            End Get
            Set
                Me("Schedule1") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property Schedule2() As String
            Get
                Return CType(Me("Schedule2"), String)
            End Get
            Set
                Me("Schedule2") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property Schedule3() As String
            Get
                Return CType(Me("Schedule3"), String)
            End Get
            Set
                Me("Schedule3") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property Schedule4() As String
            Get
                Return CType(Me("Schedule4"), String)
            End Get
            Set
                Me("Schedule4") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property Schedule5() As String
            Get
                Return CType(Me("Schedule5"), String)
            End Get
            Set
                Me("Schedule5") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property Schedule6() As String
            Get
                Return CType(Me("Schedule6"), String)
            End Get
            Set
                Me("Schedule6") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property Schedule7() As String
            Get
                Return CType(Me("Schedule7"), String)
            End Get
            Set
                Me("Schedule7") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property Schedule8() As String
            Get
                Return CType(Me("Schedule8"), String)
            End Get
            Set
                Me("Schedule8") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property Schedule9() As String
            Get
                Return CType(Me("Schedule9"), String)
            End Get
            Set
                Me("Schedule9") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property Schedule10() As String
            Get
                Return CType(Me("Schedule10"), String)
            End Get
            Set
                Me("Schedule10") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property MultiMicConfig1() As String
            Get
                Return CType(Me("MultiMicConfig1"), String)
            End Get
            Set
                Me("MultiMicConfig1") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property MultiMicConfig2() As String
            Get
                Return CType(Me("MultiMicConfig2"), String)
            End Get
            Set
                Me("MultiMicConfig2") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property MultiMicConfig3() As String
            Get
                Return CType(Me("MultiMicConfig3"), String)
            End Get
            Set
                Me("MultiMicConfig3") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property MultiMicConfig4() As String
            Get
                Return CType(Me("MultiMicConfig4"), String)
            End Get
            Set
                Me("MultiMicConfig4") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("")>
        Public Property MultiMicConfig5() As String
            Get
                Return CType(Me("MultiMicConfig5"), String)
            End Get
            Set
                Me("MultiMicConfig5") = Value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.MiriLor.My.MySettings
            Get
                Return Global.MiriLor.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
