Public Class SerialTests
    Private Shared Function Grid(offset As Single) As Single()
        Return Enumerable.Range(0, 64).Select(Function(i) offset + i / 10.0F).ToArray()
    End Function

    ' Opens the port in the chosen mode and checks the first request that goes out.
    Private Shared Sub Open(form As LogViewerForm, peer As ModulePeer, uart As Boolean)
        form._uartRadio.Checked = uart
        form._comPortComboBox.SelectedItem = ModulePeer.PortName
        form._comOpenButton.PerformClick()
        Assert.Equal(If(uart, {CByte(&HA5), CByte(1), CByte(0)}, ModulePeer.PollRequest), peer.Receive(If(uart, 3, 8)))
    End Sub

    ' Answers the pending request and waits for the next one, which follows the frame's reading.
    Private Shared Sub Answer(peer As ModulePeer, frame As Byte(), uart As Boolean)
        peer.Send(frame)
        peer.Receive(If(uart, 3, 8))
    End Sub

    ' The table as shown: 4 rows of "row, 16 cells".
    Private Shared Function Table(form As LogViewerForm) As String()
        Return form._tempListView.Items.Cast(Of ListViewItem)().
            Select(Function(row) String.Join(" ", row.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(cell) cell.Text))).ToArray()
    End Function

    Private Shared Function Expected(values As Single()) As String()
        Return Enumerable.Range(0, 4).Select(Function(row) row & " " & String.Join(" ",
            Enumerable.Range(0, 16).Select(Function(column) values(4 * column + row).ToString("0.0")))).ToArray()
    End Function

    Private Shared Sub ReadAndKeep(uart As Boolean, spoil As Action(Of Byte()))
        Using peer As New ModulePeer()
            Dim form As LogViewerForm = ShowForm()
            Try
                Open(form, peer, uart)
                Answer(peer, ModulePeer.Frame(uart, 21.5F, Grid(20)), uart)
                Assert.Equal(Expected(Grid(20)), Table(form))
                Assert.Equal({"26.3 °C", "23.2 °C", "20.0 °C"}, {form._maxLabel.Text, form._avgLabel.Text, form._minLabel.Text})
                Assert.NotNull(form._screenView.Image)
                If spoil IsNot Nothing Then
                    Dim frame As Byte() = ModulePeer.Frame(uart, 21.5F, Grid(30))
                    spoil(frame)
                    Answer(peer, frame, uart)
                    Assert.Equal(Expected(Grid(20)), Table(form))
                End If
            Finally
                form.Close()
            End Try
        End Using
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
    Public Sub Rs485FrameWithWrongCrcLeavesPreviousValues()
        ReadAndKeep(False, Sub(frame) frame(133) = CByte(frame(133) Xor 1))
    End Sub

    <Fact>
    Public Sub UartFrameWithWrongMarkerIsIgnored()
        ReadAndKeep(True, Sub(frame) frame(2) = 0)
    End Sub
End Class
