' Stand-in for one member of Visual Basic's run-time library for Mono. There,
' My.Computer.FileSystem.DeleteFile(file, UIOption, RecycleOption) goes through DeleteDirectory and
' throws DirectoryNotFoundException for every file, so SaveImage could not replace a file. This
' shadows My.Computer.FileSystem with just the members that the modules call, each handing on to
' Microsoft.VisualBasic.FileIO.FileSystem, where the same calls work.
Namespace My

   Partial Friend Class MyComputer
      Friend Shadows ReadOnly Property FileSystem As New MyFileSystem
   End Class

   Friend Class MyFileSystem
      Friend Function FileExists(ByVal file As String) As Boolean
         Return Global.Microsoft.VisualBasic.FileIO.FileSystem.FileExists(file)
      End Function

      Friend Sub DeleteFile(ByVal file As String, ByVal showUI As Global.Microsoft.VisualBasic.FileIO.UIOption, ByVal recycle As Global.Microsoft.VisualBasic.FileIO.RecycleOption)
         Global.Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(file, showUI, recycle)
      End Sub

      Friend Function GetFiles(ByVal directory As String, ByVal searchType As Global.Microsoft.VisualBasic.FileIO.SearchOption, ByVal ParamArray wildcards() As String) As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
         Return Global.Microsoft.VisualBasic.FileIO.FileSystem.GetFiles(directory, searchType, wildcards)
      End Function
   End Class

End Namespace
