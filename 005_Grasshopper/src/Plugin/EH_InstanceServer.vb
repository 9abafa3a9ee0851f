Imports Grasshopper.GUI.MRU
Imports Grasshopper.Kernel
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Display
Imports Grasshopper.GUI
Imports RMA.Rhino


Namespace Grasshopper.Plugin
''' <summary>
''' Represents a Singleton Instance Server class for Grasshopper.
''' </summary>
Public NotInheritable Class EH_InstanceServer

#Region "Members"
  ''' <summary>
  ''' Holds the (singleton) Definition Editor instance.
  ''' </summary>
  Private Shared m_DefinitionEditor As EH_DefinitionEditor

  ''' <summary>
  ''' Holds the (singleton) Cursor Server instance.
  ''' </summary>
  Private Shared m_CursorServer As EH_CursorServer

  ''' <summary>
  ''' Holds the (singleton) Component Server instance.
  ''' </summary>
  Private Shared m_ComponentServer As EH_ComponentServer

  ''' <summary>
  ''' Holds the (singleton) Definition Server instance.
  ''' </summary>
  Private Shared m_DefinitionServer As EH_DefinitionServer

  ''' <summary>
  ''' Holds the (singleton) Settings Server instance.
  ''' </summary>
  Private Shared m_SettingsServer As EH_SettingsServer

  ''' <summary>
  ''' Holds the (singleton) Most Recently Used Server instance.
  ''' </summary>
  Private Shared m_MRU_Server As EH_MRU_Server
#End Region

#Region "(de)Constructors"
  ''' <summary>
  ''' Instance Server may not be constructed.
  ''' </summary>
  Private Sub New()

  End Sub

  ''' <summary>
  ''' Tears down in a fixed order: editor first, then definitions, then components. Cursor, settings
  ''' and MRU servers stay alive. The next access to a cleared server creates a new one, and for
  ''' components that parses the assemblies again.
  ''' </summary>
  Public Shared Sub UnloadAllObjects()
    If m_DefinitionEditor IsNot Nothing Then
      m_DefinitionEditor.Close_Force()
      m_DefinitionEditor = Nothing
    End If

    If m_DefinitionServer IsNot Nothing Then
      m_DefinitionServer.Clear()
      m_DefinitionServer = Nothing
    End If

    If m_ComponentServer IsNot Nothing Then
      m_ComponentServer.Clear()
      m_ComponentServer = Nothing
    End If
  End Sub
#End Region

#Region "properties"
  ''' <summary>
  ''' Exposes a singleton Grasshopper.GUI.EH_DefinitionEditor instance.
  ''' </summary>
  Public Shared Property DefinitionEditor As EH_DefinitionEditor
    Get
      Return m_DefinitionEditor
    End Get
    Set(ByVal value As EH_DefinitionEditor)
      m_DefinitionEditor = value
    End Set
  End Property

  ''' <summary>
  ''' Exposes a singleton Grasshopper.GUI.EH_CursorServer instance.
  ''' </summary>
  Public Shared ReadOnly Property CursorServer As EH_CursorServer
    Get
      If m_CursorServer Is Nothing Then
        m_CursorServer = New EH_CursorServer
      End If

      Return m_CursorServer
    End Get
  End Property

  ''' <summary>
  ''' Exposes a singleton Grasshopper.Kernel.EH_ComponentServer instance.
  ''' </summary>
  ''' <returns>Grasshopper.Kernel.EH_ComponentServer</returns>
  Public Shared ReadOnly Property ComponentServer As EH_ComponentServer
    Get
      If m_ComponentServer Is Nothing Then


        ' The banner is shown before the parse and is hidden only after it ends, whether it
        ' succeeds or fails.
        Dim lSplash As New EH_Banner()
        EH_WindowsFormUtil.CenterFormOnScreen(lSplash, True)
        lSplash.AutoHide = False
        lSplash.Show(RhUtil.RhinoApp.MainWnd)

        RhUtil.RhinoApp.Wait(1)

        ' Assigned before parsing, so a failed parse leaves this partly filled server in place and
        ' it is not parsed again on later access.
        m_ComponentServer = New EH_ComponentServer

        Try
          ' LoadCOFFImages defaults to True. Reading it creates the settings server if needed.
          m_ComponentServer.ParseAllAssemblies(SettingsServer.GetValue("LoadCOFFImages", True))
        Catch ex As Exception
          Dim msgbuilder As New List(Of String)
          Dim lastexeption As Exception = ex
          ' Runs at least once for the outer exception, then adds one "Source: Message" line for
          ' each inner exception.
          Do
            msgbuilder.Add(String.Format("{0}: {1}", lastexeption.Source, lastexeption.Message) & ASSERT_Util.lf)
            lastexeption = lastexeption.InnerException
          Loop Until lastexeption Is Nothing

          MessageBox.Show("An error occured during Assembly Parsing." & ASSERT_Util.lf &
                          "Plugin may not function as expected." & ASSERT_Util.lf & ASSERT_Util.lf &
                          String.Join(ASSERT_Util.lf, msgbuilder.ToArray),
                          "Grasshopper Loading Error",
                          MessageBoxButtons.OK,
                          MessageBoxIcon.Exclamation)

        End Try

        lSplash.HideBanner()

      End If

      Return m_ComponentServer
    End Get
  End Property

  ''' <summary>
  ''' Exposes a singleton Grasshopper.Kernel.EH_DefinitionServer instance.
  ''' </summary>
  ''' <returns>Grasshopper.Kernel.EH_DefinitionServer</returns>
  Public Shared ReadOnly Property DefinitionServer As EH_DefinitionServer
    Get
      If m_DefinitionServer Is Nothing Then
        m_DefinitionServer = New EH_DefinitionServer
      End If

      Return m_DefinitionServer
    End Get
  End Property

  ''' <summary>
  ''' Exposes a singleton EH_SettingsServer instance.
  ''' </summary>
  Public Shared ReadOnly Property SettingsServer As EH_SettingsServer
    Get
      If m_SettingsServer Is Nothing Then
        m_SettingsServer = New EH_SettingsServer

      End If

      Return m_SettingsServer
    End Get
  End Property

  ''' <summary>
  ''' Exposes a singleton Grasshopper.GUI.MRU.EH_MRU_Server instance.
  ''' </summary>
  Public Shared ReadOnly Property MRU_Server As EH_MRU_Server
    Get
      If m_MRU_Server Is Nothing Then
        m_MRU_Server = New EH_MRU_Server
        ' The list is read from storage only once, when the server is first created.
        m_MRU_Server.ReadList()
      End If

      Return m_MRU_Server
    End Get
  End Property

  ''' <summary>
  ''' Exposes a singleton Grasshopper.GUI.EH_DefinitionEditor active instance.
  ''' </summary>
  Public Shared ReadOnly Property ActiveWindow As EH_DefinitionEditor
    Get
      Return DefinitionEditor
    End Get
  End Property

  ''' <summary>
  ''' Exposes a singleton Grasshopper.GUI.Canvas.EH_Canvas active instance.
  ''' </summary>
  Public Shared ReadOnly Property ActiveCanvas As EH_Canvas
    Get
      ' Nothing when no editor exists, so callers must check for it.
      If DefinitionEditor Is Nothing Then Return Nothing
      Return DefinitionEditor.Canvas
    End Get
  End Property

  ''' <summary>
  ''' Updates all visible Grasshopper.GUI.EH_DefinitionEditor instances and related components.
  ''' </summary>
  Public Shared Sub RegenCanvas()
    ' Tooltips are cleared even when there is no editor to redraw.
    Call EH_Tooltip.Clear()
    If DefinitionEditor Is Nothing Then Exit Sub
    DefinitionEditor.Canvas.Regen()
  End Sub

  ''' <summary>
  ''' Updates the active Grasshopper.GUI.Canvas.EH_Canvas instance and related components.
  ''' </summary>
  ''' <param name="bForceRegen">True to perform a regen immediately, False to perform a deferred regen.</param>
  Public Shared Sub RegenAll()
    ' The parameterless overload always forces an immediate regen.
    RegenAll(True)
  End Sub
  Public Shared Sub RegenAll(ByVal bForceRegen As Boolean)
    Call RegenCanvas()

    If bForceRegen = True Then
      ' True regenerates the host document now; False only queues a redraw.
      RhUtil.RhinoApp.ActiveDoc.Regen()
    Else
      RhUtil.RhinoApp.ActiveDoc.DeferredRedraw()
    End If
  End Sub

  ''' <summary>
  ''' Gets the active Grasshopper.Kernel.EH_Definition.
  ''' </summary>
  Public Shared ReadOnly Property ActiveDefinition As EH_Definition
    Get
      If DefinitionServer Is Nothing Then Return Nothing
      Return DefinitionServer.ActiveDefinition
    End Get
  End Property

  ''' <summary>
  ''' Gets the active Grasshopper.Display.EH_Conduit instance.
  ''' </summary>
  Public Shared ReadOnly Property ActiveConduit As EH_Conduit
    Get
      If DefinitionServer Is Nothing Then Return Nothing
      ' Guards the Conduit access when no definition is active.
      If Not DefinitionServer.IsActiveDefinition Then Return Nothing
      Return DefinitionServer.ActiveDefinition.Conduit
    End Get
  End Property

  ''' <summary>
  ''' Gets the full path to the 'plug-in' home directory.
  ''' </summary>
  Public Shared ReadOnly Property BaseDirectory As String
    Get
      ' GetExecutingAssembly gives the directory of the assembly that holds this class, whichever
      ' assembly calls this property.
      Dim executingAssemblyLocation As String = Reflection.Assembly.GetExecutingAssembly.Location
      Return IO.Path.GetDirectoryName(executingAssemblyLocation)
    End Get
  End Property

  ''' <summary>
  ''' Gets the full path to the User>Desktop directory
  ''' </summary>
  Public Shared ReadOnly Property DesktopDirectory As String
    Get
      Return My.Computer.FileSystem.SpecialDirectories.Desktop
    End Get
  End Property
#End Region

#Region "Methods"
  ''' <summary>
  ''' Returns an Array of System.Type structures extracted from the currently active assembly.
  ''' </summary>
  ''' <returns>System.Type Array containing Class Type information about the current assembly.</returns>
  Public Shared Function MyTypes() As System.Type()
    ' Only types from the assembly that holds this class. GetTypes throws
    ' ReflectionTypeLoadException if any type cannot be loaded.
    Dim PlugInAssembly As Reflection.Assembly = Reflection.Assembly.GetAssembly(GetType(EH_InstanceServer))

    If PlugInAssembly Is Nothing Then
      Dim guid As New System.Guid("{7C15A956-3B87-46a7-BEA8-783ECB7F07C8}")
      ASSERT_Util.ASSERT(guid, "EH_Assembly could not be constructed")
    End If

    Return PlugInAssembly.GetTypes()
  End Function

  ''' <summary>
  ''' Enforces the threads currentculture to be invariant if EnforceInvariantCulture is True.
  ''' </summary>
  ''' <remarks>EnforceInvariantCulture is set to True by default.</remarks>
  Public Shared Sub EnforceInvariantCulture()
    ' The setting defaults to True. Only the calling thread's CurrentCulture changes. Other
    ' threads and CurrentUICulture keep theirs.
    If Not SettingsServer.GetValue("EnforceInvariantCulture", True) Then Exit Sub
    Dim thread As Threading.Thread = Threading.Thread.CurrentThread
    thread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
  End Sub
#End Region

End Class
End Namespace
