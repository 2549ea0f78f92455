' Sets up and tears down a form that polls a serial device on a timer and shows readings in a list
' view and a colour legend. Loading creates the data folder, fills the port list, loads the
' renderer's bitmaps, starts the poll timer, adds the list columns and initializes the filter, in
' that order. The open, refresh and close handlers share _serialPort and the status picture, and
' opening sends the first poll request. The scale, filter, file-save, laser and play handlers
' store their state in fields of the class, and play also reschedules the timer. Closing stops the
' timer, closes the log writer and the port, and saves settings.
Imports System.IO
Imports System.Reflection
Imports System.Threading

Partial Public NotInheritable Class LogViewerForm
    Inherits Form

    Private Sub HandleLoad(sender As Object, e As EventArgs)
        ' Instance is set first, before any step that can throw.
        Instance = Me
        ' Any error here is swallowed and loading goes on. _dataFolder stays set if Path.Combine
        ' succeeded, even when the directory could not be created.
        Try
            ' Make sure the data directory exists.
            ' ----------------------------------------------
            _dataFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ResourceStrings.RM(397))
            If Not Directory.Exists(_dataFolder) Then
                Directory.CreateDirectory(_dataFolder)
            End If
        Catch Ex As Exception
        End Try
        ' Setting SelectedIndex throws when the index is outside the items, for example when no
        ' ports exist. The catch shows a message instead of ending the load.
        Try
            For Each portName As String In IO.Ports.SerialPort.GetPortNames()
                _comPortComboBox.Items.Add(portName)
            Next
            _comPortComboBox.SelectedIndex = ConstantTable.GetValue(516)
        Catch Ex As Exception
            MessageBox.Show(ResourceStrings.RM(416))
        End Try
        _heatmapRenderer.LoadSourceBitmaps()
        ' The Change call right after this replaces the due time given here. It uses the same pair
        ' of values as the Play branch of HandlePlayChanged, so polling starts on load.
        _pollTimer = New Threading.Timer(_pollCallback, ConstantTable.GetValue(520) <> 0, ConstantTable.GetValue(524), _pollPeriod)
        _pollTimer.Change(ConstantTable.GetValue(528), ConstantTable.GetValue(532))
        ' Add the datacolumns to the listview
        ' -------------------------------------------------------------------------
        Dim arguments(ConstantTable.GetValue(540) - 1) As Object
        arguments(ConstantTable.GetValue(544)) = ConstantTable.GetValue(548) <> 0
        _tempListView.GetType().InvokeMember(ResourceStrings.RM(511), CType(ConstantTable.GetValue(536), BindingFlags), Nothing, _tempListView, arguments)
        ' Columns are added in this order, which fixes each column's index in the list view.
        _tempListView.Columns.Add(ResourceStrings.RM(540), ConstantTable.GetValue(552), CType(ConstantTable.GetValue(556), HorizontalAlignment))
        _tempListView.Columns.Add(ResourceStrings.RM(545), ConstantTable.GetValue(560), CType(ConstantTable.GetValue(564), HorizontalAlignment))
        _tempListView.Columns.Add(ResourceStrings.RM(548), ConstantTable.GetValue(568), CType(ConstantTable.GetValue(572), HorizontalAlignment))
        _tempListView.Columns.Add(ResourceStrings.RM(551), ConstantTable.GetValue(576), CType(ConstantTable.GetValue(580), HorizontalAlignment))
        _tempListView.Columns.Add(ResourceStrings.RM(554), ConstantTable.GetValue(584), CType(ConstantTable.GetValue(588), HorizontalAlignment))
        _tempListView.Columns.Add(ResourceStrings.RM(557), ConstantTable.GetValue(592), CType(ConstantTable.GetValue(596), HorizontalAlignment))
        _tempListView.Columns.Add(ResourceStrings.RM(560), ConstantTable.GetValue(600), CType(ConstantTable.GetValue(604), HorizontalAlignment))
        _tempListView.Columns.Add(ResourceStrings.RM(563), ConstantTable.GetValue(608), CType(ConstantTable.GetValue(612), HorizontalAlignment))
        _tempListView.Columns.Add(ResourceStrings.RM(566), ConstantTable.GetValue(616), CType(ConstantTable.GetValue(620), HorizontalAlignment))
        _tempListView.Columns.Add(ResourceStrings.RM(569), ConstantTable.GetValue(624), CType(ConstantTable.GetValue(628), HorizontalAlignment))
        _tempListView.Columns.Add(ResourceStrings.RM(572), ConstantTable.GetValue(632), CType(ConstantTable.GetValue(636), HorizontalAlignment))
        _tempListView.Columns.Add(ResourceStrings.RM(575), ConstantTable.GetValue(640), CType(ConstantTable.GetValue(644), HorizontalAlignment))
        _tempListView.Columns.Add(ResourceStrings.RM(580), ConstantTable.GetValue(648), CType(ConstantTable.GetValue(652), HorizontalAlignment))
        _tempListView.Columns.Add(ResourceStrings.RM(585), ConstantTable.GetValue(656), CType(ConstantTable.GetValue(660), HorizontalAlignment))
        _tempListView.Columns.Add(ResourceStrings.RM(590), ConstantTable.GetValue(664), CType(ConstantTable.GetValue(668), HorizontalAlignment))
        _tempListView.Columns.Add(ResourceStrings.RM(595), ConstantTable.GetValue(672), CType(ConstantTable.GetValue(676), HorizontalAlignment))
        _tempListView.Columns.Add(ResourceStrings.RM(600), ConstantTable.GetValue(680), CType(ConstantTable.GetValue(684), HorizontalAlignment))
        ' The filter is initialized after the columns, and the form is shown only once every step
        ' above has run.
        _firFilter.Initialize()
        ' All setup.
        Me.Visible = ConstantTable.GetValue(688) <> 0
    End Sub
    ''' <summary>
    ''' The timer, the writer and the port are released in separate guarded steps, so a failure in
    ''' the first Try does not stop the port from closing.
    ''' </summary>
    Private Sub HandleFormClosing(sender As Object, e As FormClosingEventArgs)
        Try
            ' The timer is stopped and released only while playing. When stopped it is left as it
            ' is.
            If _playing = ConstantTable.GetValue(692) Then
                ' The timer is rescheduled with the Stop values from HandlePlayChanged before it
                ' is disposed.
                _pollTimer.Change(ConstantTable.GetValue(696), ConstantTable.GetValue(700))
                _pollTimer.Dispose()
            End If
            If _logFileOpen Then
                Try
                    _logWriter.Close()
                Catch Ex As Exception
                End Try
            End If
        Catch Ex As Exception
        End Try
        ' Closing the port and saving settings share one Try, so an error while closing the port
        ' skips the save.
        Try
            If _serialPort.IsOpen Then
                _serialPort.Close()
            End If
            My.Settings.Save()
        Catch Ex As Exception
        End Try
    End Sub
    Private Sub HandleColorSchemeChanged(sender As Object, e As EventArgs)
        If _colorSchemeRadio1.Checked Then
            _colorMode = CByte(ConstantTable.GetValue(704))
        ElseIf _colorSchemeRadio2.Checked Then
            _colorMode = CByte(ConstantTable.GetValue(708))
        ElseIf _colorSchemeRadio3.Checked Then
            _colorMode = CByte(ConstantTable.GetValue(712))
        End If
        ' If no radio button is checked, the previous mode is kept and the legend is drawn with
        ' it.
        ' The legend copy and the legend shown before are released once the new one is shown.
        Dim previousLegend As Image = _colorSchemePictureBox.Image
        ' New Bitmap copies the legend, so the picture box keeps a valid image after Using
        ' disposes the original.
        Using legend As Image = _heatmapRenderer.DrawLegend(_colorMode)
            _colorSchemePictureBox.Image = New Bitmap(legend)
        End Using
        ' The old image is disposed only after the new one is assigned, so the box never holds a
        ' disposed image.
        If previousLegend IsNot Nothing Then previousLegend.Dispose()
    End Sub
    Private Sub HandleRefreshClick(sender As Object, e As EventArgs)
        If _serialPort.IsOpen Then
            _serialPort.Close()
            ' Closing the port here also resets the status picture to the image used by
            ' HandleCloseClick.
            _portStatusPictureBox.Image = New Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream(ResourceStrings.RM(281)))
        End If
        _comPortComboBox.Items.Clear()
        For Each portName As String In IO.Ports.SerialPort.GetPortNames()
            _comPortComboBox.Items.Add(portName)
        Next
        ' If neither condition holds, the list is left with no selection after Clear.
        If _comPortComboBox.Items.Count > ConstantTable.GetValue(724) Then
            _comPortComboBox.SelectedIndex = ConstantTable.GetValue(728)
            MessageBox.Show(ResourceStrings.RM(605), ResourceStrings.RM(664))
        ElseIf _comPortComboBox.Items.Count = 0 Then
            MessageBox.Show(ResourceStrings.RM(687))
        End If
    End Sub
    Private Sub HandleOpenClick(sender As Object, e As EventArgs)
        Try
            ' With no item selected, CStr gives Nothing and setting PortName throws. The catch
            ' reports this and leaves the port closed.
            _serialPort.PortName = CStr(_comPortComboBox.SelectedItem)
            ' The baud rate is fixed and is not taken from the form.
            _serialPort.BaudRate = 115200
            _serialPort.Open()
        Catch Ex As Exception
            MessageBox.Show("The port could not be opened.")
            Exit Sub
        End Try
        ' Every frame starts with its length: 133 bytes follow in both modes.
        FrameLength = 133
        _portStatusPictureBox.Image = New Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream("Holders.PortOpen.png"))
        ' Each poll reads the answer to the previous request, so the first request goes out now.
        SendPollRequest()
    End Sub
    Private Sub HandleCloseClick(sender As Object, e As EventArgs)
        If _serialPort.IsOpen Then
            _serialPort.Close()
        End If
        _portStatusPictureBox.Image = New Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream(ResourceStrings.RM(281)))
    End Sub
    Private Sub HandleScaleChanged(sender As Object, e As EventArgs)
        ' CShort rounds half to even, so 2.5 becomes 2 and 3.5 becomes 4. A value outside the
        ' Int16 range throws OverflowException.
        _maxAdjust = CShort(_maxNumeric.Value)
        _minAdjust = CShort(_minNumeric.Value)
    End Sub
    Private Sub HandleFirChanged(sender As Object, e As EventArgs)
        _firEnabled = _checkBoxFir.Checked
    End Sub
    Private Sub HandleFileSaveChanged(sender As Object, e As EventArgs)
        ' Each time logging is switched on, the readings go to a new file named by the time.
        If _fileSaveCheckBox.Checked Then
            ' The name uses 24-hour time, so a check at 14:05:09 ends in _14-05-09.csv. Unchecking
            ' keeps the old path but turns logging off.
            _logFilePath = Path.Combine(_dataFolder, DateTime.Now.ToString("yyyy-MM-dd_HH-mm-ss") & ".csv")
        End If
        _logEnabled = _fileSaveCheckBox.Checked
    End Sub
    Private Sub HandleLaserClick(sender As Object, e As EventArgs)
        ' The next poll sends the laser request once instead of the usual request.
        _laserRequested = 1
    End Sub
    Private Sub HandlePlayChanged(sender As Object, e As EventArgs)
        If _playRadio.Checked Then
            _pollTimer.Change(ConstantTable.GetValue(528), ConstantTable.GetValue(532))
            ' _playing is set to 1 or 0 here, while closing compares it with a value from the
            ' table.
            _playing = 1
        Else
            _pollTimer.Change(ConstantTable.GetValue(696), ConstantTable.GetValue(700))
            _playing = 0
        End If
    End Sub
End Class
