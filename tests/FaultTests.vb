Imports System.Drawing.Imaging
Imports SylaTix

' The rules and error paths of the modules that the jobs rest on.
Public Class FaultTests
   Implements IDisposable

   Public Sub Dispose() Implements IDisposable.Dispose
      Form1Tests.Form1.Dispose()
   End Sub

   <Theory>
   <InlineData(PixelFormat.Format24bppRgb)>
   <InlineData(PixelFormat.Format32bppArgb)>
   Public Sub EqualLimits_GiveAnImage(ByVal format As PixelFormat)
      Using bmp As New Bitmap(4, 4, format)
         Graphics.FromImage(bmp).Clear(Color.FromArgb(100, 100, 100))
         SetNdviMax(0)
         SetNdviMin(0)
         Assert.NotNull(GetNdviImage(bmp))
      End Using
   End Sub

   <Fact>
   Public Sub File_Kill_DeletesFile()
      ' SaveImage deletes the old file first; a failure there shows a message box and saves
      ' nothing.
      Dim name As String = IO.Path.GetTempFileName()
      File_Kill(name)
      Assert.False(IO.File.Exists(name))
   End Sub

   <Fact>
   Public Sub MissingScale_FallsBackToTraditional()
      FalseColorsFileName = "Gone.png"
      CreateColorArrays()
      Assert.Equal("Scale_Traditional.png", FalseColorsFileName)
      ' The traditional scale runs from red to green.
      Assert.Equal(255, ArrayRed(0))
      Assert.True(ArrayGreen(255) > ArrayRed(255))
   End Sub

   <Fact>
   Public Sub BadSettingLine_SkipsOnlyThatSetting()
      Dim ini As String = IO.Path.Combine(Application.StartupPath, "SylaTix_INI.txt")
      IO.File.WriteAllLines(ini, {"Max=   500", "Min=   20"})
      Form1Tests.Form1.tbar_Max.Value = 10
      Load_INI()
      IO.File.Delete(ini)
      Assert.Equal(10, Form1Tests.Form1.tbar_Max.Value)
      Assert.Equal(20, Form1Tests.Form1.tbar_Min.Value)
   End Sub
End Class
