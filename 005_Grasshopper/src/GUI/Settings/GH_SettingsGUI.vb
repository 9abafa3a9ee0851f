Imports Grasshopper.GUI.SettingsControls

Namespace Grasshopper.GUI
  ''' <summary>
  ''' The preferences dialog. The left tree lists the settings pages by category, the search box
  ''' filters them by name and keyword, and the right panel shows the page that is picked.
  ''' Pages come from the loaded libraries (IGH_SettingFrontend) and from this assembly.
  ''' </summary>
  Public Class GH_SettingsGUI
    Inherits Form

    ''' <summary>
    ''' The search box filters the tree. The tree holds category nodes, and below them page nodes
    ''' whose Tag is the page's frontend. m_page hosts the control of the selected page.
    ''' </summary>
    Private ReadOnly m_search As New TextBox
    Private ReadOnly m_tree As New TreeView
    Private ReadOnly m_page As New Panel
    Private ReadOnly m_title As New Label
    ''' <summary>
    ''' Built-in pages come first, then those from the component server. This order is the order of
    ''' the pages inside each category of the tree.
    ''' </summary>
    Private ReadOnly m_frontends As New List(Of IGH_SettingFrontend)

    Public Sub New()
      Text = "Grasshopper Preferences"
      StartPosition = FormStartPosition.CenterParent
      ShowInTaskbar = False
      Size = New Size(760, 560)
      MinimumSize = New Size(480, 320)

      Dim left As New Panel With {.Dock = DockStyle.Left, .Width = 210, .Padding = New Padding(4)}
      m_search.Dock = DockStyle.Top
      m_tree.Dock = DockStyle.Fill
      m_tree.HideSelection = False
      ' The Fill tree is added before the Top search box because docking is laid out from the last
      ' control in the collection to the first. In the other order the tree would fill the whole
      ' panel, running under the box.
      left.Controls.Add(m_tree)
      left.Controls.Add(m_search)

      m_title.Dock = DockStyle.Top
      m_title.Height = 28
      ' The title uses the form's own font family at 11 points, in bold.
      m_title.Font = New Font(Font.FontFamily, 11, FontStyle.Bold)
      m_page.Dock = DockStyle.Fill
      m_page.AutoScroll = True
      m_page.Padding = New Padding(8)

      Dim right As New Panel With {.Dock = DockStyle.Fill}
      ' Same docking order as the left panel: m_page fills what remains below the title.
      right.Controls.Add(m_page)
      right.Controls.Add(m_title)

      ' The window is shown modeless: its Close button closes it itself.
      Dim close As New Button With {.Text = "Close", .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom}
      AddHandler close.Click, Sub() Me.Close()
      Dim bottom As New Panel With {.Dock = DockStyle.Bottom, .Height = 36}
      ' The button is placed 8 pixels in from the panel's current right edge. The Right and Bottom
      ' anchors keep that gap when docking later resizes the panel.
      close.Location = New Point(bottom.Width - close.Width - 8, 6)
      bottom.Controls.Add(close)
      ' Enter and Escape both close the dialog through this one button.
      AcceptButton = close
      CancelButton = close

      Controls.Add(right)
      Controls.Add(left)
      ' Bottom is added last, so it docks first and takes the full width. Left docks next, and
      ' right fills the rest.
      Controls.Add(bottom)

      AddHandler m_search.TextChanged, AddressOf SearchChanged
      AddHandler m_tree.AfterSelect, AddressOf TreeAfterSelect

      ' Server pages are compared by runtime type with the pages already in the list, so one of
      ' the same type is skipped. Two pages of different types with the same name both appear.
      m_frontends.AddRange(BuiltInFrontends())
      If Instances.ComponentServer IsNot Nothing Then
        For Each frontend As IGH_SettingFrontend In Instances.ComponentServer.SettingFrontends
          If Not m_frontends.Exists(Function(f) f.GetType() Is frontend.GetType()) Then m_frontends.Add(frontend)
        Next
      End If
      ' An empty filter lists every page and selects the first one.
      PopulateTree(String.Empty)
    End Sub

    ''' <summary>
    ''' All pages in the dialog.
    ''' </summary>
    Public ReadOnly Property Frontends As IList(Of IGH_SettingFrontend)
      Get
        ' Callers get a read-only view of the live list, so they cannot add or remove pages.
        Return m_frontends.AsReadOnly()
      End Get
    End Property
    ''' <summary>
    ''' The page shown at the moment, or Nothing.
    ''' </summary>
    Public ReadOnly Property ActiveFrontend As IGH_SettingFrontend
      Get
        ' Category nodes carry no Tag, so while a category is selected this returns Nothing.
        If m_tree.SelectedNode Is Nothing Then Return Nothing
        Return TryCast(m_tree.SelectedNode.Tag, IGH_SettingFrontend)
      End Get
    End Property

    ''' <summary>
    ''' Shows the page with the given name, if any. Returns whether it was found.
    ''' </summary>
    Public Function ShowPage(ByVal name As String) As Boolean
      ' Only page nodes in the current tree are searched. A page hidden by the search filter is
      ' therefore not found, and the method returns False. The first name match in tree order
      ' wins.
      For Each category As TreeNode In m_tree.Nodes
        For Each node As TreeNode In category.Nodes
          If String.Equals(node.Text, name, StringComparison.OrdinalIgnoreCase) Then
            ' Setting SelectedNode raises AfterSelect, which loads the page into m_page.
            m_tree.SelectedNode = node
            Return True
          End If
        Next
      Next
      Return False
    End Function

    ''' <summary>
    ''' Rebuilds the tree, keeping the pages whose name, category or keywords contain the filter.
    ''' </summary>
    Private Sub PopulateTree(ByVal filter As String)
      ' Repainting is suspended while the nodes are rebuilt, and EndUpdate resumes it.
      m_tree.BeginUpdate()
      m_tree.Nodes.Clear()
      ' Categories are sorted by name, ignoring case, so they appear alphabetically. "display" and
      ' "Display" share one node, named after the spelling met first. Pages inside a category keep
      ' their m_frontends order.
      Dim categories As New SortedDictionary(Of String, TreeNode)(StringComparer.OrdinalIgnoreCase)
      For Each frontend As IGH_SettingFrontend In m_frontends
        If Not Matches(frontend, filter) Then Continue For
        Dim category As TreeNode = Nothing
        If Not categories.TryGetValue(frontend.Category, category) Then
          category = New TreeNode(frontend.Category)
          category.ToolTipText = CategoryDescription(frontend.Category)
          categories.Add(frontend.Category, category)
        End If
        category.Nodes.Add(New TreeNode(frontend.Name) With {.Tag = frontend})
      Next
      For Each category As TreeNode In categories.Values
        m_tree.Nodes.Add(category)
      Next
      m_tree.ExpandAll()
      m_tree.EndUpdate()
      ' After every rebuild the first page of the first category is selected. This raises
      ' AfterSelect and replaces the shown page, so typing in the search box can switch pages. If
      ' the filter leaves no pages, the previous page stays on screen.
      If m_tree.Nodes.Count > 0 AndAlso m_tree.Nodes(0).Nodes.Count > 0 Then m_tree.SelectedNode = m_tree.Nodes(0).Nodes(0)
    End Sub
    Private Shared Function Matches(ByVal frontend As IGH_SettingFrontend, ByVal filter As String) As Boolean
      ' A filter that is Nothing, empty or only spaces lets every page through. Otherwise
      ' surrounding spaces are trimmed, so " grid " matches the Canvas page through its keyword
      ' "Grid".
      If String.IsNullOrWhiteSpace(filter) Then Return True
      filter = filter.Trim()
      ' Matching finds the filter anywhere in the text, ignoring case. For example, "col" finds
      ' Capsule Palettes through "Colour", and "interface" finds every page in that category.
      If frontend.Name.IndexOf(filter, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
      If frontend.Category.IndexOf(filter, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
      ' A page with no keywords is matched only by its name and category.
      If frontend.Keywords Is Nothing Then Return False
      For Each keyword As String In frontend.Keywords
        If keyword.IndexOf(filter, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
      Next
      Return False
    End Function
    ''' <summary>
    ''' The description comes from the first category registered with that name, ignoring case. It
    ''' is an empty string when none exists or there is no component server.
    ''' </summary>
    Private Shared Function CategoryDescription(ByVal name As String) As String
      If Instances.ComponentServer Is Nothing Then Return String.Empty
      For Each category As IGH_SettingCategory In Instances.ComponentServer.SettingCategories
        If String.Equals(category.Name, name, StringComparison.OrdinalIgnoreCase) Then Return category.Description
      Next
      Return String.Empty
    End Function

    Private Sub SearchChanged(ByVal sender As Object, ByVal e As EventArgs)
      PopulateTree(m_search.Text)
    End Sub
    Private Sub TreeAfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs)
      Dim frontend As IGH_SettingFrontend = TryCast(e.Node.Tag, IGH_SettingFrontend)
      ' Selecting a category node changes nothing, so the last page stays shown.
      If frontend Is Nothing Then Return
      m_page.SuspendLayout()
      ' Each old control is disposed because Controls.Clear only detaches it. A fresh control is
      ' built every time a page is selected.
      For Each old As Control In m_page.Controls
        old.Dispose()
      Next
      m_page.Controls.Clear()
      m_title.Text = frontend.Name
      Dim ui As Control = frontend.SettingsUI()
      ' If SettingsUI returns Nothing, the page area stays blank under the new title.
      If ui IsNot Nothing Then
        ' Docking to the top keeps the control's own height, and AutoScroll on m_page scrolls when
        ' it is taller than the panel.
        ui.Dock = DockStyle.Top
        m_page.Controls.Add(ui)
      End If
      m_page.ResumeLayout()
    End Sub

    ''' <summary>
    ''' The settings pages of this assembly.
    ''' </summary>
    Private Shared Function BuiltInFrontends() As IEnumerable(Of IGH_SettingFrontend)
      ' Each page holds a factory instead of a control, so a control is only built when its page
      ' is selected. The category and keywords feed the tree and the search.
      Return New IGH_SettingFrontend() {
        New GH_SettingPage("Display", "Canvas", {"Canvas", "Background", "Grid", "Wires"}, Function() New GH_CanvasSettings_FrontEnd),
        New GH_SettingPage("Display", "Canvas Overlay", {"Overlay", "Canvas", "Text"}, Function() New GH_CanvasOverlaySettingsFrontEnd),
        New GH_SettingPage("Display", "Fonts", {"Font", "Text", "Typeface"}, Function() New GH_FontFamilySettingsFrontEnd),
        New GH_SettingPage("Display", "Capsule Palettes", {"Palette", "Colour", "Color", "Capsule", "Theme"}, Function() New GH_GenericCapsulePaletteSettings),
        New GH_SettingPage("Display", "Number Formatting", {"Number", "Decimals", "Notation", "Format"}, Function() New GH_NumberFormattingSettingsFrontEnd),
        New GH_SettingPage("Display", "Zoom", {"Zoom", "ZUI", "Detail"}, Function() New GH_ZuiZoomFrontEnd),
        New GH_SettingPage("Interface", "Ribbon", {"Ribbon", "Tabs", "Icons", "Toolbar"}, Function() New GH_RibbonSettingsFrontEnd),
        New GH_SettingPage("Interface", "Object Menus", {"Menu", "Context", "Object"}, Function() New GH_ObjectMenuSettingsFrontEnd),
        New GH_SettingPage("Interface", "Recent Files", {"Recent", "Files", "MRU", "History"}, Function() New GH_RecentFilesSettingsFrontEnd),
        New GH_SettingPage("Interface", "Content Filter", {"Prudery", "Filter", "Content"}, Function() New GH_PruderySettingsFrontEnd),
        New GH_SettingPage("Interface", "Authors", {"Author", "Name", "Company", "Contact"}, Function() New GH_AuthorSettings_FrontEnd),
        New GH_SettingPage("Widgets", "Align", {"Align", "Widget", "Distribute"}, Function() New GH_AlignWidgetFrontEnd),
        New GH_SettingPage("Widgets", "Compass", {"Compass", "Widget", "Navigation"}, Function() New GH_CompassWidgetFrontEnd),
        New GH_SettingPage("Widgets", "Markov", {"Markov", "Widget", "Suggestions"}, Function() New GH_MarkovWidgetSettingFrontEnd),
        New GH_SettingPage("Widgets", "Messages", {"Messages", "Widget", "Errors", "Warnings"}, Function() New GH_MessageWidgetFrontEnd),
        New GH_SettingPage("Files", "Template", {"Template", "New", "File"}, Function() New GH_TemplateFileSettings),
        New GH_SettingPage("Files", "Library Loading", {"GHA", "Library", "Loading", "Assembly"}, Function() New GH_GHALoadingSettingsFrontEnd),
        New GH_SettingPage("Viewport", "Preview", {"Preview", "Mesh", "Viewport"}, Function() New GH_PreviewSettingsFrontEnd)}
    End Function

    ''' <summary>
    ''' A settings page of this assembly, given by its category, name, keywords and a factory for
    ''' its control.
    ''' </summary>
    Private NotInheritable Class GH_SettingPage
      Implements IGH_SettingFrontend

      Private ReadOnly m_category As String
      Private ReadOnly m_name As String
      Private ReadOnly m_keywords As String()
      Private ReadOnly m_factory As Func(Of Control)

      Public Sub New(ByVal category As String, ByVal name As String, ByVal keywords As String(), ByVal factory As Func(Of Control))
        m_category = category
        m_name = name
        m_keywords = keywords
        m_factory = factory
      End Sub
      Public ReadOnly Property Category As String Implements IGH_SettingFrontend.Category
        Get
          Return m_category
        End Get
      End Property
      Public ReadOnly Property Name As String Implements IGH_SettingFrontend.Name
        Get
          Return m_name
        End Get
      End Property
      Public ReadOnly Property Keywords As IEnumerable(Of String) Implements IGH_SettingFrontend.Keywords
        Get
          Return m_keywords
        End Get
      End Property
      ''' <summary>
      ''' Every call runs the factory again and returns a new control.
      ''' </summary>
      Public Function SettingsUI() As Control Implements IGH_SettingFrontend.SettingsUI
        Return m_factory()
      End Function
    End Class
  End Class
End Namespace
