<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormFileNaming
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    ' NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    ' Può essere modificata in Progettazione Windows Form.  
    ' Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New ComponentModel.Container
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(800, 450)
        Text = "FormFileNaming"
    End Sub

    ' Controlli UI
    Private lblCategories As Label
    Private tvCategories As TreeView
    Private lblSelectedOrder As Label
    Private lstSelectedOrder As ListBox
    Private btnMoveUp As Button
    Private btnMoveDown As Button
    Private btnRemove As Button
    Private btnReset As Button
    Private lblPreview As Label
    Private txtPreview As TextBox
    Private btnOK As Button
    Private btnCancel As Button
    Private btnEditCustom As Button

End Class
