' Acts as the Rhino utility plug-in entry point for Grasshopper and is loaded at startup.
' OnLoadPlugIn runs a fixed sequence: it enforces culture, logs, checks and repairs the install
' folder, creates the dock bar once, and then requires the license flag. It returns -1 to abort at
' any blocking step. The install repair passes one EH_InstallFixLog through the folder and file
' checks so that a single summary can be shown at the end. Unload and save hooks write the
' settings and MRU list, and each write is wrapped so that its failures are discarded. Shared
' helpers register file extensions in the registry and use Win32 calls to focus Rhino or post
' characters to it.
Option Explicit On


Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.Plugin
Imports Grasshopper.Special
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Components
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Compilers

#Region "Rhino SDK Parts"

Namespace Grasshopper.Plugin
''' <summary>
''' This class will be instantiated on load time by Rhino.
''' </summary>
Public Class EH_GrasshopperPlugin
    Inherits RMA.Rhino.MRhinoUtilityPlugIn

    ''' <summary>
    ''' Retrieves the version number when called.
    ''' </summary>
    ''' <returns>The version number string of this plugin</returns>
    Public Overrides Function PlugInVersion() As String
        ' CurrentVersion must be assigned before Rhino asks for the version, because OnLoadPlugIn
        ' calls this method while it logs, and ToString on Nothing would throw.
        Return EH_GrasshopperPlugin.CurrentVersion.ToString()
    End Function

    ''' <summary>
    ''' Unique identifier that defines this object in Rhino
    ''' </summary>
    ''' <returns>A unique identifer for this plugin</returns>
    Public Overrides Function PlugInID() As System.Guid
        ' Rhino identifies the plug-in by this GUID, so it must stay the same between builds.
        Return New System.Guid("{B45A29B1-4343-4035-989E-044E8580D9CF}")
    End Function

    ''' <summary>
    ''' Name of the plugin
    ''' </summary>
    ''' <returns>The name of the plugin</returns>
    Public Overrides Function PlugInName() As String
        Return "Grasshopper"
    End Function

    ''' <summary>
    ''' Has no help, but let's you add items to the help menu
    ''' </summary>
    ''' <returns>True when help menu items should be appended</returns>
    Public Overrides Function AddToPlugInHelpMenu() As Boolean
        ' Returning True lets Rhino add a help entry for this plug-in, and choosing that entry
        ' calls OnDisplayPlugInHelp.
        Return True
    End Function

    ''' <summary>
    ''' Opens the plugin help page.
    ''' </summary>
    ''' <param name="hWnd">A parent window</param>
    ''' <returns>true if the plug-in handled help </returns>
    Public Overrides Function OnDisplayPlugInHelp(ByVal hWnd As System.Windows.Forms.IWin32Window) As Boolean
        ' The help page opens in the shell's default handler; if logging or starting the process
        ' throws, the exception is discarded and the function ends without a Return, which gives
        ' False.
        Try
            EH_LogServer.AddMessage("Plugin help displayed", Kernel.EH_RuntimeMessageType.Info, Nothing)
            System.Diagnostics.Process.Start("http://wiki.vendor.example/default.aspx/ExplicitHistoryPluginMainPage.html")
            Return True
        Catch ex As Exception
            'Discard.
        End Try
    End Function

#Region "Access to instance"

    ''' <summary>
    ''' Gets the dockbar instance of this plugin (singleton, only instance)
    ''' </summary>
    Public Shared ReadOnly Property ExpHisPanel() As EH_RemoteCanvasDockBar
        Get
            ' This stays Nothing until OnLoadPlugIn has created the dock bar, and it also stays
            ' Nothing if that creation failed.
            Return m_DockBarInstance
        End Get
    End Property

#End Region

#Region "Property Accessors"

    ''' <summary>
    ''' Expose the left-brain/right-brain docBar to all plugin classes
    ''' </summary>
    Protected Shared m_DockBarInstance As EH_RemoteCanvasDockBar

    ''' <summary>
    ''' Current version of the Grasshopper code.
    ''' </summary>
    Public Shared CurrentVersion As GH_IO.Types.GH_Version

#End Region

#Region "Plugin Loading"

    ''' <summary>
    ''' Grasshopper runs Grasshopper
    ''' </summary>
    Public Overrides Function OnLoadPlugIn() As Integer

        ' Culture is enforced first, before any message is logged or any setting is read during
        ' load.
        EH_InstanceServer.EnforceInvariantCulture()
        EH_LogServer.AddMessage("Grasshopper® plugin load sequence started...", Kernel.EH_RuntimeMessageType.Info, "EH_RhinoPlugin::OnLoadPlugin()")
        EH_LogServer.AddMessage("Grasshopper plugin version: " & PlugInVersion(), Kernel.EH_RuntimeMessageType.Info, "EH_RhinoPlugin::OnLoadPlugin()")
        EH_LogServer.AddMessage("Grasshopper plugin running in Release mode.", Kernel.EH_RuntimeMessageType.Info, "EH_RhinoPlugin::OnLoadPlugin()")

        ' If the install structure cannot be confirmed or repaired, the user is told and -1 makes
        ' Rhino abort loading the plug-in.
        If Not Me.FixInstallStructure() Then
            MsgBox("An error in the install folder structure prevents" & ASSERT_Util.lf & _
                   "this plugin from loading.", _
                   MsgBoxStyle.Exclamation, _
                   "Grasshopper Loading Error")
            Return -1
        End If

        Try
        Catch ex As Exception
            MsgBox("An error occured during file format registration." & ASSERT_Util.lf & _
                   "Grasshopper files will not be recognized by Windows Explorer, but the plugin will work.", _
                   MsgBoxStyle.Exclamation, _
                   "Grasshopper Loading Error")
        End Try

        ' The Nothing check means a repeated load reuses the existing panel; a failure here only
        ' warns, and loading goes on without the dock bar.
        Try
            'Instantiate the Exp. His. panel.
            If m_DockBarInstance Is Nothing Then
                m_DockBarInstance = New EH_RemoteCanvasDockBar()
                ' The managed panel is wrapped in a Rhino dock bar under
                ' EH_RemoteCanvasDockBar.BarID and captioned "Grasshopper".
                Dim DBInstance As New RMA.UI.MRhinoUiDockBar(EH_RemoteCanvasDockBar.BarID, "Grasshopper", m_DockBarInstance)
                RMA.UI.MRhinoDockBarManager.CreateRhinoDockBar(Me, DBInstance, False)
            End If
        Catch ex As Exception
            'Display error
            MsgBox("An error occured during dockbar instantiation." & ASSERT_Util.lf & _
            "Plugin initialization may not be complete.", _
            MsgBoxStyle.Exclamation, _
            "Grasshopper Loading Error")
        End Try

        ' A missing setting is read as False, so on a first run the license dialog is shown
        ' modally before loading can finish.
        Dim EULA As Boolean = EH_InstanceServer.SettingsServer.GetValue("LicenseAgreementAccepted", False)
        If EULA = False Then
            Dim dialog As New EH_LicenseForm()
            dialog.ShowDialog()
        End If

        'Check again whether we have a license agreement.
        EULA = EH_InstanceServer.SettingsServer.GetValue("LicenseAgreementAccepted", False)
        ' The flag is read again after the dialog so that an acceptance stored by it counts; if it
        ' is still False, loading is refused with -1.
        If EULA = False Then
            Return -1
        End If

        ' 1 tells Rhino the load succeeded.
        Return 1
    End Function

#End Region

#Region "Plugin unloading"

    ''' <summary>
    ''' Settings and the MRU list are written in separate Try blocks, so a failure in one does not
    ''' stop the other or the later cleanup.
    ''' </summary>
    Public Overrides Sub OnUnloadPlugIn()
        'At this moment it might be prudent to run a garbage collection.
        'Probably not a good idea when running multithreaded applications though!
        System.GC.Collect()

        Try
            If EH_InstanceServer.SettingsServer IsNot Nothing Then
                EH_InstanceServer.SettingsServer.WritePersistentSettings()
            End If
        Catch ex As Exception
            'Discard
        End Try

        Try
            If EH_InstanceServer.MRU_Server IsNot Nothing Then
                EH_InstanceServer.MRU_Server.WriteList()
            End If
        Catch ex As Exception
            'Discard
        End Try

        ' The notify icon is removed only after persistence has been attempted, and before the
        ' base class finishes the unload.
        EH_Timer.DestroyNotifyIcon()

        'At this moment it might be prudent to run a garbage collection.
        'Probably not a good idea when running multithreaded applications though!
        System.GC.Collect()

        MyBase.OnUnloadPlugIn()
    End Sub

#End Region

#Region "Settings Persistence"

    ''' <summary>
    ''' Called when the option "File > Save Settings" is clicked.
    ''' </summary>
    Public Overrides Sub OnSaveAllSettings()
        ' The base class saves first; a failure to write the Grasshopper settings is then
        ' swallowed and not reported to the user.
        MyBase.OnSaveAllSettings()
        Try
            If EH_InstanceServer.SettingsServer IsNot Nothing Then
                EH_InstanceServer.SettingsServer.WritePersistentSettings() 'Used to be called with incremental "true".
            End If
        Catch ex As Exception
            'Could not write preference settings! Do we need to throw an error to the user?
        End Try
    End Sub

    ''' <summary>
    ''' Called when document is saved or closed.
    ''' </summary>
    Public Overrides Sub SaveProfile(ByVal lpszSection As String, ByRef pc As RMA.Rhino.MRhinoProfileContext)
        ' lpszSection and pc are not used: each profile save writes the same persistent settings
        ' as OnSaveAllSettings.
        Try
            If EH_InstanceServer.SettingsServer IsNot Nothing Then
                EH_InstanceServer.SettingsServer.WritePersistentSettings() 'Used to be called with incremental "true".
            End If
        Catch ex As Exception
            'Could not write preference settings! Do we need to throw an error to the user?
        End Try
    End Sub

#End Region

#Region "File Registration"

    Public Shared Sub RegisterGrasshopperExtensions()
        ' Replace collapses a doubled separator when BaseDirectory already ends in a backslash:
        ' "C:\GH\" becomes "C:\GH\\Icons\", which becomes "C:\GH\Icons\".
        Dim baseDir As String = String.Format("{0}\Icons\", EH_InstanceServer.BaseDirectory).Replace("\\", "\")

        'Methods of registering extensions within Win32.
        RegisterExtension(".gha", "Grasshopper Assembly", baseDir & "GH_Assembly.ico")
        ' Each extension is registered on its own, so a missing icon or a registry error skips
        ' only that extension.
        RegisterExtension(".gh", "Grasshopper Binary Document", baseDir & "GH_Binary.ico")
        RegisterExtension(".ghx", "Grasshopper Xml Document", baseDir & "GH_Xml.ico")

        EH_LogServer.AddMessage("Grasshopper related file extensions registered", Kernel.EH_RuntimeMessageType.Info, Nothing)
    End Sub

    ''' <summary>
    ''' Sets the default value of HKEY_CLASSES_ROOT\&lt;extension&gt; to the description, then
    ''' creates a class key named after that description, with a DefaultIcon subkey that points at
    ''' the icon file; the description therefore also acts as the class name.
    ''' </summary>
    Private Shared Sub RegisterExtension(ByVal iExtension As String, _
                                         ByVal iDescription As String, _
                                         ByVal iIconPath As String)

        Try
            ' With no icon file present nothing is written, not even the extension key.
            If Not System.IO.File.Exists(iIconPath) Then Return

            Dim KEY As Microsoft.Win32.RegistryKey
            KEY = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(iExtension)
            KEY.SetValue(Nothing, iDescription)
            KEY.Close()

            KEY = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(iDescription)
            KEY.SetValue(Nothing, iDescription)

            Dim KeyDefaultIcon As Microsoft.Win32.RegistryKey = KEY.CreateSubKey("DefaultIcon")
            KeyDefaultIcon.SetValue(Nothing, iIconPath)
            KeyDefaultIcon.Close()
            KEY.Close()
        Catch ex As Exception
            'Discard
        End Try
    End Sub

#End Region

#Region "Structural Integrity"

    ''' <summary>
    ''' Function tries to repair some of the important parts of Grasshopper.
    ''' 
    ''' If loading succeeded, the function returns true.
    ''' If loading failed, the function returns false.
    ''' </summary>
    Private Function FixInstallStructure() As Boolean
        ' One log instance collects the folder and file counts from every step, so the summary
        ' below covers the whole repair.
        Dim log As New EH_InstallFixLog()

        ' Libraries are checked before anything is changed, so a missing library aborts without
        ' creating folders or moving files.
        If Not (TestDllPaths()) Then Return False

        'Try folder paths...
        If Not (TestFolderStructure(log)) Then Return False

        'Try file paths.
        If Not (TestFileStructure(log)) Then Return False

        'If all is fine, get lost.
        If (log.m_filesmoved + log.m_filesnotmoved + log.m_folderscreated = 0) Then Return True

        'Otherwise display a message.
        Dim message As String
        ' This summary appears only when something was created, moved or failed; for example, 2
        ' folders created, 3 files moved and 0 failures produce the two count lines and a blank
        ' line, with no Failed moves line.
        message = "Grasshopper Installation Fixer completed:" & ASSERT_Util.lf & _
                  "Folders created: " & log.m_folderscreated & ASSERT_Util.lf & _
                  "Files moved:     " & log.m_filesmoved & ASSERT_Util.lf
        If log.m_filesnotmoved > 0 Then
            message = message & "Failed moves:    " & log.m_filesnotmoved & ASSERT_Util.lf & ASSERT_Util.lf
        Else
            message &= ASSERT_Util.lf
        End If
        message = message & "Note: It is possible not all problems have been fixed." & ASSERT_Util.lf & _
                  "If you are experiencing unexpected behaviour," & ASSERT_Util.lf & _
                  "please contact the developer: developer@mail.example"
        MsgBox(message, MsgBoxStyle.Information, "Grasshopper Installation Fixer")

        ' Failed moves do not block loading; only a False from one of the test functions does.
        Return True
    End Function

    ''' <summary>
    ''' The libraries are checked in order, and the first missing one stops the rest so that only
    ''' one message is raised; any exception also counts as failure.
    ''' </summary>
    Private Function TestDllPaths() As Boolean
        Try
            Dim base_dir As String = EH_InstanceServer.BaseDirectory

            If Not TestDllPath(base_dir & "\CSharpOpenGL.dll") Then Return False
            If Not TestDllPath(base_dir & "\GH_IO.dll") Then Return False
            If Not TestDllPath(base_dir & "\QWhale.Common.dll") Then Return False
            If Not TestDllPath(base_dir & "\QWhale.Editor.dll") Then Return False
            If Not TestDllPath(base_dir & "\QWhale.Syntax.dll") Then Return False
            If Not TestDllPath(base_dir & "\QWhale.Syntax.Parsers.dll") Then Return False
            If Not TestDllPath(base_dir & "\QWhale.Syntax.Schemes.dll") Then Return False

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function TestDllPath(ByVal dll_path As String) As Boolean
        Dim folder As String = System.IO.Path.GetDirectoryName(dll_path)
        Dim filename As String = System.IO.Path.GetFileName(dll_path)

        ' A missing library is reported through ASSERT_Util.ASSERT with this GUID, a message
        ' naming the file and the folder to inspect, and then False is returned so that loading
        ' stops.
        If Not System.IO.File.Exists(dll_path) Then
            Dim guid As New System.Guid("{B974AF99-AA9A-4c26-8CDE-6AD4983481BF}")
            ASSERT_Util.ASSERT(guid, String.Format("The {0} library could not be found. Without it Grasshopper will not run. ", filename) & ASSERT_Util.lf & _
                       "This is an indication that the installation layout of Grasshopper is corrupt. Please contact the developer (developer@mail.example) and send him a screenshot of the " & String.Format("contents of the Grasshopper install folder: {0}", folder))
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' If all five folders already exist, this returns True without asking the user anything.
    ''' </summary>
    Private Function TestFolderStructure(ByVal log As EH_InstallFixLog) As Boolean
        Dim base_dir As String = EH_InstanceServer.BaseDirectory
        Dim plugin_folder As String = base_dir & "\Components"
        Dim cursor_folder As String = base_dir & "\Cursors"
        Dim cursor_folder_8bit As String = base_dir & "\Cursors\8bit"
        Dim cursor_folder_32bit As String = base_dir & "\Cursors\32bit"
        Dim icon_folder As String = base_dir & "\Icons"

        If System.IO.Directory.Exists(plugin_folder) AndAlso _
           System.IO.Directory.Exists(cursor_folder) AndAlso _
           System.IO.Directory.Exists(cursor_folder_8bit) AndAlso _
           System.IO.Directory.Exists(cursor_folder_32bit) AndAlso _
           System.IO.Directory.Exists(icon_folder) Then

            Return True
        End If

        'Oops. Folder structure is jumbled up.
        Dim msg1 As String
        msg1 = "The installation folder of the Grasshopper plugin" & ASSERT_Util.lf & _
               "appears to be jumbled up. This is most likely the result" & ASSERT_Util.lf & _
               "of a faulty installation procedure." & ASSERT_Util.lf & _
               ASSERT_Util.lf & _
               "Would you like me to try and fix it?" & ASSERT_Util.lf & _
               "If you choose [NO], the plugin loading process will be aborted..."
        ' Yes falls through to the repair below and No aborts the load; the YesNo style allows no
        ' other result.
        Select Case MsgBox(msg1, MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Grasshopper Installation error")
            Case MsgBoxResult.Yes
            Case MsgBoxResult.No
                Return False
        End Select

        'Try to fix the folder structure.
        Try
            ' In a single-line If, every statement after Then, including the counter increment,
            ' runs only when the folder was missing, so each folder that is actually created is
            ' counted once.
            If Not (System.IO.Directory.Exists(plugin_folder)) Then System.IO.Directory.CreateDirectory(plugin_folder) : log.m_folderscreated += 1
            If Not (System.IO.Directory.Exists(cursor_folder)) Then System.IO.Directory.CreateDirectory(cursor_folder) : log.m_folderscreated += 1
            If Not (System.IO.Directory.Exists(cursor_folder_8bit)) Then System.IO.Directory.CreateDirectory(cursor_folder_8bit) : log.m_folderscreated += 1
            If Not (System.IO.Directory.Exists(cursor_folder_32bit)) Then System.IO.Directory.CreateDirectory(cursor_folder_32bit) : log.m_folderscreated += 1
            If Not (System.IO.Directory.Exists(icon_folder)) Then System.IO.Directory.CreateDirectory(icon_folder) : log.m_folderscreated += 1

            Return True
        Catch ex As Exception
            ' Any creation error, such as a lack of write access, is shown to the user and aborts
            ' the load.
            MsgBox("Installation Folder structure repair failed because:" & ASSERT_Util.lf & ex.Message, MsgBoxStyle.Exclamation, "Grasshopper Loading error")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only files directly in the base directory are examined, and extensions are compared
    ''' case-insensitively through ToUpperInvariant; files with other extensions are left alone.
    ''' </summary>
    Private Function TestFileStructure(ByVal log As EH_InstallFixLog) As Boolean
        Dim base_dir As String = EH_InstanceServer.BaseDirectory
        Dim plugin_folder As String = base_dir & "\Components"
        Dim icon_folder As String = base_dir & "\Icons"
        Dim cursor_folder As String = base_dir & "\Cursors"
        Dim cursor_folder_8bit As String = base_dir & "\Cursors\8bit"
        Dim cursor_folder_32bit As String = base_dir & "\Cursors\32bit"

        Try
            'Get files in base directory.
            Dim files As String() = System.IO.Directory.GetFiles(base_dir)
            If files Is Nothing Then Return False

            For Each File As String In files

                Select Case System.IO.Path.GetExtension(File).ToUpperInvariant

                    Case ".GHA"
                        AttemptMoveFile(File, plugin_folder, log)

                    Case ".ICO"
                        AttemptMoveFile(File, icon_folder, log)

                    Case ".CUR"
                        Dim cursorbytes As Byte() = System.IO.File.ReadAllBytes(File)
                        ' Cursor files are sorted by size: a 2,200-byte file goes to the 8bit
                        ' folder, while a file of 3000 bytes or more goes to 32bit.
                        If cursorbytes.Length < 3000 Then AttemptMoveFile(File, cursor_folder_8bit, log) Else AttemptMoveFile(File, cursor_folder_32bit, log)

                End Select
            Next
            ' Individual move failures have already been counted in the log, so the scan as a
            ' whole still reports success.
            Return True
        Catch ex As Exception
            MsgBox("Installation File structure repair failed because:" & ASSERT_Util.lf & ex.Message, MsgBoxStyle.Exclamation, "Grasshopper Loading error")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The file keeps its name in the new folder; a move counts as successful only when nothing of
    ''' that name already exists there.
    ''' </summary>
    Private Function AttemptMoveFile(ByVal sFilePath As String, ByVal sNewFolder As String, ByVal log As EH_InstallFixLog) As Boolean
        Try
            Dim filepath As String = String.Format("{0}\{1}", sNewFolder, System.IO.Path.GetFileName(sFilePath))
            ' Both the increment and the Return sit inside the single-line If, so an existing
            ' target leaves the source file in place and counts it as not moved.
            If System.IO.File.Exists(filepath) Then log.m_filesnotmoved += 1 : Return False
            System.IO.File.Move(sFilePath, filepath)
            log.m_filesmoved += 1
            Return True
        Catch ex As Exception
            ' A move that throws, for example because the file is locked, is counted the same way
            ' as a name clash.
            log.m_filesnotmoved += 1
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Holds counters that the repair steps increment through a shared reference, and
    ''' FixInstallStructure reads their total to decide whether a summary is needed.
    ''' </summary>
    Private Class EH_InstallFixLog
        Public m_folderscreated As Integer = 0
        Public m_filesmoved As Integer = 0
        Public m_filesnotmoved As Integer = 0
        Public Sub New()
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' Tell Rhino when to load this plug-in.
    ''' </summary>
    ''' <returns>The load time as an integer</returns>
    Public Overrides Function PlugInLoadTime() As RMA.Rhino.IRhinoPlugIn.plugin_load_time
        ' Loading at startup means OnLoadPlugIn, including the install check and the license
        ' prompt, runs when Rhino starts, not on first use.
        Return RMA.Rhino.IRhinoPlugIn.plugin_load_time.load_plugin_at_startup
    End Function

#Region "Environment Variables"

#Region "Win32 Methods"

    ''' <summary>
    ''' Declare Auto lets the runtime choose the ANSI or Unicode entry point of each user32
    ''' function.
    ''' </summary>
    Public Declare Auto Sub SetFocus Lib "user32.dll" (ByVal hWnd As IntPtr)
    Public Declare Auto Function BringWindowToTop Lib "user32.dll" (ByVal hWnd As IntPtr) As Boolean
    Public Declare Auto Function SendMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As IntPtr) As IntPtr

#End Region

#Region "Focus on Rhino"

    ''' <summary>
    ''' Brings Rhino in focus.
    ''' </summary>
    Public Shared Sub FocusOnRhino()
        ' Keyboard focus is moved to Rhino's main window handle, but its z-order is not changed.
        Dim hwnd As IntPtr = RMA.Rhino.RhUtil.RhinoApp().MainWnd().Handle
        EH_GrasshopperPlugin.SetFocus(hwnd)
    End Sub

    Public Shared Sub BringRhinoToTop()
        Dim hwnd As IntPtr = RMA.Rhino.RhUtil.RhinoApp().MainWnd().Handle
        ' The window is raised first and then given focus, so it ends up both visible on top and
        ' ready to receive keystrokes.
        EH_GrasshopperPlugin.BringWindowToTop(hwnd)
        EH_GrasshopperPlugin.SetFocus(hwnd)
    End Sub

    ''' <summary>
    ''' WM_CHAR is the Win32 message that delivers a single typed character to a window.
    ''' </summary>
    Private Const WM_CHAR As Integer = &H102

    Public Shared Sub SendKeyCodeToRhino(ByVal key As Integer)
        Dim hwnd As IntPtr = RMA.Rhino.RhUtil.RhinoApp().MainWnd().Handle
        ' SendMessage is synchronous and returns after Rhino's main window has handled the
        ' character, which is passed in wParam.
        EH_GrasshopperPlugin.SendMessage(hwnd, WM_CHAR, key, IntPtr.Zero)
    End Sub

    Public Shared Sub SendKeyCodeToRhino(ByVal key As Char)
        Dim hwnd As IntPtr = RMA.Rhino.RhUtil.RhinoApp().MainWnd().Handle
        ' AscW gives the UTF-16 code of the character, so 'A' is sent as 65.
        EH_GrasshopperPlugin.SendMessage(hwnd, WM_CHAR, AscW(key), IntPtr.Zero)
    End Sub

    Public Shared Sub SendKeyCodeToRhino(ByVal key As String)
        Dim hwnd As IntPtr = RMA.Rhino.RhUtil.RhinoApp().MainWnd().Handle

        ' Characters are sent one message at a time in string order, so "ab" arrives as 97 and
        ' then 98, as if they had been typed.
        For Each c As Char In key.ToCharArray
            EH_GrasshopperPlugin.SendMessage(hwnd, WM_CHAR, AscW(c), IntPtr.Zero)
        Next

    End Sub

#End Region

#End Region

End Class
End Namespace
#End Region
