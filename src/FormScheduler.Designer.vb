Partial Class FormScheduler
    Inherits Form

    Private lblSchedulesList As Label
    Private lvSchedules As ListView
    Private btnNew As Button
    Private btnEdit As Button
    Private btnDelete As Button
    Private btnToggle As Button
    Private btnClose As Button

    Private pnlEdit As Panel
    Private lblEditTitle As Label

    Private grpBasicData As GroupBox
    Private lblName As Label
    Private txtName As TextBox
    Private lblStartDate As Label
    Private dtpStartDate As DateTimePicker
    Private lblStartTime As Label
    Private cboHour As ComboBox
    Private cboMinute As ComboBox
    Private cboSecond As ComboBox
    Private lblDuration As Label
    Private numDuration As NumericUpDown
    Private lblMinutes As Label

    Private grpScheduleType As GroupBox
    Private optSingle As RadioButton
    Private optRecurring As RadioButton

    Private grpRecurrence As GroupBox
    Private lblRecurrenceDays As Label
    Private clbDays As CheckedListBox
    Private chkHasEndDate As CheckBox
    Private dtpEndDate As DateTimePicker

    Private btnSave As Button
    Private btnCancel As Button

    Private Sub InitializeComponent()
        Text = "Programmazioni Registrazione"
        Size = New Size(800, 600)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Tag = "Scheduler_Title"

        lblSchedulesList = New Label() With {
            .Text = "Programmazioni attive:",
            .Left = 20,
            .Top = 20,
            .AutoSize = True,
            .Font = New Font(Font.FontFamily, 10, FontStyle.Bold),
            .Tag = "Scheduler_Lbl_List"
        }

        lvSchedules = New ListView() With {
            .Left = 20,
            .Top = 50,
            .Width = 740,
            .Height = 350,
            .View = View.Details,
            .FullRowSelect = True,
            .GridLines = True,
            .HideSelection = False,
            .Tag = "Scheduler_Lv_Schedules"
        }

        lvSchedules.Columns.Add("Nome", 150)
        lvSchedules.Columns.Add("Tipo/Data", 120)
        lvSchedules.Columns.Add("Ora", 80)
        lvSchedules.Columns.Add("Durata", 80)
        lvSchedules.Columns.Add("Stato", 80)
        lvSchedules.Columns.Add("Prossima esecuzione", 200)

        btnNew = New Button() With {.Text = "Nuova", .Left = 20, .Top = 420, .Width = 100, .Height = 35, .Tag = "Scheduler_Btn_New"}
        btnEdit = New Button() With {.Text = "Modifica", .Left = 130, .Top = 420, .Width = 100, .Height = 35, .Enabled = False, .Tag = "Scheduler_Btn_Edit"}
        btnDelete = New Button() With {.Text = "Elimina", .Left = 240, .Top = 420, .Width = 100, .Height = 35, .Enabled = False, .Tag = "Scheduler_Btn_Delete"}
        btnToggle = New Button() With {.Text = "Abilita/Disabilita", .Left = 350, .Top = 420, .Width = 120, .Height = 35, .Enabled = False, .Tag = "Scheduler_Btn_Toggle"}
        btnClose = New Button() With {.Text = "Chiudi", .Left = 660, .Top = 420, .Width = 100, .Height = 35, .Tag = "Scheduler_Btn_Close", .DialogResult = DialogResult.Cancel}

        pnlEdit = New Panel() With {
            .Left = 0,
            .Top = 0,
            .Width = Width,
            .Height = Height,
            .Visible = False,
            .BackColor = BackColor
        }

        lblEditTitle = New Label() With {
            .Text = "Nuova Programmazione",
            .Left = 20,
            .Top = 20,
            .AutoSize = True,
            .Font = New Font(Font.FontFamily, 12, FontStyle.Bold),
            .Tag = "Scheduler_Lbl_NewTitle"
        }

        grpBasicData = New GroupBox() With {
            .Text = "Dati programmazione",
            .Left = 20,
            .Top = 60,
            .Width = 740,
            .Height = 120,
            .Tag = "Scheduler_Grp_BasicData"
        }

        lblName = New Label() With {
            .Text = "Nome:",
            .Left = 20,
            .Top = 30,
            .AutoSize = True,
            .Tag = "Scheduler_Lbl_Name"
        }
        txtName = New TextBox() With {
            .Left = 80,
            .Top = 26,
            .Width = 250,
            .Tag = "Scheduler_Txt_Name"
        }
        txtName.AccessibleName = Localization.T("Scheduler_Acc_Name")

        lblStartDate = New Label() With {
            .Text = "Data:",
            .Left = 350,
            .Top = 30,
            .AutoSize = True,
            .Tag = "Scheduler_Lbl_StartDate"
        }
        dtpStartDate = New DateTimePicker() With {
            .Left = 390,
            .Top = 26,
            .Width = 120,
            .Format = DateTimePickerFormat.Short,
            .Value = Date.Today,
            .Tag = "Scheduler_Dtp_StartDate"
        }
        dtpStartDate.AccessibleName = Localization.T("Scheduler_Acc_StartDate")

        lblStartTime = New Label() With {
            .Text = "Ora:",
            .Left = 20,
            .Top = 70,
            .AutoSize = True,
            .Tag = "Scheduler_Lbl_StartTime"
        }

        cboHour = New ComboBox() With {
            .Left = 60,
            .Top = 66,
            .Width = 50,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Tag = "Scheduler_Cbo_Hour"
        }
        cboHour.AccessibleName = Localization.T("Scheduler_Acc_Hour")

        cboMinute = New ComboBox() With {
            .Left = 120,
            .Top = 66,
            .Width = 50,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Tag = "Scheduler_Cbo_Minute"
        }
        cboMinute.AccessibleName = Localization.T("Scheduler_Acc_Minute")

        cboSecond = New ComboBox() With {
            .Left = 180,
            .Top = 66,
            .Width = 50,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Tag = "Scheduler_Cbo_Second"
        }
        cboSecond.AccessibleName = Localization.T("Scheduler_Acc_Second")

        lblDuration = New Label() With {
            .Text = "Durata:",
            .Left = 270,
            .Top = 70,
            .AutoSize = True,
            .Tag = "Scheduler_Lbl_Duration"
        }
        numDuration = New NumericUpDown() With {
            .Left = 330,
            .Top = 66,
            .Width = 80,
            .Minimum = 1,
            .Maximum = 480,
            .Value = 60,
            .Tag = "Scheduler_Num_Duration"
        }
        numDuration.AccessibleName = Localization.T("Scheduler_Acc_Duration")

        lblMinutes = New Label() With {
            .Text = "minuti",
            .Left = 420,
            .Top = 70,
            .AutoSize = True,
            .Tag = "Scheduler_Lbl_Minutes"
        }

        grpBasicData.Controls.AddRange(New Control() {lblName, txtName, lblStartDate, dtpStartDate,
                                                  lblStartTime, cboHour, cboMinute, cboSecond,
                                                  lblDuration, numDuration, lblMinutes})
        grpScheduleType = New GroupBox() With {
            .Text = "Tipo programmazione",
            .Left = 20,
            .Top = 190,
            .Width = 360,
            .Height = 80,
            .Tag = "Scheduler_Grp_Type"
        }

        optSingle = New RadioButton() With {
            .Text = "Programmazione singola (una sola volta)",
            .Left = 20,
            .Top = 30,
            .Width = 320,
            .Checked = True,
            .Tag = "Scheduler_Opt_Single"
        }

        optRecurring = New RadioButton() With {
            .Text = "Programmazione ricorrente (ripetuta)",
            .Left = 20,
            .Top = 50,
            .Width = 320,
            .Tag = "Scheduler_Opt_Recurring"
        }

        grpScheduleType.Controls.AddRange(New Control() {optSingle, optRecurring})

        grpRecurrence = New GroupBox() With {
            .Text = "Impostazioni ricorrenza",
            .Left = 400,
            .Top = 190,
            .Width = 360,
            .Height = 200,
            .Visible = False,
            .Tag = "Scheduler_Grp_Recurrence"
        }

        lblRecurrenceDays = New Label() With {
            .Text = "Giorni della settimana:",
            .Left = 20,
            .Top = 30,
            .AutoSize = True,
            .Tag = "Scheduler_Lbl_RecurrenceDays"
        }

        clbDays = New CheckedListBox() With {
            .Left = 20,
            .Top = 50,
            .Width = 200,
            .Height = 100,
            .CheckOnClick = True,
            .Tag = "Scheduler_Clb_Days"
        }

        chkHasEndDate = New CheckBox() With {
            .Text = "Fino al:",
            .Left = 20,
            .Top = 160,
            .AutoSize = True,
            .Tag = "Scheduler_Chk_HasEndDate"
        }

        dtpEndDate = New DateTimePicker() With {
            .Left = 100,
            .Top = 156,
            .Width = 120,
            .Enabled = False,
            .Format = DateTimePickerFormat.Short,
            .Value = Date.Today.AddDays(30),
            .Tag = "Scheduler_Dtp_EndDate"
        }
        dtpEndDate.AccessibleName = Localization.T("Scheduler_Acc_EndDate")

        grpRecurrence.Controls.AddRange(New Control() {lblRecurrenceDays, clbDays, chkHasEndDate, dtpEndDate})

        btnSave = New Button() With {.Text = "Salva", .Left = 580, .Top = 420, .Width = 80, .Height = 35, .Tag = "Scheduler_Btn_Save"}
        btnCancel = New Button() With {.Text = "Annulla", .Left = 670, .Top = 420, .Width = 80, .Height = 35, .Tag = "Scheduler_Btn_Cancel"}

        pnlEdit.Controls.AddRange(New Control() {lblEditTitle, grpBasicData, grpScheduleType,
                                                 grpRecurrence, btnSave, btnCancel})

        Controls.AddRange(New Control() {lblSchedulesList, lvSchedules, btnNew, btnEdit, btnDelete,
                                         btnToggle, btnClose, pnlEdit})

        AddHandler lvSchedules.SelectedIndexChanged, AddressOf LvSchedules_SelectedIndexChanged
        AddHandler lvSchedules.DoubleClick, AddressOf LvSchedules_DoubleClick
        AddHandler btnNew.Click, AddressOf BtnNew_Click
        AddHandler btnEdit.Click, AddressOf BtnEdit_Click
        AddHandler btnDelete.Click, AddressOf BtnDelete_Click
        AddHandler btnToggle.Click, AddressOf BtnToggle_Click
        AddHandler btnClose.Click, AddressOf BtnClose_Click

        AddHandler optSingle.CheckedChanged, AddressOf OptType_CheckedChanged
        AddHandler optRecurring.CheckedChanged, AddressOf OptType_CheckedChanged
        AddHandler chkHasEndDate.CheckedChanged, AddressOf ChkHasEndDate_CheckedChanged

        AddHandler btnSave.Click, AddressOf BtnSave_Click
        AddHandler btnCancel.Click, AddressOf BtnCancel_Click

        AddHandler dtpEndDate.KeyDown, AddressOf DtpEndDate_KeyDown
        AddHandler dtpStartDate.KeyDown, AddressOf DtpStartDate_KeyDown


        AddHandler dtpEndDate.Enter, AddressOf DtpEndDate_Enter
        AddHandler dtpStartDate.Enter, AddressOf DtpStartDate_Enter

        CancelButton = btnClose

        ComboDefaults.WireDefaultComboBehavior(Me)

        AddHandler cboHour.KeyDown, AddressOf CorrectTimeComboKeyDown
        AddHandler cboMinute.KeyDown, AddressOf CorrectTimeComboKeyDown
        AddHandler cboSecond.KeyDown, AddressOf CorrectTimeComboKeyDown

        Localization.ApplyToForm(Me, True)
        UpdateListHeaders()
        SetTabOrder()

    End Sub

End Class
