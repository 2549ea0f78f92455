Partial Class LogViewerForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents RadioButton_485 As RadioButton
    Friend WithEvents Label6 As Label
    Friend WithEvents BT_LASER As System.Windows.Forms.Button
    Friend WithEvents Label3 As Label
    Friend WithEvents PictureBox2 As PictureBox
    Friend WithEvents RadioButton_UART As RadioButton
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents LB_MIN As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents LB_AVG As Label
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents LB_MAX As Label
    Friend WithEvents RadioButton_PLAY As RadioButton
    Friend WithEvents PictureBox7 As PictureBox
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
    Friend WithEvents PictureBox6 As PictureBox
    Friend WithEvents Label11 As Label
    Friend WithEvents GroupBox4 As GroupBox
    Friend WithEvents GroupBox5 As GroupBox
    Friend WithEvents Label8 As Label
End Class
