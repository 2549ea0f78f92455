Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading

''' <summary>
''' A pty pair from socat: the window opens PortName, and the test plays the module on the other end.
''' </summary>
Friend NotInheritable Class ModulePeer
    Implements IDisposable

    Public Const PortName As String = "/dev/ttyUSB9"
    Private Const PeerPath As String = "/tmp/holders-test-module"
    Public Shared ReadOnly PollRequest As Byte() = {1, 4, 1, 0, 0, &H41, &H31, &HC6}
    Private ReadOnly _socat As Process
    Private ReadOnly _writer As FileStream
    Private ReadOnly _received As New BlockingCollection(Of Byte)

    Public Sub New()
        ' Links left by an earlier socat would point at ptys that are gone or belong to others.
        File.Delete(PortName)
        File.Delete(PeerPath)
        _socat = Process.Start("socat", "pty,raw,echo=0,link=" & PortName & " pty,raw,echo=0,link=" & PeerPath)
        Pump(Function() File.Exists(PortName) AndAlso File.Exists(PeerPath))
        _writer = New FileStream(PeerPath, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
        Dim reader As New FileStream(PeerPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
        Dim readLoop As New Thread(
            Sub()
                Dim buffer(255) As Byte
                Try
                    Do
                        Dim count As Integer = reader.Read(buffer, 0, buffer.Length)
                        If count <= 0 Then Exit Do
                        For i As Integer = 0 To count - 1
                            _received.Add(buffer(i))
                        Next
                    Loop
                Catch ex As IOException
                End Try
            End Sub)
        readLoop.IsBackground = True
        readLoop.Start()
    End Sub

    ''' <summary>Waits, pumping the window's messages, for count bytes from the viewer.</summary>
    Public Function Receive(count As Integer) As Byte()
        Dim data As New List(Of Byte)
        Dim value As Byte
        Pump(Function()
                 While data.Count < count AndAlso _received.TryTake(value)
                     data.Add(value)
                 End While
                 Return data.Count = count
             End Function)
        Return data.ToArray()
    End Function

    ''' <summary>True when nothing arrives from the viewer for the given time.</summary>
    Public Function Quiet(seconds As Double) As Boolean
        Dim until As DateTime = DateTime.Now.AddSeconds(seconds)
        Pump(Function() _received.Count > 0 OrElse DateTime.Now > until, seconds + 1)
        Return _received.Count = 0
    End Function

    ''' <summary>Shows the window, opens the port on a new pty pair in the chosen mode, runs body.</summary>
    Public Shared Sub WithOpenPort(uart As Boolean, body As Action(Of LogViewerForm, ModulePeer))
        Using peer As New ModulePeer()
            Dim form As LogViewerForm = ShowForm()
            Try
                peer.Open(form, uart)
                body(form, peer)
            Finally
                form.Close()
            End Try
        End Using
    End Sub

    ''' <summary>Opens the port in the chosen mode and checks the first request that goes out.</summary>
    Public Sub Open(form As LogViewerForm, uart As Boolean)
        form._uartRadio.Checked = uart
        form._comPortComboBox.SelectedItem = PortName
        form._comOpenButton.PerformClick()
        Assert.Equal(If(uart, {CByte(&HA5), CByte(1), CByte(0)}, PollRequest), Receive(If(uart, 3, 8)))
    End Sub

    ''' <summary>Answers the pending request; returns the next one, which follows the reading.</summary>
    Public Function Answer(frame As Byte(), uart As Boolean) As Byte()
        Send(frame)
        Return Receive(If(uart, 3, 8))
    End Function

    Public Sub Send(data As Byte())
        _writer.Write(data, 0, data.Length)
        _writer.Flush()
    End Sub

    ''' <summary>A frame as the module sends it: 133, then 133 payload bytes.</summary>
    Public Shared Function Frame(uart As Boolean, ambient As Single, values As Single()) As Byte()
        Dim payload As New List(Of Byte)(If(uart, {CByte(&HA5), CByte(&H5A), CByte(&H40)}, {CByte(1)}))
        For Each value As Single In {ambient}.Concat(values)
            Dim tenths As Short = CShort(Math.Round(value * 10))
            payload.Add(CByte((tenths >> 8) And &HFF))
            payload.Add(CByte(tenths And &HFF))
        Next
        If Not uart Then
            Dim crc As UShort = New DeviceSettings().ComputeChecksum(payload.ToArray(), 131)
            payload.Add(CByte(crc And &HFF))
            payload.Add(CByte(crc >> 8))
        End If
        Return {CByte(133)}.Concat(payload).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _socat.HasExited Then _socat.Kill()
        _socat.WaitForExit()
        _writer.Dispose()
        File.Delete(PortName)
        File.Delete(PeerPath)
    End Sub
End Class
