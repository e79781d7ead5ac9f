''' <summary>
''' Represents a keyboard shortcut with default and current values
''' </summary>
Public Class KeyboardShortcut
    ''' <summary>
    ''' Unique identifier for this shortcut (e.g., "play-pause", "stop")
    ''' </summary>
    Public Property ActionId As String

    ''' <summary>
    ''' Translation key of the user-friendly action name
    ''' </summary>
    Public Property DisplayNameKey As String

    ''' <summary>
    ''' Category for grouping in settings dialog (e.g., "Audio", "Chapters", "Notes")
    ''' </summary>
    Public Property Category As String

    ''' <summary>
    ''' Factory default modifiers
    ''' </summary>
    Public Property DefaultModifiers As Keys

    ''' <summary>
    ''' Factory default key
    ''' </summary>
    Public Property DefaultKey As Keys

    ''' <summary>
    ''' Current user-configured modifiers
    ''' </summary>
    Public Property CurrentModifiers As Keys

    ''' <summary>
    ''' Current user-configured key
    ''' </summary>
    Public Property CurrentKey As Keys

    ''' <summary>
    ''' True for global shortcuts (work even with main window inactive),
    ''' False for local shortcuts (only work when main window has focus)
    ''' </summary>
    Public Property IsGlobal As Boolean

    ''' <summary>
    ''' True if shortcut can be modified by user, False if fixed
    ''' </summary>
    Public Property IsCustomizable As Boolean

    ''' <summary>
    ''' Creates a new keyboard shortcut with default and current values
    ''' </summary>
    Public Sub New(actionId As String, displayNameKey As String, category As String,
                   defaultModifiers As Keys, defaultKey As Keys,
                   isGlobal As Boolean, Optional isCustomizable As Boolean = True)
        Me.ActionId = actionId
        Me.DisplayNameKey = displayNameKey
        Me.Category = category
        Me.DefaultModifiers = defaultModifiers
        Me.DefaultKey = defaultKey
        ' Current values start equal to the defaults, so a new shortcut reports IsModified as
        ' False.
        Me.CurrentModifiers = defaultModifiers
        Me.CurrentKey = defaultKey
        Me.IsGlobal = isGlobal
        Me.IsCustomizable = isCustomizable
    End Sub

    ''' <summary>
    ''' Gets the localized display name for this shortcut
    ''' </summary>
    Public ReadOnly Property DisplayName As String
        Get
            ' The name is looked up on every read, so it follows the current language.
            Return Localization.T(DisplayNameKey)
        End Get
    End Property

    ''' <summary>
    ''' Returns True if the current values differ from factory defaults
    ''' </summary>
    Public ReadOnly Property IsModified As Boolean
        Get
            ' A change to either the modifiers or the key alone counts as modified.
            Return CurrentModifiers <> DefaultModifiers OrElse CurrentKey <> DefaultKey
        End Get
    End Property

    ''' <summary>
    ''' Resets current values to factory defaults
    ''' </summary>
    Public Sub ResetToDefault()
        ' This runs whether or not IsCustomizable is set.
        CurrentModifiers = DefaultModifiers
        CurrentKey = DefaultKey
    End Sub

    ''' <summary>
    ''' Gets the current key combination as a formatted string (e.g., "Ctrl+Shift+S")
    ''' </summary>
    Public ReadOnly Property CurrentKeysText As String
        Get
            ' The text is rebuilt on every read, so it reflects the latest Current values.
            Return FormatKeysCombination(CurrentModifiers, CurrentKey)
        End Get
    End Property

    ''' <summary>
    ''' Gets the factory default key combination as a formatted string
    ''' </summary>
    Public ReadOnly Property DefaultKeysText As String
        Get
            Return FormatKeysCombination(DefaultModifiers, DefaultKey)
        End Get
    End Property

    ''' <summary>
    ''' Formats a key combination as a readable string
    ''' </summary>
    Private Shared Function FormatKeysCombination(modifiers As Keys, key As Keys) As String
        ' A combination with modifiers but no key shows as an empty string.
        If key = Keys.None Then
            Return ""
        End If

        Dim parts As New List(Of String)

        ' Parts always come out in the order Ctrl, Alt, Shift, Win, whatever order the flags were
        ' set in. For example, Control Or Shift with key S gives "Ctrl+Shift+S".
        If (modifiers And Keys.Control) = Keys.Control Then
            parts.Add("Ctrl")
        End If
        If (modifiers And Keys.Alt) = Keys.Alt Then
            parts.Add("Alt")
        End If
        If (modifiers And Keys.Shift) = Keys.Shift Then
            parts.Add("Shift")
        End If
        If (modifiers And Keys.LWin) = Keys.LWin OrElse (modifiers And Keys.RWin) = Keys.RWin Then
            parts.Add("Win")
        End If

        ' Extract just the key code (remove any modifier flags that might be in the high bits)
        Dim keyPart As Keys = key And Keys.KeyCode
        ' This is the enum name of the key code, such as "D1" for the 1 key, not the printed
        ' character.
        parts.Add(keyPart.ToString())

        Return String.Join("+", parts)
    End Function
End Class
