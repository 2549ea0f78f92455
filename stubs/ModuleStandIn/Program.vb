' Stand-in for the 16 x 4 thermal sensor module, which is not to be had here. The serial line is
' standard input and output (socat EXEC); it logs to standard error. For every poll it reads the
' temperature file afresh (lines starting with # skipped; ambient, then 4 lines of 16 pixels as seen on screen, in degrees C) and
' answers with a frame built from it: RS485 polls (address 1, function 4, register 0100h, CRC
' checked) and UART polls (A5h, command 1). A laser request (RS485 function 6, register 0200h;
' UART command 2) toggles its laser and is echoed. Anything else is ignored.
Imports System.Globalization
Imports System.IO

Module Program
    Private Const Address As Byte = 1
    Private Const FrameLength As Byte = 133
    Private input As Stream
    Private output As Stream
    Private temperatureFile As String
    Private laserOn As Boolean

    Sub Main(args As String())
        temperatureFile = args(0)
        input = Console.OpenStandardInput()
        output = Console.OpenStandardOutput()
        Console.Error.WriteLine("module: answering from " & temperatureFile)
        Do
            Dim first As Integer = input.ReadByte()
            If first < 0 Then Exit Do
            If first = &HA5 Then
                Dim command As Byte() = ReadBytes(2)
                If command Is Nothing Then Exit Do
                If command(0) = 1 Then
                    Send(UartFrame())
                ElseIf command(0) = 2 Then
                    ToggleLaser()
                    Send({CByte(&HA5), command(0), command(1)})
                End If
            ElseIf first = Address Then
                Dim rest As Byte() = ReadBytes(7)
                If rest Is Nothing Then Exit Do
                Dim request As Byte() = {Address}.Concat(rest).ToArray()
                Dim register As Integer = CInt(request(2)) << 8 Or request(3)
                If Crc(request, 0, 6) <> (request(6) Or CInt(request(7)) << 8) Then
                    Console.Error.WriteLine("module: request with a wrong CRC ignored")
                ElseIf request(1) = 4 AndAlso register = &H100 Then
                    Send(Rs485Frame())
                ElseIf request(1) = 6 AndAlso register = &H200 Then
                    ToggleLaser()
                    Send(request)
                End If
            End If
        Loop
    End Sub

    Private Function ReadBytes(count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        For i As Integer = 0 To count - 1
            Dim value As Integer = input.ReadByte()
            If value < 0 Then Return Nothing
            buffer(i) = CByte(value)
        Next
        Return buffer
    End Function

    Private Sub Send(data As Byte())
        output.Write(data, 0, data.Length)
        output.Flush()
    End Sub

    Private Sub ToggleLaser()
        laserOn = Not laserOn
        Console.Error.WriteLine("module: laser " & If(laserOn, "on", "off"))
    End Sub

    Private Function Rs485Frame() As Byte()
        Dim frame As New List(Of Byte) From {FrameLength, Address}
        AddTemperatures(frame)
        Dim crcValue As Integer = Crc(frame.ToArray(), 1, frame.Count - 1)
        frame.Add(CByte(crcValue And &HFF))
        frame.Add(CByte(crcValue >> 8))
        Return frame.ToArray()
    End Function

    Private Function UartFrame() As Byte()
        Dim frame As New List(Of Byte) From {FrameLength, &HA5, &H5A, &H40}
        AddTemperatures(frame)
        Return frame.ToArray()
    End Function

    ' Ambient first, then the pixels column by column (4 rows each), in signed tenths, high byte first.
    Private Sub AddTemperatures(frame As List(Of Byte))
        Dim lines As String = String.Join(" ", File.ReadAllLines(temperatureFile).Where(Function(line) Not line.StartsWith("#")))
        Dim values As Double() = lines.Split(
            {" "c, ","c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(text) Double.Parse(text, CultureInfo.InvariantCulture)).ToArray()
        If values.Length <> 65 Then Console.Error.WriteLine("module: expected 65 temperatures, read " & values.Length)
        AddTenths(frame, values(0))
        For column As Integer = 0 To 15
            For row As Integer = 0 To 3
                AddTenths(frame, values(1 + 16 * row + column))
            Next
        Next
    End Sub

    Private Sub AddTenths(frame As List(Of Byte), value As Double)
        Dim tenths As Integer = CInt(Math.Round(value * 10))
        frame.Add(CByte((tenths >> 8) And &HFF))
        frame.Add(CByte(tenths And &HFF))
    End Sub

    ' CRC-16/Modbus: reflected polynomial A001h, starting at FFFFh.
    Private Function Crc(data As Byte(), start As Integer, count As Integer) As Integer
        Dim value As Integer = &HFFFF
        For Each b As Byte In data.Skip(start).Take(count)
            value = value Xor b
            For bit As Integer = 0 To 7
                value = If((value And 1) = 1, (value >> 1) Xor &HA001, value >> 1)
            Next
        Next
        Return value
    End Function
End Module
