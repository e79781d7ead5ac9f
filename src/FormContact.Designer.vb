Partial Public Class FormContact
    Inherits Form

    ' Controlli del form
    Private lblName As Label
    Private txtName As TextBox
    Private lblEmail As Label
    Private txtEmail As TextBox
    Private lblCategory As Label
    Private cboCategory As ComboBox
    Private lblMessage As Label
    Private txtMessage As TextBox
    Private chkSystemInfo As CheckBox
    Private chkPrivacy As CheckBox
    Private btnSend As Button
    Private btnCancel As Button

    ''' <summary>
    ''' Inizializzazione del form e componenti
    ''' </summary>
    Private Sub InitializeComponent()
        Me.Text = Localization.T("Contact_Title")
        Me.Tag = "Contact_Title"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Width = 520
        Me.Height = 480
        Me.KeyPreview = True
    End Sub
End Class
