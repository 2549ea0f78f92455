Imports System.IO
Imports System.Text.RegularExpressions

Public Class ControlsTests
    ''' <summary>
    ''' Every test reading has ambient 21.5 and all 64 pixels at one value, so each table cell and
    ''' log field can be predicted from that one number.
    ''' </summary>
    Private Shared Function Uniform(value As Single) As Byte()
        Return ModulePeer.Frame(False, 21.5F, Enumerable.Repeat(value, 64).ToArray())
    End Function

    <Fact>
    Public Sub MaxAndMinBoxesSetTheHeatMapRange()
        ModulePeer.WithOpenPort(False,
            Sub(form, peer)
                ' With the scale boxes at their starting values, a uniform 30 is drawn in green at
                ' the sampled point.
                peer.Answer(Uniform(30), False)
                Assert.Equal("0,255,0", Rgb(form._screenView.Image, 225, 45))
                ' The new limits are expected to reach the renderer through the scale handler, so
                ' only the answer after each change shows the new range.
                form._maxNumeric.Value = 30
                peer.Answer(Uniform(30), False)
                Assert.Equal("255,0,0", Rgb(form._screenView.Image, 225, 45))
                form._maxNumeric.Value = 50
                form._minNumeric.Value = 30
                peer.Answer(Uniform(30), False)
                Assert.Equal("0,0,255", Rgb(form._screenView.Image, 225, 45))
            End Sub)
    End Sub

    <Fact>
    Public Sub FirAveragesChannels3To16AfterTwoReadings()
        ModulePeer.WithOpenPort(False,
            Sub(form, peer)
                form._checkBoxFir.Checked = True
                peer.Answer(Uniform(10), False)
                peer.Answer(Uniform(20), False)
                ' One reading after the filter is switched on, channel 3 shows 20.0; a single
                ' reading does not yet reach the averaged value.
                Assert.Equal("20.0", Cell(form, 3))
                ' The eight taps hold 10, 20, 30 and the five starting values of 1.
                peer.Answer(Uniform(30), False)
                Assert.Equal({"30.0", "8.1", "8.1", "30.0"}, {Cell(form, 2), Cell(form, 3), Cell(form, 16), Cell(form, 17)})
            End Sub)
    End Sub

    <Fact>
    Public Sub SaveLogWritesOneLinePerReading()
        ModulePeer.WithOpenPort(False,
            Sub(form, peer)
                Dim folder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data")
                Dim before As String() = Directory.GetFiles(folder, "*.csv")
                ' Switching saving on picks a new file named by the time, so the test finds it as
                ' the only csv file that was not there before.
                form._fileSaveCheckBox.Checked = True
                peer.Answer(Uniform(25), False)
                peer.Answer(Uniform(26), False)
                form._fileSaveCheckBox.Checked = False
                ' This reading arrives after saving is switched off, so it must not add a third
                ' line.
                peer.Answer(Uniform(27), False)
                Dim lines As String() = File.ReadAllLines(Directory.GetFiles(folder, "*.csv").Except(before).Single())
                Assert.Equal(2, lines.Length)
                Dim values As String = String.Concat(Enumerable.Repeat("26.0,", 64))
                ' The counter starts at 00000, so the second line carries 00001. Each pixel is
                ' written as 0.0 followed by a comma, which leaves a comma at the end of the line.
                Assert.Matches("^00001,\d{4}-\d\d-\d\d \d\d:\d\d:\d\d,21\.5," & Regex.Escape(values) & "$", lines(1))
                Assert.StartsWith("00000,", lines(0))
            End Sub)
    End Sub

    <Fact>
    Public Sub LaserButtonSendsTheLaserRequestOnce()
        ModulePeer.WithOpenPort(False,
            Sub(form, peer)
                form._laserButton.PerformClick()
                Dim laserRequest As Byte() = peer.Answer(Uniform(25), False)
                ' The laser request follows the SendRequest layout: address 1, function 6,
                ' register 0200h, value 0001h, then the CRC low byte and high byte.
                Assert.Equal(New Byte() {1, 6, 2, 0, 0, 1, &H49, &HB2}, laserRequest)
                ' The module echoes it; the viewer drops the echo and polls again.
                Assert.Equal(ModulePeer.PollRequest, peer.Answer(laserRequest, False))
            End Sub)
    End Sub

    <Fact>
    Public Sub StopHoldsThePollsAndPlayResumesThem()
        ModulePeer.WithOpenPort(False,
            Sub(form, peer)
                form._stopRadio.Checked = True
                ' While stopped, the frame waits unread and no poll goes out; Play restarts the
                ' timer, which reads this frame and then sends the next poll.
                peer.Send(Uniform(25))
                Assert.True(peer.Quiet(1.5))
                form._playRadio.Checked = True
                Assert.Equal(ModulePeer.PollRequest, peer.Receive(8))
                Assert.Equal("25.0", Cell(form, 0))
            End Sub)
    End Sub
End Class
