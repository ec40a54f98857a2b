Imports System.Drawing.Imaging
Imports SylaTix

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The jobs of the main window, through its controls and the modules as the program joins them.
' Each test starts as a first start: no settings file, and a folder holding a jpg, a png with
' alpha in a subfolder, and a text file.
Public Class Form1Tests
   Implements IDisposable

   Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "SylaTix_" & Guid.NewGuid.ToString("N"))
   Private ReadOnly JpgFile As String = IO.Path.Combine(Folder, "a.jpg")
   Private ReadOnly PngFile As String = IO.Path.Combine(Folder, "sub", "b.png")
   Private ReadOnly TestScale As String = IO.Path.Combine(Application.StartupPath, "FalseColors_Scales", "Scale_Test.png")

   ' The default instance of the thread, which the modules reach as Form1.
   Friend Shared ReadOnly Property Form1 As SylaTix.Form1
      Get
         Return SylaTix.My.MyProject.Forms.Form1
      End Get
   End Property

   Public Sub New()
      IO.File.Delete(IO.Path.Combine(Application.StartupPath, "SylaTix_INI.txt"))
      SourceFolder = Nothing : LastFileName = Nothing : FalseColorsFileName = Nothing
      FilterType = FilterTypes.RedBlue
      IO.Directory.CreateDirectory(IO.Path.Combine(Folder, "sub"))
      Using bmp As New Bitmap(4, 4, PixelFormat.Format32bppArgb)
         ' Red and blue run from 60 to 180, so the NDVI runs from -0.5 to 0.5.
         For x As Integer = 0 To 3
            For y As Integer = 0 To 3
               bmp.SetPixel(x, y, Color.FromArgb(60 + 40 * x, 100, 60 + 40 * y))
            Next
         Next
         bmp.Save(JpgFile, ImageFormat.Jpeg)
         bmp.SetPixel(3, 0, Color.FromArgb(180, 100, 0))
         bmp.Save(PngFile, ImageFormat.Png)
      End Using
      IO.File.WriteAllText(IO.Path.Combine(Folder, "c.txt"), "")
   End Sub

   Public Sub Dispose() Implements IDisposable.Dispose
      Form1.Dispose()
      IO.Directory.Delete(Folder, True)
      IO.File.Delete(TestScale)
   End Sub

   Private Sub ShowPng()
      Form1.Show()
      SourceFolder = Folder
      Form1.ListFiles()
      Form1.ListBox1.SelectedItem = PngFile
   End Sub

   Private Function NdviPixel(ByVal x As Integer, ByVal y As Integer) As Color
      Return CType(Form1.PictureBox1.Image, Bitmap).GetPixel(x, y)
   End Function

   ' The colour of the scale for a red and blue pair with the sliders at -100 and 100.
   Private Shared Function ScaleColour(ByVal r As Byte, ByVal b As Byte) As Color
      Dim iR As Single = r / 256.0!, iB As Single = b / 256.0!
      Dim i As Byte = CByte(((iR - iB) / (iR + iB) + 1.0!) * 0.5! * 255.0!)
      Return Color.FromArgb(255, ArrayRed(i), ArrayGreen(i), ArrayBlue(i))
   End Function

   <Fact>
   Public Sub Start_TitleAndSettingsComeBackAfterClosing()
      ShowPng()
      Assert.Equal(AppTitleAndVersion(), Form1.Text)
      Form1.tbar_Min.Value = -30
      Form1.tbar_Max.Value = 70
      Form1.cmb_FilterType.SelectedIndex = 2
      Form1.Left = 100000
      Form1.Close()
      Assert.True(IO.File.Exists(IO.Path.Combine(Application.StartupPath, "SylaTix_INI.txt")))

      SourceFolder = Nothing : LastFileName = Nothing : FilterType = FilterTypes.RedBlue
      Form1.Show()
      Assert.Equal(-30, Form1.tbar_Min.Value)
      Assert.Equal(70, Form1.tbar_Max.Value)
      Assert.Equal(FilterTypes.BlueRed, FilterType)
      Assert.Equal(2, Form1.cmb_FilterType.SelectedIndex)
      Assert.Equal(Folder, SourceFolder)
      Assert.Equal(PngFile, Form1.ListBox1.SelectedItem)
      Assert.NotNull(Form1.PictureBox1.Image)
      ' The restored Max is handed on: its limit line stands at (0.7+1)*319.5.
      Assert.Equal(Color.Black.ToArgb, CType(Form1.PictureBox2.Image, Bitmap).GetPixel(543, 465).ToArgb)
      ' The window saved far off the screen is brought back into view.
      Assert.True(Form1.Left <= Screen.PrimaryScreen.Bounds.Right - 50)
   End Sub

   <Fact>
   Public Sub SourceFolder_ListsPngAndJpgOfSubfolders()
      Form1.Show()
      SourceFolder = Folder
      Form1.ListFiles()
      Assert.Equal(2, Form1.ListBox1.Items.Count)
      Assert.Contains(JpgFile, Form1.ListBox1.Items.Cast(Of String))
      Assert.Contains(PngFile, Form1.ListBox1.Items.Cast(Of String))
   End Sub

   <Fact>
   Public Sub Picking_ShowsNdviImageIn24And32Bit()
      ShowPng()
      Form1.ListBox1.SelectedItem = JpgFile
      Assert.Equal(JpgFile, LastFileName)
      Using src As New Bitmap(JpgFile)
         Assert.Equal(PixelFormat.Format24bppRgb, src.PixelFormat)
         Assert.Equal(ScaleColour(src.GetPixel(3, 0).R, src.GetPixel(3, 0).B), NdviPixel(3, 0))
      End Using
      Assert.NotEqual(Color.Black.ToArgb, NdviPixel(0, 0).ToArgb)

      Form1.ListBox1.SelectedItem = PngFile
      Assert.Equal(ScaleColour(180, 100), NdviPixel(3, 1))
      ' A pixel with no blue has no NDVI: the 32-bit path makes it transparent.
      Assert.Equal(0, NdviPixel(3, 0).A)

      ' A palette png loads as 8-bit indexed.
      Dim IndexedFile As String = IO.Path.Combine(Folder, "c.png")
      Using bmp As New Bitmap(4, 4, PixelFormat.Format8bppIndexed)
         Dim pal As ColorPalette = bmp.Palette
         pal.Entries(0) = Color.FromArgb(180, 100, 100)
         bmp.Palette = pal
         bmp.Save(IndexedFile, ImageFormat.Png)
      End Using
      Form1.ListFiles()
      Form1.ListBox1.SelectedItem = IndexedFile
      Assert.Equal(ScaleColour(180, 100), NdviPixel(0, 0))
   End Sub

   <Fact>
   Public Sub Sliders_RecolourImageAndMoveHistogramLines()
      ShowPng()
      Assert.Equal(ScaleColour(60, 60), NdviPixel(0, 0))
      Form1.tbar_Min.Value = 0
      ' NDVI 0 is now the low end of the range, the first colour of the scale.
      Assert.Equal(Color.FromArgb(ArrayRed(0), ArrayGreen(0), ArrayBlue(0)), NdviPixel(0, 0))

      Dim before As Bitmap = CType(Form1.PictureBox2.Image, Bitmap)
      Assert.NotEqual(Color.Black.ToArgb, before.GetPixel(479, 465).ToArgb)
      Form1.tbar_Max.Value = 50
      Assert.Equal(Color.Black.ToArgb, CType(Form1.PictureBox2.Image, Bitmap).GetPixel(479, 465).ToArgb)
   End Sub

   <Fact>
   Public Sub FilterType_ChangesNdviImage()
      ShowPng()
      Form1.cmb_FilterType.SelectedIndex = 1
      Assert.Equal(FilterTypes.RedGreen, FilterType)
      ' Red 60 against green 100.
      Assert.Equal(ScaleColour(60, 100), NdviPixel(0, 0))
   End Sub

   <Fact>
   Public Sub Auto_SetsSlidersToHistogramEnds()
      ShowPng()
      Form1.btn_Auto.PerformClick()
      ' The NDVI of the png runs from -0.5 to 0.4, as pixel (2, 0) with red 140 and blue 60.
      Assert.Equal(-50, Form1.tbar_Min.Value)
      Assert.Equal(40, Form1.tbar_Max.Value)
      ' The image is drawn again with the new range, whose top is the last colour of the scale.
      Assert.Equal(Color.FromArgb(ArrayRed(255), ArrayGreen(255), ArrayBlue(255)), NdviPixel(2, 0))
   End Sub

   <Fact>
   Public Sub Scale_ChoosingOneRecoloursImage()
      Using bmp As New Bitmap(256, 16)
         Graphics.FromImage(bmp).Clear(Color.Blue)
         bmp.Save(TestScale, ImageFormat.Png)
      End Using
      ShowPng()
      Assert.NotEqual(Color.Blue.ToArgb, NdviPixel(0, 0).ToArgb)
      Form1.cmb_FalseColors.SelectedItem = "Scale_Test.png"
      Assert.Equal("Scale_Test.png", FalseColorsFileName)
      Assert.Equal(Color.Blue.ToArgb, CType(Form1.PictureBox3.Image, Bitmap).GetPixel(0, 0).ToArgb)
      Assert.Equal(Color.Blue.ToArgb, NdviPixel(0, 0).ToArgb)
   End Sub

   <Fact>
   Public Sub Save_WritesChosenFormat()
      ShowPng()
      Dim name As String = IO.Path.Combine(Folder, "out.png")
      SaveImage(Form1.PictureBox1.Image, name, ".jpg", 90)
      ' The extension chosen replaces the one in the name.
      Using img As Image = Image.FromFile(IO.Path.Combine(Folder, "out.jpg"))
         Assert.Equal(ImageFormat.Jpeg.Guid, img.RawFormat.Guid)
      End Using
      SaveImage(Form1.PictureBox1.Image, name, ".png", 90)
      Using img As New Bitmap(name)
         Assert.Equal(ImageFormat.Png.Guid, img.RawFormat.Guid)
         Assert.Equal(NdviPixel(0, 0), img.GetPixel(0, 0))
      End Using
   End Sub

   <Fact>
   Public Sub Pointer_ShowsNdviOfSourcePixel()
      ShowPng()
      ' The 4x4 image is zoomed to 115 px a pixel: (240, 125) is over pixel (2, 1), red 140 and
      ' blue 100.
      Dim onMouseMove = GetType(Control).GetMethod("OnMouseMove", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
      onMouseMove.Invoke(Form1.PictureBox1, {New MouseEventArgs(MouseButtons.None, 0, 240, 125, 0)})
      Assert.Equal("NDVI " & (40.0! / 240.0!).ToString("0.00"), Form1.lbl_Ndvi.Text)
   End Sub
End Class
