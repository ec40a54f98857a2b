''' <summary>
''' The main window turns a picked image into an NDVI false-colour image with a histogram, and
''' redraws them whenever the image, filter type, limits or colour scale change. Each control
''' handler first checks EventsAreEnabled, so controls set during Form1_Load do not redraw or
''' overwrite settings. SourceImage is the shared state: picking a file sets it, DrawAll rebuilds
''' the histogram from it and then draws, while the sliders and the scale only call DrawNdvi.
''' Settings are read at load and saved on closing.
''' </summary>
Public Class Form1

   ' The picked image as it was read from the file. The NDVI image, the histogram and the NDVI
   ' at the pointer are all taken from it.
   Private SourceImage As Bitmap

   Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
      Me.Text = AppTitleAndVersion()
      ' With events off, setting the combo boxes below cannot run their handlers; otherwise a
      ' saved scale name missing from the list would make SelectedItem Nothing and clear
      ' FalseColorsFileName.
      EventsAreEnabled = False
      Load_INI()
      cmb_FilterType.SelectedIndex = FilterType
      ' The slider handlers were off while Load_INI set the sliders, so the limits are handed on
      ' here.
      SetNdviMin(tbar_Min.Value)
      SetNdviMax(tbar_Max.Value)
      ' The colour arrays must exist before any image is drawn, and this may replace a missing
      ' scale name with the traditional one selected below.
      CreateColorArrays()
      For Each f As String In IO.Directory.GetFiles(Application.StartupPath & IO.Path.DirectorySeparatorChar & "FalseColors_Scales")
         cmb_FalseColors.Items.Add(IO.Path.GetFileName(f))
      Next
      cmb_FalseColors.SelectedItem = FalseColorsFileName
      EventsAreEnabled = True
      ' Events are back on, so selecting LastFileName fires the list handler, which loads and
      ' draws that image.
      ListFiles()
      ' Shows the last image again where it is still in the folder.
      ListBox1.SelectedItem = LastFileName
   End Sub

   Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
      Save_INI()
   End Sub

   Private Sub btn_SourceFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btn_SourceFolder.Click
      If Not EventsAreEnabled Then Exit Sub
      Dim folder As String = SelectFolder(SourceFolder)
      If folder = "" Then Exit Sub
      SourceFolder = folder
      ListFiles()
   End Sub

   Friend Sub ListFiles()
      ListBox1.Items.Clear()
      If Not IO.Directory.Exists(SourceFolder) Then Exit Sub
      ReadFileNames(SourceFolder)
      For Each f As String In FileNames
         ListBox1.Items.Add(f)
      Next
   End Sub

   Private Sub ListBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ListBox1.SelectedIndexChanged
      ' SelectedIndex is -1 after the list is cleared.
      If Not EventsAreEnabled OrElse ListBox1.SelectedIndex < 0 Then Exit Sub
      LastFileName = CStr(ListBox1.SelectedItem)
      SourceImage = New Bitmap(LastFileName)
      DrawAll()
   End Sub

   ' The histogram depends on the image and the filter type; the sliders only move its limit
   ' lines and recolour the NDVI image.
   Private Sub DrawAll()
      If SourceImage Is Nothing Then Exit Sub
      HistogramFromImage(SourceImage)
      DrawNdvi()
   End Sub

   Private Sub DrawNdvi()
      If SourceImage Is Nothing Then Exit Sub
      PictureBox1.Image = GetNdviImage(SourceImage)
      PictureBox2.Image = GetHistogramImage()
   End Sub

   Private Sub cmb_FilterType_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmb_FilterType.SelectedIndexChanged
      If Not EventsAreEnabled Then Exit Sub
      ' Combo positions follow the FilterTypes order, so index 1 gives RedGreen and index 2 gives
      ' BlueRed.
      FilterType = CType(cmb_FilterType.SelectedIndex, FilterTypes)
      DrawAll()
   End Sub

   Private Sub tbar_Min_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tbar_Min.ValueChanged
      If Not EventsAreEnabled Then Exit Sub
      SetNdviMin(tbar_Min.Value)
      DrawNdvi()
   End Sub

   Private Sub tbar_Max_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tbar_Max.ValueChanged
      If Not EventsAreEnabled Then Exit Sub
      SetNdviMax(tbar_Max.Value)
      DrawNdvi()
   End Sub

   Private Sub btn_Auto_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btn_Auto.Click
      ' FindHistogramMinMax needs a histogram, and moving the sliders draws again.
      If Not EventsAreEnabled OrElse SourceImage Is Nothing Then Exit Sub
      FindHistogramMinMax()
   End Sub

   Private Sub cmb_FalseColors_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmb_FalseColors.SelectedIndexChanged
      If Not EventsAreEnabled Then Exit Sub
      FalseColorsFileName = CStr(cmb_FalseColors.SelectedItem)
      CreateColorArrays()
      DrawNdvi()
   End Sub

   Private Sub btn_Save_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btn_Save.Click
      If Not EventsAreEnabled Then Exit Sub
      Dim dlg As New SaveFileDialog
      dlg.Filter = "JPEG|*.jpg|PNG|*.png|BMP|*.bmp|TIFF|*.tiff|GIF|*.gif"
      If dlg.ShowDialog = DialogResult.OK Then
         ' The extension of the chosen name picks the saved format.
         SaveImage(PictureBox1.Image, dlg.FileName, IO.Path.GetExtension(dlg.FileName), 90)
      End If
   End Sub

   Private Sub PictureBox1_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles PictureBox1.MouseMove
      If Not EventsAreEnabled OrElse SourceImage Is Nothing Then Exit Sub
      ' PictureBox1 zooms the image to fit and centres it.
      Dim k As Single = Math.Min(PictureBox1.Width / SourceImage.Width, PictureBox1.Height / SourceImage.Height)
      ' Floor keeps the margin before the image negative so the test below rejects it; for a 4x4
      ' image in a 460x460 box, k is 115, there are no margins, and (240, 125) maps to pixel (2,
      ' 1).
      Dim x As Integer = CInt(Math.Floor((e.X - (PictureBox1.Width - SourceImage.Width * k) / 2) / k))
      Dim y As Integer = CInt(Math.Floor((e.Y - (PictureBox1.Height - SourceImage.Height * k) / 2) / k))
      If x < 0 OrElse y < 0 OrElse x >= SourceImage.Width OrElse y >= SourceImage.Height Then Exit Sub
      lbl_Ndvi.Text = "NDVI " & CalcNdvi(SourceImage.GetPixel(x, y)).ToString("0.00")
   End Sub

End Class
