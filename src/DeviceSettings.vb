''' <summary>
''' The RS485 side of the module: the CRC-16/Modbus of a frame and the 8-byte requests that the
''' viewer writes to the form's serial port.
''' </summary>
Public Class DeviceSettings
    Public ReadOnly PollRegister As UShort = &H100
    Public ReadOnly LaserRegister As UShort = &H200
    Public Checksum As UShort
    Public ReceivedChecksum As UShort

    ''' <summary>CRC-16/Modbus (polynomial A001h reflected, start FFFFh) of data(0 .. length - 1).</summary>
    Public Function ComputeChecksum(data As Byte(), length As UShort) As UShort
        Dim crc As Integer = &HFFFF
        For i As Integer = 0 To length - 1
            crc = crc Xor data(i)
            For bit As Integer = 1 To 8
                If (crc And 1) <> 0 Then crc = (crc >> 1) Xor &HA001 Else crc >>= 1
            Next
        Next
        Return CUShort(crc)
    End Function

    ''' <summary>
    ''' Writes [address][function][register hi][register lo][value hi][value lo][CRC lo][CRC hi].
    ''' </summary>
    Public Sub SendRequest(address As Byte, register As UShort, functionCode As UShort, value As UShort)
        Dim request As Byte() = {address, CByte(functionCode), CByte(register >> 8), CByte(register And &HFF),
                                 CByte(value >> 8), CByte(value And &HFF), 0, 0}
        Dim crc As UShort = ComputeChecksum(request, 6)
        request(6) = CByte(crc And &HFF)
        request(7) = CByte(crc >> 8)
        LogViewerForm.Instance._serialPort.Write(request, 0, request.Length)
    End Sub
End Class
