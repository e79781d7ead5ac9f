Option Strict On
Option Explicit On

Imports System.Windows.Forms

Friend Module ComboDefaults

    ''' <summary>
    '''  Imposta stile e comportamento predefinito per tutte le ComboBox
    ''' </summary>
    Public Sub WireDefaultComboBehavior(root As Control)
        If root Is Nothing Then Exit Sub

        ' Se è una ComboBox, configura stile predefinito
        Dim cb = TryCast(root, ComboBox)
        If cb IsNot Nothing Then
            If Not String.Equals(TryCast(cb.Tag, String), "NoAutoDrop", StringComparison.OrdinalIgnoreCase) Then
                cb.DropDownStyle = ComboBoxStyle.DropDownList

                ' Rimuove eventuali handler precedenti
                RemoveHandler cb.GotFocus, AddressOf Combo_OpenOnFocus
                RemoveHandler cb.Enter, AddressOf Combo_OpenOnFocus
                RemoveHandler cb.KeyDown, AddressOf Combo_KeyDownToOpen

                ' Aggiunge handler per apertura da tastiera
                AddHandler cb.KeyDown, AddressOf Combo_KeyDownToOpen
            End If
        End If

        ' Propaga ricorsivamente ai controlli figli
        For Each c As Control In root.Controls
            WireDefaultComboBehavior(c)
        Next
    End Sub

    ' Apertura automatica dropdown al focus
    Private Sub Combo_OpenOnFocus(sender As Object, e As EventArgs)
        ' Disabilitato per evitare aperture involontarie
    End Sub

    ' Apre dropdown premendo tasti di navigazione
    Private Sub Combo_KeyDownToOpen(sender As Object, e As KeyEventArgs)
        Dim cb = TryCast(sender, ComboBox)
        If cb Is Nothing OrElse Not cb.Enabled OrElse cb.Items.Count = 0 Then Return
        If cb.DropDownStyle = ComboBoxStyle.Simple Then Return

        ' Shift counts as plain, so capital letters also open the list. Alt+Down is the only
        ' modified key accepted.
        Dim isPlainKey As Boolean = (e.Modifiers = Keys.None OrElse e.Modifiers = Keys.Shift)
        Dim isAltDown As Boolean = (e.Modifiers = Keys.Alt AndAlso e.KeyCode = Keys.Down)

        If ((isPlainKey AndAlso ShouldOpenForKey(e.KeyCode)) OrElse isAltDown) AndAlso Not cb.DroppedDown Then
            ' Opening is deferred so the ComboBox handles the key first. The handle, disposal and
            ' focus are rechecked because they may have changed by then.
            cb.BeginInvoke(CType(Sub()
                                     If cb.IsHandleCreated AndAlso Not cb.IsDisposed AndAlso cb.Focused Then
                                         cb.DroppedDown = True
                                     End If
                                 End Sub, Action))
        End If
    End Sub

    ' Verifica se il tasto premuto deve aprire il dropdown
    Private Function ShouldOpenForKey(key As Keys) As Boolean
        If key = Keys.Up OrElse key = Keys.Down Then Return True
        If key >= Keys.A AndAlso key <= Keys.Z Then Return True
        If key >= Keys.D0 AndAlso key <= Keys.D9 Then Return True
        If key >= Keys.NumPad0 AndAlso key <= Keys.NumPad9 Then Return True
        If key = Keys.Home OrElse key = Keys.End OrElse key = Keys.PageUp OrElse key = Keys.PageDown Then Return True
        Return False
    End Function

End Module
