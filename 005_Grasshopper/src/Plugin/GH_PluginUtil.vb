Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Rhino

Namespace Grasshopper.Plugin
''' <summary>
''' Utility class for Grasshopper.
''' </summary>
Public NotInheritable Class GH_PluginUtil

#Region "Win32 Functions"
  ''' <summary>
  ''' Win32 message id for a typed character. The wParam carries the character code and lParam is
  ''' left zero here, so no repeat count or scan code is sent.
  ''' </summary>
  Private Const WM_CHAR = &H102

  ''' <summary>
  ''' Set the input focus on a specific window.
  ''' This window must belong to the calling thread.
  ''' </summary>
  ''' <param name="hWnd"></param>
  Public Declare Auto Sub SetFocus Lib "user32.dll" (ByVal hWnd As IntPtr)

  ''' <summary>
  ''' Raises the window to the top of the Z order. The Boolean result is ignored by BringRhinoToTop.
  ''' </summary>
  Public Declare Auto Function BringWindowToTop Lib "user32.dll" (ByVal hWnd As IntPtr) As Boolean

  ''' <summary>
  ''' Puts a message in a windows message queue and instructs the
  ''' windows not to process it then until other similar waiting
  ''' messages have been processed.
  ''' </summary>
  ''' <param name="hWnd">
  ''' Identifies the handle of the window receiving the message.
  ''' </param>
  ''' <param name="msg">
  ''' Specifies the message to be posted.
  ''' </param>
  ''' <param name="wParam">
  ''' Specifies additional message-specific information.
  ''' </param>
  ''' <param name="lParam">
  ''' Specifies additional message-specific information.
  '''</param>
  Public Declare Auto Function SendMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As IntPtr) As IntPtr

#End Region

  ''' <summary>
  ''' Only shared members, so no instance is ever needed.
  ''' </summary>
  Private Sub New()

  End Sub

#Region "Load/Unload"

  ''' <summary>
  ''' Loads Grasshopper.
  ''' </summary>
  ''' <param name="message">Error string if this method returns False.</param>
  ''' <returns>True if Grasshopper was loaded, False otherwise.</returns>
  Public Shared Function LoadGrasshopper(ByRef message As String) As Boolean

    ' We don't want any OLE automation alert dialogs in Grasshopper.
    ' Under normal circumstances this step is completely superfluous.
    Rhino.Runtime.HostUtils.DisplayOleAlerts(false)
    ' ===========================================================================================
    ' Inform Grasshopper of the correct culture info.
    ' ===========================================================================================

    Instances.EnforceInvariantCulture()

    ' ===========================================================================================
    ' Make sure the current colour skin is loaded.
    ' ===========================================================================================

    GUI.Canvas.GH_Skin.LoadSkin()

    ' ===========================================================================================
    ' Enable the Voronoi warning when not running on Rhino core.
    ' ===========================================================================================

    If Rhino.Runtime.HostUtils.RunningOnRhinoCore = False Then
      GUI.Canvas.GH_Canvas.DisplayVoronoiWarning = True
    End If

    ' ===========================================================================================
    ' Get Grasshopper Plugin object.
    ' ===========================================================================================

    Dim plugin As Rhino.PlugIns.PlugIn = Rhino.PlugIns.PlugIn.Find(Instances.GrasshopperPluginId)
    ' The culture, skin and Voronoi steps above have already run when this returns False, but no
    ' panel gets registered.
    If plugin Is Nothing Then
      message = "The Grasshopper plugin could not be found."
      Return False
    End If

    ' ===========================================================================================
    ' Register default panel type to Grasshopper GUI panel.
    ' ===========================================================================================

    If Rhino.Runtime.HostUtils.RunningOnRhinoCore = False Then
      ' Registered only outside Rhino core, and only after the plugin lookup because the panel
      ' needs the plugin object.
      Rhino.UI.Panels.RegisterPanel(plugin, _
                                    GetType(GUI.RemotePanel.RemoteControlPanel), _
                                    "Grasshopper", _
                                    Nothing, _
                                    Rhino.Resources.ResourceIds.Svg_GrasshopperSvg)
    End If

    ' ===========================================================================================

    Return True

  End Function

  ''' <summary>
  ''' Unloads Grasshopper.
  ''' </summary>
  ''' <returns>True if Grasshopper was unloaded successfully.</returns>
  Public Shared Function UnloadGrasshopper() As Boolean

    ' ===========================================================================================
    ' Handle pending Grasshopper stuff.
    ' ===========================================================================================

    Kernel.Special.GH_Timer.DestroyNotifyIcon()

    ' ===========================================================================================
    ' Check for documents that would still benefit from being saved.
    ' ===========================================================================================

    If Instances.DocumentServer.ModifiedDocumentCount > 0 Then

      ' Every document is added to the dialog, not only the modified ones.
      Dim dlg As New GUI.GH_MultiDocSave

      For i As Integer = 0 To Instances.DocumentServer.DocumentCount - 1
        dlg.AddDocument(Instances.DocumentServer(i))
      Next

      GUI.GH_WindowsFormUtil.CenterFormOnScreen(dlg, True)
      ' Modal and owned by the main Rhino window. Its result is not read, so unloading continues
      ' whatever the user picks.
      dlg.ShowDialog(Win32.MainRhinoWindow())

    End If

    ' ===========================================================================================
    ' If the GH editor exists, call the close method.
    ' ===========================================================================================

    If Instances.DocumentEditor IsNot Nothing Then
      ' Runs the editor's own closing handler directly, as if its owner were closing and without
      ' cancelling, so the editor goes through its normal shutdown steps.
      Instances.DocumentEditor.DocumentEditorFormClosing(Instances.DocumentEditor, New FormClosingEventArgs(CloseReason.FormOwnerClosing, False))
    End If

    If Instances.ActiveCanvas IsNot Nothing Then
      ' Detaches the canvas before the document server drops all documents below.
      Instances.ActiveCanvas.Document = Nothing
    End If

    ' ===========================================================================================
    ' Destroy AutoSave files.
    ' ===========================================================================================

    For i As Integer = 0 To Instances.DocumentServer.DocumentCount - 1
      ' This runs after the save dialog, so the autosave copies still exist while the user decides
      ' what to keep.
      Instances.DocumentServer.Item(i).DestroyAutoSaveFiles()
    Next

    ' ===========================================================================================
    ' Lock all remaining documents with the document server.
    ' ===========================================================================================

    Instances.DocumentServer.RemoveAllDocuments()

    ' Always True; no step above reports failure.
    Return True

  End Function

#End Region

  ''' <summary>
  ''' Grasshopper's Rhino Save Settings callback. It triggers Grasshopper to
  ''' save its persistent settings.
  ''' </summary>
  Public Shared Sub SaveSettings()

    ' Each step has its own Try, so a failure in one does not skip the others. Exceptions are
    ' dropped without a trace.
    Try
      If Instances.DocumentEditor IsNot Nothing Then
        Instances.DocumentEditor.StoreDialogPositionData()
      End If

    Catch ex As Exception
    End Try

    Try
      Instances.Settings.WritePersistentSettings()
    Catch ex As Exception
    End Try

    Try
      GUI.Canvas.GH_Skin.SaveSkin()

    Catch ex As Exception
    End Try

    Try
      ' The list is written only when IsMruServer reports a server.
      If Instances.IsMruServer Then
        Instances.MruServer.WriteList()
      End If
    Catch ex As Exception
    End Try

    Try
      If Instances.IsMarkovChain Then
        Instances.MarkovChain.WriteToDisc()
      End If
    Catch ex As Exception
    End Try

    Try
      Tracing.CloseDebugLog()
    Catch ex As Exception
    End Try

  End Sub

  ''' <summary>
  ''' Does nothing when the main window handle is zero. SetFocus only works for windows owned by the
  ''' calling thread.
  ''' </summary>
  Public Shared Sub FocusOnRhino()

    Dim hwnd As IntPtr = Rhino.RhinoApp.MainWindowHandle

    If hwnd <> IntPtr.Zero Then
      SetFocus(hwnd)
    End If

  End Sub

  Public Shared Sub BringRhinoToTop()

    Dim hwnd As IntPtr = Rhino.RhinoApp.MainWindowHandle

    If hwnd <> IntPtr.Zero Then
      ' The window is raised first and then given focus.
      BringWindowToTop(hwnd)
      SetFocus(hwnd)
    End If

  End Sub

  Public Shared Sub SendKeyCodeToRhino(ByVal key As Integer)

    Dim hwnd As IntPtr = Rhino.RhinoApp.MainWindowHandle

    If hwnd <> IntPtr.Zero Then
      ' The key is passed as is in wParam. SendMessage waits until the window has handled the
      ' message.
      SendMessage(hwnd, WM_CHAR, key, IntPtr.Zero)
    End If

  End Sub

  Public Shared Sub SendKeyCodeToRhino(ByVal key As Char)

    Dim hwnd As IntPtr = Rhino.RhinoApp.MainWindowHandle

    If hwnd <> IntPtr.Zero Then
      ' AscW gives the UTF-16 code unit, so a character outside the basic plane cannot be sent
      ' through this overload.
      SendMessage(hwnd, WM_CHAR, AscW(key), IntPtr.Zero)
    End If

  End Sub

  Public Shared Sub SendKeyCodeToRhino(ByVal key As String)

    Dim hwnd As IntPtr = Rhino.RhinoApp.MainWindowHandle

    If hwnd <> IntPtr.Zero Then
      ' A null key throws here, but only when a window handle exists. An empty string sends
      ' nothing.
      Dim chars As Char() = key.ToCharArray()

      For Each c As Char In chars
        ' One WM_CHAR per UTF-16 unit, in string order. A surrogate pair goes out as two messages.
        SendMessage(hwnd, WM_CHAR, AscW(c), IntPtr.Zero)
      Next

    End If

  End Sub

  ''' <summary>
  ''' Groups the lines of a semicolon file by their second field. For example, "a;k;b(c)(d)" gives
  ''' key k with values a, b, c, d, and is written as "k;a;b;c;d".
  ''' </summary>
  Private Shared Sub ParseCulture()

    Dim ofd As New System.Windows.Forms.OpenFileDialog()

    If ofd.ShowDialog() = DialogResult.OK Then

      Dim filePath As String = ofd.FileName
      ' The output goes next to the input as "<name>_parsed.txt". File.WriteAllText overwrites any
      ' existing file.
      Dim outputPath As String = Path.GetDirectoryName(filePath) & "\" & Path.GetFileNameWithoutExtension(filePath) & "_parsed.txt"

      Dim lines As String() = File.ReadAllLines(filePath)
      Dim dict As New System.Collections.Generic.SortedDictionary(Of String, System.Collections.Generic.List(Of String))()

      ' Read in all lines.
      For Each line As String In lines
        ' Trimming first lets the blank check and the "#" check see the first visible character.
        line = line.Trim()

        ' Remove all comment lines and empty lines.
        If (String.IsNullOrWhiteSpace(line)) Then Continue For
        ' Safe to index, because blank lines were skipped above.
        If (line(0) = "#"c) Then Continue For

        ' Split on semicolon.
        Dim bits As String() = line.Split(New Char() {";"c}, System.StringSplitOptions.RemoveEmptyEntries)

        ' Check number of fields.
        If (bits Is Nothing OrElse bits.Length < 2) Then Continue For

        ' Add entry to dictionary.
        '-----------------
        Dim key As String = bits(1).Trim()
        ' Field 1 is the key, so it is left out of the values.
        Dim value As New List(Of String)()

        For i = 0 To bits.Length - 1
          If (i = 1) Then Continue For

          '  Extract entries.
          Dim bit As String = bits(i).Trim()

          ' Re-index paths.
          If (bit Like "*(*)*") Then

            ' Nested or unbalanced parentheses are flattened by this split. Empty pieces are
            ' dropped, but whitespace-only fields elsewhere survive as empty strings after Trim.
            bit = bit.Replace(")", String.Empty)
            Dim paths As String() = bit.Split(New Char() {"("c}, System.StringSplitOptions.RemoveEmptyEntries)

            For Each p As String In paths
              value.Add(p.Trim())
            Next

          Else

            ' Add the entry.
            value.Add(bit)

          End If

        Next

        ' Repeated keys merge their values in file order.
        If (dict.ContainsKey(key)) Then
          dict(key).AddRange(value)
        Else
          dict.Add(key, value)
        End If
        '-----------------
      Next

      ' Remove duplicate values.
      For Each values As System.Collections.Generic.List(Of String) In dict.Values
        ' Both loops run backwards so that RemoveAt never shifts an index not yet visited. The
        ' first occurrence is kept, compared case-insensitively. For example, [A, b, a] becomes
        ' [A, b].
        For i As Integer = values.Count - 2 To 0 Step -1
          For j As Integer = values.Count - 1 To i + 1 Step -1
            If (values(i).Equals(values(j), System.StringComparison.OrdinalIgnoreCase)) Then
              values.RemoveAt(j)
            End If
          Next
        Next
      Next

      Dim allLines As New System.Text.StringBuilder()

      ' Re-build the list.
      For Each pair As System.Collections.Generic.KeyValuePair(Of String, System.Collections.Generic.List(Of String)) In dict
        ' Keys are written in the dictionary's sorted order, using the default string comparer.
        allLines.AppendLine(String.Format("{0};{1}", pair.Key.Trim(), System.String.Join(";", pair.Value)))
      Next

      File.WriteAllText(outputPath, allLines.ToString())

    End If


  End Sub

#Region " Icon-file extensions "
  ''' <summary>
  ''' Registers the icons of the .gha, .gh and .ghx file types, taken from the Icons folder next
  ''' to this assembly.
  ''' </summary>
  Public Shared Sub RegisterGrasshopperExtensions()
    Dim iconfolder As String = Path.Combine(Path.GetDirectoryName(GetType(GH_PluginUtil).Assembly.Location), "Icons")
    RegisterExtension(".gha", "Grasshopper Assembly", Path.Combine(iconfolder, "GH_Assembly.ico"))
    RegisterExtension(".gh", "Grasshopper Binary Document", Path.Combine(iconfolder, "GH_Binary.ico"))
    RegisterExtension(".ghx", "Grasshopper Xml Document", Path.Combine(iconfolder, "GH_Xml.ico"))
  End Sub
  ''' <summary>
  ''' Maps the extension to a class key named after the description and sets that key's
  ''' DefaultIcon. Nothing is written when the icon file is missing, and registry errors, such as
  ''' lacking write access, are swallowed.
  ''' </summary>
  Private Shared Sub RegisterExtension(ByVal iExtension As String, ByVal iDescription As String, ByVal iIconPath As String)
    Try
      If Not File.Exists(iIconPath) Then Exit Sub
      Dim maingroup As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(iExtension)
      maingroup.SetValue(Nothing, iDescription)
      maingroup.Close()
      maingroup = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(iDescription)
      maingroup.SetValue(Nothing, iDescription)
      Dim iconkey As Microsoft.Win32.RegistryKey = maingroup.CreateSubKey("DefaultIcon")
      iconkey.SetValue(Nothing, iIconPath)
      iconkey.Close()
      maingroup.Close()
    Catch ex As Exception
    End Try
  End Sub
#End Region

End Class
End Namespace
