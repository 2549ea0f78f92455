Imports System.Threading

''' <summary>
''' Plays the module on a socat pty pair through ModulePeer, in RS-485 or UART mode, answering the
''' viewer's requests with built frames. Tests check the table, the max, average and min labels and
''' the image after a good frame. They also check that a spoiled frame leaves the earlier reading
''' shown, and that a frame split in two is read whole.
''' </summary>
Public Class SerialTests
    Private Shared Function Grid(offset As Single) As Single()
        ' Grid(20) runs 20.0, 20.1 up to 26.3 by index, so every cell differs.
        Return Enumerable.Range(0, 64).Select(Function(i) offset + i / 10.0F).ToArray()
    End Function

    Private Shared Function Expected(values As Single()) As String()
        ' Row r, column c shows index 4 * c + r, as Harness.Cell does; row 1, column 2 holds index
        ' 9.
        Return Enumerable.Range(0, 4).Select(Function(row) row & " " & String.Join(" ",
            Enumerable.Range(0, 16).Select(Function(column) values(4 * column + row).ToString("0.0")))).ToArray()
    End Function

    Private Shared Sub ReadAndKeep(uart As Boolean, spoil As Action(Of Byte()))
        ModulePeer.WithOpenPort(uart,
            Sub(form, peer)
                peer.Answer(ModulePeer.Frame(uart, 21.5F, Grid(20)), uart)
                Assert.Equal(Expected(Grid(20)), Table(form))
                ' For Grid(20) the maximum is 26.3, the minimum 20.0 and the mean 23.15, shown as
                ' 23.2.
                Assert.Equal({"26.3 °C", "23.2 °C", "20.0 °C"}, {form._maxLabel.Text, form._avgLabel.Text, form._minLabel.Text})
                Assert.NotNull(form._screenView.Image)
                If spoil IsNot Nothing Then
                    Dim frame As Byte() = ModulePeer.Frame(uart, 21.5F, Grid(30))
                    spoil(frame)
                    peer.Answer(frame, uart)
                    Assert.Equal(Expected(Grid(20)), Table(form))
                End If
            End Sub)
    End Sub

    <Fact>
    Public Sub Rs485FrameFillsTableAndLabels()
        ReadAndKeep(False, Nothing)
    End Sub

    <Fact>
    Public Sub UartFrameFillsTableAndLabels()
        ReadAndKeep(True, Nothing)
    End Sub

    <Fact>
    Public Sub FrameArrivingInTwoPartsIsReadWhole()
        ModulePeer.WithOpenPort(False,
            Sub(form, peer)
                Dim frame As Byte() = ModulePeer.Frame(False, 21.5F, Grid(20))
                peer.Send(frame.Take(60).ToArray())
                ' The rest comes once a poll has begun to read the frame; then a whole frame, for a
                ' poll that may have queued up meanwhile and waits for an answer of its own.
                Dim rest As New Thread(Sub()
                                           While form.ImageBuffer Is Nothing
                                               Thread.Sleep(10)
                                           End While
                                           Thread.Sleep(100)
                                           peer.Send(frame.Skip(60).ToArray())
                                           Thread.Sleep(300)
                                           peer.Send(frame)
                                       End Sub)
                rest.Start()
                ' Waits for the next poll; Join then makes sure the extra whole frame went out
                ' before checking.
                peer.Receive(8)
                rest.Join()
                Assert.Equal(Expected(Grid(20)), Table(form))
            End Sub)
    End Sub

    <Fact>
    Public Sub Rs485FrameWithWrongCrcLeavesPreviousValues()
        ' Index 133 is the CRC's high byte: 0 is the length, 1 the leading 1, 2 to 131 the 65
        ' values, then the CRC low byte first.
        ReadAndKeep(False, Sub(frame) frame(133) = CByte(frame(133) Xor 1))
    End Sub

    <Fact>
    Public Sub UartFrameWithWrongMarkerIsIgnored()
        ' Index 2 is the second marker byte, &H5A after &HA5.
        ReadAndKeep(True, Sub(frame) frame(2) = 0)
    End Sub
End Class
