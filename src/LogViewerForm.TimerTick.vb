' Passes each timer callback's state object, converted to Boolean, on to ProcessSerialData.
Imports System.IO.Ports

Partial Public NotInheritable Class LogViewerForm
    Inherits System.Windows.Forms.Form

    Private Delegate Sub SerialUpdateHandler(ByVal State As Boolean)
    Private Sub OnTimerTick(ByVal o As Object)
        ' CBool turns Nothing into False and throws if the state won't convert.
        ProcessSerialData(CBool(o))
    End Sub

End Class
