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

    Function Rgb(image As Image, x As Integer, y As Integer) As String
        Dim c As Color = CType(image, Bitmap).GetPixel(x, y)
        Return c.R & "," & c.G & "," & c.B
    End Function
End Module
