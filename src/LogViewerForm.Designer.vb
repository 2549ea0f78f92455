Partial Class LogViewerForm
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        Me._components = New System.ComponentModel.Container()
        Me._serialPort = New System.IO.Ports.SerialPort(Me._components)
        Me._settingsGroup1 = New GroupBox() : Me._settingsGroup2 = New GroupBox() : Me._colorSchemeGroup = New GroupBox()
        Me._comPortComboBox = New ComboBox() : Me._findComButton = New Button() : Me._comOpenButton = New Button()
        Me._comCloseButton = New Button() : Me._portStatusPictureBox = New PictureBox()
        Me._rs485Radio = New RadioButton() : Me._uartRadio = New RadioButton()
        Me._playRadio = New RadioButton() : Me._stopRadio = New RadioButton() : Me._laserButton = New Button()
        Me._fileSaveCheckBox = New CheckBox() : Me._checkBoxInterpolation = New CheckBox()
        Me._checkBoxReverse = New CheckBox() : Me._checkBoxFir = New CheckBox()
        Me._colorSchemeRadio1 = New RadioButton() : Me._colorSchemeRadio2 = New RadioButton()
        Me._colorSchemeRadio3 = New RadioButton() : Me._colorSchemePictureBox = New PictureBox()
        Me._infoLabel4 = New Label() : Me._minNumeric = New NumericUpDown()
        Me._infoLabel5 = New Label() : Me._maxNumeric = New NumericUpDown()
        Me._tempListView = New ListView() : Me._screenView = New PictureBox() : Me._thermalImageOrigin = New PictureBox()
        Me._infoLabel1 = New Label() : Me._maxLabel = New Label() : Me._infoLabel2 = New Label()
        Me._avgLabel = New Label() : Me._infoLabel3 = New Label() : Me._minLabel = New Label()
        AddHandler Me.Load, AddressOf HandleLoad
        AddHandler Me.FormClosing, AddressOf HandleFormClosing
        AddHandler Me._findComButton.Click, AddressOf HandleRefreshClick
        AddHandler Me._comOpenButton.Click, AddressOf HandleOpenClick
        AddHandler Me._comCloseButton.Click, AddressOf HandleCloseClick
        AddHandler Me._colorSchemeRadio1.CheckedChanged, AddressOf HandleColorSchemeChanged
        AddHandler Me._colorSchemeRadio2.CheckedChanged, AddressOf HandleColorSchemeChanged
        AddHandler Me._colorSchemeRadio3.CheckedChanged, AddressOf HandleColorSchemeChanged
        Me.SuspendLayout()
        '
        ' Port: choose, find, open and close it; the picture shows whether it is open.
        '
        Me._settingsGroup1.Text = "Port" : Me._settingsGroup1.SetBounds(10, 10, 370, 80)
        Me._comPortComboBox.DropDownStyle = ComboBoxStyle.DropDownList : Me._comPortComboBox.SetBounds(10, 22, 130, 24)
        Me._findComButton.Text = "Find" : Me._findComButton.SetBounds(146, 20, 60, 25)
        Me._comOpenButton.Text = "Open" : Me._comOpenButton.SetBounds(210, 20, 60, 25)
        Me._comCloseButton.Text = "Close" : Me._comCloseButton.SetBounds(274, 20, 60, 25)
        Me._portStatusPictureBox.SetBounds(338, 21, 24, 24)
        Me._portStatusPictureBox.Image = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(ResourceStrings.RM(281)))
        Me._rs485Radio.Text = "RS485" : Me._rs485Radio.Checked = True : Me._rs485Radio.SetBounds(10, 50, 75, 24)
        Me._uartRadio.Text = "UART" : Me._uartRadio.SetBounds(90, 50, 75, 24)
        Me._settingsGroup1.Controls.AddRange(New Control() {Me._comPortComboBox, Me._findComButton, Me._comOpenButton,
            Me._comCloseButton, Me._portStatusPictureBox, Me._rs485Radio, Me._uartRadio})
        '
        ' Reading: play / stop, laser, save log and how the heat map is drawn.
        '
        Me._settingsGroup2.Text = "Reading" : Me._settingsGroup2.SetBounds(390, 10, 380, 80)
        Me._playRadio.Text = "Play" : Me._playRadio.Checked = True : Me._playRadio.SetBounds(10, 20, 65, 24)
        Me._stopRadio.Text = "Stop" : Me._stopRadio.SetBounds(80, 20, 65, 24)
        Me._laserButton.Text = "Laser" : Me._laserButton.SetBounds(160, 20, 70, 25)
        Me._fileSaveCheckBox.Text = "Save log" : Me._fileSaveCheckBox.SetBounds(240, 20, 100, 24)
        Me._checkBoxInterpolation.Text = "Smooth" : Me._checkBoxInterpolation.SetBounds(10, 50, 85, 24)
        Me._checkBoxReverse.Text = "Flip" : Me._checkBoxReverse.SetBounds(100, 50, 85, 24)
        Me._checkBoxFir.Text = "FIR" : Me._checkBoxFir.SetBounds(190, 50, 85, 24)
        Me._settingsGroup2.Controls.AddRange(New Control() {Me._playRadio, Me._stopRadio, Me._laserButton,
            Me._fileSaveCheckBox, Me._checkBoxInterpolation, Me._checkBoxReverse, Me._checkBoxFir})
        '
        ' Colour scheme with its legend, and the heat map's range.
        '
        Me._colorSchemeGroup.Text = "Colour" : Me._colorSchemeGroup.SetBounds(10, 96, 760, 56)
        Me._colorSchemeRadio1.Text = "Grey" : Me._colorSchemeRadio1.SetBounds(10, 22, 65, 24)
        Me._colorSchemeRadio2.Text = "Heat" : Me._colorSchemeRadio2.SetBounds(80, 22, 65, 24)
        Me._colorSchemeRadio3.Text = "Rainbow" : Me._colorSchemeRadio3.SetBounds(150, 22, 80, 24)
        Me._colorSchemePictureBox.SetBounds(240, 24, 256, 20)
        Me._colorSchemeRadio2.Checked = True
        Me._infoLabel4.Text = "Min" : Me._infoLabel4.SetBounds(510, 26, 35, 20)
        Me._minNumeric.Minimum = -100 : Me._minNumeric.Maximum = 500 : Me._minNumeric.SetBounds(545, 23, 70, 24)
        Me._infoLabel5.Text = "Max" : Me._infoLabel5.SetBounds(630, 26, 35, 20)
        Me._maxNumeric.Minimum = -100 : Me._maxNumeric.Maximum = 500 : Me._maxNumeric.SetBounds(665, 23, 70, 24)
        Me._colorSchemeGroup.Controls.AddRange(New Control() {Me._colorSchemeRadio1, Me._colorSchemeRadio2,
            Me._colorSchemeRadio3, Me._colorSchemePictureBox, Me._infoLabel4, Me._minNumeric, Me._infoLabel5, Me._maxNumeric})
        '
        ' The table, the heat map, the raw image and max / avg / min.
        '
        Me._tempListView.View = View.Details : Me._tempListView.GridLines = True
        Me._tempListView.SetBounds(10, 160, 760, 110)
        Me._screenView.SetBounds(10, 280, 480, 120)
        Me._thermalImageOrigin.SizeMode = PictureBoxSizeMode.StretchImage : Me._thermalImageOrigin.SetBounds(500, 280, 160, 40)
        Me._infoLabel1.Text = "Max" : Me._infoLabel1.SetBounds(500, 330, 40, 20)
        Me._maxLabel.SetBounds(540, 330, 100, 20)
        Me._infoLabel2.Text = "Avg" : Me._infoLabel2.SetBounds(500, 355, 40, 20)
        Me._avgLabel.SetBounds(540, 355, 100, 20)
        Me._infoLabel3.Text = "Min" : Me._infoLabel3.SetBounds(500, 380, 40, 20)
        Me._minLabel.SetBounds(540, 380, 100, 20)
        '
        ' LogViewerForm
        '
        Me.ClientSize = New Size(780, 410)
        Me.Text = "Thermal sensor viewer"
        Me.Controls.AddRange(New Control() {Me._settingsGroup1, Me._settingsGroup2, Me._colorSchemeGroup, Me._tempListView,
            Me._screenView, Me._thermalImageOrigin, Me._infoLabel1, Me._maxLabel, Me._infoLabel2, Me._avgLabel,
            Me._infoLabel3, Me._minLabel})
        Me._minNumeric.Value = _minAdjust
        Me._maxNumeric.Value = _maxAdjust
        AddHandler Me._minNumeric.ValueChanged, AddressOf HandleScaleChanged
        AddHandler Me._maxNumeric.ValueChanged, AddressOf HandleScaleChanged
        AddHandler Me._checkBoxFir.CheckedChanged, AddressOf HandleFirChanged
        AddHandler Me._fileSaveCheckBox.CheckedChanged, AddressOf HandleFileSaveChanged
        AddHandler Me._laserButton.Click, AddressOf HandleLaserClick
        AddHandler Me._playRadio.CheckedChanged, AddressOf HandlePlayChanged
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents RadioButton_485 As RadioButton
    Friend WithEvents Label6 As Label
    Friend WithEvents BT_LASER As System.Windows.Forms.Button
    Friend WithEvents Label3 As Label
    Friend PictureBox2 As PictureBox
    Friend WithEvents RadioButton_UART As RadioButton
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents LB_MIN As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents LB_AVG As Label
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents LB_MAX As Label
    Friend WithEvents RadioButton_PLAY As RadioButton
    Friend PictureBox7 As PictureBox
    Friend WithEvents RadioButton_STOP As RadioButton
    Friend WithEvents Label16 As Label
    Friend WithEvents CheckBox_FILE_SAVE As CheckBox
    Friend WithEvents SCREEN_VIEW As PictureBox
    Friend WithEvents GroupBox_ColorScheme As GroupBox
    Friend WithEvents RadioButton_3 As RadioButton
    Friend WithEvents RadioButton_1 As RadioButton
    Friend WithEvents RadioButton_2 As RadioButton
    Friend WithEvents PictureBox_Color_Scheme As PictureBox
    Friend WithEvents NumericUpDown_Max As NumericUpDown
    Friend WithEvents NumericUpDown_min As NumericUpDown
    Friend WithEvents ListView_Temp As ListView
    Friend WithEvents Bt_Find_COM As Button
    Friend WithEvents ComboBox_COMLIST As ComboBox
    Friend WithEvents Bt_COM_CLOSE As Button
    Friend WithEvents Bt_COM_OPEN As Button
    Friend WithEvents Label2 As Label
    Friend WithEvents LB_CONNECTION As Label
    Friend WithEvents PictureBox_PORT_STATUS As PictureBox
    Friend WithEvents Label1 As Label
    Friend WithEvents TOP_bar As Panel
    Friend WithEvents THERMAL_IMAGE_ORIGIN As PictureBox
    Friend WithEvents Label9 As Label
    Friend WithEvents PictureBox_exit As PictureBox
    Friend PictureBox6 As PictureBox
    Friend WithEvents Label11 As Label
    Friend WithEvents GroupBox4 As GroupBox
    Friend WithEvents GroupBox5 As GroupBox
    Friend WithEvents Label8 As Label
End Class
