' Keeps one shared list of keyboard shortcut definitions, seeded with fixed defaults, and lets
' callers look entries up, find key clashes, reset bindings and store changed bindings as XML in
' application settings. Entries are also registered with Windows as system-wide hotkeys through
' RegisterHotKey, against a window handle the caller supplies, with GetHotkeyId mapping each
' global action to the integer ID Windows reports back. Callers are expected to go through
' Instance, optionally LoadFromSettings, then SetWindowHandle before RegisterGlobalHotkeys.
' Registration reads each binding at the time it runs, so an edited binding reaches Windows only
' after unregistering and registering again.
Imports System.Runtime.InteropServices
Imports System.Xml

Public Class KeyboardShortcutManager
    ' DLL imports for global hotkeys
    <DllImport("user32.dll", EntryPoint:="RegisterHotKey", SetLastError:=True)>
    Private Shared Function RegisterHotKey(ByVal hWnd As IntPtr, ByVal id As Integer, ByVal fsModifiers As Integer, ByVal vk As Integer) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="UnregisterHotKey", SetLastError:=True)>
    Private Shared Function UnregisterHotKey(ByVal hWnd As IntPtr, ByVal id As Integer) As Boolean
    End Function

    ' Constants for modifiers (matching Windows API)
    Private Const MOD_ALT As Integer = &H1
    ''' <summary>
    ''' Win32 modifier bits as RegisterHotKey expects them; they differ from the Windows Forms Keys
    ''' modifier flags, which is why ConvertKeysToModifiers exists.
    ''' </summary>
    Private Const MOD_CONTROL As Integer = &H2
    Private Const MOD_SHIFT As Integer = &H4
    ''' <summary>
    ''' Passed with every registration so that holding the combination down does not send repeated
    ''' hotkey messages.
    ''' </summary>
    Private Const MOD_NOREPEAT As Integer = &H4000
    Private Const MOD_WIN As Integer = &H8

    ' Private fields
    Private shortcuts As List(Of KeyboardShortcut)
    Private windowHandle As IntPtr
    ''' <summary>
    ''' Created lazily by Instance on first access and kept for the life of the process, so every
    ''' caller shares the same list and window handle.
    ''' </summary>
    Private Shared _instance As KeyboardShortcutManager

    ' Singleton instance
    Public Shared ReadOnly Property Instance As KeyboardShortcutManager
        Get
            If _instance Is Nothing Then
                _instance = New KeyboardShortcutManager()
            End If
            Return _instance
        End Get
    End Property

    ' Private constructor
    Private Sub New()
        ' The list is filled with defaults at construction, so lookups work before
        ' LoadFromSettings is ever called.
        shortcuts = New List(Of KeyboardShortcut)()
        InitializeDefaultShortcuts()
    End Sub

    ' Initialize all default shortcuts from existing application
    Private Sub InitializeDefaultShortcuts()
        ' Entry order matters because GetShortcut and FindActionUsingKeyCombination return the
        ' first match; the global entries differ from the local ones only by the added LWin and
        ' Alt modifiers, so Ctrl+R and Ctrl+Alt+Win+R do not clash.
        shortcuts.Clear()

        ' Recording Controls (Ctrl+letter - NOT customizable)
        shortcuts.Add(New KeyboardShortcut("StartRecording", "Shortcut_StartRecording", "Recording", Keys.Control, Keys.R, False, True))
        shortcuts.Add(New KeyboardShortcut("StopRecording", "Shortcut_StopRecording", "Recording", Keys.Control, Keys.S, False, True))
        shortcuts.Add(New KeyboardShortcut("PauseResume", "Shortcut_PauseResume", "Recording", Keys.Control, Keys.P, False, True))
        shortcuts.Add(New KeyboardShortcut("TestRecording", "Shortcut_TestRecording", "Recording", Keys.Control, Keys.T, False, True))
        shortcuts.Add(New KeyboardShortcut("TogglePreview", "Shortcut_TogglePreview", "Preview", Keys.Control, Keys.U, False, True))
        shortcuts.Add(New KeyboardShortcut("BackgroundFile", "Shortcut_BackgroundFile", "Preview", Keys.Control, Keys.B, False, True))

        ' Audio Controls (Ctrl+number, F-keys - NOT customizable)
        shortcuts.Add(New KeyboardShortcut("MuteMic", "Shortcut_MuteMic", "Audio", Keys.Control, Keys.D1, False, True))
        shortcuts.Add(New KeyboardShortcut("MuteLoop", "Shortcut_MuteLoop", "Audio", Keys.Control, Keys.D2, False, True))
        shortcuts.Add(New KeyboardShortcut("MuteBg", "Shortcut_MuteBg", "Audio", Keys.Control, Keys.D3, False, True))
        shortcuts.Add(New KeyboardShortcut("MicGainUp", "Shortcut_MicGainUp", "Audio", Keys.None, Keys.F6, False, True))
        shortcuts.Add(New KeyboardShortcut("MicGainDown", "Shortcut_MicGainDown", "Audio", Keys.None, Keys.F5, False, True))
        shortcuts.Add(New KeyboardShortcut("LoopGainUp", "Shortcut_LoopGainUp", "Audio", Keys.None, Keys.F8, False, True))
        shortcuts.Add(New KeyboardShortcut("LoopGainDown", "Shortcut_LoopGainDown", "Audio", Keys.None, Keys.F7, False, True))
        shortcuts.Add(New KeyboardShortcut("BgGainUp", "Shortcut_BgGainUp", "Audio", Keys.None, Keys.F10, False, True))
        shortcuts.Add(New KeyboardShortcut("BgGainDown", "Shortcut_BgGainDown", "Audio", Keys.None, Keys.F9, False, True))
        shortcuts.Add(New KeyboardShortcut("AnnounceMicLevel", "Shortcut_AnnounceMicLevel", "Audio", Keys.Control, Keys.L, False, True))

        ' Navigation and Interface (Ctrl+letter, Ctrl+Shift+letter - NOT customizable)
        shortcuts.Add(New KeyboardShortcut("OpenSettings", "Shortcut_OpenSettings", "Interface", Keys.Control, Keys.Oemcomma, False, True))
        shortcuts.Add(New KeyboardShortcut("OpenChannelStrip", "Shortcut_OpenChannelStrip", "Interface", Keys.Control, Keys.E, False, True))
        shortcuts.Add(New KeyboardShortcut("OpenMenu", "Shortcut_OpenMenu", "Interface", Keys.Control, Keys.M, False, True))
        shortcuts.Add(New KeyboardShortcut("OpenDestination", "Shortcut_OpenDestination", "Interface", Keys.Control, Keys.O, False, True))
        shortcuts.Add(New KeyboardShortcut("ReloadDevices", "Shortcut_ReloadDevices", "Interface", Keys.Control, Keys.D, False, True))

        ' Interface Features (Ctrl+Shift+letter - NOT customizable)
        shortcuts.Add(New KeyboardShortcut("ToggleSaveMode", "Shortcut_ToggleSaveMode", "Interface", Keys.Control Or Keys.Shift, Keys.G, False, True))
        shortcuts.Add(New KeyboardShortcut("CycleFormat", "Shortcut_CycleFormat", "Interface", Keys.Control Or Keys.Shift, Keys.F, False, True))
        shortcuts.Add(New KeyboardShortcut("ToggleAnnouncements", "Shortcut_ToggleAnnouncements", "Interface", Keys.Control Or Keys.Shift, Keys.M, False, True))
        shortcuts.Add(New KeyboardShortcut("RepeatAnnouncement", "Shortcut_RepeatAnnouncement", "Interface", Keys.Control Or Keys.Shift, Keys.V, False, True))
        shortcuts.Add(New KeyboardShortcut("StatusReport", "Shortcut_StatusReport", "Interface", Keys.Control, Keys.I, False, True))

        ' System (Function keys + Ctrl - NOT customizable) 
        shortcuts.Add(New KeyboardShortcut("ShowHelp", "Shortcut_ShowHelp", "System", Keys.None, Keys.F1, False, True))
        shortcuts.Add(New KeyboardShortcut("ExitApp", "Shortcut_ExitApp", "System", Keys.Control, Keys.Q, False, True))
        shortcuts.Add(New KeyboardShortcut("ExitAppAlt", "Shortcut_ExitAppAlt", "System", Keys.Alt, Keys.F4, False, False))

        ' Global shortcuts - Ctrl+Alt+Windows prefix for all global shortcuts (CUSTOMIZABLE)
        ' Basic Controls
        shortcuts.Add(New KeyboardShortcut("GlobalShowApp", "Shortcut_GlobalShowApp", "Global", Keys.LWin Or Keys.Control Or Keys.Alt, Keys.H, True, True))
        shortcuts.Add(New KeyboardShortcut("GlobalStart", "Shortcut_GlobalStart", "Global", Keys.LWin Or Keys.Control Or Keys.Alt, Keys.R, True, True))
        shortcuts.Add(New KeyboardShortcut("GlobalStop", "Shortcut_GlobalStop", "Global", Keys.LWin Or Keys.Control Or Keys.Alt, Keys.S, True, True))
        shortcuts.Add(New KeyboardShortcut("GlobalPause", "Shortcut_GlobalPause", "Global", Keys.LWin Or Keys.Control Or Keys.Alt, Keys.P, True, True))
        shortcuts.Add(New KeyboardShortcut("GlobalTestRecording", "Shortcut_GlobalTestRecording", "Global", Keys.LWin Or Keys.Control Or Keys.Alt, Keys.T, True, True))
        shortcuts.Add(New KeyboardShortcut("GlobalPreview", "Shortcut_GlobalPreview", "Global", Keys.LWin Or Keys.Control Or Keys.Alt, Keys.U, True, True))
        shortcuts.Add(New KeyboardShortcut("GlobalStatusReport", "Shortcut_GlobalStatusReport", "Global", Keys.LWin Or Keys.Control Or Keys.Alt, Keys.I, True, True))
        shortcuts.Add(New KeyboardShortcut("GlobalAnnounceMicLevel", "Shortcut_GlobalAnnounceMicLevel", "Global", Keys.LWin Or Keys.Control Or Keys.Alt, Keys.L, True, True))
        shortcuts.Add(New KeyboardShortcut("GlobalBackgroundFile", "Shortcut_GlobalBackgroundFile", "Global", Keys.LWin Or Keys.Control Or Keys.Alt, Keys.B, True, True))

        ' Audio Controls
        shortcuts.Add(New KeyboardShortcut("GlobalMuteMic", "Shortcut_GlobalMuteMic", "Global", Keys.LWin Or Keys.Control Or Keys.Alt, Keys.D1, True, True))
        shortcuts.Add(New KeyboardShortcut("GlobalMuteLoop", "Shortcut_GlobalMuteLoop", "Global", Keys.LWin Or Keys.Control Or Keys.Alt, Keys.D2, True, True))
        shortcuts.Add(New KeyboardShortcut("GlobalMuteBg", "Shortcut_GlobalMuteBg", "Global", Keys.LWin Or Keys.Control Or Keys.Alt, Keys.D3, True, True))

        ' Navigation and Interface
        shortcuts.Add(New KeyboardShortcut("GlobalOpenSettings", "Shortcut_GlobalOpenSettings", "Global", Keys.LWin Or Keys.Control Or Keys.Alt, Keys.Oemcomma, True, True))
        shortcuts.Add(New KeyboardShortcut("GlobalOpenChannelStrip", "Shortcut_GlobalOpenChannelStrip", "Global", Keys.LWin Or Keys.Control Or Keys.Alt, Keys.E, True, True))
        shortcuts.Add(New KeyboardShortcut("GlobalOpenMenu", "Shortcut_GlobalOpenMenu", "Global", Keys.LWin Or Keys.Control Or Keys.Alt, Keys.M, True, True))
        shortcuts.Add(New KeyboardShortcut("GlobalOpenDestination", "Shortcut_GlobalOpenDestination", "Global", Keys.LWin Or Keys.Control Or Keys.Alt, Keys.O, True, True))
        shortcuts.Add(New KeyboardShortcut("GlobalReloadDevices", "Shortcut_GlobalReloadDevices", "Global", Keys.LWin Or Keys.Control Or Keys.Alt, Keys.D, True, True))

        ' Interface Features
        shortcuts.Add(New KeyboardShortcut("GlobalToggleSaveMode", "Shortcut_GlobalToggleSaveMode", "Global", Keys.LWin Or Keys.Control Or Keys.Alt, Keys.G, True, True))
        shortcuts.Add(New KeyboardShortcut("GlobalCycleFormat", "Shortcut_GlobalCycleFormat", "Global", Keys.LWin Or Keys.Control Or Keys.Alt, Keys.F, True, True))
        shortcuts.Add(New KeyboardShortcut("GlobalToggleAnnouncements", "Shortcut_GlobalToggleAnnouncements", "Global", Keys.LWin Or Keys.Control Or Keys.Alt, Keys.V, True, True))
        shortcuts.Add(New KeyboardShortcut("GlobalRepeatAnnouncement", "Shortcut_GlobalRepeatAnnouncement", "Global", Keys.LWin Or Keys.Control Or Keys.Alt, Keys.N, True, True))
        shortcuts.Add(New KeyboardShortcut("GlobalShowHelp", "Shortcut_GlobalShowHelp", "Global", Keys.LWin Or Keys.Control Or Keys.Alt, Keys.F1, True, True))

        ' System
        shortcuts.Add(New KeyboardShortcut("GlobalExitApp", "Shortcut_GlobalExitApp", "Global", Keys.LWin Or Keys.Control Or Keys.Alt, Keys.Q, True, True))
        shortcuts.Add(New KeyboardShortcut("GlobalExitAppAlt", "Shortcut_GlobalExitAppAlt", "Global", Keys.LWin Or Keys.Control Or Keys.Alt, Keys.F4, True, True))
    End Sub

    ' Load custom shortcuts from application settings
    Public Sub LoadFromSettings()
        Try
            Dim customShortcuts = My.Settings.CustomKeyboardShortcuts
            ' A missing or empty setting leaves the defaults untouched; a saved document with no
            ' Shortcut elements is non-empty, parses, and changes nothing.
            If Not String.IsNullOrEmpty(customShortcuts) Then
                Dim xmlDoc As New XmlDocument()
                xmlDoc.LoadXml(customShortcuts)

                ' Load custom shortcut definitions
                For Each shortcutNode As XmlNode In xmlDoc.SelectNodes("//Shortcut")
                    Dim actionId = shortcutNode.Attributes("ActionId")?.Value
                    Dim modifiers = shortcutNode.Attributes("Modifiers")?.Value
                    Dim key = shortcutNode.Attributes("Key")?.Value

                    ' Elements lacking any of the three attributes are skipped, since the
                    ' null-conditional access yields Nothing for an absent attribute.
                    If Not String.IsNullOrEmpty(actionId) AndAlso Not String.IsNullOrEmpty(modifiers) AndAlso Not String.IsNullOrEmpty(key) Then
                        Dim shortcut = GetShortcut(actionId)
                        ' Unknown action IDs and entries that are not customizable are ignored, so
                        ' stored XML cannot rebind the fixed shortcuts.
                        If shortcut IsNot Nothing AndAlso shortcut.IsCustomizable Then
                            ' Values are the integer forms written by SaveToSettings, for example
                            ' "196608" for Control Or Shift (&H20000 Or &H10000); a non-numeric
                            ' value throws, leaving earlier elements applied and the rest skipped
                            ' by the catch.
                            shortcut.CurrentModifiers = CType(Integer.Parse(modifiers), Keys)
                            shortcut.CurrentKey = CType(Integer.Parse(key), Keys)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' If loading fails, use defaults
            ' Silently continue with defaults
        End Try
    End Sub

    ' Save custom shortcuts to application settings
    Public Sub SaveToSettings()
        Try
            Dim xmlDoc As New XmlDocument()
            ' The root element is always written, so saving with nothing modified still produces a
            ' non-empty string that LoadFromSettings accepts.
            Dim root As XmlElement = xmlDoc.CreateElement("CustomShortcuts")
            xmlDoc.AppendChild(root)

            ' Save only modified shortcuts
            For Each shortcut In shortcuts
                ' Only changed, customizable bindings are written, so unchanged entries keep
                ' following the defaults in InitializeDefaultShortcuts.
                If shortcut.IsModified AndAlso shortcut.IsCustomizable Then
                    Dim shortcutNode As XmlElement = xmlDoc.CreateElement("Shortcut")
                    shortcutNode.SetAttribute("ActionId", shortcut.ActionId)
                    ' Enum values are stored as plain integers so LoadFromSettings can read them
                    ' back with Integer.Parse.
                    shortcutNode.SetAttribute("Modifiers", CInt(shortcut.CurrentModifiers).ToString())
                    shortcutNode.SetAttribute("Key", CInt(shortcut.CurrentKey).ToString())
                    root.AppendChild(shortcutNode)
                End If
            Next

            ' The whole setting is replaced, so a binding reset to its default drops out of
            ' storage on the next save.
            My.Settings.CustomKeyboardShortcuts = xmlDoc.OuterXml
            My.Settings.Save()
        Catch ex As Exception
            ' Silently continue if saving fails
        End Try
    End Sub

    ' Get shortcut by action ID
    Public Function GetShortcut(actionId As String) As KeyboardShortcut
        ' Linear search over the list with an exact string comparison; returns Nothing when no
        ' entry matches, which callers here check before use.
        For Each shortcut In shortcuts
            If shortcut.ActionId = actionId Then
                Return shortcut
            End If
        Next
        Return Nothing
    End Function

    ' Get all shortcuts
    Public Function GetAllShortcuts() As List(Of KeyboardShortcut)
        ' Returns a new list, so adding or removing items in the result leaves the manager's own
        ' list unchanged.
        Return New List(Of KeyboardShortcut)(shortcuts)
    End Function

    ' Get shortcuts by category
    Public Function GetShortcutsByCategory(category As String) As List(Of KeyboardShortcut)
        ' The result holds matches in definition order and is empty, not Nothing, for an unknown
        ' category.
        Dim result As New List(Of KeyboardShortcut)
        For Each shortcut In shortcuts
            If shortcut.Category = category Then
                result.Add(shortcut)
            End If
        Next
        Return result
    End Function

    ' Check if key combination is already in use
    Public Function FindActionUsingKeyCombination(modifiers As Keys, key As Keys, excludeActionId As String) As String
        ' Checks every entry, global or local, customizable or not, and returns the first clash;
        ' for example Control with R and excludeActionId "GlobalStart" returns "StartRecording".
        For Each shortcut In shortcuts
            ' excludeActionId lets an editor test a new combination for one action without it
            ' clashing with that action's own current binding.
            If shortcut.ActionId <> excludeActionId AndAlso
               shortcut.CurrentModifiers = modifiers AndAlso
               shortcut.CurrentKey = key Then
                Return shortcut.ActionId
            End If
        Next
        Return Nothing
    End Function

    ' Set window handle for global hotkey registration
    Public Sub SetWindowHandle(handle As IntPtr)
        windowHandle = handle
    End Sub

    ' Register all global hotkeys
    Public Sub RegisterGlobalHotkeys()
        ' Without a handle set through SetWindowHandle the call does nothing, so registering
        ' before the window exists has no effect.
        If windowHandle = IntPtr.Zero Then Return

        For Each shortcut In shortcuts
            If shortcut.IsGlobal Then
                ' Entries whose action ID has no case in GetHotkeyId get 0 and are not registered.
                Dim hotkeyId = GetHotkeyId(shortcut.ActionId)
                If hotkeyId > 0 Then
                    Dim modifiers = ConvertKeysToModifiers(shortcut.CurrentModifiers)
                    ' Masking with &HFFFF keeps only the key code and drops any modifier flags;
                    ' for example Keys.R gives &H52 and Keys.D1 gives &H31.
                    Dim virtualKey = CInt(shortcut.CurrentKey) And &HFFFF
                    ' MOD_NOREPEAT is added here rather than in ConvertKeysToModifiers, so it
                    ' applies to every registration.
                    RegisterHotKey(windowHandle, hotkeyId, modifiers Or MOD_NOREPEAT, virtualKey)
                End If
            End If
        Next
    End Sub

    ' Unregister all global hotkeys
    Public Sub UnregisterGlobalHotkeys()
        ' Unregistering uses only the handle and ID, so it works no matter how the binding has
        ' changed since it was registered.
        If windowHandle = IntPtr.Zero Then Return

        For Each shortcut In shortcuts
            If shortcut.IsGlobal Then
                ' The ID must come from the same table used for registration, or the matching
                ' registration would not be released.
                Dim hotkeyId = GetHotkeyId(shortcut.ActionId)
                If hotkeyId > 0 Then
                    UnregisterHotKey(windowHandle, hotkeyId)
                End If
            End If
        Next
    End Sub

    ' Reset specific shortcut to default
    Public Sub ResetShortcut(actionId As String)
        Dim shortcut = GetShortcut(actionId)
        ' Non-customizable and unknown actions are left untouched, matching the filter
        ' LoadFromSettings applies.
        If shortcut IsNot Nothing AndAlso shortcut.IsCustomizable Then
            shortcut.ResetToDefault()
        End If
    End Sub

    ' Reset all shortcuts to defaults
    Public Sub ResetAllShortcuts()
        For Each shortcut In shortcuts
            ' Only customizable entries are reset; nothing is saved or re-registered here, so
            ' callers must do both themselves.
            If shortcut.IsCustomizable Then
                shortcut.ResetToDefault()
            End If
        Next
    End Sub

    ' Convert Windows Forms Keys to Win32 modifiers
    Private Function ConvertKeysToModifiers(keys As Keys) As Integer
        Dim modifiers As Integer = 0

        ' Each Keys flag is tested separately and mapped to its Win32 bit; for Control Or Shift
        ' the result is MOD_CONTROL Or MOD_SHIFT, that is &H6.
        If (keys And Keys.Control) = Keys.Control Then
            modifiers = modifiers Or MOD_CONTROL
        End If

        If (keys And Keys.Alt) = Keys.Alt Then
            modifiers = modifiers Or MOD_ALT
        End If

        If (keys And Keys.Shift) = Keys.Shift Then
            modifiers = modifiers Or MOD_SHIFT
        End If

        ' Handle Windows key
        If (keys And Keys.LWin) = Keys.LWin OrElse (keys And Keys.RWin) = Keys.RWin Then
            modifiers = modifiers Or MOD_WIN
        End If

        Return modifiers
    End Function

    ' Get hotkey ID for global shortcuts
    Private Function GetHotkeyId(actionId As String) As Integer
        ' IDs run from 1001 to 1024, with one case for each action ID beginning with "Global"
        ' among the defaults; the same action must always get the same ID, since Windows reports
        ' and releases hotkeys by this number.
        Select Case actionId
            Case "GlobalStart" : Return 1001
            Case "GlobalStop" : Return 1002
            Case "GlobalPause" : Return 1003
            Case "GlobalPreview" : Return 1004
            Case "GlobalStatusReport" : Return 1005
            Case "GlobalBackgroundFile" : Return 1006
            Case "GlobalMuteMic" : Return 1007
            Case "GlobalMuteLoop" : Return 1008
            Case "GlobalMuteBg" : Return 1009
            Case "GlobalOpenSettings" : Return 1010
            Case "GlobalOpenChannelStrip" : Return 1011
            Case "GlobalOpenMenu" : Return 1012
            Case "GlobalOpenDestination" : Return 1013
            Case "GlobalReloadDevices" : Return 1014
            Case "GlobalToggleSaveMode" : Return 1015
            Case "GlobalCycleFormat" : Return 1016
            Case "GlobalToggleAnnouncements" : Return 1017
            Case "GlobalRepeatAnnouncement" : Return 1018
            Case "GlobalShowHelp" : Return 1019
            Case "GlobalExitApp" : Return 1020
            Case "GlobalExitAppAlt" : Return 1021
            Case "GlobalShowApp" : Return 1022
            Case "GlobalTestRecording" : Return 1023
            Case "GlobalAnnounceMicLevel" : Return 1024
            ' Zero marks an action with no hotkey ID, and both register and unregister skip it.
            Case Else : Return 0
        End Select
    End Function
End Class
