' Hooks the application into Rhino as a utility plug-in that loads at startup, and adds three
' commands plus helpers for driving the Rhino main window. Loading records the instance, checks a
' stored license flag, creates palettes and warns if the dock bar is missing. Unloading offers to
' save documents, detaches the canvas, removes all documents and deletes the stored settings key.
' SaveProfile persists settings, the recent-file list and the Markov chain, each in its own guard
' so one failure does not stop the others. The window helpers call user32 through P/Invoke with
' the Rhino main window handle.
Imports System.IO
Imports Microsoft.Win32

Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types

Imports GH_IO.Types

Imports RMA.Rhino
Imports RMA.OpenNURBS

Namespace Grasshopper.Plugin

  Public Class GH_GrasshopperPlugin : Inherits MRhinoUtilityPlugIn

#Region " Members "

    ''' <summary>
    ''' Reported to Rhino as the version string by PlugInVersion.
    ''' </summary>
    Public Shared CurrentVersion As GH_Version
    ''' <summary>
    ''' Set in OnLoadPlugIn and read through PluginInstance; it stays Nothing until loading starts.
    ''' </summary>
    Private Shared m_plugin_instance As MRhinoPlugIn
    ''' <summary>
    ''' This Windows message delivers one character to a window, and wParam carries the character
    ''' code.
    ''' </summary>
    Private Const WM_CHAR As Integer = &H102

#End Region

#Region " Callbacks "


#Region " SendKeys Members"

    ''' <summary>
    ''' The bodies are empty because DllImport supplies the implementation from user32.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Auto)> Public Shared Sub SetFocus(ByVal hWnd As System.IntPtr)
    End Sub

    <System.Runtime.InteropServices.DllImport("user32.dll", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Auto)> Public Shared Function BringWindowToTop(ByVal hWnd As System.IntPtr) As Boolean
    End Function
    <System.Runtime.InteropServices.DllImport("user32.dll", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Auto)> Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As IntPtr) As IntPtr
    End Function

#End Region

    Public Overrides Function PlugInVersion() As String
      Return CurrentVersion.ToString()
    End Function
    Public Overrides Function PlugInID() As System.Guid
      ' Rhino identifies the plug-in by this value, so it has to stay the same between builds.
      Return New Guid("{B45A29B1-4343-4035-989E-044E8580D9CF}")
    End Function
    Public Overrides Function PlugInName() As String
      Return "Grasshopper"
    End Function
    Public Overrides Function AddToPlugInHelpMenu() As Boolean
      Return True
    End Function
    ''' <summary>
    ''' Opens the help page with the default handler; a launch failure returns False instead of
    ''' throwing.
    ''' </summary>
    Public Overrides Function OnDisplayPlugInHelp(ByVal hWnd As System.Windows.Forms.IWin32Window) As Boolean
      Try
        System.Diagnostics.Process.Start("http://www.product-site.example/")
        Return True
      Catch ex As System.Exception
        Return False
      End Try
    End Function

#End Region

#Region " Custom Constructors "

    Public Shared ReadOnly Property PluginInstance() As MRhinoPlugIn
      Get
        Return m_plugin_instance
      End Get
    End Property

#End Region

#Region " Special Functions "

    Public Overrides Function OnLoadPlugIn() As Integer
      ' Recorded first so that PluginInstance is available to code run during the rest of the
      ' load.
      m_plugin_instance = Me
      GH_InstanceServer.EnforceInvariantCulture()

      Dim accepted_license As Boolean = Global_Proc.Settings.GetValue("License:Accepted", False)
      ' The license dialog is shown only while the stored flag is not yet accepted.
      If Not accepted_license Then
        Dim dialog As New GH_LicenseForm
        dialog.ShowDialog()
      End If

      ' The flag is read again after the dialog, so only the stored value decides; if it is still
      ' False, -1 is returned before any palettes are created.
      accepted_license = Global_Proc.Settings.GetValue("License:Accepted", False)
      If Not accepted_license Then Return -1

      Canvas.GH_Palettes.CreatePalettes()

      ' A missing dock bar only triggers a warning, and loading still returns 1.
      If GH_InstanceServer.RCP_DockBar Is Nothing Then
        MsgBox("An error occured during dockbar instantiation." & Global_Proc.lf & "Plugin initialization may not be complete.", MsgBoxStyle.Exclamation, "Grasshopper Loading Error")
      End If

      Return 1
    End Function
    ''' <summary>
    ''' Called when the PlugIn is being unloaded
    ''' </summary>
    Public Overrides Sub OnUnloadPlugIn()
      ' The steps run in a fixed order: the tray icon goes first, then documents are offered for
      ' saving, and only after that is the canvas detached and the documents removed.
      GH_Timer.DestroyNotifyIcon()
      System.GC.Collect()

      'Check for modified documents
      If GH_InstanceServer.DocumentServer.ModifiedDocumentCount > 0 Then
        ' Every open document is added, not only the modified ones. The dialog is modal, so
        ' unloading waits for it to close.
        Dim save_command As New GH_MultiDocSave
        For d As Integer = 0 To GH_InstanceServer.DocumentServer.DocumentCount - 1
          save_command.AddDocument(GH_InstanceServer.DocumentServer(d))
        Next

        GH_WindowsFormUtil.CenterFormOnScreen(save_command, True)
        save_command.ShowDialog()
      End If

      'Dereference canvas
      If GH_InstanceServer.ActiveCanvas IsNot Nothing Then GH_InstanceServer.ActiveCanvas.Document = Nothing

      'free SDK documents
      For d As Integer = 0 To GH_InstanceServer.DocumentServer.DocumentCount - 1
        ' Autosave files are removed for each document before RemoveAllDocuments empties the
        ' server, because afterwards the documents can no longer be reached by index.
        GH_InstanceServer.DocumentServer(d).DestroyAutoSaveFiles()
      Next
      GH_InstanceServer.DocumentServer.RemoveAllDocuments()

      Try
        ' VB strings have no escapes, so Replace removes the literal text made of two backslashes
        ' followed by Settings. The resulting key is opened for writing and its Settings subtree
        ' is deleted, and any failure, such as a missing key, is ignored.
        Dim base As String = GH_SettingsServer.RegistryBasePath
        base = base.Replace("\\Settings", String.Empty)

        Dim reg As RegistryKey = Registry.CurrentUser.OpenSubKey(base, True)
        If reg IsNot Nothing Then reg.DeleteSubKeyTree("Settings")
      Catch ex As Exception
        'Nothing happens because of this failure
      End Try

      ' The base class runs last, after all local cleanup.
      MyBase.OnUnloadPlugIn()
    End Sub

    ''' <summary>
    ''' Three independent Try blocks let the recent-file list and the Markov chain still be written
    ''' when writing settings fails. All errors are discarded.
    ''' </summary>
    Public Overrides Sub SaveProfile(ByVal lpszSection As String, ByRef pc As MRhinoProfileContext)
      Try
        Global_Proc.Settings.WritePersistentSettings()
      Catch ex As Exception
      End Try

      Try
        If GH_InstanceServer.IsMRU_Server Then GH_InstanceServer.MRU_Server.WriteList()
      Catch ex As Exception
      End Try

      Try
        If GH_InstanceServer.IsMarkovChain Then GH_InstanceServer.MarkovChain.WriteToDisc()
      Catch ex As Exception
      End Try
    End Sub


#Region " Icon-file extensions "

    Public Shared Sub RegisterGrasshopperExtensions()
      ' Replace collapses doubled backslashes: a base directory C:\App\ first gives
      ' C:\App\\Icons\, which becomes C:\App\Icons\.
      Dim iconfolder As String = String.Format("{0}\Icons\", GH_InstanceServer.BaseDirectory).Replace("\\", "\")
      RegisterExtension(".gha", "Grasshopper Assembly", iconfolder & "GH_Assembly.ico")
      RegisterExtension(".gh", "Grasshopper Binary Document", iconfolder & "GH_Binary.ico")
      RegisterExtension(".ghx", "Grasshopper Xml Document", iconfolder & "GH_Xml.ico")
    End Sub
    Private Shared Sub RegisterExtension(ByVal iExtension As String, ByVal iDescription As String, ByVal iIconPath As String)
      ' Writing to HKEY_CLASSES_ROOT can fail, for example without write access, and any exception
      ' is swallowed, so registration may silently not happen.
      Try
        ' Nothing is registered when the icon file is missing.
        If Not File.Exists(iIconPath) Then
          Exit Sub
        End If

        Dim maingroup As RegistryKey
        Dim iconkey As RegistryKey

        ' The default value of the extension key is the description, and the same description also
        ' names the class key below that holds the DefaultIcon path.
        maingroup = Registry.ClassesRoot.CreateSubKey(iExtension)
        maingroup.SetValue(Nothing, iDescription)
        maingroup.Close()

        maingroup = Registry.ClassesRoot.CreateSubKey(iDescription)
        maingroup.SetValue(Nothing, iDescription)

        iconkey = maingroup.CreateSubKey("DefaultIcon")
        iconkey.SetValue(Nothing, iIconPath)
        iconkey.Close()
        maingroup.Close()

      Catch ex As Exception
      End Try
    End Sub

#End Region

    Public Overrides Function PlugInLoadTime() As IRhinoPlugIn.plugin_load_time
      ' Asks Rhino to load the plug-in at startup rather than on demand.
      Return IRhinoPlugIn.plugin_load_time.load_plugin_at_startup
    End Function

#End Region

#Region " Rhino App Communication "

    Public Shared Sub FocusOnRhino()
      Dim ptr As IntPtr = RhUtil.RhinoApp().MainWnd().Handle
      SetFocus(ptr)
    End Sub
    ''' <summary>
    ''' Raises the window before giving it keyboard focus.
    ''' </summary>
    Public Shared Sub BringRhinoToTop()
      Dim ptr As IntPtr = RhUtil.RhinoApp().MainWnd().Handle
      BringWindowToTop(ptr)
      SetFocus(ptr)
    End Sub

    ''' <summary>
    ''' SendMessage waits until the Rhino window has handled the character, and lParam is passed as
    ''' zero.
    ''' </summary>
    Public Shared Sub SendKeyCodeToRhino(ByVal key As Integer)
      Dim ptr As IntPtr = RhUtil.RhinoApp().MainWnd().Handle
      SendMessage(ptr, WM_CHAR, key, IntPtr.Zero)
    End Sub
    Public Shared Sub SendKeyCodeToRhino(ByVal key As Char)
      Dim ptr As IntPtr = RhUtil.RhinoApp().MainWnd().Handle
      SendMessage(ptr, WM_CHAR, Convert.ToInt32(key), IntPtr.Zero)
    End Sub
    ''' <summary>
    ''' Sends one WM_CHAR per character in order, so "Line" arrives as four messages; an empty
    ''' string sends nothing.
    ''' </summary>
    Public Shared Sub SendKeyCodeToRhino(ByVal key As String)
      Dim ptr As IntPtr = RhUtil.RhinoApp().MainWnd().Handle
      For Each k As Char In key.ToCharArray
        SendMessage(ptr, WM_CHAR, Convert.ToInt32(k), IntPtr.Zero)
      Next
    End Sub

#End Region

  End Class

  Public Class GH_GrasshopperConvertCommand : Inherits MRhinoTestCommand

    Public Overrides Function CommandUUID() As System.Guid
      Return New Guid("{2610327a-1c17-4d1c-8780-e0cf26036096}")
    End Function
    Public Overrides Function EnglishCommandName() As String
      Return "GrasshopperConvertPolyArcToSourceCode"
    End Function

    ''' <summary>
    ''' Asks for exactly one curve. Any result other than a picked object cancels, and a curve that
    ''' is not a polycurve returns nothing.
    ''' </summary>
    Public Overrides Function RunCommand(ByVal context As IRhinoCommandContext) As IRhinoCommand.result
      Dim rc As IRhinoGet.result

      Dim socket As New MRhinoGetObject
      socket.SetCommandPrompt("PolyArc to parse")
      socket.SetGeometryFilter(IRhinoGetObject.GEOMETRY_TYPE_FILTER.curve_object)
      rc = socket.GetObjects(1, 1)
      If rc <> IRhinoGet.result.[object] Then Return IRhinoCommand.result.cancel

      Dim curve As IOnCurve = socket.Object(0).Curve
      If curve Is Nothing Then Return IRhinoCommand.result.[nothing]
      If Not curve.IsKindOf(OnPolyCurve.m_ON_PolyCurve_class_id) Then Return IRhinoCommand.result.[nothing]

      Dim arrtext As New List(Of String)
      arrtext.Add("Dim path As New GH_GDI_PolyArc()")
      Dim pline As OnPolyCurve = OnPolyCurve.Cast(curve.DuplicateCurve)


      Dim lcurve As OnLineCurve
      Dim acurve As OnArcCurve

      ' Each segment becomes one line of source: a line gives its start and end x,y, and an arc
      ' gives its start, end and start tangent x,y. Other segment types are skipped and z is
      ' dropped. A line from (0,0) to (1.23456,2) gives path.AppendLine(0.000, 0.000, 1.235,
      ' 2.000).
      For s As Integer = 0 To pline.Count - 1
        Dim caseg As OnCurve = pline.SegmentCurve(s)

        If caseg.IsKindOf(OnLineCurve.m_ON_LineCurve_class_id) Then
          lcurve = OnLineCurve.Cast(caseg)
          arrtext.Add(String.Format("path.AppendLine({0:0.000}, {1:0.000}, {2:0.000}, {3:0.000})", lcurve.PointAtStart.x, lcurve.PointAtStart.y, lcurve.PointAtEnd.x, lcurve.PointAtEnd.y))

        ElseIf caseg.IsKindOf(OnArcCurve.m_ON_ArcCurve_class_id) Then
          acurve = OnArcCurve.Cast(caseg)
          arrtext.Add(String.Format("path.AppendArc({0:0.000}, {1:0.000}, {2:0.000}, {3:0.000}, {4:0.000}, {5:0.000})", acurve.PointAtStart.x, acurve.PointAtStart.y, acurve.PointAtEnd.x, acurve.PointAtEnd.y, acurve.TangentAt(acurve.Domain.Min).x, acurve.TangentAt(acurve.Domain.Min).y))
        End If
      Next

      ' The lines are joined with Global_Proc.lf and placed on the clipboard, replacing its
      ' content.
      Dim arrstr As String = String.Join(Global_Proc.lf, arrtext.ToArray)
      Clipboard.SetText(arrstr)

      RhUtil.RhinoApp().Print("Source code has been placed in the clipboard" & Global_Proc.lf)
      Return IRhinoCommand.result.success
    End Function

  End Class

  Public Class GH_GrasshopperMarkovChainDescriptionCommand : Inherits MRhinoCommand

    Public Overrides Function CommandUUID() As System.Guid
      Return New Guid("{4FB290C8-3630-484e-B98A-D914B1BC6EC3}")
    End Function
    Public Overrides Function EnglishCommandName() As String
      Return "GrasshopperMarkovChainDescription"
    End Function

    Public Overrides Function RunCommand(ByVal context As IRhinoCommandContext) As IRhinoCommand.result

      Dim dialog As New GH_SimpleTextDialog
      GH_WindowsFormUtil.CenterFormOnCursor(dialog, True)
      ' A read-only TextBox is otherwise drawn with the control background, so the window colour
      ' is set explicitly; DeselectAll removes the initial highlight.
      dialog.txtContent.ReadOnly = True
      dialog.txtContent.BackColor = System.Drawing.SystemColors.Window
      dialog.txtContent.Text = GH_InstanceServer.MarkovChain.Description()
      dialog.txtContent.DeselectAll()

      ' Shown modal and owned by the Rhino main window.
      dialog.ShowDialog(RhUtil.RhinoApp().MainWnd())
      Return IRhinoCommand.result.success
    End Function

  End Class

  Public Class GH_GrasshopperPluginAttributes : Inherits MRhinoPlugInAttributes

#Region " Overrides "

    Public Overrides Function Address() As String
      Return "100 Example Street" & Global_Proc.lf & "Sample City, ST 00000"
    End Function
    Public Overrides Function Country() As String
      Return "United States"
    End Function
    Public Overrides Function Email() As String
      Return "info@company.example"
    End Function
    Public Overrides Function Fax() As String
      Return "(555) 555-0101"
    End Function
    Public Overrides Function Phone() As String
      Return "(555) 555-0100"
    End Function
    Public Overrides Function Organization() As String
      Return "Example Software Inc."
    End Function
    Public Overrides Function UpdateURL() As String
      Return "http://product-site.example/"
    End Function
    Public Overrides Function Website() As String
      Return "http://www.product-site.example"
    End Function

#End Region

  End Class

  Public Class GH_GrasshopperUnloadPluginCommand : Inherits MRhinoCommand

    Public Overrides Function CommandUUID() As System.Guid
      Return New Guid("{fc760140-ef99-42da-b2b4-2cdff7a4c8c4}")
    End Function
    Public Overrides Function EnglishCommandName() As String
      Return "GrasshopperUnloadPlugin"
    End Function

    Public Overrides Function RunCommand(ByVal context As IRhinoCommandContext) As IRhinoCommand.result

      ' Cancel (Button3) is the default button, so pressing Enter does not unload. Only Yes calls
      ' UnloadAllObjects, and both No and Cancel return nothing.
      Dim rc As DialogResult = MessageBox.Show( _
      "... you want to unload all Grasshopper caches?" & Global_Proc.lf & _
        "This feature is only useful for Component developers who " & Global_Proc.lf & _
        "wish to recompile a library without restarting Rhino.", _
      "Are you sure ...", _
      MessageBoxButtons.YesNoCancel, _
      MessageBoxIcon.Question, _
      MessageBoxDefaultButton.Button3)

      If rc = DialogResult.Yes Then
        GH_InstanceServer.UnloadAllObjects()
        Return IRhinoCommand.result.success
      Else
        Return IRhinoCommand.result.[nothing]
      End If

    End Function

  End Class

End Namespace
