' Shows the details of one loaded GHA library in a dialog and lets the user change how that
' library's file is loaded in later sessions. The Load handler copies fields from the assigned
' assembly info into labels, lists the library's visible objects grouped by kind, and fills any
' blank field with placeholder text. A small panel draws an icon for the loading demand stored for
' the file. Clicking the panel opens a drop-down menu whose items write load protection or the
' loading mechanism into CentralSettings, keyed by the file name without extension. Assembly must
' be set before the form loads, because Load reads it only once.
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Drawing

Namespace Grasshopper.GUI
Public Class GH_AssemblyInfoDialog

  Private Sub GH_AssemblyInfoDialog_Load(sender As Object, e As EventArgs) Handles Me.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Controls)

    ' With no assembly assigned, this block is skipped and every field falls through to the
    ' placeholder checks below.
    If (_Assembly IsNot Nothing) Then
      lblIcon.Image = _Assembly.Icon
      lblName.Text = _Assembly.Name
      lblVersion.Text = _Assembly.Version
      lblDescription.Text = _Assembly.Description

      ' Any mechanism value other than these three leaves the label text unchanged.
      Select Case _Assembly.LoadingMechanism

        Case Grasshopper.Kernel.GH_LoadingMechanism.Unknown
          lblLoadMechanism.Text = "Unknown loading mechanism"

        Case Grasshopper.Kernel.GH_LoadingMechanism.Direct
          lblLoadMechanism.Text = "Loaded from file data"

        Case Grasshopper.Kernel.GH_LoadingMechanism.COFF
          lblLoadMechanism.Text = "Loaded from COFF data"

      End Select

      lblLicense.Text = GH_AssemblyInfo.LicenseToString(_Assembly.License)
      lblAuthorName.Text = _Assembly.AuthorName
      txtAuthorContact.Text = _Assembly.AuthorContact

      ' Objects are looked up by the assembly's Id, so the list shows only what the component
      ' server associates with that Id.
      RegisterProxies(Instances.ComponentServer.FindObjects(_Assembly.Id))
    End If

    ' These fallbacks run after the assembly block, so they cover both a missing assembly and an
    ' assembly with empty fields.
    If (lblIcon.Image Is Nothing) Then lblIcon.Image = My.Resources.Res_FileIcons.GH_Assembly_24
    If (String.IsNullOrWhiteSpace(lblDescription.Text)) Then lblDescription.Text = "No description available"
    If (String.IsNullOrWhiteSpace(lblAuthorName.Text)) Then lblAuthorName.Text = "No author data available"
    If (String.IsNullOrWhiteSpace(txtAuthorContact.Text)) Then txtAuthorContact.Text = "No author contact available"
    If (String.IsNullOrWhiteSpace(lblLoadMechanism.Text)) Then lblLoadMechanism.Text = "Unknown loading mechanism"
  End Sub

  ''' <summary>
  ''' Rebuilds the list from scratch and clears the image list with it. Each item's ImageIndex is
  ''' read as Count - 1 right after its icon is added, so it points at the image pushed for its own
  ''' proxy.
  ''' </summary>
  Public Sub RegisterProxies(ByVal proxies As IEnumerable(Of IGH_ObjectProxy))
    lstComponents.BeginUpdate()
    lstComponents.Items.Clear()
    imgComponents.Images.Clear()

    For Each proxy As IGH_ObjectProxy In proxies
      ' Hidden proxies add neither an image nor an item.
      If (proxy.Exposure = GH_Exposure.hidden) Then Continue For

      If (proxy.Icon Is Nothing) Then
        imgComponents.Images.Add(My.Resources.Res_ObjectIcons.Obj_Unknown_24x24)
      Else
        imgComponents.Images.Add(proxy.Icon)
      End If

      Dim itm As New ListViewItem()
      itm.Text = proxy.Desc.Name
      itm.ToolTipText = proxy.Desc.Description
      itm.ImageIndex = imgComponents.Images.Count - 1

      ' A proxy without a Type is added with no group. The group indices assume the list view's
      ' first three groups are Parameter, Component and Other. The IGH_Param test comes first, so
      ' a type matching both tests lands in Parameter.
      If (proxy.Type IsNot Nothing) Then
        If proxy.Type.IsAbstract Then Continue For ' Ignore abstract classes

        If GetType(IGH_Param).IsAssignableFrom(proxy.Type) Then
          itm.Group = lstComponents.Groups(0) 'Parameter
        ElseIf GetType(GH_Component).IsAssignableFrom(proxy.Type) Then
          itm.Group = lstComponents.Groups(1) 'Component
        Else
          itm.Group = lstComponents.Groups(2) 'Other
        End If
      End If

      lstComponents.Items.Add(itm)

    Next

    ' Closes the BeginUpdate above, so the list repaints once after the whole batch of items is
    ' added.
    lstComponents.EndUpdate()
  End Sub

#Region " Properties "

  ''' <summary>
  ''' Backing field, read directly by the event handlers below.
  ''' </summary>
  Private _Assembly As GH_AssemblyInfo
  Public Property Assembly As GH_AssemblyInfo
    Get
      Return _Assembly
    End Get
    Set(value As GH_AssemblyInfo)
      _Assembly = value
    End Set
  End Property

#End Region

#Region "Load mechanism change"

  ''' <summary>
  ''' Set by MouseEnter and MouseLeave and read by Paint. Each change invalidates the panel so the
  ''' highlight box appears or disappears.
  ''' </summary>
  Private m_overrideButtonHover As Boolean = False

  Private Sub pnlLoadOverride_MouseEnter(sender As Object, e As System.EventArgs) Handles pnlLoadOverride.MouseEnter
    m_overrideButtonHover = True
    pnlLoadOverride.Invalidate()
  End Sub

  Private Sub pnlLoadOverride_MouseLeave(sender As Object, e As System.EventArgs) Handles pnlLoadOverride.MouseLeave
    m_overrideButtonHover = False
    pnlLoadOverride.Invalidate()
  End Sub

  Private Sub pnlLoadOverride_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles pnlLoadOverride.Paint
    e.Graphics.SmoothingMode = SmoothingMode.HighQuality
    e.Graphics.Clear(pnlLoadOverride.BackColor)

    If Assembly IsNot Nothing Then

      Dim r As Rectangle = New Rectangle(0, 0, pnlLoadOverride.Width, pnlLoadOverride.Height)

      If m_overrideButtonHover Then
        ' The rectangle is shrunk by one pixel so the highlight outline fits inside the panel,
        ' then restored so the icon is drawn in the full panel area.
        r.Width -= 1
        r.Height -= 1
        GH_GraphicsUtil.RenderHighlightBox(e.Graphics, r, 2)
        r.Width += 1
        r.Height += 1
      End If

      ''  Get the load mechanism (or if there is an error, provide the necessary icon to convey the error)
      Dim image As Bitmap
      ' With an empty Location there is no file name to key the settings by, so an error icon is
      ' shown instead. ForceDirect has no case of its own and falls to Case Else, which shows the
      ' generic loading-options icon.
      If String.IsNullOrWhiteSpace(_Assembly.Location) Then
        image = My.Resources.Res_MainMenu.Delete_20x20
      Else
        Select Case CentralSettings.GetLoadMechanism(IO.Path.GetFileNameWithoutExtension(_Assembly.Location))

          Case GH_LoadingDemand.None
            image = My.Resources.Res_MainMenu.GHAPluginLoading_20x20

          Case GH_LoadingDemand.Default
            image = My.Resources.Res_MainMenu.GHADefaultLoading_20x20

          Case GH_LoadingDemand.ForceCOFF
            image = My.Resources.Res_MainMenu.GHAMemoryLoading_20x20

          Case Else
            image = My.Resources.Res_MainMenu.GHALoadingOptions_20x20

        End Select
      End If


      GH_GraphicsUtil.RenderIcon(e.Graphics, r, image)

      ' The bitmap is disposed right after drawing, and the next paint fetches it again.
      image.Dispose()
    End If
  End Sub

  Private Sub Tooltip_PopulateTooltip(sender As Object, e As GH_TooltipDisplayEventArgs) Handles Tooltip.PopulateTooltip
    If Assembly IsNot Nothing Then
      ' With an empty Location the tooltip is left unpopulated, matching the click handler, which
      ' also ignores such libraries.
      If (String.IsNullOrWhiteSpace(_Assembly.Location)) Then Exit Sub

      e.Title = "GHA Loading options"
      e.Text = "Click here to set loading options for this GHA library"
    End If
  End Sub

  Private Sub pnlLoadOverride_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles pnlLoadOverride.MouseDown
    If (Me.Assembly IsNot Nothing) Then

      If String.IsNullOrWhiteSpace(_Assembly.Location) Then Exit Sub

      Dim loadMenu As ToolStripDropDownMenu = New ToolStripDropDownMenu()
      ' Disposal is posted through BeginInvoke, so the menu is disposed only after its Closed
      ' event has finished rather than from inside it.
      AddHandler loadMenu.Closed, Sub(s, a) Me.BeginInvoke(New MethodInvoker(AddressOf loadMenu.Dispose))

      'Get the name of the assembly file
      Dim paName As String = IO.Path.GetFileNameWithoutExtension(_Assembly.Location)

      'Exit immediately if the assembly is the Grasshopper assembly, for which no loading/protect options are available
      If paName = "Grasshopper" Then
        ' The file name is compared exactly and case-sensitively, and this menu holds only a
        ' single disabled notice.
        GH_DocumentObject.Menu_AppendItem(loadMenu, "Loading options are not" & Environment.NewLine & "available for Grasshopper core", Nothing, False)

        loadMenu.Show(pnlLoadOverride, e.Location)
        Exit Sub
      End If

      ' The current settings only decide which items start checked. When the mode is one of the
      ' four listed values, exactly one mode item is checked.
      Dim paCurrentLoadProtect As Boolean = CentralSettings.IsLoadProtected(paName)
      Dim paCurrentLoadMode As GH_LoadingDemand = CentralSettings.GetLoadMechanism(paName)

      Dim loadProtectItem As ToolStripMenuItem = Nothing
      If paCurrentLoadProtect Then
        loadProtectItem = GH_DocumentObject.Menu_AppendItem(loadMenu, "Load Protect", AddressOf Me.Menu_LoadProtectClicked, My.Resources.Res_GUI.Locked_20x20, True, True)
      Else
        loadProtectItem = GH_DocumentObject.Menu_AppendItem(loadMenu, "Load Protect", AddressOf Me.Menu_LoadProtectClicked, My.Resources.Res_GUI.Unlocked_20x20, True, False)
      End If
      GH_DocumentObject.Menu_AppendSeparator(loadMenu)

      Dim PluginItem = GH_DocumentObject.Menu_AppendItem(loadMenu, "Plugin Default", AddressOf Me.Menu_LoadPluginClicked, My.Resources.Res_MainMenu.GHAPluginLoading_20x20, True, paCurrentLoadMode = GH_LoadingDemand.None)
      Dim GhAppItem = GH_DocumentObject.Menu_AppendItem(loadMenu, "Grasshopper Default", AddressOf Me.Menu_LoadApplicationClicked, My.Resources.Res_MainMenu.GHADefaultLoading_20x20, True, paCurrentLoadMode = GH_LoadingDemand.Default)
      Dim DirectItem = GH_DocumentObject.Menu_AppendItem(loadMenu, "Force Direct", AddressOf Me.Menu_LoadDirectClicked, My.Resources.Res_MainMenu.GHALoadingOptions_20x20, True, paCurrentLoadMode = GH_LoadingDemand.ForceDirect)
      Dim CoffItem = GH_DocumentObject.Menu_AppendItem(loadMenu, "Force COFF", AddressOf Me.Menu_LoadCOFFClicked, My.Resources.Res_MainMenu.GHAMemoryLoading_20x20, True, paCurrentLoadMode = GH_LoadingDemand.ForceCOFF)

      loadProtectItem.ToolTipText = "Ask for permission before loading this GHA in the future"
      PluginItem.ToolTipText = "Let the GHA plug-in decide for itself how it wants to be loaded"
      GhAppItem.ToolTipText = "Use the Grasshopper Application default loading setting"
      DirectItem.ToolTipText = "Load this GHA directly from the disk"
      CoffItem.ToolTipText = "Copy this GHA into memory prior to loading it"

      loadMenu.Show(pnlLoadOverride, e.Location)
    End If
  End Sub

  ''' <summary>
  ''' Toggles by reading the stored setting again, not the menu item's check state. There is no
  ''' Invalidate here because the panel icon does not depend on protection.
  ''' </summary>
  Private Sub Menu_LoadProtectClicked(sender As Object, e As EventArgs)
    Dim paName As String = IO.Path.GetFileNameWithoutExtension(Me.Assembly.Location)
    Dim paLoadProtect As Boolean = CentralSettings.IsLoadProtected(paName)
    CentralSettings.SetLoadProtected(paName, Not paLoadProtect)
  End Sub

  Private Sub Menu_LoadPluginClicked(sender As Object, e As EventArgs)
    ' None is the "Plugin Default" choice. The panel is invalidated so its icon follows the new
    ' mode.
    CentralSettings.SetLoadMechanism(IO.Path.GetFileNameWithoutExtension(Me.Assembly.Location), GH_LoadingDemand.None)
    pnlLoadOverride.Invalidate()
  End Sub

  Private Sub Menu_LoadApplicationClicked(sender As Object, e As EventArgs)
    CentralSettings.SetLoadMechanism(IO.Path.GetFileNameWithoutExtension(Me.Assembly.Location), GH_LoadingDemand.Default)
    pnlLoadOverride.Invalidate()
  End Sub

  Private Sub Menu_LoadDirectClicked(sender As Object, e As EventArgs)
    ' After this change the panel shows the generic options icon, because Paint has no ForceDirect
    ' case.
    CentralSettings.SetLoadMechanism(IO.Path.GetFileNameWithoutExtension(Me.Assembly.Location), GH_LoadingDemand.ForceDirect)
    pnlLoadOverride.Invalidate()
  End Sub

  Private Sub Menu_LoadCOFFClicked(sender As Object, e As EventArgs)
    ' ForceCOFF maps to the memory-loading icon, both here in the panel and in the menu.
    CentralSettings.SetLoadMechanism(IO.Path.GetFileNameWithoutExtension(Me.Assembly.Location), GH_LoadingDemand.ForceCOFF)
    pnlLoadOverride.Invalidate()
  End Sub

#End Region

End Class
End Namespace
