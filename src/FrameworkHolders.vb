Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.IO.Ports
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.CompilerServices

' Each holder stands for one framework call, an empty value or a control of the main form.

Public NotInheritable Class InstanceHolder62
    Public Shared Function Invoke(value As Double) As Double
        Return Math.Round(value)
    End Function
End Class

Public NotInheritable Class StaticHolder073
    Public Shared Function Invoke(value As Double) As Double
        Return Math.Floor(value)
    End Function
End Class

Public NotInheritable Class InstanceHolder110
    Public Shared Function Invoke(value As Object) As Single
        Return Conversions.ToSingle(value)
    End Function
End Class

Public NotInheritable Class SingletonHolder93
    Public Shared Function Invoke(values As Object, arguments As Object(), names As String()) As Object
        Return NewLateBinding.LateIndexGet(values, arguments, names)
    End Function
End Class

Public NotInheritable Class StringArrayHolder
    Public Shared ReadOnly Property Entries As String() = Nothing
End Class

Public NotInheritable Class GraphicsHolder
    Public Shared ReadOnly Property Canvas As Graphics = Nothing
End Class

Public NotInheritable Class PenHolder
    Public Shared ReadOnly Property DefaultPen As Pen = Nothing
End Class

Public NotInheritable Class BitmapHolder
    Public Shared ReadOnly Property Image As Bitmap = Nothing
End Class

Public NotInheritable Class ByteArrayFactory
    Public Shared Function Create(length As Integer) As Byte()
        Return New Byte(length - 1) {}
    End Function
End Class

Public NotInheritable Class FloatBufferFactory
    Public Shared Function Create(length As Integer) As Single()
        Return New Single(length - 1) {}
    End Function
End Class

Public NotInheritable Class ObjectArrayFactory
    Public Shared Function Create(length As Integer) As Object()
        Return New Object(length - 1) {}
    End Function
End Class

Public NotInheritable Class SingletonHolder91
    Public Shared Function Invoke(width As Integer, height As Integer, format As PixelFormat) As Bitmap
        Return New Bitmap(width, height, format)
    End Function
End Class

Public NotInheritable Class StaticHolder009
    Public Shared Function Invoke(width As Integer, height As Integer) As Bitmap
        Return New Bitmap(width, height)
    End Function
End Class

Public NotInheritable Class StaticHolder095
    Public Shared Function Invoke(image As Image) As Bitmap
        Return CType(image.Clone(), Bitmap)
    End Function
End Class

Public NotInheritable Class InstanceHolder128
    Public Shared Function Invoke(image As Image) As Graphics
        Return Graphics.FromImage(image)
    End Function
End Class

Public NotInheritable Class InstanceHolder116
    Public Shared Sub Apply(canvas As Graphics, mode As CompositingMode)
        canvas.CompositingMode = mode
    End Sub
End Class

Public NotInheritable Class InstanceHolder10
    Public Shared Sub Apply(canvas As Graphics, mode As InterpolationMode)
        canvas.InterpolationMode = mode
    End Sub
End Class

Public NotInheritable Class StaticHolder116
    Public Shared Sub Apply(canvas As Graphics, mode As PixelOffsetMode)
        canvas.PixelOffsetMode = mode
    End Sub
End Class

Public NotInheritable Class StaticHolder086
    Public Shared Sub Apply(canvas As Graphics, image As Image, destination As Rectangle, x As Integer, y As Integer, width As Integer, height As Integer, unit As GraphicsUnit)
        canvas.DrawImage(image, destination, x, y, width, height, unit)
    End Sub
End Class

Public NotInheritable Class StaticHolder074
    ' Under Mono, libgdiplus leaves a bitmap that has had a Graphics unflipped, so a copy is
    ' flipped and drawn back over it.
    Public Shared Sub Apply(image As Image, type As RotateFlipType)
        Using copy As Image = CType(image.Clone(), Image), canvas As Graphics = Graphics.FromImage(image)
            copy.RotateFlip(type)
            canvas.CompositingMode = CompositingMode.SourceCopy
            canvas.DrawImageUnscaled(copy, 0, 0)
        End Using
    End Sub
End Class

Public NotInheritable Class InstanceHolder043
    Public Shared Sub Apply(canvas As Graphics)
        canvas.Dispose()
    End Sub
End Class

Public NotInheritable Class InstanceHolder81
    Public Shared Function Apply(image As Bitmap, area As Rectangle, mode As ImageLockMode, format As PixelFormat) As BitmapData
        Return image.LockBits(area, mode, format)
    End Function
End Class

Public NotInheritable Class InstanceHolder41
    Public Shared Function Apply(image As Image) As PixelFormat
        Return image.PixelFormat
    End Function
End Class

Public NotInheritable Class SingletonHolder112
    Public Shared Function Apply(data As BitmapData) As IntPtr
        Return data.Scan0
    End Function
End Class

Public NotInheritable Class InstanceHolder046
    Public Shared Sub Invoke(source As Byte(), startIndex As Integer, destination As IntPtr, length As Integer)
        Marshal.Copy(source, startIndex, destination, length)
    End Sub
End Class

Public NotInheritable Class StaticHolder134
    Public Shared Sub Apply(image As Bitmap, data As BitmapData)
        image.UnlockBits(data)
    End Sub
End Class

Public NotInheritable Class InstanceHolder141
    Public Shared Function Invoke(color As Color) As Pen
        Return New Pen(color)
    End Function
End Class

Public NotInheritable Class InstanceHolder15
    Public Shared Function Invoke(red As Integer, green As Integer, blue As Integer) As Color
        Return Color.FromArgb(red, green, blue)
    End Function
End Class

Public NotInheritable Class SingletonHolder62
    Public Shared Sub Apply(canvas As Graphics, pen As Pen, x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer)
        canvas.DrawLine(pen, x1, y1, x2, y2)
    End Sub
End Class

Public NotInheritable Class SingletonHolder36
    Public Shared Sub Apply(view As PictureBox, image As Image)
        view.Image = image
    End Sub
End Class

Public NotInheritable Class ConfigurationHolder
    Public NotInheritable Class AppSettings
        Public Shared ReadOnly Property Current As LogViewerForm
            Get
                Return LogViewerForm.Instance
            End Get
        End Property
    End Class
End Class

Public NotInheritable Class ViewHolder
    Public Shared Function Apply(form As LogViewerForm) As PictureBox
        Return form._thermalImageOrigin
    End Function
End Class

Public NotInheritable Class InstanceHolder59
    Public Shared Function Apply(form As LogViewerForm) As PictureBox
        Return form._screenView
    End Function
End Class

Public NotInheritable Class SingletonHolder109
    Public Shared Function Apply(form As LogViewerForm) As CheckBox
        Return form._checkBoxInterpolation
    End Function
End Class

Public NotInheritable Class InstanceHolder133
    Public Shared Function Apply(form As LogViewerForm) As CheckBox
        Return form._checkBoxReverse
    End Function
End Class

Public NotInheritable Class SingletonHolder102
    Public Shared Function Apply(box As CheckBox) As Boolean
        Return box.Checked
    End Function
End Class

Public NotInheritable Class InstanceHolder19
    Public Shared Function Execute(form As LogViewerForm) As SerialPort
        Return form._serialPort
    End Function
End Class

Public NotInheritable Class InstanceHolder011
    Public Shared Sub Execute(port As SerialPort, buffer As Byte(), offset As Integer, count As Integer)
        port.Write(buffer, offset, count)
    End Sub
End Class

Public NotInheritable Class InstanceHolder09
    Public Shared Function Invoke() As Image
        Return Image.FromStream(Assembly.GetExecutingAssembly().GetManifestResourceStream("Holders.ThermalOrigin.png"))
    End Function
End Class

Public NotInheritable Class StaticHolder123
    Public Shared Function Invoke() As Image
        Return Image.FromStream(Assembly.GetExecutingAssembly().GetManifestResourceStream("Holders.ColorScheme.png"))
    End Function
End Class

Public NotInheritable Class PointScaler
    Public Shared Sub Initialize(ByRef point As Point)
        point = New Point(0, 0)
    End Sub
End Class
