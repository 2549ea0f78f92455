Imports System.IO
Imports System.Text

Partial Public NotInheritable Class LogViewerForm
    Inherits Form

    Private Sub ProcessSerialData(ByVal state As Boolean)
        ' Serial events arrive off the UI thread, so the whole handler is re-run on the UI thread
        ' before it touches any control.
        If (Me.InvokeRequired()) Then                                   'need to cross thread

            Me.Invoke(
                New SerialUpdateHandler(AddressOf ProcessSerialData),
                    New Object() {state}
            )

            ' Invoke waits until the UI-thread pass has finished, so this pass must stop here or
            ' the frame would be read twice.
            Exit Sub

        End If
        'UART functions for read & write
        _lastCaptureTime = Now()
        If _serialPort.IsOpen Then

            ' The first byte is the frame length. A frame is only parsed when it equals
            ' FrameCount; otherwise the input buffer is discarded.
            MaxTemperatureRaw = CUShort(_serialPort.ReadByte)

            If MaxTemperatureRaw = FrameCount Then

                ReDim ImageBuffer(MaxTemperatureRaw - ConstantTable.GetInt32(216) + ConstantTable.GetInt32(220) - 1)

                Dim received As Integer = _serialPort.Read(ImageBuffer, ConstantTable.GetInt32(224), MaxTemperatureRaw)
                ' Read returns only what has arrived so far, so it goes on until the whole frame is in.
                Do While received < MaxTemperatureRaw
                    received += _serialPort.Read(ImageBuffer, ConstantTable.GetInt32(224) + received, MaxTemperatureRaw - received)
                Loop

                If _rs485Radio.Checked Then

                    SettingsStore.Checksum = CUShort(SettingsStore.ComputeChecksum(ImageBuffer, CUShort(MaxTemperatureRaw - ConstantTable.GetInt32(228))))
                    ' The received checksum is two bytes near the frame end: the first is shifted
                    ' up, then the second is ORed in as the low part.
                    SettingsStore.ReceivedChecksum = ImageBuffer(MaxTemperatureRaw - ConstantTable.GetInt32(232))
                    SettingsStore.ReceivedChecksum <<= ConstantTable.GetInt32(236)
                    SettingsStore.ReceivedChecksum = SettingsStore.ReceivedChecksum Or ImageBuffer(MaxTemperatureRaw - ConstantTable.GetInt32(240))
                    ' On a mismatch the table keeps the previous frame's values and
                    ' _expansionEnabled is left unchanged.
                    If SettingsStore.Checksum = SettingsStore.ReceivedChecksum Then
                        _tempOffset = ImageBuffer(ConstantTable.GetInt32(244))
                        _tempScale = ImageBuffer(ConstantTable.GetInt32(248))
                        _tempOffset <<= ConstantTable.GetInt32(252)
                        _emissivity = (_tempOffset + _tempScale) / ConstantTable.GetSingle(256)
                        _brightnessLevel = CByte(ConstantTable.GetInt32(260))
                        ' The loop body runs at least once. The index is a Byte, so stepping it
                        ' past 255 throws OverflowException.
                        Do
                            _tempOffset = ImageBuffer(ConstantTable.GetInt32(264) * _brightnessLevel + ConstantTable.GetInt32(268))
                            _tempScale = ImageBuffer(ConstantTable.GetInt32(272) * _brightnessLevel + ConstantTable.GetInt32(276))
                            _tempOffset <<= ConstantTable.GetInt32(280)
                            _calibrationTable(_brightnessLevel) = (_tempOffset + _tempScale) / ConstantTable.GetSingle(284)
                            _brightnessLevel = CByte(_brightnessLevel + ConstantTable.GetInt32(288))
                        Loop While _brightnessLevel <= ConstantTable.GetInt32(292)

                        _expansionEnabled = ConstantTable.GetInt32(296) <> 0

                    End If

                ElseIf _uartRadio.Checked Then

                    ' In this mode the frame is accepted on three fixed marker bytes instead of a
                    ' checksum.
                    If (ImageBuffer(ConstantTable.GetInt32(300)) = ConstantTable.GetInt32(304)) And (ImageBuffer(ConstantTable.GetInt32(308)) = ConstantTable.GetInt32(312)) And (ImageBuffer(ConstantTable.GetInt32(316)) = ConstantTable.GetInt32(320)) Then
                        _tempOffset = ImageBuffer(ConstantTable.GetInt32(324))
                        _tempScale = ImageBuffer(ConstantTable.GetInt32(328))
                        _tempOffset <<= ConstantTable.GetInt32(332)
                        _emissivity = (_tempOffset + _tempScale) / ConstantTable.GetSingle(336)
                        _brightnessLevel = CByte(ConstantTable.GetInt32(340))
                        Do
                            _tempOffset = ImageBuffer(ConstantTable.GetInt32(344) * _brightnessLevel + ConstantTable.GetInt32(348))
                            _tempScale = ImageBuffer(ConstantTable.GetInt32(352) * _brightnessLevel + ConstantTable.GetInt32(356))
                            _tempOffset <<= ConstantTable.GetInt32(360)
                            _calibrationTable(_brightnessLevel) = (_tempOffset + _tempScale) / ConstantTable.GetSingle(364)
                            _brightnessLevel = CByte(_brightnessLevel + ConstantTable.GetInt32(368))
                        Loop While _brightnessLevel <= ConstantTable.GetInt32(372)

                        _expansionEnabled = ConstantTable.GetInt32(376) <> 0

                    End If

                End If


                If _expansionEnabled Then
                    ' The filter runs before the table, image and log, so all of them show
                    ' filtered values.
                    If _firEnabled Then
                        _layoutManager.ProcessSamples(_calibrationTable)
                    End If
                    Me._tempListView.BeginUpdate()
                    Me._tempListView.Items.Clear()
                    _frameWidth = CUShort(ConstantTable.GetInt32(380))
                    Do
                        _selectedItem = New ListViewItem(CStr(_frameWidth))
                        Me._tempListView.Items.Add(_selectedItem)
                        _frameHeight = CUShort(ConstantTable.GetInt32(384))
                        ' Items(_frameWidth) must be the row just added, so row numbers must match
                        ' list positions counted from the Clear.
                        Do
                            Me._tempListView.Items(_frameWidth).SubItems.Add(Format(_calibrationTable(ConstantTable.GetInt32(388) * _frameHeight + _frameWidth), ResourceStrings.GetString(296)).ToString())
                            _frameHeight = CUShort(_frameHeight + ConstantTable.GetInt32(392))
                        Loop While _frameHeight <= ConstantTable.GetInt32(396)
                        _frameWidth = CUShort(_frameWidth + ConstantTable.GetInt32(400))
                    Loop While _frameWidth <= ConstantTable.GetInt32(404)
                    Me._tempListView.EndUpdate()
                    ' Each render returns a new bitmap, so the one shown before is released.
                    Dim previousImage As Image = _screenView.Image
                    _screenView.Image = _frameDecoder.RenderArrayToBitmap(_calibrationTable, _maxAdjust, _minAdjust, _reverseMode)
                    If previousImage IsNot Nothing Then previousImage.Dispose()
                    ' The raw picture shows the source bitmap that the render rewrote in place.
                    _thermalImageOrigin.Invalidate()

                    If _laserOn Then
                        Dim logLine As String
                        logLine = Format(_frameSize, ResourceStrings.GetString(307)) & Format(_lastCaptureTime, ResourceStrings.GetString(324)) & ResourceStrings.GetString(365) & _emissivity.ToString() & ResourceStrings.GetString(372)
                        _frameHeight = CUShort(ConstantTable.GetInt32(432))
                        Do
                            logLine = logLine & Format(_calibrationTable(_frameHeight), ResourceStrings.GetString(296)).ToString() & ResourceStrings.GetString(381)
                            _frameHeight = CUShort(_frameHeight + ConstantTable.GetInt32(436))
                        Loop While _frameHeight <= ConstantTable.GetInt32(440)
                        _frameSize += ConstantTable.GetInt32(444)
                        ' The counter wraps, so the first field of the log line repeats after a
                        ' fixed number of readings.
                        If _frameSize >= ConstantTable.GetInt32(448) Then
                            _frameSize = ConstantTable.GetInt32(452)
                        End If
                        Try
                            _fileSaveEnabled = ConstantTable.GetInt32(456) <> 0
                            ' The file is opened and closed for each reading, so it is not held
                            ' open between polls.
                            _logWriter = New StreamWriter(_comPortName, ConstantTable.GetInt32(460) <> 0, Encoding.Default)
                            ' Using closes the file even when a write fails.
                            Using _logWriter
                                _logWriter.WriteLine(logLine)
                                _logWriter.Flush()
                                _logWriter.Close()
                            End Using
                            _fileSaveEnabled = ConstantTable.GetInt32(464) <> 0
                        Catch ex As Exception
                        End Try
                        logLine = String.Empty
                    End If

                    _maxLabel.Text = Format(_calibrationTable.Max(), ResourceStrings.GetString(384)).ToString()
                    _avgLabel.Text = Format(_calibrationTable.Average(), ResourceStrings.GetString(384)).ToString()
                    _minLabel.Text = Format(_calibrationTable.Min(), ResourceStrings.GetString(384)).ToString()

                Else
                    ' Clearing the input lets the next read start at a fresh frame instead of
                    ' leftover bytes.
                    _serialPort.DiscardInBuffer()
                End If

            Else
                _serialPort.DiscardInBuffer()
            End If

        End If

        ' After each pass the next request is sent, so the device keeps being polled.
        If _serialPort.IsOpen Then
            If _offsetLevel = 0 Then
                SendPollRequest()

            Else
                _offsetLevel = CByte(ConstantTable.GetInt32(484))
                If _rs485Radio.Checked Then

                    SettingsStore.SendRequest(FilterMode, SettingsStore.SecondaryRegister, CUShort(ConstantTable.GetInt32(488)), CUShort(ConstantTable.GetInt32(492)))

                ElseIf _uartRadio.Checked Then
                    SendCommand(CByte(ConstantTable.GetInt32(496)), CByte(ConstantTable.GetInt32(500)))
                End If
            End If

            ' Reset here so the next frame has to pass its check again before anything is shown.
            _expansionEnabled = ConstantTable.GetInt32(504) <> 0

        End If
    End Sub

    ''' <summary>
    ''' The usual request of the selected mode, whose answer the next poll reads.
    ''' </summary>
    Private Sub SendPollRequest()
        If _rs485Radio.Checked Then

            SettingsStore.SendRequest(FilterMode, SettingsStore.PrimaryRegister, CUShort(ConstantTable.GetInt32(468)), CUShort(ConstantTable.GetInt32(472)))

        ElseIf _uartRadio.Checked Then
            SendCommand(CByte(ConstantTable.GetInt32(476)), CByte(ConstantTable.GetInt32(480)))
        End If
    End Sub

End Class
