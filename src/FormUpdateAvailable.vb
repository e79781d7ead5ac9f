' Shows a fixed-size Yes/No dialog that offers a new version and lists its release date, size and
' release notes, all built in code inside the constructor. The caller reads UserChoice once the
' form has closed. UserChoice starts as No, and the only things that change it are the two button
' handlers and the form-level key handler, each of which also closes the form.
Imports System.Windows.Forms

Public Class FormUpdateAvailable

    Private txtReleaseNotes As TextBox
    Private btnYes As Button
    Private btnNo As Button
    Private lblTitle As Label
    Private lblInfo As Label
    
    ''' <summary>
    ''' Backing value for UserChoice. It defaults to No, so closing the window any other way, such
    ''' as with the title-bar X, still reports No.
    ''' </summary>
    Private _UserChoice As DialogResult = DialogResult.No

    Public Property UserChoice As DialogResult
        Get
            Return _UserChoice
        End Get
        Set(value As DialogResult)
            _UserChoice = value
        End Set
    End Property

    ''' <summary>
    ''' All four arguments are display text only. The version, date and size go into the localized
    ''' label templates, and the notes go into the text box exactly as given.
    ''' </summary>
    Public Sub New(version As String, releaseDate As String, sizeMB As String, releaseNotes As String)
        InitializeComponent()
        
        ' Form setup
        Me.Text = Localization.T("Update_Title")
        ' The controls run from x=20 to x=680 (20 + 660), leaving a 20-pixel margin inside the
        ' 700-wide form. The buttons sit at 400–530 and 550–680, with a 20-pixel gap between them.
        Me.Width = 700
        Me.Height = 550
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        ' KeyPreview lets the form's KeyDown handler see keys before the focused control does, so
        ' Escape and Enter work even while the release notes have focus.
        Me.KeyPreview = True

        ' Label: New Version
        lblTitle = New Label With {
            .Text = Localization.T("Update_NewVersionTitle", version),
            .Left = 20,
            .Top = 20,
            .Width = 660,
            .Height = 30,
            .Font = New System.Drawing.Font(Me.Font.FontFamily, 12, System.Drawing.FontStyle.Bold),
            .AccessibleName = Localization.T("Update_NewVersionTitle", version)
        }

        ' Label: Release Date and Size
        lblInfo = New Label With {
            .Text = Localization.T("Update_InfoText", releaseDate, sizeMB),
            .Left = 20,
            .Top = 55,
            .Width = 660,
            .Height = 40,
            .AccessibleName = Localization.T("Update_InfoText", releaseDate, sizeMB)
        }

        ' Label: Release Notes
        Dim lblNotes As New Label With {
            .Text = Localization.T("Update_ReleaseNotesLabel"),
            .Left = 20,
            .Top = 100,
            .Width = 660,
            .Height = 20,
            .Font = New System.Drawing.Font(Me.Font.FontFamily, 9, System.Drawing.FontStyle.Bold),
            .AccessibleName = Localization.T("Update_ReleaseNotesLabel")
        }

        ' TextBox: Release Notes (scrollable, read-only)
        txtReleaseNotes = New TextBox With {
            .Left = 20,
            .Top = 125,
            .Width = 660,
            .Height = 280,
            .Multiline = True,
            .ReadOnly = True,
            .ScrollBars = ScrollBars.Vertical,
            .Text = releaseNotes,
            .Font = New System.Drawing.Font("Segoe UI", 9),
            .AccessibleName = Localization.T("Update_ReleaseNotesAccessible"),
            .TabStop = True
        }

        ' Button: Yes
        btnYes = New Button With {
            .Text = Localization.T("Update_BtnYes"),
            .Left = 400,
            .Top = 420,
            .Width = 130,
            .Height = 35,
            .DialogResult = DialogResult.Yes,
            .AccessibleName = Localization.T("Update_BtnYes")
        }

        ' Button: No
        btnNo = New Button With {
            .Text = Localization.T("Update_BtnNo"),
            .Left = 550,
            .Top = 420,
            .Width = 130,
            .Height = 35,
            .DialogResult = DialogResult.No,
            .AccessibleName = Localization.T("Update_BtnNo")
        }


        ' Add controls to form
        Me.Controls.AddRange({lblTitle, lblInfo, lblNotes, txtReleaseNotes, btnYes, btnNo})

        ' Focus on TextBox after loading and scroll to top
        txtReleaseNotes.Select()
        ' A zero-length selection at position 0 leaves the caret at the start, so the notes open
        ' at the top with nothing highlighted.
        txtReleaseNotes.SelectionStart = 0
        txtReleaseNotes.SelectionLength = 0

        ' Set TabIndex so focus order is: TextBox → Yes → No
        lblTitle.TabIndex = 0
        lblInfo.TabIndex = 1
        lblNotes.TabIndex = 2
        txtReleaseNotes.TabIndex = 3
        btnYes.TabIndex = 4
        btnNo.TabIndex = 5

        ' Event Handlers
        AddHandler btnYes.Click, AddressOf BtnYes_Click
        AddHandler btnNo.Click, AddressOf BtnNo_Click
        AddHandler Me.KeyDown, AddressOf FormUpdateAvailable_KeyDown

        ' Set DefaultButton
        Me.AcceptButton = btnYes
        ' Enter maps to Yes and Escape to No. These keys are also handled in KeyDown.
        Me.CancelButton = btnNo
    End Sub

    ''' <summary>
    ''' Enter is ignored while the text box has focus, so it cannot confirm the update by accident
    ''' while the user is reading the notes.
    ''' </summary>
    Private Sub FormUpdateAvailable_KeyDown(sender As Object, e As KeyEventArgs)
        ' Escape key should always close as "No", even in TextBox
        If e.KeyCode = Keys.Escape Then
            Me.UserChoice = DialogResult.No
            Me.Close()
            e.Handled = True
        End If
        
        ' Enter key should work as "Yes" only if TextBox doesn't have focus
        ' (otherwise it moves to new line)
        If e.KeyCode = Keys.Return AndAlso Not txtReleaseNotes.Focused Then
            Me.UserChoice = DialogResult.Yes
            Me.Close()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' The button also carries DialogResult.Yes. UserChoice is set here as well so the caller can
    ''' read it however the form was shown.
    ''' </summary>
    Private Sub BtnYes_Click(sender As Object, e As EventArgs)
        UserChoice = DialogResult.Yes
        Me.Close()
    End Sub

    ''' <summary>
    ''' Mirrors BtnYes_Click with No.
    ''' </summary>
    Private Sub BtnNo_Click(sender As Object, e As EventArgs)
        UserChoice = DialogResult.No
        Me.Close()
    End Sub
End Class
