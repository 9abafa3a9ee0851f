Imports System.IO
Imports Grasshopper.Kernel

Namespace Grasshopper
  ''' <summary>
  ''' The folders the program reads from and writes to. Folder paths end with a directory
  ''' separator. The settings, library, user object, cluster and auto-save folders live under the
  ''' user's application data folder and are created when first asked for.
  ''' </summary>
  Public NotInheritable Class Folders
    Private Sub New()
    End Sub

    Private Shared Function Ensure(ByVal path As String) As String
      If Not Directory.Exists(path) Then Directory.CreateDirectory(path)
      If Not path.EndsWith(IO.Path.DirectorySeparatorChar) Then path &= IO.Path.DirectorySeparatorChar
      Return path
    End Function

    ''' <summary>The application data folder of the current user.</summary>
    Public Shared ReadOnly Property AppDataFolder As String
      Get
        Return Ensure(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Grasshopper"))
      End Get
    End Property
    Public Shared ReadOnly Property GhUserAppDataFolder As String
      Get
        Return AppDataFolder
      End Get
    End Property
    Public Shared ReadOnly Property SettingsFolder As String
      Get
        Return AppDataFolder
      End Get
    End Property
    Public Shared ReadOnly Property DefaultAssemblyFolder As String
      Get
        Return Ensure(Path.Combine(AppDataFolder, "Libraries"))
      End Get
    End Property
    Public Shared ReadOnly Property DefaultUserObjectFolder As String
      Get
        Return Ensure(Path.Combine(AppDataFolder, "UserObjects"))
      End Get
    End Property
    Public Shared ReadOnly Property DefaultClusterFolder As String
      Get
        Return Ensure(Path.Combine(AppDataFolder, "Clusters"))
      End Get
    End Property
    Public Shared ReadOnly Property AutoSaveFolder As String
      Get
        Return Ensure(Path.Combine(AppDataFolder, "AutoSave"))
      End Get
    End Property
    Public Shared ReadOnly Property Desktop As String
      Get
        Return Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
      End Get
    End Property

    ''' <summary>The folder this assembly was loaded from.</summary>
    Public Shared ReadOnly Property PluginFolder As String
      Get
        Dim folder As String = Path.GetDirectoryName(GetType(Folders).Assembly.Location)
        If Not folder.EndsWith(Path.DirectorySeparatorChar) Then folder &= Path.DirectorySeparatorChar
        Return folder
      End Get
    End Property
    Public Shared ReadOnly Property TutorialFolder As String
      Get
        Return Path.Combine(PluginFolder, "Tutorials") & Path.DirectorySeparatorChar
      End Get
    End Property
    ''' <summary>The *.gh and *.ghx files in the tutorial folder, an empty array when there is none.</summary>
    Public Shared ReadOnly Property TutorialFiles As String()
      Get
        If Not Directory.Exists(TutorialFolder) Then Return New String() {}
        Return Directory.GetFiles(TutorialFolder, "*.gh*", SearchOption.TopDirectoryOnly)
      End Get
    End Property
    Public Shared ReadOnly Property VersionHistoryFile As String
      Get
        Return Path.Combine(SettingsFolder, "VersionHistory.xml")
      End Get
    End Property
    ''' <summary>Where the version history is downloaded from (setting "Folders.VersionHistoryUrl", this machine unless set).</summary>
    Public Shared ReadOnly Property VersionHistoryUrl As String
      Get
        Return Instances.Settings.GetValue("Folders.VersionHistoryUrl", "http://localhost/grasshopper/VersionHistory.xml")
      End Get
    End Property
    Public Shared ReadOnly Property DownloaderApplication As String
      Get
        Return Path.Combine(PluginFolder, "GrasshopperDownloader.exe")
      End Get
    End Property
    Public Shared ReadOnly Property SDKDownloaderApplication As String
      Get
        Return Path.Combine(PluginFolder, "SDKDownloader.exe")
      End Get
    End Property

    ''' <summary>Extra library folders chosen by the user, stored in the settings.</summary>
    Public Shared Property CustomAssemblyFolders As List(Of String)
      Get
        Dim text As String = Instances.Settings.GetValue("Folders.CustomAssemblyFolders", String.Empty)
        Return New List(Of String)(text.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries))
      End Get
      Set(ByVal value As List(Of String))
        Instances.Settings.SetValue("Folders.CustomAssemblyFolders", String.Join("|", If(value, New List(Of String))))
      End Set
    End Property

    ''' <summary>Every folder searched for *.gha libraries: the plug-in folder, the default and the custom folders.</summary>
    Public Shared ReadOnly Property AssemblyFolders As List(Of GH_AssemblyFolderInfo)
      Get
        Dim list As New List(Of GH_AssemblyFolderInfo)
        list.Add(New GH_AssemblyFolderInfo(PluginFolder, SearchOption.TopDirectoryOnly, GH_PluginFolderType.Core))
        list.Add(New GH_AssemblyFolderInfo(DefaultAssemblyFolder, SearchOption.AllDirectories, GH_PluginFolderType.Default))
        For Each folder As String In CustomAssemblyFolders
          list.Add(New GH_AssemblyFolderInfo(folder, SearchOption.AllDirectories, GH_PluginFolderType.UserFolder))
        Next
        Return list
      End Get
    End Property
    Public Shared ReadOnly Property UserObjectFolders As List(Of String)
      Get
        Return New List(Of String) From {DefaultUserObjectFolder}
      End Get
    End Property
    Public Shared ReadOnly Property ClusterFolders As List(Of String)
      Get
        Return New List(Of String) From {DefaultClusterFolder}
      End Get
    End Property

    ''' <summary>Opens a folder in the system file browser (off Windows through the desktop's opener, xdg-open).</summary>
    Public Shared Sub ShowFolderInExplorer(ByVal folder As String)
      If String.IsNullOrEmpty(folder) OrElse Not Directory.Exists(folder) Then Return
      If Environment.OSVersion.Platform = PlatformID.Unix Then
        Process.Start(New ProcessStartInfo("xdg-open", """" & folder & """") With {.UseShellExecute = False})
      Else
        Process.Start(New ProcessStartInfo(folder) With {.UseShellExecute = True})
      End If
    End Sub
  End Class
End Namespace
