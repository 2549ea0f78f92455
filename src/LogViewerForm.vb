' Declares the fields of a WinForms form that talks to a device over a serial port and shows
' captured frames. The fields cover the serial port, a command buffer, frame and image buffers, a
' temperature array, log-file state and display settings. The constructor loads two bitmaps
' embedded in the assembly before building the controls. SendCommand sends a command and a value
' byte in one write from the reused command buffer. A thread-pool timer delegate bound to
' OnTimerTick and a WinForms timer provide periodic work.
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public NotInheritable Class LogViewerForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shared, so every form instance and other code read the same reference; nothing shown here
    ''' assigns it.
    ''' </summary>
    Public Shared Instance As LogViewerForm
    Public SettingsStore As DeviceSettings = New DeviceSettings()
    Private _heatmapRenderer As HeatmapRenderer = New HeatmapRenderer()
    Private _firFilter As LinearPredictor = New LinearPredictor()

    ''' <summary>
    ''' A System.Threading.Timer runs its callback on a thread-pool thread, so code reached through
    ''' it must marshal any control access back to the UI thread with Invoke or BeginInvoke.
    ''' </summary>
    Private _pollTimer As System.Threading.Timer
    ''' <summary>
    ''' The delegate is built when the field is initialized, before the constructor body runs. It
    ''' only fires once a timer is created with it, and _pollTimer is not created in the code shown.
    ''' </summary>
    Private _pollCallback As System.Threading.TimerCallback = New System.Threading.TimerCallback(AddressOf OnTimerTick)
    ''' <summary>
    ''' The fields declared Shared belong to the class rather than to one form, so a second instance
    ''' of the form would see and change the same values.
    ''' </summary>
    Private Shared _shutterFlag As Byte
    Private Shared _calibrationFlag As Byte
    ''' <summary>
    ''' Initial values come from ConstantTable.GetConstant by integer key. CByte, CUShort and CShort
    ''' raise an OverflowException when the returned value does not fit the target type.
    ''' </summary>
    Public ColorScheme As Byte = CByte(ConstantTable.GetConstant(3820))
    Private Shared _syncFlag As Byte
    Private Shared _trimFlag As Byte
    Private Shared _powerFlag As Byte
    Private _playing As Byte = CByte(ConstantTable.GetConstant(3824))
    Private Shared _pixelCount As UShort
    Private _pollPeriod As UShort = CUShort(ConstantTable.GetConstant(3828))
    Public ReceivedLength As UShort = CUShort(ConstantTable.GetConstant(3832))
    Public ImageBuffer() As Byte
    ''' <summary>
    ''' Visual Basic array bounds are upper indexes, so subtracting one makes the length exactly
    ''' equal to the constant. For example, a constant of 10 gives indexes 0 through 9.
    ''' </summary>
    Private _temperatures() As Single = New Single(ConstantTable.GetConstant(3836) - 1) {}
    Public FrameLength As Integer
    Private _highByte As Short
    Private _lowByte As Short
    Public ModuleAddress As Byte = CByte(ConstantTable.GetConstant(3840))
    Private _dataFolder As String
    Private _logEnabled As Boolean = CBool(ConstantTable.GetConstant(3844))
    Private _captureIndex As Integer = ConstantTable.GetConstant(3848)
    Private _statusText As String
    Private _gainLevel As Byte = CByte(ConstantTable.GetConstant(3852))
    Private _laserRequested As Byte = CByte(ConstantTable.GetConstant(3856))
    Private _lastCaptureTime As DateTime
    Private _pixelIndex As Byte
    Private _frameAccepted As Boolean = CBool(ConstantTable.GetConstant(3860))
    Private _rowItem As System.Windows.Forms.ListViewItem
    Private _colorMode As Byte = CByte(ConstantTable.GetConstant(3864))
    Private _minAdjust As Short = CShort(ConstantTable.GetConstant(3868))
    Private _maxAdjust As Short = CShort(ConstantTable.GetConstant(3872))

    Private _row As UShort
    Private _index As UShort
    ''' <summary>
    ''' Sized by a constant. SendCommand writes at three fixed indexes and sends a fixed offset and
    ''' count, all of which must lie inside this length or the write throws.
    ''' </summary>
    Private _commandBuffer() As Byte = New Byte(ConstantTable.GetConstant(3876) - 1) {}
    Private _logCounter As Integer = ConstantTable.GetConstant(3880)
    Private _logFileOpen As Boolean = CBool(ConstantTable.GetConstant(3884))
    ''' <summary>
    ''' Paired with _logFileOpen and _logFilePath. Writes buffered in the StreamWriter reach the
    ''' file only when it is flushed or closed.
    ''' </summary>
    Private _logWriter As System.IO.StreamWriter
    Private _ambientTemperature As Single
    Private _logFilePath As String
    Private _saveFolder As String
    Private _firEnabled As Boolean = CBool(ConstantTable.GetConstant(3888))
    Private _minPoint As Point
    Private _maxPoint As Point

    Private _originBitmap As Bitmap
    Private _colorSchemeBitmap As Bitmap

    Private _components As System.ComponentModel.IContainer

    ''' <summary>
    ''' The two embedded images are decoded before InitializeComponent runs. If a resource name does
    ''' not match exactly, including the namespace prefix and letter case, the stream is Nothing and
    ''' the Bitmap constructor throws.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        _minPoint = New Point(0, 0)
        _maxPoint = New Point(0, 0)
        ' GDI+ needs the source stream to stay open for the whole life of a Bitmap, so the
        ' resource stream is deliberately not disposed here.
        _originBitmap = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("Holders.ThermalOrigin.png"))
        _colorSchemeBitmap = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("Holders.ColorScheme.png"))
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Only three positions of the shared _commandBuffer are rewritten, and every other byte keeps
    ''' whatever it held before. Two calls that overlap would mix their command and value bytes in
    ''' the same buffer.
    ''' </summary>
    Private Sub SendCommand(ByVal command As Byte, ByVal value As Byte)
        ' The fixed byte, the index positions, and the write offset and count all come from
        ' ConstantTable, so the frame layout changes only by changing those keys.
        _commandBuffer(ConstantTable.GetConstant(184)) = CByte(ConstantTable.GetConstant(188))
        _commandBuffer(ConstantTable.GetConstant(192)) = command
        _commandBuffer(ConstantTable.GetConstant(196)) = value
        ' SerialPort.Write throws InvalidOperationException if the port is not open, so callers
        ' must open _serialPort first.
        _serialPort.Write(_commandBuffer, ConstantTable.GetConstant(200), ConstantTable.GetConstant(204))
    End Sub

    ''' <summary>
    ''' WithEvents lets methods with Handles clauses attach to these controls. Assigning a new
    ''' control to a field moves those handlers to the new object.
    ''' </summary>
    Friend WithEvents _rs485Radio As System.Windows.Forms.RadioButton
    Friend WithEvents _infoLabel6 As System.Windows.Forms.Label
    Friend WithEvents _laserButton As System.Windows.Forms.Button
    Friend WithEvents _infoLabel3 As System.Windows.Forms.Label
    Friend WithEvents _pictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents _uartRadio As System.Windows.Forms.RadioButton
    Friend WithEvents _settingsGroup3 As System.Windows.Forms.GroupBox
    Friend WithEvents _minLabel As System.Windows.Forms.Label
    Friend WithEvents _settingsGroup1 As System.Windows.Forms.GroupBox
    Friend WithEvents _avgLabel As System.Windows.Forms.Label
    Friend WithEvents _settingsGroup2 As System.Windows.Forms.GroupBox
    Friend WithEvents _maxLabel As System.Windows.Forms.Label
    Friend WithEvents _playRadio As System.Windows.Forms.RadioButton
    Friend WithEvents _pictureBox7 As System.Windows.Forms.PictureBox
    Friend WithEvents _stopRadio As System.Windows.Forms.RadioButton
    Friend WithEvents _infoLabel16 As System.Windows.Forms.Label
    Friend WithEvents _fileSaveCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _screenView As System.Windows.Forms.PictureBox
    Friend WithEvents _colorSchemeGroup As System.Windows.Forms.GroupBox
    Friend WithEvents _colorSchemeRadio3 As System.Windows.Forms.RadioButton
    Friend WithEvents _colorSchemeRadio1 As System.Windows.Forms.RadioButton
    Friend WithEvents _colorSchemeRadio2 As System.Windows.Forms.RadioButton
    Friend WithEvents _colorSchemePictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents _maxNumeric As System.Windows.Forms.NumericUpDown
    Friend WithEvents _minNumeric As System.Windows.Forms.NumericUpDown
    Friend WithEvents _tempListView As System.Windows.Forms.ListView
    Friend WithEvents _findComButton As System.Windows.Forms.Button
    Friend WithEvents _comPortComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _comCloseButton As System.Windows.Forms.Button
    Friend WithEvents _comOpenButton As System.Windows.Forms.Button
    Friend WithEvents _infoLabel2 As System.Windows.Forms.Label
    Friend WithEvents _connectionLabel As System.Windows.Forms.Label
    Friend WithEvents _portStatusPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents _infoLabel1 As System.Windows.Forms.Label
    Friend WithEvents _topBarPanel As System.Windows.Forms.Panel
    Friend WithEvents _thermalImageOrigin As System.Windows.Forms.PictureBox
    Friend WithEvents _infoLabel9 As System.Windows.Forms.Label
    Friend WithEvents _exitPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents _pictureBox6 As System.Windows.Forms.PictureBox
    Friend WithEvents _infoLabel11 As System.Windows.Forms.Label
    Friend WithEvents _settingsGroup4 As System.Windows.Forms.GroupBox
    Friend WithEvents _settingsGroup5 As System.Windows.Forms.GroupBox
    Friend WithEvents _infoLabel8 As System.Windows.Forms.Label
    Friend WithEvents _groupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents _checkBoxInterpolation As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' Any DataReceived handler on this port runs on a secondary thread, not the UI thread.
    ''' </summary>
    Friend WithEvents _serialPort As System.IO.Ports.SerialPort
    Friend WithEvents _infoLabel17 As System.Windows.Forms.Label
    Friend WithEvents _checkBoxExpansion As System.Windows.Forms.CheckBox
    Friend WithEvents _pictureBox5 As System.Windows.Forms.PictureBox
    ''' <summary>
    ''' A Windows.Forms.Timer ticks on the UI thread, unlike _pollTimer, so its handlers can touch
    ''' controls directly but block the UI while they run.
    ''' </summary>
    Friend WithEvents _fiveSecondTimer As System.Windows.Forms.Timer
    Friend WithEvents _checkBoxReverse As System.Windows.Forms.CheckBox
    Friend WithEvents _infoLabel5 As System.Windows.Forms.Label
    Friend WithEvents _infoLabel4 As System.Windows.Forms.Label
    Friend WithEvents _checkBoxFir As System.Windows.Forms.CheckBox
    Friend WithEvents _groupBox7 As System.Windows.Forms.GroupBox
    Friend WithEvents _infoLabel10 As System.Windows.Forms.Label
    Friend WithEvents _infoLabel7 As System.Windows.Forms.Label
End Class
