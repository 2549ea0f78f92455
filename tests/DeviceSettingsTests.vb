''' <summary>
''' Checks that ComputeChecksum gives the well-known CRC-16/MODBUS check value and covers only the
''' given length of a buffer.
''' </summary>
Public Class DeviceSettingsTests
    <Fact>
    Public Sub ChecksumIsCrc16ModbusOverTheGivenLength()
        Dim settings As New DeviceSettings()
        Assert.Equal(&H4B37US, settings.ComputeChecksum(Text.Encoding.ASCII.GetBytes("123456789"), 9))
        Dim request As Byte() = {1, 3, 0, 0, 0, 1, &H84, &HA}
        ' The request's last two bytes hold this checksum, low byte first.
        Assert.Equal(&HA84US, settings.ComputeChecksum(request, 6))
        request(3) = 2
        Assert.NotEqual(&HA84US, settings.ComputeChecksum(request, 6))
    End Sub
End Class
