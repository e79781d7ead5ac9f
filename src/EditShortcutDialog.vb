''' <summary>
''' Lets the user choose a new key combination for one shortcut and writes it straight into the
''' shortcut object it was given. The manager is used only to find which other action already owns a
''' combination. Capturing keys refreshes a live conflict label. OK checks for a conflict again,
''' asks whether to take the combination from the other action, then stores the captured modifiers
''' and key. SetupDialog must run after InitializeComponent because it fills the controls that call
''' creates.
''' </summary>
Public Class EditShortcutDialog

    Private shortcut As KeyboardShortcut
    Private manager As KeyboardShortcutManager

    Public Sub New(shortcut As KeyboardShortcut, manager As KeyboardShortcutManager)
        Me.shortcut = shortcut
        Me.manager = manager
        InitializeComponent()
        SetupDialog()
    End Sub

    Private Sub SetupDialog()
        lblActionName.Text = shortcut.DisplayName
        ' The capture box starts on the current combination, so clicking OK without changes writes
        ' the same values back.
        keyCaptureBox.SetKeyCombination(shortcut.CurrentModifiers, shortcut.CurrentKey)

        ' A non-customizable shortcut keeps the dialog open but disables editing, OK and Clear,
        ' and a gray label explains why.
        If Not shortcut.IsCustomizable Then
            keyCaptureBox.Enabled = False
            btnOK.Enabled = False
            btnClear.Enabled = False
            lblConflict.Text = Localization.T("EditDlg_Msg_NonCustomizable")
            lblConflict.Visible = True
            lblConflict.ForeColor = Color.Gray
        End If
    End Sub

    Private Sub OnKeysCaptured(modifiers As Keys, key As Keys)
        CheckForConflicts()
    End Sub

    Private Sub OnClearClick(sender As Object, e As EventArgs)
        keyCaptureBox.ClearKeys()
        lblConflict.Visible = False
        btnOK.Enabled = True
    End Sub

    Private Sub OnOKClick(sender As Object, e As EventArgs)
        If keyCaptureBox.HasValidCombination Then
            Dim conflictAction As String = manager.FindActionUsingKeyCombination(
                keyCaptureBox.CapturedModifiers, keyCaptureBox.CapturedKey, shortcut.ActionId)

            ' A null or empty action id means the manager found no other owner for this
            ' combination.
            If Not String.IsNullOrEmpty(conflictAction) Then
                Dim conflictShortcut As KeyboardShortcut = manager.GetShortcut(conflictAction)
                Dim result = MessageBox.Show(Me,
                                            String.Format(Localization.T("EditDlg_Msg_ConflictBody"), conflictShortcut.DisplayName),
                                            Localization.T("EditDlg_Msg_ConflictTitle"),
                                            MessageBoxButtons.YesNo, MessageBoxIcon.Question)

                If result = DialogResult.No Then
                    Return ' Non chiudere la dialog
                End If

                ' If the user accepts, the other action is unbound by setting both its modifiers
                ' and key to Keys.None before this shortcut takes the combination.
                conflictShortcut.CurrentModifiers = Keys.None
                conflictShortcut.CurrentKey = Keys.None
            End If
        End If

        ' Applica le modifiche
        shortcut.CurrentModifiers = keyCaptureBox.CapturedModifiers
        shortcut.CurrentKey = keyCaptureBox.CapturedKey
        ' Setting DialogResult closes the modal dialog with OK; the earlier Return leaves it open
        ' instead.
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub CheckForConflicts()
        ' With no valid combination, for example after Clear, there is nothing to compare, so any
        ' warning is hidden.
        If Not keyCaptureBox.HasValidCombination Then
            lblConflict.Visible = False
            btnOK.Enabled = True
            Return
        End If

        Dim conflictAction As String = manager.FindActionUsingKeyCombination(
            keyCaptureBox.CapturedModifiers, keyCaptureBox.CapturedKey, shortcut.ActionId)

        If Not String.IsNullOrEmpty(conflictAction) Then
            Dim conflictShortcut As KeyboardShortcut = manager.GetShortcut(conflictAction)
            lblConflict.Text = String.Format(Localization.T("EditDlg_ConflictWith"), conflictShortcut.DisplayName)
            lblConflict.Visible = True
            lblConflict.ForeColor = Color.Red
        Else
            lblConflict.Visible = False
        End If

        ' OK stays enabled even while a conflict is shown, because OnOKClick resolves it with a
        ' confirmation.
        btnOK.Enabled = True
    End Sub

End Class
