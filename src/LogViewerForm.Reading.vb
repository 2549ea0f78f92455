' Handles one serial receive event for the form. It reads a frame that begins with a length byte.
' When the length matches and the selected mode's check passes (a checksum for RS-485, three fixed
' bytes for UART), it decodes an ambient value and the per-pixel values from byte pairs. An
' accepted frame then feeds the optional filter, the list view, the rendered image, an appended
' log line and the max/average/min labels. While the port is open, the method then sends the next
' request, either the laser command or the regular poll from SendPollRequest, and sets the
' accepted flag again from the constant table.
Imports System.IO
Imports System.Text

Partial Public NotInheritable Class LogViewerForm
    Inherits Form

    ''' <summary>
    ''' Runs on the UI thread only: when called from another thread it re-invokes itself there. The
    ''' state argument is used only to forward that re-invocation and is not otherwise read.
    ''' </summary>
    Private Sub ProcessSerialData(ByVal state As Boolean)
        If (Me.InvokeRequired()) Then                                   'need to cross thread

            ' Invoke blocks until the UI thread has run the whole method, so every control and
            ' field update below happens on that thread.
            Me.Invoke(
                New SerialUpdateHandler(AddressOf ProcessSerialData),
                    New Object() {state}
            )

            ' Without this exit the body would run a second time on the calling thread, reading
            ' the port again and touching controls across threads.
            Exit Sub

        End If
        'UART functions for read & write
        _lastCaptureTime = Now()
        ' When the port is closed nothing is read and the request block at the end is skipped too,
        ' so polling stops until something else sends a request.
        If _serialPort.IsOpen Then

            ' The first byte is the frame length. A frame is only parsed when it equals
            ' FrameLength; otherwise the input buffer is discarded.
            ReceivedLength = CUShort(_serialPort.ReadByte)

            If ReceivedLength = FrameLength Then

                ' Read writes ReceivedLength bytes starting at a table offset, so the fresh array
                ' must have room for that offset plus the length.
                ReDim ImageBuffer(ReceivedLength - ConstantTable.GetInt32(216) + ConstantTable.GetInt32(220) - 1)

                ' Each Read blocks until at least one byte is available or the port's read timeout
                ' elapses. Nothing here catches a timeout.
                Dim received As Integer = _serialPort.Read(ImageBuffer, ConstantTable.GetInt32(224), ReceivedLength)
                ' Read returns only what has arrived so far, so it goes on until the whole frame is in.
                Do While received < ReceivedLength
                    received += _serialPort.Read(ImageBuffer, ConstantTable.GetInt32(224) + received, ReceivedLength - received)
                Loop

                If _rs485Radio.Checked Then

                    ' The checksum covers the buffer up to a tail length from the table. The
                    ' received checksum is rebuilt from two tail bytes: the first is shifted left,
                    ' then ORed with the second.
                    SettingsStore.Checksum = SettingsStore.ComputeChecksum(ImageBuffer, CUShort(ReceivedLength - ConstantTable.GetInt32(228)))
                    SettingsStore.ReceivedChecksum = ImageBuffer(ReceivedLength - ConstantTable.GetInt32(232))
                    SettingsStore.ReceivedChecksum <<= ConstantTable.GetInt32(236)
                    SettingsStore.ReceivedChecksum = SettingsStore.ReceivedChecksum Or ImageBuffer(ReceivedLength - ConstantTable.GetInt32(240))
                    ' On a mismatch the table keeps the previous frame's values and
                    ' _frameAccepted is left unchanged.
                    If SettingsStore.Checksum = SettingsStore.ReceivedChecksum Then
                        ' Each value is decoded as (high byte shifted left + low byte) / divisor.
                        ' The offsets, shift and divisor all come from the table.
                        _highByte = ImageBuffer(ConstantTable.GetInt32(244))
                        _lowByte = ImageBuffer(ConstantTable.GetInt32(248))
                        _highByte <<= ConstantTable.GetInt32(252)
                        _ambientTemperature = (_highByte + _lowByte) / ConstantTable.GetSingle(256)
                        _pixelIndex = CByte(ConstantTable.GetInt32(260))
                        ' Pixel bytes sit at stride × index + offset. The loop is do-while, so it
                        ' runs at least once even if the start is past the bound. CByte throws if
                        ' the incremented index passes 255.
                        Do
                            _highByte = ImageBuffer(ConstantTable.GetInt32(264) * _pixelIndex + ConstantTable.GetInt32(268))
                            _lowByte = ImageBuffer(ConstantTable.GetInt32(272) * _pixelIndex + ConstantTable.GetInt32(276))
                            _highByte <<= ConstantTable.GetInt32(280)
                            _temperatures(_pixelIndex) = (_highByte + _lowByte) / ConstantTable.GetSingle(284)
                            _pixelIndex = CByte(_pixelIndex + ConstantTable.GetInt32(288))
                        Loop While _pixelIndex <= ConstantTable.GetInt32(292)

                        ' This assignment is the only way this branch lets the display section
                        ' below run.
                        _frameAccepted = ConstantTable.GetInt32(296) <> 0

                    End If

                ElseIf _uartRadio.Checked Then

                    ' UART frames carry no checksum. Instead, three buffer positions must hold
                    ' fixed values. The non-short-circuit And evaluates all three comparisons.
                    If (ImageBuffer(ConstantTable.GetInt32(300)) = ConstantTable.GetInt32(304)) And (ImageBuffer(ConstantTable.GetInt32(308)) = ConstantTable.GetInt32(312)) And (ImageBuffer(ConstantTable.GetInt32(316)) = ConstantTable.GetInt32(320)) Then
                        ' This uses the same decoding as the RS-485 branch but its own table
                        ' entries, so the two frame layouts can differ.
                        _highByte = ImageBuffer(ConstantTable.GetInt32(324))
                        _lowByte = ImageBuffer(ConstantTable.GetInt32(328))
                        _highByte <<= ConstantTable.GetInt32(332)
                        _ambientTemperature = (_highByte + _lowByte) / ConstantTable.GetSingle(336)
                        _pixelIndex = CByte(ConstantTable.GetInt32(340))
                        Do
                            _highByte = ImageBuffer(ConstantTable.GetInt32(344) * _pixelIndex + ConstantTable.GetInt32(348))
                            _lowByte = ImageBuffer(ConstantTable.GetInt32(352) * _pixelIndex + ConstantTable.GetInt32(356))
                            _highByte <<= ConstantTable.GetInt32(360)
                            _temperatures(_pixelIndex) = (_highByte + _lowByte) / ConstantTable.GetSingle(364)
                            _pixelIndex = CByte(_pixelIndex + ConstantTable.GetInt32(368))
                        Loop While _pixelIndex <= ConstantTable.GetInt32(372)

                        _frameAccepted = ConstantTable.GetInt32(376) <> 0

                    End If

                End If


                ' With neither mode radio checked, nothing is decoded and the flag keeps whatever
                ' value it held before.
                If _frameAccepted Then
                    If _firEnabled Then
                        ' The filter is called only when enabled, and only for accepted frames.
                        _firFilter.ProcessSamples(_temperatures)
                    End If
                    ' BeginUpdate and EndUpdate suppress redraws while the list is cleared and
                    ' refilled.
                    Me._tempListView.BeginUpdate()
                    Me._tempListView.Items.Clear()
                    _row = CUShort(ConstantTable.GetInt32(380))
                    Do
                        _rowItem = New ListViewItem(CStr(_row))
                        Me._tempListView.Items.Add(_rowItem)
                        _index = CUShort(ConstantTable.GetInt32(384))
                        ' Items(_row) must be the row just added, so row numbers must match
                        ' list positions counted from the Clear.
                        Do
                            ' The cell in column _index of row _row shows entry stride × _index +
                            ' _row, so consecutive array entries run down a column rather than
                            ' across a row.
                            Me._tempListView.Items(_row).SubItems.Add(Format(_temperatures(ConstantTable.GetInt32(388) * _index + _row), ResourceStrings.GetString(296)))
                            _index = CUShort(_index + ConstantTable.GetInt32(392))
                        Loop While _index <= ConstantTable.GetInt32(396)
                        _row = CUShort(_row + ConstantTable.GetInt32(400))
                    Loop While _row <= ConstantTable.GetInt32(404)
                    Me._tempListView.EndUpdate()
                    ' Each render returns a new bitmap, so the one shown before is released.
                    Dim previousImage As Image = _screenView.Image
                    _screenView.Image = _heatmapRenderer.RenderArrayToBitmap(_temperatures, _maxAdjust, _minAdjust, _colorMode)
                    If previousImage IsNot Nothing Then previousImage.Dispose()
                    ' The raw picture shows the source bitmap that the render rewrote in place.
                    _thermalImageOrigin.Invalidate()

                    If _logEnabled Then
                        Dim logLine As String
                        ' The line starts with the counter, the capture time and the ambient value
                        ' with separators. Each pixel value and a separator is then appended in
                        ' array order.
                        logLine = Format(_logCounter, ResourceStrings.GetString(307)) & Format(_lastCaptureTime, ResourceStrings.GetString(324)) & ResourceStrings.GetString(365) & _ambientTemperature.ToString() & ResourceStrings.GetString(372)
                        _index = CUShort(ConstantTable.GetInt32(432))
                        Do
                            logLine = logLine & Format(_temperatures(_index), ResourceStrings.GetString(296)) & ResourceStrings.GetString(381)
                            _index = CUShort(_index + ConstantTable.GetInt32(436))
                        Loop While _index <= ConstantTable.GetInt32(440)
                        ' The counter wraps back to a table value once it reaches the limit.
                        _logCounter += ConstantTable.GetInt32(444)
                        If _logCounter >= ConstantTable.GetInt32(448) Then
                            _logCounter = ConstantTable.GetInt32(452)
                        End If
                        Try
                            _logFileOpen = ConstantTable.GetInt32(456) <> 0
                            ' A new writer is opened for each line and closed inside Using, so the
                            ' file is not held open between frames.
                            _logWriter = New StreamWriter(_logFilePath, ConstantTable.GetInt32(460) <> 0, Encoding.Default)
                            ' Using closes the file even when a write fails.
                            Using _logWriter
                                _logWriter.WriteLine(logLine)
                                _logWriter.Flush()
                                _logWriter.Close()
                            End Using
                            ' If opening or writing throws, the empty Catch swallows it. The line
                            ' is lost and _logFileOpen keeps the value set before the Try.
                            _logFileOpen = ConstantTable.GetInt32(464) <> 0
                        Catch ex As Exception
                        End Try
                        logLine = String.Empty
                    End If

                    ' Max, Average and Min run over the whole array, including any entries the
                    ' decode loop did not write.
                    _maxLabel.Text = Format(_temperatures.Max(), ResourceStrings.GetString(384))
                    _avgLabel.Text = Format(_temperatures.Average(), ResourceStrings.GetString(384))
                    _minLabel.Text = Format(_temperatures.Min(), ResourceStrings.GetString(384))

                Else
                    ' This branch runs for a frame of the right length whose flag is not set. That
                    ' covers a frame that failed its check with the flag already clear, and a
                    ' frame received with no mode selected.
                    _serialPort.DiscardInBuffer()
                End If

            Else
                _serialPort.DiscardInBuffer()
            End If

        End If

        If _serialPort.IsOpen Then
            ' Any nonzero _laserRequested sends the laser command in place of the poll. The flag
            ' is then overwritten from the table.
            If _laserRequested = 0 Then
                SendPollRequest()

            Else
                _laserRequested = CByte(ConstantTable.GetInt32(484))
                If _rs485Radio.Checked Then

                    SettingsStore.SendRequest(ModuleAddress, SettingsStore.LaserRegister, CUShort(ConstantTable.GetInt32(488)), CUShort(ConstantTable.GetInt32(492)))

                ElseIf _uartRadio.Checked Then
                    SendCommand(CByte(ConstantTable.GetInt32(496)), CByte(ConstantTable.GetInt32(500)))
                End If
            End If

            ' This runs after every frame while the port is open, so each frame's acceptance
            ' starts from this table value, not from the previous frame's.
            _frameAccepted = ConstantTable.GetInt32(504) <> 0

        End If
    End Sub

    ''' <summary>
    ''' The usual request of the selected mode, whose answer the next poll reads.
    ''' </summary>
    Private Sub SendPollRequest()
        ' RS-485 sends a register request to ModuleAddress through SettingsStore, and UART sends a
        ' two-byte command. With neither radio checked, nothing is sent.
        If _rs485Radio.Checked Then

            SettingsStore.SendRequest(ModuleAddress, SettingsStore.PollRegister, CUShort(ConstantTable.GetInt32(468)), CUShort(ConstantTable.GetInt32(472)))

        ElseIf _uartRadio.Checked Then
            SendCommand(CByte(ConstantTable.GetInt32(476)), CByte(ConstantTable.GetInt32(480)))
        End If
    End Sub

End Class
