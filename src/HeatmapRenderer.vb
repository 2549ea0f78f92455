' Turns a grid of numeric readings into a colour image and draws a matching colour legend.
' RenderArrayToBitmap reads the grid cell by cell and maps each value through a grey, heat or
' rainbow scale. It writes the colour bytes into pixelBuffer, copies that buffer into
' sourceBitmap, then scales the result into outputBitmap, honouring the form's interpolation and
' reverse check boxes. LoadSourceBitmaps must run before the first render, because sourceBitmap is
' created only there. DrawLegend paints vertical lines across legendBitmap with the legend
' versions of the same scales.
Imports System.Drawing.Imaging

''' <summary>
''' The colour helpers hand their results back through fields rather than return values, so each
''' helper call must be followed at once by the reads of those fields, and two renders must not run
''' at the same time on one instance.
''' </summary>
Public NotInheritable Class HeatmapRenderer
''' <summary>
''' Output of SetGrayColor, SetHeatColor and SetRainbowColor, read by RenderArrayToBitmap straight
''' after each call; between calls they hold the colour of the last value mapped.
''' </summary>
Private pixelRed As Byte
Private pixelGreen As Byte
Private pixelBlue As Byte
''' <summary>
''' Staging area for one whole frame, filled by the loops in RenderArrayToBitmap and copied into
''' sourceBitmap in one block; its length must cover the largest index plus offset that any loop
''' writes.
''' </summary>
Private pixelBuffer As Byte()
''' <summary>
''' Region of sourceBitmap that is locked for the copy; it must lie inside that bitmap or LockBits
''' throws.
''' </summary>
Private sourceRect As Rectangle
''' <summary>
''' Target rectangle inside outputBitmap that the scaled frame is drawn into.
''' </summary>
Private destRect As Rectangle
Private sourceBitmap As Bitmap
''' <summary>
''' Short-lived clone of sourceBitmap that serves as the drawing source; it is disposed as soon as
''' DrawImage returns.
''' </summary>
Private sourceCopy As Bitmap
''' <summary>
''' Valid only between LockBits and UnlockBits; scan0 points into memory that is released once the
''' bits are unlocked.
''' </summary>
Private bitmapData As BitmapData
Private scan0 As IntPtr
''' <summary>
''' A new bitmap is assigned on every render, and the function returns that same instance, so
''' callers hold the object the field pointed to at that moment.
''' </summary>
Private outputBitmap As Bitmap
''' <summary>
''' Legend colour output, filled by the SetLegend helpers and read by DrawLegend to build each
''' line's pen.
''' </summary>
Private legendRed As Byte
Private legendGreen As Byte
Private legendBlue As Byte
''' <summary>
''' Reused by every DrawLegend call, so new lines paint over the lines left by the previous call.
''' </summary>
Private legendBitmap As Bitmap
Public Sub New()
' Buffer length and both rectangles are fixed here, so pixelBuffer, sourceRect and the copy length
' in RenderArrayToBitmap have to agree with the bitmap sizes made in LoadSourceBitmaps.
pixelBuffer = New Byte(ConstantTable.GetInt32(5844) - 1) {}
sourceRect = New Rectangle(ConstantTable.GetInt32(5848), ConstantTable.GetInt32(5852), ConstantTable.GetInt32(5856), ConstantTable.GetInt32(5860))
destRect = New Rectangle(ConstantTable.GetInt32(5864), ConstantTable.GetInt32(5868), ConstantTable.GetInt32(5872), ConstantTable.GetInt32(5876))
outputBitmap = New Bitmap(ConstantTable.GetInt32(5880), ConstantTable.GetInt32(5884))
legendBitmap = New Bitmap(ConstantTable.GetInt32(5888), ConstantTable.GetInt32(5892), CType(ConstantTable.GetInt32(5896), PixelFormat))
End Sub
Public Sub LoadSourceBitmaps()
' Creates the bitmap that RenderArrayToBitmap locks and fills; until this runs, sourceBitmap is
' Nothing and a render fails at LockBits.
sourceBitmap = New Bitmap(ConstantTable.GetInt32(4608), ConstantTable.GetInt32(4612), CType(ConstantTable.GetInt32(4616), PixelFormat))
' The picture box receives the same instance that later renders write into, not a copy.
LogViewerForm.Instance._thermalImageOrigin.Image = sourceBitmap
' A separate blank bitmap for the second view; nothing else in this class refers to it again.
LogViewerForm.Instance._screenView.Image = New Bitmap(ConstantTable.GetInt32(4620), ConstantTable.GetInt32(4624), CType(ConstantTable.GetInt32(4628), PixelFormat))
End Sub
''' <summary>
''' The scale fraction runs from 0 at maximum to 1 at minimum, so high values sit at the end of
''' the bands. With minimum 0 and maximum 100, a value of 25 gives (25-100)/(0-100) = 0.75.
''' </summary>
Private Sub SetRainbowColor(value As Single, maximum As Single, minimum As Single)
Dim level As Single
' Out-of-range values are clamped to fixed levels before any division, so they always fall into a
' defined band.
If value > maximum Then
level = ConstantTable.GetSingle(4632)
ElseIf value < minimum Then
level = ConstantTable.GetSingle(4636)
Else
level = ConstantTable.GetSingle(4640) - ConstantTable.GetSingle(4644) * (value - maximum) / (minimum - maximum)
End If
' The thresholds are tested in ascending order, so each branch handles the levels from the
' previous threshold up to its own.
If level < ConstantTable.GetSingle(4648) Then
pixelRed = CByte(ConstantTable.GetInt32(4652))
pixelGreen = CByte(ConstantTable.GetInt32(4656))
' Math.Round rounds halves to the even neighbour by default, so 2.5 becomes 2 and 3.5 becomes 4
' before CByte; any channel result outside 0 to 255 makes CByte throw OverflowException.
pixelBlue = CByte(Math.Round(level * ConstantTable.GetDouble(4660)))
ElseIf level < ConstantTable.GetSingle(4668) Then
' Subtracting the band start turns level into an offset within the band, which is what the channel
' formulas below work on.
level -= ConstantTable.GetSingle(4672)
pixelRed = CByte(Math.Round(level * ConstantTable.GetDouble(4676)))
pixelGreen = CByte(ConstantTable.GetInt32(4684))
pixelBlue = CByte(Math.Round(ConstantTable.GetDouble(4688) + level * ConstantTable.GetDouble(4696)))
ElseIf level < ConstantTable.GetSingle(4704) Then
level -= ConstantTable.GetSingle(4708)
' The backslash is integer division and truncates, so a rounded offset of 7 divided by 2 adds 3,
' not 3.5.
pixelRed = CByte(ConstantTable.GetInt32(4712) + CLng(Math.Round(level)) \ ConstantTable.GetInt32(4716))
pixelGreen = CByte(ConstantTable.GetInt32(4720))
pixelBlue = CByte(Math.Round(ConstantTable.GetSingle(4724) - level))
ElseIf level < ConstantTable.GetSingle(4728) Then
level -= ConstantTable.GetSingle(4732)
pixelRed = CByte(ConstantTable.GetInt32(4736) + CLng(Math.Round(level)) \ ConstantTable.GetInt32(4740))
pixelGreen = CByte(Math.Round(level * ConstantTable.GetDouble(4744)))
pixelBlue = CByte(CLng(Math.Round(level)) \ ConstantTable.GetInt32(4752))
ElseIf level < ConstantTable.GetSingle(4756) Then
level -= ConstantTable.GetSingle(4760)
pixelRed = CByte(ConstantTable.GetInt32(4764))
pixelGreen = CByte(Math.Round(ConstantTable.GetDouble(4768) + level * ConstantTable.GetDouble(4776)))
pixelBlue = CByte(ConstantTable.GetInt32(4784) - CLng(Math.Round(level)) \ ConstantTable.GetInt32(4788))
ElseIf level < ConstantTable.GetSingle(4792) Then
level -= ConstantTable.GetSingle(4796)
pixelRed = CByte(ConstantTable.GetInt32(4800))
pixelGreen = CByte(ConstantTable.GetInt32(4804) + CLng(Math.Round(level)) \ ConstantTable.GetInt32(4808))
pixelBlue = CByte(Math.Round(level * ConstantTable.GetDouble(4812)))
Else
' Levels at or beyond the last threshold all get one fixed colour.
pixelRed = CByte(ConstantTable.GetInt32(4820))
pixelGreen = CByte(ConstantTable.GetInt32(4824))
pixelBlue = CByte(ConstantTable.GetInt32(4828))
End If
level = ConstantTable.GetSingle(4832)
End Sub
Private Sub SetGrayColor(value As Single, maximum As Single, minimum As Single)
Dim level As Single
' A value at the maximum takes the maximum's level, so a range closed to one value never divides 0
' by 0.
If value >= maximum Then
' Unlike the rainbow scale, this test uses >=, so a value equal to the maximum takes the fixed
' branch.
level = ConstantTable.GetSingle(4836)
ElseIf value < minimum Then
level = ConstantTable.GetSingle(4840)
Else
' The fraction rises linearly from the minimum: with minimum 0, maximum 100 and value 25, level is
' the scale factor times 0.25.
level = ConstantTable.GetSingle(4844) * (value - minimum) / (maximum - minimum)
End If
' The same level goes into all three channels, which is what makes the pixel grey.
pixelRed = CByte(Math.Round(level))
pixelGreen = CByte(Math.Round(level))
pixelBlue = CByte(Math.Round(level))
level = ConstantTable.GetSingle(4848)
End Sub
''' <summary>
''' Uses the same inverted fraction as the rainbow scale. Each band's channel value comes from the
''' band offset through Math.Floor.
''' </summary>
Private Sub SetHeatColor(value As Single, maximum As Single, minimum As Single)
Dim level As Single
' As in SetGrayColor, a value at the maximum takes the maximum's level without dividing.
If value >= maximum Then
level = ConstantTable.GetSingle(4852)
ElseIf value < minimum Then
level = ConstantTable.GetSingle(4856)
Else
level = ConstantTable.GetSingle(4860) * (value - maximum) / (minimum - maximum)
End If
' Four ascending bands; each one holds two channels fixed and moves the third with the offset
' within the band.
If level < ConstantTable.GetSingle(4864) Then
pixelRed = CByte(ConstantTable.GetInt32(4868))
pixelGreen = CByte(Math.Round(Math.Floor(level)))
pixelBlue = CByte(ConstantTable.GetInt32(4872))
ElseIf level < ConstantTable.GetSingle(4876) Then
level -= ConstantTable.GetSingle(4880)
' Here the band offset is subtracted from a constant, so this channel falls as the level rises
' through the band.
pixelRed = CByte(Math.Round(ConstantTable.GetDouble(4884) - Math.Floor(level)))
pixelGreen = CByte(ConstantTable.GetInt32(4892))
pixelBlue = CByte(ConstantTable.GetInt32(4896))
ElseIf level < ConstantTable.GetSingle(4900) Then
level -= ConstantTable.GetSingle(4904)
pixelRed = CByte(ConstantTable.GetInt32(4908))
pixelGreen = CByte(ConstantTable.GetInt32(4912))
pixelBlue = CByte(Math.Round(Math.Floor(level)))
Else
level -= ConstantTable.GetSingle(4916)
pixelRed = CByte(ConstantTable.GetInt32(4920))
pixelGreen = CByte(Math.Round(ConstantTable.GetDouble(4924) - Math.Floor(level)))
pixelBlue = CByte(ConstantTable.GetInt32(4932))
End If
level = ConstantTable.GetSingle(4936)
End Sub
''' <summary>
''' mode selects the scale: 0 grey, 1 heat, 2 rainbow. The grid is read through late-bound indexing,
''' so values can be any Array type whose elements CSng accepts.
''' </summary>
Public Function RenderArrayToBitmap(values As Array, maximum As Single, minimum As Single, mode As Byte) As Bitmap
' Column counter that turns a pixelBuffer position into a grid index; it is reset before each of
' the four loops.
Dim column As UShort = CUShort(ConstantTable.GetInt32(4940))
Dim canvas As Graphics
' A mode other than 0, 1 or 2 runs none of the loops, so whatever pixelBuffer already holds, from
' the last render or its initial zeros, is copied to the bitmap unchanged.
Select Case mode
' Each mode runs four loops over separate ranges of pixelBuffer; each loop reads the grid at a
' stride times column plus its own offset, and the first loop has no offset.
Case 0
For index As Integer = ConstantTable.GetInt32(4944) To ConstantTable.GetInt32(4976) Step ConstantTable.GetInt32(4972)
' A fresh argument array is built for every pixel, because LateIndexGet takes the index list
' as an Object array.
Dim arguments As Object() = New Object(ConstantTable.GetInt32(4948) - 1) {}
' Integer times UShort gives an Integer, so the grid index is passed to LateIndexGet as a boxed
' Integer.
arguments(ConstantTable.GetInt32(4952)) = ConstantTable.GetInt32(4956) * column
SetGrayColor(CSng(CompilerServices.NewLateBinding.LateIndexGet(values, arguments, Nothing)), maximum, minimum)
' Bytes go in blue, green, red order, which is the in-memory channel order of GDI+ RGB pixel
' formats.
pixelBuffer(index) = pixelBlue
pixelBuffer(index + ConstantTable.GetInt32(4960)) = pixelGreen
pixelBuffer(index + ConstantTable.GetInt32(4964)) = pixelRed
' CUShort throws OverflowException if the sum leaves the range 0 to 65535.
column = CUShort(column + ConstantTable.GetInt32(4968))
Next
' Restarting column makes this loop read from the same column numbers as the loop before it,
' shifted by its own index offset.
column = CUShort(ConstantTable.GetInt32(4980))
For index As Integer = ConstantTable.GetInt32(4984) To ConstantTable.GetInt32(5020) Step ConstantTable.GetInt32(5016)
Dim arguments As Object() = New Object(ConstantTable.GetInt32(4988) - 1) {}
arguments(ConstantTable.GetInt32(4992)) = ConstantTable.GetInt32(4996) * column + ConstantTable.GetInt32(5000)
SetGrayColor(CSng(CompilerServices.NewLateBinding.LateIndexGet(values, arguments, Nothing)), maximum, minimum)
pixelBuffer(index) = pixelBlue
pixelBuffer(index + ConstantTable.GetInt32(5004)) = pixelGreen
pixelBuffer(index + ConstantTable.GetInt32(5008)) = pixelRed
column = CUShort(column + ConstantTable.GetInt32(5012))
Next
column = CUShort(ConstantTable.GetInt32(5024))
For index As Integer = ConstantTable.GetInt32(5028) To ConstantTable.GetInt32(5064) Step ConstantTable.GetInt32(5060)
Dim arguments As Object() = New Object(ConstantTable.GetInt32(5032) - 1) {}
arguments(ConstantTable.GetInt32(5036)) = ConstantTable.GetInt32(5040) * column + ConstantTable.GetInt32(5044)
SetGrayColor(CSng(CompilerServices.NewLateBinding.LateIndexGet(values, arguments, Nothing)), maximum, minimum)
pixelBuffer(index) = pixelBlue
pixelBuffer(index + ConstantTable.GetInt32(5048)) = pixelGreen
pixelBuffer(index + ConstantTable.GetInt32(5052)) = pixelRed
column = CUShort(column + ConstantTable.GetInt32(5056))
Next
column = CUShort(ConstantTable.GetInt32(5068))
For index As Integer = ConstantTable.GetInt32(5072) To ConstantTable.GetInt32(5108) Step ConstantTable.GetInt32(5104)
Dim arguments As Object() = New Object(ConstantTable.GetInt32(5076) - 1) {}
arguments(ConstantTable.GetInt32(5080)) = ConstantTable.GetInt32(5084) * column + ConstantTable.GetInt32(5088)
SetGrayColor(CSng(CompilerServices.NewLateBinding.LateIndexGet(values, arguments, Nothing)), maximum, minimum)
pixelBuffer(index) = pixelBlue
pixelBuffer(index + ConstantTable.GetInt32(5092)) = pixelGreen
pixelBuffer(index + ConstantTable.GetInt32(5096)) = pixelRed
column = CUShort(column + ConstantTable.GetInt32(5100))
Next
Exit Select
' Same four-loop layout as the grey case, with SetHeatColor choosing the colour.
Case 1
For index As Integer = ConstantTable.GetInt32(5112) To ConstantTable.GetInt32(5144) Step ConstantTable.GetInt32(5140)
Dim arguments As Object() = New Object(ConstantTable.GetInt32(5116) - 1) {}
arguments(ConstantTable.GetInt32(5120)) = ConstantTable.GetInt32(5124) * column
SetHeatColor(CSng(CompilerServices.NewLateBinding.LateIndexGet(values, arguments, Nothing)), maximum, minimum)
pixelBuffer(index) = pixelBlue
pixelBuffer(index + ConstantTable.GetInt32(5128)) = pixelGreen
pixelBuffer(index + ConstantTable.GetInt32(5132)) = pixelRed
column = CUShort(column + ConstantTable.GetInt32(5136))
Next
column = CUShort(ConstantTable.GetInt32(5148))
For index As Integer = ConstantTable.GetInt32(5152) To ConstantTable.GetInt32(5188) Step ConstantTable.GetInt32(5184)
Dim arguments As Object() = New Object(ConstantTable.GetInt32(5156) - 1) {}
arguments(ConstantTable.GetInt32(5160)) = ConstantTable.GetInt32(5164) * column + ConstantTable.GetInt32(5168)
SetHeatColor(CSng(CompilerServices.NewLateBinding.LateIndexGet(values, arguments, Nothing)), maximum, minimum)
pixelBuffer(index) = pixelBlue
pixelBuffer(index + ConstantTable.GetInt32(5172)) = pixelGreen
pixelBuffer(index + ConstantTable.GetInt32(5176)) = pixelRed
column = CUShort(column + ConstantTable.GetInt32(5180))
Next
column = CUShort(ConstantTable.GetInt32(5192))
For index As Integer = ConstantTable.GetInt32(5196) To ConstantTable.GetInt32(5232) Step ConstantTable.GetInt32(5228)
Dim arguments As Object() = New Object(ConstantTable.GetInt32(5200) - 1) {}
arguments(ConstantTable.GetInt32(5204)) = ConstantTable.GetInt32(5208) * column + ConstantTable.GetInt32(5212)
SetHeatColor(CSng(CompilerServices.NewLateBinding.LateIndexGet(values, arguments, Nothing)), maximum, minimum)
pixelBuffer(index) = pixelBlue
pixelBuffer(index + ConstantTable.GetInt32(5216)) = pixelGreen
pixelBuffer(index + ConstantTable.GetInt32(5220)) = pixelRed
column = CUShort(column + ConstantTable.GetInt32(5224))
Next
column = CUShort(ConstantTable.GetInt32(5236))
For index As Integer = ConstantTable.GetInt32(5240) To ConstantTable.GetInt32(5276) Step ConstantTable.GetInt32(5272)
Dim arguments As Object() = New Object(ConstantTable.GetInt32(5244) - 1) {}
arguments(ConstantTable.GetInt32(5248)) = ConstantTable.GetInt32(5252) * column + ConstantTable.GetInt32(5256)
SetHeatColor(CSng(CompilerServices.NewLateBinding.LateIndexGet(values, arguments, Nothing)), maximum, minimum)
pixelBuffer(index) = pixelBlue
pixelBuffer(index + ConstantTable.GetInt32(5260)) = pixelGreen
pixelBuffer(index + ConstantTable.GetInt32(5264)) = pixelRed
column = CUShort(column + ConstantTable.GetInt32(5268))
Next
Exit Select
' Same four-loop layout again, with SetRainbowColor choosing the colour.
Case 2
For index As Integer = ConstantTable.GetInt32(5280) To ConstantTable.GetInt32(5312) Step ConstantTable.GetInt32(5308)
Dim arguments As Object() = New Object(ConstantTable.GetInt32(5284) - 1) {}
arguments(ConstantTable.GetInt32(5288)) = ConstantTable.GetInt32(5292) * column
SetRainbowColor(CSng(CompilerServices.NewLateBinding.LateIndexGet(values, arguments, Nothing)), maximum, minimum)
pixelBuffer(index) = pixelBlue
pixelBuffer(index + ConstantTable.GetInt32(5296)) = pixelGreen
pixelBuffer(index + ConstantTable.GetInt32(5300)) = pixelRed
column = CUShort(column + ConstantTable.GetInt32(5304))
Next
column = CUShort(ConstantTable.GetInt32(5316))
For index As Integer = ConstantTable.GetInt32(5320) To ConstantTable.GetInt32(5356) Step ConstantTable.GetInt32(5352)
Dim arguments As Object() = New Object(ConstantTable.GetInt32(5324) - 1) {}
arguments(ConstantTable.GetInt32(5328)) = ConstantTable.GetInt32(5332) * column + ConstantTable.GetInt32(5336)
SetRainbowColor(CSng(CompilerServices.NewLateBinding.LateIndexGet(values, arguments, Nothing)), maximum, minimum)
pixelBuffer(index) = pixelBlue
pixelBuffer(index + ConstantTable.GetInt32(5340)) = pixelGreen
pixelBuffer(index + ConstantTable.GetInt32(5344)) = pixelRed
column = CUShort(column + ConstantTable.GetInt32(5348))
Next
column = CUShort(ConstantTable.GetInt32(5360))
For index As Integer = ConstantTable.GetInt32(5364) To ConstantTable.GetInt32(5400) Step ConstantTable.GetInt32(5396)
Dim arguments As Object() = New Object(ConstantTable.GetInt32(5368) - 1) {}
arguments(ConstantTable.GetInt32(5372)) = ConstantTable.GetInt32(5376) * column + ConstantTable.GetInt32(5380)
SetRainbowColor(CSng(CompilerServices.NewLateBinding.LateIndexGet(values, arguments, Nothing)), maximum, minimum)
pixelBuffer(index) = pixelBlue
pixelBuffer(index + ConstantTable.GetInt32(5384)) = pixelGreen
pixelBuffer(index + ConstantTable.GetInt32(5388)) = pixelRed
column = CUShort(column + ConstantTable.GetInt32(5392))
Next
column = CUShort(ConstantTable.GetInt32(5404))
For index As Integer = ConstantTable.GetInt32(5408) To ConstantTable.GetInt32(5444) Step ConstantTable.GetInt32(5440)
Dim arguments As Object() = New Object(ConstantTable.GetInt32(5412) - 1) {}
arguments(ConstantTable.GetInt32(5416)) = ConstantTable.GetInt32(5420) * column + ConstantTable.GetInt32(5424)
SetRainbowColor(CSng(CompilerServices.NewLateBinding.LateIndexGet(values, arguments, Nothing)), maximum, minimum)
pixelBuffer(index) = pixelBlue
pixelBuffer(index + ConstantTable.GetInt32(5428)) = pixelGreen
pixelBuffer(index + ConstantTable.GetInt32(5432)) = pixelRed
column = CUShort(column + ConstantTable.GetInt32(5436))
Next
Exit Select
End Select
' The bitmap is locked with its own pixel format, so the buffer layout must match that format's
' bytes per pixel.
bitmapData = sourceBitmap.LockBits(sourceRect, CType(ConstantTable.GetInt32(5448), ImageLockMode), sourceBitmap.PixelFormat)
scan0 = bitmapData.Scan0
' Marshal.Copy writes one contiguous block and ignores bitmapData.Stride, so any padding at the
' end of each row must already be present in pixelBuffer.
Runtime.InteropServices.Marshal.Copy(pixelBuffer, ConstantTable.GetInt32(5452), scan0, ConstantTable.GetInt32(5456))
' The bits must be unlocked before Clone or any drawing, because GDI+ rejects operations on a
' locked bitmap.
sourceBitmap.UnlockBits(bitmapData)
sourceCopy = CType(sourceBitmap.Clone(), Bitmap)
' A fresh output bitmap is created on every render, so the one returned last time is not drawn
' over.
outputBitmap = New Bitmap(ConstantTable.GetInt32(5460), ConstantTable.GetInt32(5464))
canvas = Graphics.FromImage(outputBitmap)
canvas.CompositingMode = CType(ConstantTable.GetInt32(5468), Drawing2D.CompositingMode)
' The interpolation check box picks between two interpolation modes for the scaling step that
' follows.
If LogViewerForm.Instance._checkBoxInterpolation.Checked Then
canvas.InterpolationMode = CType(ConstantTable.GetInt32(5472), Drawing2D.InterpolationMode)
Else
canvas.InterpolationMode = CType(ConstantTable.GetInt32(5476), Drawing2D.InterpolationMode)
End If
canvas.PixelOffsetMode = CType(ConstantTable.GetInt32(5480), Drawing2D.PixelOffsetMode)
' Draws the given source region of the copy stretched to fill destRect, which is where the grid
' image is enlarged.
canvas.DrawImage(sourceCopy, destRect, ConstantTable.GetInt32(5484), ConstantTable.GetInt32(5488), ConstantTable.GetInt32(5492), ConstantTable.GetInt32(5496), CType(ConstantTable.GetInt32(5500), GraphicsUnit))
' The clone is only needed as the drawing source, so it is released right after the draw.
sourceCopy.Dispose()
' The flip runs after the scaling, so it acts on the enlarged image; FlipImage opens its own
' Graphics while this canvas is still open.
If LogViewerForm.Instance._checkBoxReverse.Checked Then
FlipImage(outputBitmap, CType(ConstantTable.GetInt32(5504), RotateFlipType))
End If
canvas.Dispose()
column = CUShort(ConstantTable.GetInt32(5508))
' The caller receives the field's instance itself, not a clone.
Return outputBitmap
End Function
''' <summary>
''' Clamps the value to the rounded maximum or minimum, then scales linearly; with minimum 0,
''' maximum 100 and value 50, the shade is the scale factor times 0.5, rounded half to even.
''' </summary>
Private Sub SetLegendGray(value As Integer, maximum As Single, minimum As Single)
If value > maximum Then
value = CInt(Math.Round(maximum))
ElseIf value < minimum Then
value = CInt(Math.Round(minimum))
End If
Dim shade As Byte = CByte(Math.Round(ConstantTable.GetSingle(5512) * (value - minimum) / (maximum - minimum)))
' Both branches put the same shade into all three channels, so the line is grey whichever branch
' runs.
If shade < ConstantTable.GetInt32(5516) Then
legendRed = shade
legendGreen = shade
legendBlue = shade
Else
legendRed = shade
legendGreen = shade
legendBlue = shade
End If
shade = CByte(ConstantTable.GetInt32(5520))
End Sub
Private Sub SetLegendHeat(value As Integer, maximum As Single, minimum As Single)
' Clamping happens on the input value here, before the level is computed.
If value > maximum Then
value = CInt(Math.Round(maximum))
ElseIf value < minimum Then
value = CInt(Math.Round(minimum))
End If
' level is already a whole number after this rounding, so the bands below need no Math.Floor as
' SetHeatColor does.
Dim level As Integer = CInt(Math.Round(ConstantTable.GetSingle(5524) * (value - maximum) / (minimum - maximum)))
If level < ConstantTable.GetInt32(5528) Then
legendRed = CByte(ConstantTable.GetInt32(5532))
legendGreen = CByte(level)
legendBlue = CByte(ConstantTable.GetInt32(5536))
ElseIf level < ConstantTable.GetInt32(5540) Then
level -= ConstantTable.GetInt32(5544)
legendRed = CByte(ConstantTable.GetInt32(5548) - level)
legendGreen = CByte(ConstantTable.GetInt32(5552))
legendBlue = CByte(ConstantTable.GetInt32(5556))
ElseIf level < ConstantTable.GetInt32(5560) Then
level -= ConstantTable.GetInt32(5564)
legendRed = CByte(ConstantTable.GetInt32(5568))
legendGreen = CByte(ConstantTable.GetInt32(5572))
legendBlue = CByte(level)
Else
level -= ConstantTable.GetInt32(5576)
legendRed = CByte(ConstantTable.GetInt32(5580))
legendGreen = CByte(ConstantTable.GetInt32(5584) - level)
legendBlue = CByte(ConstantTable.GetInt32(5588))
End If
level = ConstantTable.GetInt32(5592)
End Sub
Private Sub SetLegendRainbow(value As Integer, maximum As Single, minimum As Single)
Dim level As Integer
' Unlike the other legend helpers, this one clamps the computed level rather than the input value.
If value > maximum Then
level = ConstantTable.GetInt32(5596)
ElseIf value < minimum Then
level = ConstantTable.GetInt32(5600)
Else
level = CInt(Math.Round(ConstantTable.GetSingle(5604) - ConstantTable.GetSingle(5608) * (value - maximum) / (minimum - maximum)))
End If
If level < ConstantTable.GetInt32(5612) Then
legendRed = CByte(ConstantTable.GetInt32(5616))
legendGreen = CByte(ConstantTable.GetInt32(5620))
legendBlue = CByte(Math.Round(level * ConstantTable.GetDouble(5624)))
ElseIf level < ConstantTable.GetInt32(5632) Then
level -= ConstantTable.GetInt32(5636)
legendRed = CByte(Math.Round(level * ConstantTable.GetDouble(5640)))
legendGreen = CByte(ConstantTable.GetInt32(5648))
legendBlue = CByte(Math.Round(ConstantTable.GetDouble(5652) + level * ConstantTable.GetDouble(5660)))
ElseIf level < ConstantTable.GetInt32(5668) Then
level -= ConstantTable.GetInt32(5672)
' Integer division by the band divisor truncates, so odd offsets lose their half step.
legendRed = CByte(ConstantTable.GetInt32(5676) + level \ ConstantTable.GetInt32(5680))
legendGreen = CByte(ConstantTable.GetInt32(5684))
legendBlue = CByte(ConstantTable.GetInt32(5688) - level)
ElseIf level < ConstantTable.GetInt32(5692) Then
level -= ConstantTable.GetInt32(5696)
legendRed = CByte(ConstantTable.GetInt32(5700) + level \ ConstantTable.GetInt32(5704))
legendGreen = CByte(Math.Round(level * ConstantTable.GetDouble(5708)))
legendBlue = CByte(level \ ConstantTable.GetInt32(5716))
ElseIf level < ConstantTable.GetInt32(5720) Then
level -= ConstantTable.GetInt32(5724)
legendRed = CByte(ConstantTable.GetInt32(5728))
legendGreen = CByte(Math.Round(ConstantTable.GetDouble(5732) + level * ConstantTable.GetDouble(5740)))
legendBlue = CByte(ConstantTable.GetInt32(5748) - level \ ConstantTable.GetInt32(5752))
ElseIf level < ConstantTable.GetInt32(5756) Then
level -= ConstantTable.GetInt32(5760)
legendRed = CByte(ConstantTable.GetInt32(5764))
legendGreen = CByte(ConstantTable.GetInt32(5768) + level \ ConstantTable.GetInt32(5772))
legendBlue = CByte(Math.Round(level * ConstantTable.GetDouble(5776)))
Else
legendRed = CByte(ConstantTable.GetInt32(5784))
legendGreen = CByte(ConstantTable.GetInt32(5788))
legendBlue = CByte(ConstantTable.GetInt32(5792))
End If
level = ConstantTable.GetInt32(5796)
End Sub
Public Function DrawLegend(mode As Integer) As Image
' A new Graphics is opened on the shared legend bitmap for each call and disposed once the lines
' are drawn.
Dim canvas As Graphics = Graphics.FromImage(legendBitmap)
Dim position As Integer
Dim maximum As Integer = ConstantTable.GetInt32(5800)
Dim lineBottom As Integer = ConstantTable.GetInt32(5804)
Dim linePen As Pen
' Each x position doubles as the value fed to the scale, with the loop's upper bound as the scale
' maximum, so the colour runs across the legend from left to right.
For position = ConstantTable.GetInt32(5808) To maximum Step ConstantTable.GetInt32(5828)
' A mode other than 0, 1 or 2 calls no helper, so every line reuses the legend colour left over
' from the previous call.
Select Case mode
Case 0
SetLegendGray(position, maximum, ConstantTable.GetSingle(5812))
Exit Select
Case 1
SetLegendHeat(position, maximum, ConstantTable.GetSingle(5816))
Exit Select
Case 2
SetLegendRainbow(position, maximum, ConstantTable.GetSingle(5820))
Exit Select
End Select
' A new pen is made for every line, because each line has its own colour, and released after it.
linePen = New Pen(Color.FromArgb(legendRed, legendGreen, legendBlue))
' A vertical line at x equal to position, running from a fixed top down to lineBottom.
canvas.DrawLine(linePen, position, ConstantTable.GetInt32(5824), position, lineBottom)
linePen.Dispose()
Next
canvas.Dispose()
canvas = Nothing
position = ConstantTable.GetInt32(5832)
maximum = ConstantTable.GetInt32(5836)
lineBottom = ConstantTable.GetInt32(5840)
linePen = Nothing
' A clone is returned, so later calls that repaint legendBitmap do not change images that callers
' already hold.
Return CType(legendBitmap.Clone(), Bitmap)
End Function
''' <summary>
''' RotateFlip in place. Under Mono, libgdiplus leaves a bitmap that has had a Graphics unflipped,
''' so a copy is flipped and drawn back over it.
''' </summary>
Private Shared Sub FlipImage(image As Image, type As RotateFlipType)
' Using disposes both the Graphics and the copy even if RotateFlip or drawing throws.
Using copy As Image = CType(image.Clone(), Image), canvas As Graphics = Graphics.FromImage(image)
copy.RotateFlip(type)
' SourceCopy replaces the destination pixels, alpha included, instead of blending the flipped copy
' over the original.
canvas.CompositingMode = Drawing2D.CompositingMode.SourceCopy
' Drawn at the origin and unscaled, so for a flip the copy exactly covers the image it came from.
canvas.DrawImageUnscaled(copy, 0, 0)
End Using
End Sub
End Class
