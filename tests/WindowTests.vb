Imports System.IO

Public Class WindowTests
    <Fact>
    Public Sub LoadAddsTheColumnsAndMakesTheDataFolder()
        Dim form As LogViewerForm = ShowForm()
        Try
            Assert.Equal(17, form._tempListView.Columns.Count)
            Assert.Equal("Row", form._tempListView.Columns(0).Text)
            Assert.Equal("15", form._tempListView.Columns(16).Text)
            Assert.True(Directory.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data")))
        Finally
            form.Close()
        End Try
    End Sub

    <Fact>
    Public Sub LegendFollowsTheColourScheme()
        Dim form As LogViewerForm = ShowForm()
        Try
            ' Left end is the lowest value, right end the highest, the middle tells the bands apart.
            form._colorSchemeRadio1.Checked = True
            Assert.Equal({"0,0,0", "128,128,128", "255,255,255"}, LegendSamples(form))
            form._colorSchemeRadio2.Checked = True
            Assert.Equal({"0,0,255", "2,255,0", "255,0,0"}, LegendSamples(form))
            form._colorSchemeRadio3.Checked = True
            Assert.Equal({"0,0,0", "192,2,0", "255,255,255"}, LegendSamples(form))
        Finally
            form.Close()
        End Try
    End Sub

    Private Shared Function LegendSamples(form As LogViewerForm) As String()
        Dim legend As Image = form._colorSchemePictureBox.Image
        Return {Rgb(legend, 0, 10), Rgb(legend, 128, 10), Rgb(legend, 255, 10)}
    End Function

    <Fact>
    Public Sub RenderColoursEachCellAndFlipMirrors()
        Dim form As LogViewerForm = ShowForm()
        Try
            Dim renderer As New HeatmapRenderer()
            renderer.LoadSourceBitmaps()
            ' Columns 0 to 2 at the maximum, 13 to 15 at the minimum, the rest half way (three
            ' columns each, as the scaling blends a cell's centre with its neighbours).
            Dim values(63) As Single
            For i As Integer = 0 To 63
                values(i) = If(i < 12, 40, If(i >= 52, 20, 30))
            Next
            ' Each cell is 30 x 30 pixels of the 480 x 120 output; sample the cells' centres.
            Dim expected = {({"255,255,255", "128,128,128", "0,0,0"}), ({"255,0,0", "0,255,0", "0,0,255"}),
                            ({"255,255,255", "192,0,0", "0,0,0"})}
            For mode As Byte = 0 To 2
                Dim map As Bitmap = renderer.RenderArrayToBitmap(values, 40, 20, mode)
                Assert.Equal(expected(mode), {Rgb(map, 45, 75), Rgb(map, 225, 45), Rgb(map, 435, 75)})
                ' A flat grid with the range closed to its one value takes the maximum's colour.
                Dim flat As Bitmap = renderer.RenderArrayToBitmap(Enumerable.Repeat(30.0F, 64).ToArray(), 30, 30, mode)
                Assert.Equal(expected(mode)(0), Rgb(flat, 225, 45))
            Next
            form._checkBoxReverse.Checked = True
            Dim flipped As Bitmap = renderer.RenderArrayToBitmap(values, 40, 20, 1)
            Assert.Equal({"0,0,255", "255,0,0"}, {Rgb(flipped, 45, 75), Rgb(flipped, 435, 75)})
        Finally
            form.Close()
        End Try
    End Sub
End Class
