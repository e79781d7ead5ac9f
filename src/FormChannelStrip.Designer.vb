Partial Class FormChannelStrip
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'FormChannelStrip
        '
        Me.ClientSize = New System.Drawing.Size(278, 244)
        Me.Name = "FormChannelStrip"
        Me.Text = "f"
        Me.ResumeLayout(False)

    End Sub

    Private grpMicFx As GroupBox
    Private grpMasterFx As GroupBox
    Private chkMicEnable As CheckBox
    Private chkHpfEnable As CheckBox
    Private lblHpfFreq As Label
    Private numHpfFreq As NumericUpDown
    Private chkGateEnable As CheckBox
    Private lblGateThreshold As Label
    Private numGateThreshold As NumericUpDown
    Private lblGateRelease As Label
    Private numGateRelease As NumericUpDown
    Private chkCompEnable As CheckBox
    Private lblCompThreshold As Label
    Private numCompThreshold As NumericUpDown
    Private lblCompRatio As Label
    Private numCompRatio As NumericUpDown
    Private lblCompAttack As Label
    Private numCompAttack As NumericUpDown
    Private lblCompRelease As Label
    Private numCompRelease As NumericUpDown
    Private lblCompMakeup As Label
    Private numCompMakeup As NumericUpDown
    Private chkLimiterEnable As CheckBox
    Private lblLimiterThreshold As Label
    Private numLimiterThreshold As NumericUpDown
    Private lblLimiterLookahead As Label
    Private numLimiterLookahead As NumericUpDown
    Private btnPresets As Button
    Private cmsPresets As MiriLor.FriendlyContextMenuStrip
    Private btnClose As Button
    Private btnReset As Button
End Class
