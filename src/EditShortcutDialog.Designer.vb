Partial Class EditShortcutDialog
    Inherits Form

    Private lblAction As Label
    Private lblActionName As Label
    Private keyCaptureBox As KeyCaptureTextBox
    Private lblConflict As Label
    Private btnOK As Button
    Private btnCancel As Button
    Private btnClear As Button

    Private Sub InitializeComponent()
        Me.Text = Localization.T("EditDlg_Title")
        Me.Size = New Size(400, 200)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        lblAction = New Label With {
            .Text = Localization.T("EditDlg_Lbl_Action"),
            .Location = New Point(12, 15),
            .Size = New Size(50, 20)
        }

        lblActionName = New Label With {
            .Location = New Point(70, 15),
            .Size = New Size(300, 20),
            .Font = New Font(Me.Font, FontStyle.Bold)
        }

        Dim lblNewKeys As New Label With {
            .Text = Localization.T("EditDlg_Lbl_NewShortcut"),
            .Location = New Point(12, 50),
            .Size = New Size(100, 20)
        }

        keyCaptureBox = New KeyCaptureTextBox With {
            .Location = New Point(120, 47),
            .Size = New Size(250, 23)
        }

        lblConflict = New Label With {
            .Location = New Point(12, 80),
            .Size = New Size(360, 40),
            .ForeColor = Color.Red,
            .Visible = False
        }

        btnOK = New Button With {
            .Text = Localization.T("Common_OK"),
            .Location = New Point(135, 130),
            .Size = New Size(75, 23)
        }

        btnCancel = New Button With {
            .Text = Localization.T("Common_Cancel"),
            .Location = New Point(220, 130),
            .Size = New Size(75, 23),
            .DialogResult = DialogResult.Cancel
        }

        btnClear = New Button With {
            .Text = Localization.T("EditDlg_Btn_Clear"),
            .Location = New Point(305, 130),
            .Size = New Size(75, 23)
        }

        Me.Controls.AddRange({lblAction, lblActionName, lblNewKeys, keyCaptureBox,
                            lblConflict, btnOK, btnCancel, btnClear})

        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel

        AddHandler keyCaptureBox.KeysCaptured, AddressOf OnKeysCaptured
        AddHandler btnClear.Click, AddressOf OnClearClick
        AddHandler btnOK.Click, AddressOf OnOKClick
    End Sub

End Class
