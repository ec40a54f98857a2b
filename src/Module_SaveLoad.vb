' Keeps the program's settings and shared state. Save_INI writes window placement, folder and file
' names, the NDVI trackbar limits and FilterType to a text file beside the executable. Load_INI
' reads them back and then pulls the window onto the visible screen area. CreateColorArrays fills
' the three 256-entry color tables that ImageFunctions uses from a false-color scale picture. The
' remaining helpers list png and jpg files under a folder and let the user pick a folder.
Option Explicit On
Option Strict On
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Drawing.Imaging

Module Module_SaveLoad

   Friend EventsAreEnabled As Boolean
   ''' <summary>
   ''' Saved to and restored from the settings file.
   ''' </summary>
   Friend LastFileName As String

#Region " Utility for forms rectangles and positions "
   ''' <summary>
   ''' Union of the working areas of every screen, filled by GetMaxScreenBounds before
   ''' EnsureFormVisible reads it.
   ''' </summary>
   Private SB As Rectangle
   '--------------------------------------------------------------------------------------------
   ' Make title and version for windows
   '--------------------------------------------------------------------------------------------
   Friend Function AppTitleAndVersion(Optional ByVal Title As String = "") As String
      If Title = "" Then
         Title = Replace(My.Application.Info.AssemblyName, "_", " ")
      End If
      Dim vv() As String = Split(My.Application.Info.Version.ToString, ".")
      Return Title & " - V" & vv(0) & "." & vv(1)
   End Function


   '------------------------------------------------------------------------------- 2
   ' ASSICURA CHE IL FORM NON SIA TROPPO VICINO ALLE SCREEN
   '-------------------------------------------------------------------------------
   Friend Sub LimitFormPosition(ByVal f As Windows.Forms.Form)
      ' Maximized or minimized windows are left alone.
      If f.WindowState <> FormWindowState.Normal Then Exit Sub
      GetMaxScreenBounds()
      EnsureFormVisible(f)
   End Sub

   ' -------------------------------------------------------------------------------
   ' QUESTO PICCOLO TRUCCHETTO CERCA LE DIMENSIONI MASSIME DISPONIBILI
   ' -------------------------------------------------------------------------------
   Private Sub GetMaxScreenBounds()
      For Each s As Screen In Screen.AllScreens
         SB = Rectangle.Union(SB, s.WorkingArea)
      Next
   End Sub

   ' -------------------------------------------------------------------------------
   ' VA UN PO ROMPE LE PALLE QUANDO TROVA DEI FORM TROPPO FUORI DALLA PRIGIONE
   ' -------------------------------------------------------------------------------
   Private Sub EnsureFormVisible(ByVal frm As Form)
      With frm
         ' Size is clamped to at most the screen area and at least 32x24.
         .Width = Math.Min(.Width, SB.Width)
         .Height = Math.Min(.Height, SB.Height)
         .Width = Math.Max(.Width, 32)
         .Height = Math.Max(.Height, 24)
         ' Position is clamped so part of the window stays reachable. Left stays at least 50
         ' pixels before the right edge and top at least 100 above the bottom. At least 150 pixels
         ' of width stay past the left edge, so a 400-wide form gets Left no lower than
         ' SB.Left-250. Top stays no more than 10 above the screen top.
         .Left = Math.Min(.Left, SB.Right - 50)
         .Top = Math.Min(.Top, SB.Bottom - 100)
         .Left = Math.Max(.Left, SB.Left + 150 - .Width)
         .Top = Math.Max(.Top, SB.Top - 10)
      End With
   End Sub
   ''' <summary>
   ''' When the window is maximized or minimized, RestoreBounds gives the normal-state rectangle, so
   ''' the saved size is the restorable one.
   ''' </summary>
   Friend Function GetFormRectangle(ByVal frm As Form) As Rectangle
      If frm.WindowState = FormWindowState.Normal Then Return frm.Bounds
      Return frm.RestoreBounds
   End Function
#End Region

#Region " SAVE Utilities "
   ' -------------------------------------------------------------------------
   ' ROUTINES PER SCRIVERE VARI TIPI DI DATI CON ALLINEAMENTO GRAFICO
   ' -------------------------------------------------------------------------
   Private Function TabString(ByVal Name As String, Optional ByVal Value As Double = Double.NaN, Optional ByVal fmt As String = "") As String
      ' Pads after the equals sign so values start at column 23 for names up to 22 characters,
      ' e.g. "Max" gets 19 spaces, while longer names get none. A NaN value writes the name alone.
      Dim lspaces As Integer = Math.Max(0, 22 - Name.Length)
      If Double.IsNaN(Value) Then Return Name
      Return Name & "=" & StrDup(lspaces, " ") & Value.ToString(fmt)
   End Function
   Private Function TabString(ByVal Name As String, ByVal Value As Boolean) As String
      Dim lspaces As Integer = Math.Max(0, 22 - Name.Length)
      Return Name & "=" & StrDup(lspaces, " ") & Value.ToString
   End Function
   Private Function TabString(ByVal Name As String, ByVal Value As String) As String
      Dim lspaces As Integer = Math.Max(0, 22 - Name.Length)
      Return Name & "=" & StrDup(lspaces, " ") & Value
   End Function
#End Region

#Region " LOAD  Utilities "
   ' --------------------------------------------------------------------------
   ' ROUTINES PER LEGGERE VARI TIPI DI DATI
   ' --------------------------------------------------------------------------
   Private Function Val_Double(ByVal l As String) As Double
      ' Val reads only a dot as the decimal separator, so commas are turned into dots first.
      Return Val(l.Replace(",", "."))
   End Function
   Private Function Val_Int(ByVal l As String) As Integer
      ' Val stops at the first character it cannot read, so trailing text is ignored, and CInt
      ' then rounds.
      Return CInt(Val(l))
   End Function
   ''' <summary>
   ''' Returns the trimmed name and leaves the trimmed value in s, e.g. "Max=   60" gives "Max" and
   ''' "60". With no equals sign, the whole line is the name and s becomes empty.
   ''' </summary>
   Private Function ExtractParamName(ByRef s As String) As String
      Dim r As String
      Dim i As Integer = InStr(s, "=")
      If i > 0 Then
         r = Trim(Left(s, i - 1))
         s = Trim(Mid(s, i + 1))
      Else
         r = Trim(s)
         s = ""
      End If
      Return r
   End Function

   Private Function AssemblyName() As String
      Return Reflection.Assembly.GetExecutingAssembly.GetName.Name
   End Function
#End Region

#Region " INI Files for Programs Params "
   ''' <summary>
   ''' Each name written here must match a Case in Load_INI to be read back.
   ''' </summary>
   Friend Sub Save_INI()
      ' -------------------------------------------------------------------------
      ' WRITE PROGRAMS PARAMS
      ' 
      '    Form position
      '
      Dim fileName As String = Application.StartupPath & IO.Path.DirectorySeparatorChar & AssemblyName() & "_INI.txt"
      ' Declared outside the Try so the Close below still runs when writing fails. If the file
      ' could not be created, writer stays Nothing and the failed Close is swallowed.
      Dim writer As System.IO.StreamWriter = Nothing
      Try
         writer = System.IO.File.CreateText(fileName)
         writer.WriteLine(" Program Params")
         writer.WriteLine("===========================================")

         Dim R As Rectangle
         R = GetFormRectangle(Form1)
         writer.WriteLine(TabString("Form1_Top", R.Top))
         writer.WriteLine(TabString("Form1_Left", R.Left))
         writer.WriteLine(TabString("Form1_Width", R.Width))
         writer.WriteLine(TabString("Form1_Height", R.Height))
         writer.WriteLine(TabString("Form1_WindowState", CInt(Form1.WindowState)))

         writer.WriteLine(TabString("SourceFolder", SourceFolder))
         writer.WriteLine(TabString("LastFileName", LastFileName))
         writer.WriteLine(TabString("FalseColorsFileName", FalseColorsFileName))

         writer.WriteLine(TabString("Max", Form1.tbar_Max.Value))
         writer.WriteLine(TabString("Min", Form1.tbar_Min.Value))
         writer.WriteLine(TabString("FilterType", CInt(ImageFunctions.FilterType)))


      Catch
      End Try
      Try
         writer.Close()
      Catch
      End Try
   End Sub

   Friend Sub Load_INI()
      ' Any failing line, such as an out-of-range trackbar value, is skipped and reading
      ' continues.
      On Error Resume Next
      Dim FileName As String = Application.StartupPath & IO.Path.DirectorySeparatorChar & AssemblyName() & "_INI.txt"

      If My.Computer.FileSystem.FileExists(FileName) Then
         Dim rCrd As System.IO.StreamReader = System.IO.File.OpenText(FileName)
         Dim l As String
         Do While Not rCrd.EndOfStream
            l = rCrd.ReadLine
            ' Header lines and unknown names match no Case and are ignored.
            Select Case ExtractParamName(l)
               Case "Form1_Top" : Form1.Top = Val_Int(l)
               Case "Form1_Left" : Form1.Left = Val_Int(l)
               Case "Form1_Width" : Form1.Width = Val_Int(l)
               Case "Form1_Height" : Form1.Height = Val_Int(l)
               Case "Form1_WindowState" : Form1.WindowState = CType(Val_Int(l), FormWindowState)

               Case "SourceFolder" : SourceFolder = l
               Case "LastFileName" : LastFileName = l
               Case "FalseColorsFileName" : FalseColorsFileName = l

               Case "Max" : Form1.tbar_Max.Value = Val_Int(l)
               Case "Min" : Form1.tbar_Min.Value = Val_Int(l)
               ' Converts the integer written by Save_INI back into the enum.
               Case "FilterType" : ImageFunctions.FilterType = CType(l, ImageFunctions.FilterTypes)
             End Select
         Loop
         rCrd.Close()
      End If

      ' Runs after the file is read so coordinates saved under another screen layout are pulled
      ' back into view.
      LimitFormPosition(Form1)

   End Sub
#End Region

   ''' <summary>
   ''' Color lookup tables indexed by the 0..255 NDVI byte in ImageFunctions. If no scale image is
   ''' found, they keep their previous values, which start as all zero.
   ''' </summary>
   Friend ArrayRed(255) As Byte
   Friend ArrayGreen(255) As Byte
   Friend ArrayBlue(255) As Byte

   Friend FalseColorsFileName As String

   Friend Sub CreateColorArrays()
      Dim FullFileName As String
      FullFileName = Application.StartupPath & IO.Path.DirectorySeparatorChar & "FalseColors_Scales" & IO.Path.DirectorySeparatorChar & FalseColorsFileName

      ' A missing scale file falls back to Scale_Traditional.png in the same folder, and the
      ' setting is changed to that name so it is saved.
      If Not My.Computer.FileSystem.FileExists(FullFileName) Then
         FalseColorsFileName = "Scale_Traditional.png"
         FullFileName = Application.StartupPath & IO.Path.DirectorySeparatorChar & "FalseColors_Scales" & IO.Path.DirectorySeparatorChar & FalseColorsFileName
      End If


      If My.Computer.FileSystem.FileExists(FullFileName) Then
         Form1.PictureBox3.Load(FullFileName)

         Dim bmp As Bitmap
         Dim img As Image = Form1.PictureBox3.Image
         ' A scale of another width is redrawn at 256x32 so each column maps to one table entry,
         ' and row 10 is sampled.
         If img.Width = 256 Then
            bmp = CType(img, Bitmap)
         Else
            bmp = New Bitmap(256, 32, PixelFormat.Format24bppRgb)
            Dim g As Graphics = Graphics.FromImage(bmp)
            g.DrawImage(img, 0, 0, 256, 32)
            g.Dispose()

         End If
         Dim c As Color
         For i As Integer = 0 To 255
            c = bmp.GetPixel(i, 10)
            ArrayRed(i) = c.R
            ArrayGreen(i) = c.G
            ArrayBlue(i) = c.B
         Next
         ' Only the resized copy is disposed, because the loaded image stays owned by PictureBox3.
         If bmp IsNot img Then bmp.Dispose()
      End If
   End Sub

   Friend SourceFolder As String
   Friend FileNames As System.Collections.ObjectModel.ReadOnlyCollection(Of String)

   ''' <summary>
   ''' Lists every png and jpg file under path, including subfolders, into FileNames.
   ''' </summary>
   Friend Sub ReadFileNames(ByVal path As String)

      Dim ext() As String = {"*.png", "*.jpg"}
      FileNames = My.Computer.FileSystem.GetFiles(path, FileIO.SearchOption.SearchAllSubDirectories, ext)

   End Sub


   ''' <summary>
   ''' Opens at SourceFolder and returns the chosen path, or an empty string when the dialog is
   ''' cancelled.
   ''' </summary>
   Friend Function SelectFolder(ByVal startfolder As String) As String
      Dim dlg As New FolderBrowserDialog
      With dlg
         .SelectedPath = SourceFolder
         .Description = vbCr & "Select the parent folder"

         If .ShowDialog = Windows.Forms.DialogResult.OK Then
            Return .SelectedPath
         Else
            Return ""
         End If
      End With
   End Function


End Module
