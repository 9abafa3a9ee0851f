Imports System.IO

Namespace Grasshopper
Friend Module PlatformHelpers

  ''' <summary> Platform independent method to send a directory to the trash/recycle bin </summary>
  ''' <param name="dir">Directory to be removed</param>
  Public Sub Recycle(dir As IO.DirectoryInfo)
    RecycleDirectory(dir.FullName)
  End Sub
  ''' <summary> Platform independent method to send a directory to the trash/recycle bin </summary>
  ''' <param name="dir">Directory to be removed</param>
  Public Sub RecycleDirectory(dir As String)
    If Rhino.Runtime.HostUtils.RunningOnWindows Then
      ' Only error dialogs are shown; no progress dialog appears.
      FileIO.FileSystem.DeleteDirectory(dir, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
      Return
    End If

    ' Everywhere other than Windows, the item is moved to the Trash, and if that fails it is
    ' deleted permanently.
    If Not TrashItemMac(dir) Then
      ' Non-recursive, so this throws for a directory that still has contents.
      Directory.Delete(dir)
    End If
  End Sub

  ''' <summary> Platform independent method to send a file to the trash/recycle bin </summary>
  ''' <param name="file">File to be removed</param>
  Public Sub Recycle(file As IO.FileInfo)
    RecycleFile(file.FullName)
  End Sub
  ''' <summary> Platform independent method to send a file to the trash/recycle bin </summary>
  ''' <param name="file">File to be removed</param>
  Public Sub RecycleFile(file As String)
    If Rhino.Runtime.HostUtils.RunningOnWindows Then
      FileIO.FileSystem.DeleteFile(file, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
      Return
    End If

    If Not TrashItemMac(file) Then
      IO.File.Delete(file)
    End If
  End Sub

  Private Function TrashItemMac(ByVal item As String) As Boolean
#If MONOMAC Then
    ' The check covers systems where the file manager lacks this API; there the item is deleted
    ' instead.
    Dim trashItemAtURL As New ObjCRuntime.Selector("trashItemAtURL:resultingItemURL:error:")
    If Foundation.NSFileManager.DefaultManager.RespondsToSelector(trashItemAtURL) Then
      Dim fileURL As Foundation.NSUrl = Foundation.NSUrl.FromFilename(item)
      Dim resultingURL As Foundation.NSUrl = Nothing
      Dim resultingError As Foundation.NSError = Nothing
      Foundation.NSFileManager.DefaultManager.TrashItem(fileURL, resultingURL, resultingError)
      ' Success depends only on the error out-parameter; the resulting URL is not used.
      Return resultingError Is Nothing
    Else
      Return False
    End If
#Else
    ' No trash to move the item to without the macOS frameworks; the caller deletes it.
    Return False
#End If
  End Function
End Module
End Namespace
