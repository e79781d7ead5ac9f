''' <summary>
''' Casella di testo che cattura una combinazione di tasti invece del testo digitato.
''' Il tasto Windows torna dentro i modificatori come Keys.LWin, come nelle scorciatoie predefinite.
''' </summary>
Public Class KeyCaptureTextBox
    Inherits TextBox

    Public Event KeysCaptured(modifiers As Keys, key As Keys)

    Public Property CapturedModifiers As Keys = Keys.None
    Public Property CapturedKey As Keys = Keys.None

    Public ReadOnly Property HasValidCombination As Boolean
        Get
            Return CapturedKey <> Keys.None
        End Get
    End Property

    Public Sub New()
        ShortcutsEnabled = False
    End Sub

    Public Sub SetKeyCombination(modifiers As Keys, key As Keys)
        CapturedModifiers = modifiers
        CapturedKey = key
        ' Il testo usa lo stesso formato delle scorciatoie (Ctrl+Alt+Shift+Win+Tasto)
        Text = New KeyboardShortcut("", "", "", modifiers, key, False).CurrentKeysText
    End Sub

    Public Sub ClearKeys()
        SetKeyCombination(Keys.None, Keys.None)
    End Sub

    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        ' Tab, frecce e Invio vengono catturati come gli altri tasti
        Return True
    End Function

    Private _winDown As Boolean

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        e.SuppressKeyPress = True
        Select Case e.KeyCode
            Case Keys.LWin, Keys.RWin
                _winDown = True
                Return
            Case Keys.ControlKey, Keys.ShiftKey, Keys.Menu
                ' Solo un modificatore: si attende il tasto principale
                Return
        End Select
        SetKeyCombination(If(_winDown, e.Modifiers Or Keys.LWin, e.Modifiers), e.KeyCode)
        RaiseEvent KeysCaptured(CapturedModifiers, CapturedKey)
    End Sub

    Protected Overrides Sub OnKeyUp(e As KeyEventArgs)
        If e.KeyCode = Keys.LWin OrElse e.KeyCode = Keys.RWin Then _winDown = False
        MyBase.OnKeyUp(e)
    End Sub

    Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
        e.Handled = True
    End Sub
End Class
