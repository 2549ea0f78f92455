Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Shows the main window as the program does and pumps its messages while a test waits.</summary>
Friend Module Harness
    Function ShowForm() As LogViewerForm
        Dim form As New LogViewerForm()
        form.Show()
        Pump(Function() LogViewerForm.Instance Is form)
        Return form
    End Function

    Sub Pump(done As Func(Of Boolean), Optional seconds As Double = 10)
        Dim deadline As DateTime = DateTime.Now.AddSeconds(seconds)
        While Not done()
            If DateTime.Now > deadline Then Throw New TimeoutException("condition not met in time")
            Application.DoEvents()
            Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>The table as shown: 4 rows of "row, 16 cells".</summary>
    Function Table(form As LogViewerForm) As String()
        Return form._tempListView.Items.Cast(Of ListViewItem)().
            Select(Function(row) String.Join(" ", row.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(cell) cell.Text))).ToArray()
    End Function

    ''' <summary>The cell that shows channel index (4 * column + row).</summary>
    Function Cell(form As LogViewerForm, index As Integer) As String
        Return form._tempListView.Items(index Mod 4).SubItems(1 + index \ 4).Text
    End Function

    Function Rgb(image As Image, x As Integer, y As Integer) As String
        Dim c As Color = CType(image, Bitmap).GetPixel(x, y)
        Return c.R & "," & c.G & "," & c.B
    End Function
End Module
