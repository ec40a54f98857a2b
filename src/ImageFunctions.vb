' Turns a color photo into a false-color NDVI image and an NDVI histogram, and saves images to
' disk. The shared FilterType picks two channels for each pixel, which give (a-b)/(a+b) in -1..1.
' The range between the shared minimum and maximum, set through SetNdviMin and SetNdviMax, is
' stretched to 0..255 and looked up in ArrayRed, ArrayGreen and ArrayBlue to pick the output
' color. The histogram routines fill a shared bin array and its peak, which GetHistogramImage
' draws and FindHistogramMinMax reads, so a histogram must be built before either is called. Pixel
' work runs on a raw byte copy taken with BmpToBytes and rebuilt with BytesToBmp.
Option Explicit On
Option Strict On

Imports System.Drawing.Imaging
Imports System.IO
Module ImageFunctions

   ''' <summary>
   ''' Sets the channel pair used by every pixel loop: RedBlue compares red with blue, RedGreen
   ''' compares red with green, and BlueRed puts blue first and red second.
   ''' </summary>
   Friend Enum FilterTypes As Integer
      RedBlue = 0
      RedGreen = 1
      BlueRed = 2
   End Enum

   ''' <summary>
   ''' Shared by every NDVI and histogram routine here and restored from the settings file by
   ''' Load_INI, so changing it changes all later results.
   ''' </summary>
   Friend FilterType As FilterTypes = FilterTypes.RedBlue

   ''' <summary>
   ''' A null image returns before anything on disk is touched, and any error while deleting or
   ''' saving is shown in a message box instead of being thrown.
   ''' </summary>
   Public Sub SaveImage(ByVal img As System.Drawing.Image, ByVal filename As String, ByVal extension As String, ByVal Quality As Integer)
      ' Normalizes an extension such as ".JPG" to "jpg" so the jpg test and the format lookup both
      ' match it.
      extension = LCase(extension).Replace(".", "")
      filename = RemoveExtension(filename)
      filename = filename & "." & extension

      If img Is Nothing Then Exit Sub

      Try
         ' Any existing file is removed first so the save always writes a fresh file.
         File_Kill(filename)

         If extension = "jpg" Then

            ' For jpg, the encoder at index 1 of the installed encoder list is used, with a single
            ' quality parameter taken from Quality.
            Dim ImageEncoder() As ImageCodecInfo = ImageCodecInfo.GetImageEncoders()
            Dim EncoderParameters As New EncoderParameters(1)
            Dim EncoderQuality As New EncoderParameter(Encoder.Quality, Quality)
            EncoderParameters.Param(0) = EncoderQuality

            img.Save(filename, ImageEncoder(1), EncoderParameters)
         Else
            ' Other extensions are mapped to an ImageFormat, and unknown ones fall back to Jpeg.
            img.Save(filename, ImageFormatFromFileExtension(extension))
         End If

      Catch
         MsgBox("Image save error", MsgBoxStyle.Exclamation)
      End Try

   End Sub

   Private Function ImageFormatFromFileExtension(ByVal extension As String) As ImageFormat
      Select Case LCase(extension)
         Case "jpg" : Return ImageFormat.Jpeg
         Case "png" : Return ImageFormat.Png
         Case "tiff" : Return ImageFormat.Tiff
         Case "exif" : Return ImageFormat.Exif
         Case "emf" : Return ImageFormat.Emf
         Case "wmf" : Return ImageFormat.Wmf
         Case "gif" : Return ImageFormat.Gif
         Case "bmp" : Return ImageFormat.Bmp
         Case Else : Return ImageFormat.Jpeg
      End Select
   End Function

   ''' <summary>
   ''' Deletes permanently, bypassing the Recycle Bin, and shows only error dialogs. A missing file
   ''' is skipped.
   ''' </summary>
   Friend Sub File_Kill(ByVal filename As String)
      If My.Computer.FileSystem.FileExists(filename) Then _
                  My.Computer.FileSystem.DeleteFile(filename, _
                 Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, _
                 Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
   End Sub

   ''' <summary>
   ''' Rebuilds the path from its folder and bare name, e.g. C:\a\b.png gives C:\a\b, and SaveImage
   ''' then appends the new extension.
   ''' </summary>
   Function RemoveExtension(ByVal str As String) As String
      On Error Resume Next
      Return Path.GetDirectoryName(str) & Path.DirectorySeparatorChar & Path.GetFileNameWithoutExtension(str)
   End Function

   Friend Function BmpToBytes(ByVal bmp As Bitmap) As Byte()

      ' Locks the whole bitmap in its own pixel format so the bytes are the raw rows with their
      ' padding, and Stride times Height is the full buffer size.
      Dim bmData As BitmapData = bmp.LockBits(New Rectangle(New Point(), bmp.Size), ImageLockMode.[ReadOnly], bmp.PixelFormat)
      Dim numbytes As Integer = bmData.Stride * bmp.Height
      Dim bytedata As Byte() = New Byte(numbytes - 1) {}

      ' The array is a detached copy, so edits to it do not change bmp until BytesToBmp builds a
      ' new bitmap.
      System.Runtime.InteropServices.Marshal.Copy(bmData.Scan0, bytedata, 0, numbytes)

      bmp.UnlockBits(bmData)
      Return bytedata
   End Function

   ''' <summary>
   ''' The byte count picks the format: 4 or more bytes per pixel means 32bppArgb, otherwise
   ''' 24bppRgb. The array is copied straight to Scan0, so its rows must use the same stride as the
   ''' new bitmap, which holds for bytes from BmpToBytes of a bitmap with the same size and format.
   ''' </summary>
   Friend Function BytesToBmp(ByVal bmpBytes As Byte(), ByVal imageSize As Size) As Bitmap

      Dim format As PixelFormat = PixelFormat.Undefined
      ' E.g. a 100x50 24bpp image has a stride of 300 and 15000 bytes, which is below 20000, so
      ' 24bppRgb is chosen.
      If bmpBytes.Length >= imageSize.Width * imageSize.Height * 4 Then
         format = PixelFormat.Format32bppArgb
      Else
         format = PixelFormat.Format24bppRgb
      End If
      Dim bmp As New Bitmap(imageSize.Width, imageSize.Height, format)

      Dim bmData As BitmapData = bmp.LockBits(New Rectangle(New Point(), bmp.Size), ImageLockMode.WriteOnly, format)

      System.Runtime.InteropServices.Marshal.Copy(bmpBytes, 0, bmData.Scan0, bmpBytes.Length)

      bmp.UnlockBits(bmData)

      Return bmp
   End Function


   ''' <summary>
   ''' Display range stored as a fraction of the trackbar percent, e.g. 60 becomes 0.6. It is used
   ''' by the NDVI images and drawn as markers on the histogram.
   ''' </summary>
   Private mNdviMax As Single
   Private mNdviMin As Single
   Friend Sub SetNdviMax(ByVal n As Integer)
      mNdviMax = n / 100.0!
   End Sub
   Friend Sub SetNdviMin(ByVal n As Integer)
      mNdviMin = n / 100.0!
   End Sub

   ''' <summary>
   ''' Single-pixel form of the ratio, with the same channel choice as the image loops. If both
   ''' chosen channels are 0, the result is 0/0, which is NaN for Single.
   ''' </summary>
   Friend Function CalcNdvi(ByVal c As Color) As Single
      Dim iR, iB As Single
      Select Case FilterType
         Case FilterTypes.RedBlue : iR = c.R / 256.0! : iB = c.B / 256.0!
         Case FilterTypes.RedGreen : iR = c.R / 256.0! : iB = c.G / 256.0!
         Case FilterTypes.BlueRed : iR = c.B / 256.0! : iB = c.R / 256.0!
      End Select
      Return (iR - iB) / (iR + iB)
   End Function


   ''' <summary>
   ''' Locks the bitmap only to read the row stride, which can exceed width times bytes per pixel
   ''' because rows are padded to a multiple of 4 bytes.
   ''' </summary>
   Private Function GetStride(ByVal Bmp As Bitmap) As Integer
      Dim bmData As BitmapData = Bmp.LockBits(New Rectangle(New Point(), Bmp.Size), ImageLockMode.[ReadOnly], Bmp.PixelFormat)
      Bmp.UnlockBits(bmData)
      Return bmData.Stride
   End Function

   ''' <summary>
   ''' The result is always a new bitmap from BytesToBmp, so disposing the temporary 32-bit copy on
   ''' return does not affect it.
   ''' </summary>
   Friend Function GetNdviImage(ByVal BmpIn As Bitmap) As System.Drawing.Image
      If BmpIn.PixelFormat = PixelFormat.Format24bppRgb Then Return GetNdviImage_24bit(BmpIn)
      ' Every format other than 24bpp goes through the 32-bit path, which steps 4 bytes per pixel;
      ' one of another size, such as 8-bit indexed, goes as a 32bppArgb copy.
      If Image.GetPixelFormatSize(BmpIn.PixelFormat) <> 32 Then
         Using Bmp32 As New Bitmap(BmpIn)
            Return GetNdviImage_32bit(Bmp32)
         End Using
      End If
      Return GetNdviImage_32bit(BmpIn)
   End Function

   ''' <summary>
   ''' Colors each pixel from the lookup tables, working on a byte copy, so BmpIn itself is left
   ''' unchanged.
   ''' </summary>
   Friend Function GetNdviImage_24bit(ByVal BmpIn As Bitmap) As System.Drawing.Image
      If BmpIn Is Nothing Then Return Nothing
      Dim w As Integer = BmpIn.Width
      Dim h As Integer = BmpIn.Height
      Dim s As Integer = GetStride(BmpIn)
      Dim pArray() As Byte = BmpToBytes(BmpIn)


      ' iNdviMult = 1/(iNdviMax-iNdviMin)
      ' iNdviAdd  = -iNdviMin
      '
      ' iNdvi = ((iR - iB) / (iR + iB) + iNdviAdd) * iNdviMult  ' amplify NDVI
      '
      Dim iNdviMult As Single = 1 / (mNdviMax - mNdviMin)
      ' Equal min and max make the divisor zero, and the multiplier is then set to 999, which
      ' makes the stretch a near step at the minimum.
      If Single.IsNaN(iNdviMult) Or Single.IsInfinity(iNdviMult) Then iNdviMult = 999.0!
      ' Example: trackbars at -20 and 60 give -0.2 and 0.6, so Mult is 1.25 and Add is 0.2. A
      ' pixel with R 200 and B 100 gives 0.333, then (0.333+0.2)*1.25 = 0.667, which is table
      ' index 170.
      Dim iNdviAdd As Single = -mNdviMin


      Dim iR, iB, iNDVI As Single
      Dim iOffset As Integer
      Dim i As Byte
      Dim x, y As Integer
      For y = 0 To h - 1                           ' for each line of pixels
         ' Each row starts at y times stride, which skips the padding at the end of the previous
         ' row.
         iOffset = y * s                           '    calculate the offset
         For x = 0 To w - 1                        '    for each pixel
            Select Case FilterType
               ' GDI+ stores 24bpp pixels as blue, green, red, so offset+2 is red and offset+0 is
               ' blue.
               Case FilterTypes.RedBlue : iR = pArray(iOffset + 2) / 256.0! : iB = pArray(iOffset + 0) / 256.0!
               Case FilterTypes.RedGreen : iR = pArray(iOffset + 2) / 256.0! : iB = pArray(iOffset + 1) / 256.0!
               Case FilterTypes.BlueRed : iR = pArray(iOffset + 0) / 256.0! : iB = pArray(iOffset + 2) / 256.0!
            End Select
            ' A zero channel gives -999, which the clamp below turns into index 0, the first table
            ' color, as long as the multiplier is positive.
            If iR > 0.0 And iB > 0.0 Then iNDVI = (iR - iB) / (iR + iB) Else iNDVI = -999.0!
            iNDVI = (iNDVI + iNdviAdd) * iNdviMult ' amplify NDVI
            If iNDVI < 0 Then iNDVI = 0.0!
            If iNDVI > 1.0 Then iNDVI = 1.0!
            ' The clamp to 0..1 above keeps the byte index within the 256-entry tables.
            i = CByte(iNDVI * 255.0!)

            ' Overwrites the pixel in place, using the same byte order as the reads above.
            pArray(iOffset + 2) = ArrayRed(i)
            pArray(iOffset + 1) = ArrayGreen(i)
            pArray(iOffset + 0) = ArrayBlue(i)

            iOffset += 3
         Next
      Next

      Return BytesToBmp(pArray, New Size(w, h))
   End Function


   ''' <summary>
   ''' Same as the 24-bit routine, but it steps 4 bytes per pixel in blue, green, red, alpha order
   ''' and also writes the alpha byte.
   ''' </summary>
   Friend Function GetNdviImage_32bit(ByVal BmpIn As Bitmap) As System.Drawing.Image
      If BmpIn Is Nothing Then Return Nothing
      Dim w As Integer = BmpIn.Width
      Dim h As Integer = BmpIn.Height
      Dim s As Integer = GetStride(BmpIn)
      Dim pArray() As Byte = BmpToBytes(BmpIn)


      ' iNdviMult = 1/(iNdviMax-iNdviMin)
      ' iNdviAdd  = -iNdviMin
      '
      ' iNdvi = ((iR - iB) / (iR + iB) + iNdviAdd) * iNdviMult  ' amplify NDVI
      '
      Dim iNdviMult As Single = 1 / (mNdviMax - mNdviMin)
      If Single.IsNaN(iNdviMult) Or Single.IsInfinity(iNdviMult) Then iNdviMult = 999.0!
      Dim iNdviAdd As Single = -mNdviMin


      Dim iR, iB, iNDVI As Single
      Dim iOffset As Integer
      Dim i As Byte
      Dim x, y As Integer
      For y = 0 To h - 1                           ' for each line of pixels
         iOffset = y * s                           '    calculate the offset
         For x = 0 To w - 1                        '    for each pixel
            Select Case FilterType
               Case FilterTypes.RedBlue : iR = pArray(iOffset + 2) / 256.0! : iB = pArray(iOffset + 0) / 256.0!
               Case FilterTypes.RedGreen : iR = pArray(iOffset + 2) / 256.0! : iB = pArray(iOffset + 1) / 256.0!
               Case FilterTypes.BlueRed : iR = pArray(iOffset + 0) / 256.0! : iB = pArray(iOffset + 2) / 256.0!
            End Select

            If iR > 0.0 And iB > 0.0 Then
               iNDVI = (iR - iB) / (iR + iB)
               iNDVI = (iNDVI + iNdviAdd) * iNdviMult ' amplify NDVI
               If iNDVI < 0 Then iNDVI = 0.0!
               If iNDVI > 1.0 Then iNDVI = 1.0!
               i = CByte(iNDVI * 255.0!)

               pArray(iOffset + 3) = 255
               pArray(iOffset + 2) = ArrayRed(i)
               pArray(iOffset + 1) = ArrayGreen(i)
               pArray(iOffset + 0) = ArrayBlue(i)
            Else
               ' Pixels with a zero channel keep their color bytes but become fully transparent,
               ' instead of taking the first table color.
               pArray(iOffset + 3) = 0       '   do not see (transparent)
            End If

            iOffset += 4
         Next
      Next

      Return BytesToBmp(pArray, New Size(w, h))
   End Function


   ''' <summary>
   ''' Builds the NDVI histogram with the same 3-byte or 4-byte dispatch that GetNdviImage uses.
   ''' </summary>
   Friend Sub HistogramFromImage(ByVal BmpIn As Bitmap)
      If BmpIn.PixelFormat = PixelFormat.Format24bppRgb Then
         HistogramFromImage_24bit(BmpIn)
      ElseIf Image.GetPixelFormatSize(BmpIn.PixelFormat) <> 32 Then
         ' Like GetNdviImage: a format of another size goes as a 32bppArgb copy.
         Using Bmp32 As New Bitmap(BmpIn)
            HistogramFromImage_32bit(Bmp32)
         End Using
      Else
         HistogramFromImage_32bit(BmpIn)
      End If
   End Sub

   ''' <summary>
   ''' Pixel counts per NDVI bin, with 640 bins spanning -1..1. Each build reallocates and zeroes
   ''' the array. HistogramMax holds its largest count, never below 1, and is used to scale the plot
   ''' and set the 5% threshold.
   ''' </summary>
   Private ArrayHistogram() As Integer
   Private HistogramSize As Integer = 640
   Private HistogramMax As Integer

   Friend Sub HistogramFromImage_24bit(ByVal BmpIn As Bitmap)
      If BmpIn Is Nothing Then Return

      ' ReDim without Preserve clears the counts left from any earlier image.
      ReDim ArrayHistogram(HistogramSize - 1)

      Dim w As Integer = BmpIn.Width
      Dim h As Integer = BmpIn.Height
      Dim s As Integer = GetStride(BmpIn)
      Dim pArray() As Byte = BmpToBytes(BmpIn)

      Dim iR, iB As Single
      Dim iNDVI As Single
      Dim iOffset As Integer
      Dim i As Integer
      ' Bin = (NDVI+1)*319.5, so -1 maps to bin 0, +1 to bin 639 and 0.333 to bin 426.
      Dim iHalfHist As Single = (HistogramSize - 1) / 2.0!

      For y As Integer = 0 To h - 1                           ' for each line of pixels
         iOffset = y * s                           '    calculate the offset
         For x As Integer = 0 To w - 1                        '    for each pixel
            Select Case FilterType
               Case FilterTypes.RedBlue : iR = pArray(iOffset + 2) / 256.0! : iB = pArray(iOffset + 0) / 256.0!
               Case FilterTypes.RedGreen : iR = pArray(iOffset + 2) / 256.0! : iB = pArray(iOffset + 1) / 256.0!
               Case FilterTypes.BlueRed : iR = pArray(iOffset + 0) / 256.0! : iB = pArray(iOffset + 2) / 256.0!
            End Select
            ' Pixels with a zero channel are left out, and so are pixels whose NDVI is exactly 0
            ' because the two channels are equal.
            If iR > 0.0 And iB > 0.0 Then
               iNDVI = (iR - iB) / (iR + iB)
               If iNDVI <> 0.0 Then
                  ArrayHistogram(CInt((iNDVI + 1.0!) * iHalfHist)) += 1
               End If
            End If

            iOffset += 3
         Next
      Next

      ' Starting at 1 keeps GetHistogramImage and FindHistogramMinMax working when no pixel was
      ' counted.
      HistogramMax = 1
      For i = 0 To HistogramSize - 1
         If ArrayHistogram(i) > HistogramMax Then HistogramMax = ArrayHistogram(i)
      Next
   End Sub

   ''' <summary>
   ''' Same as HistogramFromImage_24bit but with a 4-byte step; the alpha byte is ignored.
   ''' </summary>
   Friend Sub HistogramFromImage_32bit(ByVal BmpIn As Bitmap)
      If BmpIn Is Nothing Then Return

      ReDim ArrayHistogram(HistogramSize - 1)

      Dim w As Integer = BmpIn.Width
      Dim h As Integer = BmpIn.Height
      Dim s As Integer = GetStride(BmpIn)
      Dim pArray() As Byte = BmpToBytes(BmpIn)

      Dim iR, iB As Single
      Dim iNDVI As Single
      Dim iOffset As Integer
      Dim i As Integer
      Dim iHalfHist As Single = (HistogramSize - 1) / 2.0!

      For y As Integer = 0 To h - 1                           ' for each line of pixels
         iOffset = y * s                           '    calculate the offset
         For x As Integer = 0 To w - 1                        '    for each pixel
            Select Case FilterType
               Case FilterTypes.RedBlue : iR = pArray(iOffset + 2) / 256.0! : iB = pArray(iOffset + 0) / 256.0!
               Case FilterTypes.RedGreen : iR = pArray(iOffset + 2) / 256.0! : iB = pArray(iOffset + 1) / 256.0!
               Case FilterTypes.BlueRed : iR = pArray(iOffset + 0) / 256.0! : iB = pArray(iOffset + 2) / 256.0!
            End Select

            If iR > 0.0 And iB > 0.0 Then
               iNDVI = (iR - iB) / (iR + iB)
               If iNDVI <> 0.0 Then
                  ArrayHistogram(CInt((iNDVI + 1.0!) * iHalfHist)) += 1
               End If
            End If

            iOffset += 4
         Next
      Next

      HistogramMax = 1
      For i = 0 To HistogramSize - 1
         If ArrayHistogram(i) > HistogramMax Then HistogramMax = ArrayHistogram(i)
      Next
   End Sub

   ''' <summary>
   ''' Draws a 640x480 polyline of the bins, with vertical lines at the current NDVI min and max. It
   ''' reads ArrayHistogram without checking, so a histogram must be built first.
   ''' </summary>
   Friend Function GetHistogramImage() As System.Drawing.Image
      Dim bmp As New Bitmap(HistogramSize, 480, PixelFormat.Format24bppRgb)
      Dim g As Graphics = Graphics.FromImage(bmp)
      g.Clear(Color.BlanchedAlmond)

      Dim x1, y1, x2, y2 As Single
      ' The curve starts at x 0 on the baseline, 20 pixels above the bottom.
      y1 = bmp.Height - 20.0!
      For i As Integer = 0 To HistogramSize - 1
         x2 = i
         ' The highest bin is scaled to 450 pixels, so it reaches y 10.
         y2 = bmp.Height - 20.0! - ArrayHistogram(i) * 450.0! / HistogramMax
         g.DrawLine(Pens.Black, x1, y1, x2, y2)
         x1 = x2
         y1 = y2
      Next


      ' Maps NDVI -1..1 to x 0..639, so a max of 0.6 draws at x 511.2.
      x1 = (mNdviMax + 1.0!) * (bmp.Width - 1.0!) * 0.5!
      g.DrawLine(Pens.Black, x1, 20, x1, bmp.Height - 10)
      x1 = (mNdviMin + 1.0!) * (bmp.Width - 1.0!) * 0.5!
      g.DrawLine(Pens.Black, x1, 20, x1, bmp.Height - 10)
      g.Dispose()

      Return bmp
   End Function

   ''' <summary>
   ''' Sets the min and max trackbars to the first and last bins whose count is above 5% of the
   ''' peak, which trims sparse tails.
   ''' </summary>
   Friend Sub FindHistogramMinMax()
      Dim binMin, binMax As Integer
      Dim iMin As Single = HistogramMax * 0.05!
      For i As Integer = 0 To HistogramSize - 1
         If ArrayHistogram(i) > iMin Then
            binMin = i
            Exit For
         End If
      Next
      For i As Integer = HistogramSize - 1 To 0 Step -1
         If ArrayHistogram(i) > iMin Then
            binMax = i
            Exit For
         End If
      Next
      ' Converts a bin back to a percent: bin 100 gives 100*(200/640-1) = -68.75, which rounds to
      ' -69. If no bin passes the threshold, both stay at bin 0, which is -100.
      Form1.tbar_Min.Value = CInt(100.0! * (binMin * 2.0! / HistogramSize - 1.0!))
      Form1.tbar_Max.Value = CInt(100.0! * (binMax * 2.0! / HistogramSize - 1.0!))
   End Sub

End Module
