' Stores culture values as GH_Culture items in a persistent parameter and lets the user set them
' from the parameter's context menu rather than by prompting. AppendAdditionalMenuItems adds
' invariant and default shortcuts, then two large pickers, one grouped by language family and one
' by geography, whose leaf items all route to CultureClicked with an integer culture identifier. A
' text box built by Menu_CustomSingleValueItem parses typed names through GH_Convert.ToCulture,
' turns red while the text cannot be parsed and commits on Enter. Each commit clears the
' persistent data, stores at most one culture and expires the solution. The field
' m_preventMenuClose links a right-button press on a picker leaf to the drop-down Closing handler,
' so such a click can keep the menu open.
Imports System.Globalization
Imports System.Windows.Forms
Imports System.Drawing
Imports System

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' GH_PersistentParam supplies the storage and the menu framework; this class adds the GH_Culture
  ''' type, a direct cast from raw CultureInfo, and all the culture-specific menu editing. Both
  ''' prompt overrides decline to ask for input, so the menu items and text box below are the ways
  ''' this class offers to set a persistent value.
  ''' </summary>
  Public Class Param_Culture
    Inherits GH_PersistentParam(Of GH_Culture)

    ''' <summary>
    ''' Hands the base description its display name, nickname, description text and the two category
    ''' strings; the Chinese strings are display text only and do not affect behaviour.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("文化", "Culture", "包含一组文化说明符", "Params", "Primitive"))
      ' The flag starts cleared, so no right-button press is remembered before the first context
      ' menu has been built.
      m_preventMenuClose = False
    End Sub

    ''' <summary>
    ''' Gives the base class an empty GH_Culture from the parameterless constructor; no particular
    ''' culture is chosen here.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_Culture
      Return New GH_Culture()
    End Function

    ''' <summary>
    ''' Shortcut conversion: a raw CultureInfo is wrapped directly in a new GH_Culture. Any other
    ''' input, including Nothing, fails the TypeOf test and yields Nothing, so this override never
    ''' converts strings or numbers itself.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Culture
      If TypeOf data Is Globalization.CultureInfo Then
        Return New GH_Culture(DirectCast(data, CultureInfo))
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Returns cancel without touching value, so asking for a single culture interactively never
    ''' produces one; persistent values are set through the menu code further down.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Culture) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    ''' <summary>
    ''' Same as the singular prompt: the list argument is left as it is and cancel is returned.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Culture)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Also feeds the caption built in Menu_CustomSingleValueItem: substituted into the format
    ''' there, it yields the text 设置Culture(&amp;S).
    ''' </summary>
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Culture"
      End Get
    End Property
    ''' <summary>
    ''' Base items are appended first, then the invariant and default shortcuts, then the family
    ''' picker and the geographic picker. Each new top-level item is passed to Menu_MoveItem with
    ''' the caption 设置文化(&amp;S) as its reference, so the final placement comes from that call and
    ''' not from append order alone.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)

      ' The Boolean SourceCount = 0 is handed along with the item, tying the item's state to
      ' whether the parameter currently has no sources. The handler runs Menu_SetInvariantCulture,
      ' which replaces the persistent data.
      Dim item_inv As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "使用不变文化(&S)", AddressOf Menu_SetInvariantCulture, SourceCount = 0)
      GH_DocumentObject.Menu_MoveItem(item_inv, False, {"设置文化(&S)"})
      ' Built the same way as the invariant item, with the same SourceCount = 0 argument and the
      ' same reference caption for Menu_MoveItem.
      Dim item_def As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "使用默认文化(&S)", AddressOf Menu_SetDefaultCulture, SourceCount = 0)
      GH_DocumentObject.Menu_MoveItem(item_def, False, {"设置文化(&S)"})
      ' Tooltips are set on the item objects returned by Menu_AppendItem; they describe the two
      ' shortcut cultures and do not change what the handlers store.
      item_inv.ToolTipText = "不变文化基于英语，但没有具体的位置。"
      item_def.ToolTipText = "Rhino和Grasshopper的默认文化是US-English。"

      ' The family picker is built before the geographic one. Both end by walking the entire menu
      ' with AddMenuCloseHandlers, so drop-downs created by this first picker receive
      ' CultureClosing twice; because that handler only ever sets Cancel to True, running it twice
      ' gives the same outcome as running it once.
      Menu_AddLanguageFamilyPicker(menu)
      Menu_AddGeographicalPicker(menu)
    End Sub
    ''' <summary>
    ''' Skips all work when exactly one persistent value exists and its culture's LCID equals
    ''' InvariantCulture's, so repeated clicks add no undo steps and trigger no recompute. With zero
    ''' values, or with two or more, the guard is skipped and the whole list is replaced by the
    ''' single invariant culture.
    ''' </summary>
    Private Sub Menu_SetInvariantCulture(ByVal sender As Object, ByVal e As EventArgs)
      If PersistentDataCount = 1 Then
        ' Each AndAlso link guards the next: an item of Nothing, or an item whose Value is
        ' Nothing, short-circuits to False, and the method then falls through and replaces the
        ' data instead of comparing.
        If PersistentData.FirstItem(False) IsNot Nothing AndAlso PersistentData.FirstItem(False).Value IsNot Nothing AndAlso PersistentData.FirstItem(False).Value.LCID = CultureInfo.InvariantCulture.LCID Then Return
      End If

      ' The undo record is made before the data is touched, in the same order that
      ' Menu_SetDefaultCulture and CultureClicked use.
      RecordPersistentDataEvent("使用不变文化(&S)")
      ' Clearing first means the result is always a list of exactly one culture, whatever count
      ' was stored before.
      PersistentData.Clear()
      PersistentData.Append(New GH_Culture(CultureInfo.InvariantCulture))
      ' Expiring with True after the replacement asks for a new solution that uses the new value;
      ' without it the stored culture would change without any recompute being requested.
      ExpireSolution(True)
    End Sub
    ''' <summary>
    ''' Mirrors Menu_SetInvariantCulture but for identifier 1033, the same identifier the USA entry
    ''' of the pickers passes and the culture the tooltip calls the default. Example: if the
    ''' parameter holds one GH_Culture whose LCID is 1033, the guard returns and nothing is recorded
    ''' or expired; if it holds two cultures, both are dropped and replaced by this one.
    ''' </summary>
    Private Sub Menu_SetDefaultCulture(ByVal sender As Object, ByVal e As EventArgs)
      ' A new CultureInfo is built on every click, before the guard, because the guard needs its
      ' LCID to compare against.
      Dim default_culture As New CultureInfo(1033)

      If PersistentDataCount = 1 Then
        If PersistentData.FirstItem(False) IsNot Nothing AndAlso PersistentData.FirstItem(False).Value IsNot Nothing AndAlso PersistentData.FirstItem(False).Value.LCID = default_culture.LCID Then Return
      End If

      ' The undo label is the menu caption string itself, so the undo history shows the same text
      ' as the menu entry.
      RecordPersistentDataEvent("使用默认文化(&S)")
      PersistentData.Clear()
      PersistentData.Append(New GH_Culture(default_culture))
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Two exposure flags combined with Or, so both are reported together in one value.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Culture_24x24
      End Get
    End Property
    ''' <summary>
    ''' A fixed literal, so every instance and every call report the same identity for this
    ''' parameter type.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{7FA15783-70DA-485C-98C0-A099E6988C3E}")
      End Get
    End Property

    ''' <summary>
    ''' Pre-fills the editor with the current culture's text only when exactly one persistent value
    ''' exists and that item is not Nothing; with zero or several values the box starts empty.
    ''' Typing is checked live by MenuSingleCultureValueTextChanged and committed by
    ''' MenuSingleCultureValueKeyDown, both wired into the text item here.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim text As String = String.Empty
      If (PersistentDataCount() = 1) Then
        Dim cult_goo As GH_Culture = PersistentData.FirstItem(False)
        If (cult_goo IsNot Nothing) Then
          ' GH_Culture.ToString is also what the key handler writes back into the box after a
          ' successful commit, so a reopened editor shows the same form of the name that was last
          ' stored.
          text = cult_goo.ToString()
        End If
      End If

      ' The caption is built from TypeName rather than fixed text; with TypeName returning
      ' Culture, this produces 设置Culture(&S).
      Dim item As New ToolStripMenuItem(String.Format("设置{0}(&S)", TypeName))
      Menu_AppendTextItem(item.DropDown, text, New GH_MenuTextBox.KeyDownEventHandler(AddressOf MenuSingleCultureValueKeyDown),
                          New GH_MenuTextBox.TextChangedEventHandler(AddressOf MenuSingleCultureValueTextChanged), True, 200, True)
      Return item
    End Function
    ''' <summary>
    ''' Validation only: it recolours the text and never touches PersistentData. A red entry can
    ''' still be submitted; on Enter the same parse fails and the parameter is left with no
    ''' persistent value.
    ''' </summary>
    Private Sub MenuSingleCultureValueTextChanged(sender As GH_MenuTextBox, text As String)
      ' Empty text counts as neutral, not as an error, so clearing the box returns it to the
      ' normal window text colour.
      If (text.Length = 0) Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
        Return
      End If

      Dim text_str As String = text
      Dim culture As CultureInfo = Nothing

      ' Uses the same conversion level, GH_Conversion.Secondary, as the Enter handler, so the
      ' colour matches what Enter will do with the same text. The parsed culture is thrown away
      ' here.
      If GH_Convert.ToCulture(text_str, culture, GH_Conversion.Secondary) = True Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      Else
        ' Red marks text that ToCulture rejected; the colour lasts until the next change event
        ' recolours it.
        sender.TextBoxItem.ForeColor = Drawing.Color.Red
      End If
    End Sub
    ''' <summary>
    ''' Enter commits the typed text, Escape closes every open menu level, and any other key is left
    ''' to the text box untouched.
    ''' </summary>
    Private Sub MenuSingleCultureValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          Dim text As String = sender.Text 'Sample the textbox text if ENTER is pressed...
          ' Marking the key as handled stops the Enter press from being processed further by the
          ' text box once the value has been taken.
          e.Handled = True

          ' The list is cleared before parsing, so a failed parse leaves the parameter empty
          ' instead of keeping the previous culture. Example: typing text that ToCulture rejects
          ' and pressing Enter empties the data, still raises the change event and still expires
          ' the solution.
          PersistentData.Clear()
          Dim culture As CultureInfo = Nothing
          If (GH_Convert.ToCulture(text, culture, GH_Conversion.Secondary) = True) Then
            Dim cult_goo As New GH_Culture(culture)
            PersistentData.Append(cult_goo)
            ' Replaces what the user typed with the culture's own ToString text, so the box shows
            ' the stored form of the name right after Enter.
            sender.Text = cult_goo.ToString()
          End If

          ' Raised for the PersistentData event type whether or not a culture was appended, so
          ' listeners also hear about the cleared case.
          OnObjectChanged(GH_ObjectEventType.PersistentData)
          ' ModifierKeys is compared for equality, so only Shift alone or Control alone closes the
          ' whole menu. Holding both gives Shift Or Control, which equals neither, and the menu
          ' stays open; with no modifier it also stays open for further edits.
          If (Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control) Then sender.CloseEntireMenuStructure()
          ' Runs after the optional menu close, so the new solution is requested whether the menu
          ' stayed open or not.
          ExpireSolution(True)

        Case Keys.Escape
          sender.CloseEntireMenuStructure() 'Close all menus if ESCAPE is pressed...
        ' Other keys leave Handled False, so ordinary typing reaches the text box and fires the
        ' TextChanged validation.
        Case Else
          Exit Select
      End Select
    End Sub

    ''' <summary>
    ''' With several values the base class's multiline text editor is used as is; no
    ''' culture-specific colouring or parsing is attached here.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Menu_CreateMultilineTextEditItem()
    End Function

    ''' <summary>
    ''' Builds a tree of thirty-two family headers in three blocks split by separators. Each family
    ''' is filled with leaf items carrying CultureClicked, a flag image or Nothing, and an integer
    ''' culture identifier. Some families hold a nested group header (法语组, 西班牙语组, 英语组, 阿拉伯语组) whose
    ''' children carry the regional identifiers. The same identifier may appear in more than one
    ''' place. Every leaf of the finished tree receives CultureMouseDown through
    ''' AddMenuItemHandlers(root).
    ''' </summary>
    Private Sub Menu_AddLanguageFamilyPicker(ByVal menu As ToolStripDropDown)
      ' Reset so that a right-button press remembered from an earlier menu cannot cancel the
      ' closing of this newly built one.
      m_preventMenuClose = False
      ' The family root has no click handler of its own; Menu_MoveItem positions it by reference
      ' to the same 设置文化(&S) caption as the shortcut items.
      Dim root As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "按语系(&B)")
      GH_DocumentObject.Menu_MoveItem(root, False, {"设置文化(&S)"})

      ' The header variables are kept so the blocks below can fill each family's DropDown. The
      ' order of these header lines, not the order of the filling code, sets the order of the
      ' families in the menu.
      Dim gem As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "日耳曼语族")
      Dim lat As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "罗曼语族")
      Dim sla As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "斯拉夫语族")
      Dim ind As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "印度-雅利安语族")
      Dim mid As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "中央印度")
      Dim ira As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "伊朗语族")
      Dim arm As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "亚美尼亚语")
      Dim ger As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "凯尔特语族")
      Dim alb As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "阿尔巴尼亚语族")
      Dim grk As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "希腊语族")
      Dim bre As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "波罗的语族")
      ' Separators are not ToolStripMenuItem objects, so the TryCast in AddMenuItemHandlers skips
      ' them and they never get a MouseDown handler.
      GH_DocumentObject.Menu_AppendSeparator(root.DropDown)
      Dim sem As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "闪米特语族")
      Dim fin As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "芬兰-乌戈尔语族")
      Dim trk As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "突厥语族")
      Dim chi As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "汉藏语系")
      Dim jpn As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "日本语系")
      Dim kor As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "朝鲜语系")
      Dim mal As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "马来－波利尼西亚语族")
      Dim drv As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "达罗毗荼语系")
      Dim nir As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "尼日尔-刚果语系")
      GH_DocumentObject.Menu_AppendSeparator(root.DropDown)
      Dim bas As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "巴斯克语")
      Dim ana As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "亚非语系")
      Dim cau As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "南高加索语系")
      Dim mon As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "蒙古语族")
      Dim tai As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "壮侗语族")
      Dim vie As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "越语支")
      Dim kha As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "高棉语")
      Dim eas As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "爱斯基摩-阿留申语系")
      Dim iro As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "易洛魁语系")
      Dim mya As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "马雅语系")
      Dim que As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "盖丘亚语")
      Dim ara As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "阿劳卡尼亚语系")

      'Set cultures for indo-aryan languages
      GH_DocumentObject.Menu_AppendItem(ind.DropDown, "孟加拉语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bangladesh_20x20, 2117)
      ' Each leaf passes CultureClicked as its handler, a 20x20 flag and the identifier.
      ' CultureClicked casts the clicked item's Tag to Integer and builds a CultureInfo from it,
      ' so the trailing argument must end up as an Integer in Tag; otherwise the cast fails inside
      ' the Try and the click changes nothing.
      GH_DocumentObject.Menu_AppendItem(ind.DropDown, "迪维西语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Maldives_20x20, 1125)
      GH_DocumentObject.Menu_AppendItem(ind.DropDown, "孔卡尼语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1111)
      GH_DocumentObject.Menu_AppendItem(ind.DropDown, "马拉地语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1102)
      GH_DocumentObject.Menu_AppendItem(ind.DropDown, "奥里亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1096)
      GH_DocumentObject.Menu_AppendItem(ind.DropDown, "梵语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1103)
      GH_DocumentObject.Menu_AppendItem(ind.DropDown, "僧伽罗语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SriLanka_20x20, 1115)

      'Set cultures for Central Indian languages
      GH_DocumentObject.Menu_AppendItem(mid.DropDown, "乌尔都语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Pakistan_20x20, 1056)
      ' Flags are only icons: several entries reuse the same image with different identifiers, and
      ' only the identifier reaches the parameter.
      GH_DocumentObject.Menu_AppendItem(mid.DropDown, "印地语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1081)
      GH_DocumentObject.Menu_AppendItem(mid.DropDown, "旁遮普语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1094)
      GH_DocumentObject.Menu_AppendItem(mid.DropDown, "古吉拉特语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1095)
      GH_DocumentObject.Menu_AppendItem(mid.DropDown, "尼泊尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nepal_20x20, 1121)

      'Set cultures for iranian languages
      GH_DocumentObject.Menu_AppendItem(ira.DropDown, "塔吉克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tajikistan_20x20, 1064)
      ' 达利语 shares its flag with 普什图语 but has its own identifier; both entries also reappear in
      ' the geographic picker under 亚洲 with the same identifiers, as separate item objects.
      GH_DocumentObject.Menu_AppendItem(ira.DropDown, "波斯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iran_20x20, 1065)
      GH_DocumentObject.Menu_AppendItem(ira.DropDown, "普什图语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Afganistan_20x20, 1123)
      GH_DocumentObject.Menu_AppendItem(ira.DropDown, "达利语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Afganistan_20x20, 1164)

      'Set cultures for celtic languages
      GH_DocumentObject.Menu_AppendItem(ger.DropDown, "布列塔尼语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Breton_20x20, 1150)
      ' These leaves go into the header captioned 凯尔特语族, since that is the item held in ger; which
      ' header a leaf belongs to depends only on the variable used here.
      GH_DocumentObject.Menu_AppendItem(ger.DropDown, "盖尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.IrishGaelic_20x20, 2108)
      GH_DocumentObject.Menu_AppendItem(ger.DropDown, "威尔士语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Welsh_20x20, 1106)

      'Set cultures for romance languages
      GH_DocumentObject.Menu_AppendItem(lat.DropDown, "法语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.France_20x20, 1036)
      ' 法语组 is a nested header with no handler. AddMenuItemHandlers recurses into it because its
      ' drop-down has items, so its five regional leaves still receive CultureMouseDown.
      Dim fre As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(lat.DropDown, "法语组")
      GH_DocumentObject.Menu_AppendItem(fre.DropDown, "比利时", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belgium_20x20, 2060)
      GH_DocumentObject.Menu_AppendItem(fre.DropDown, "卢森堡", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 5132)
      GH_DocumentObject.Menu_AppendItem(fre.DropDown, "加拿大", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Canada_20x20, 3084)
      GH_DocumentObject.Menu_AppendItem(fre.DropDown, "摩纳哥", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Monaco_20x20, 6156)
      GH_DocumentObject.Menu_AppendItem(fre.DropDown, "瑞士", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 4108)
      ' Separators split the lat drop-down into a French block, a Spanish block and the remaining
      ' Romance entries; each block starts with a plain leaf followed by its nested group where
      ' one exists.
      GH_DocumentObject.Menu_AppendSeparator(lat.DropDown)
      GH_DocumentObject.Menu_AppendItem(lat.DropDown, "西班牙语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Spain_20x20, 3082)
      ' Holds eighteen regional leaves; like 法语组 it is reached only through recursion, and each of
      ' its entries commits independently through CultureClicked.
      Dim spa As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(lat.DropDown, "西班牙语组")
      GH_DocumentObject.Menu_AppendItem(spa.DropDown, "阿根廷", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Argentina_20x20, 11274)
      GH_DocumentObject.Menu_AppendItem(spa.DropDown, "玻利维亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bolivia_20x20, 16394)
      GH_DocumentObject.Menu_AppendItem(spa.DropDown, "智利", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Chile_20x20, 13322)
      GH_DocumentObject.Menu_AppendItem(spa.DropDown, "哥伦比亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Colombia_20x20, 9226)
      GH_DocumentObject.Menu_AppendItem(spa.DropDown, "厄瓜多尔", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ecuador_20x20, 12298)
      GH_DocumentObject.Menu_AppendItem(spa.DropDown, "巴拉圭", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Paraguay_20x20, 15370)
      GH_DocumentObject.Menu_AppendItem(spa.DropDown, "秘鲁", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Peru_20x20, 10250)
      GH_DocumentObject.Menu_AppendItem(spa.DropDown, "乌拉圭", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Uruguay_20x20, 14346)
      GH_DocumentObject.Menu_AppendItem(spa.DropDown, "委内瑞拉", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Venezuela_20x20, 8202)
      GH_DocumentObject.Menu_AppendItem(spa.DropDown, "墨西哥", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mexico_20x20, 2058)
      GH_DocumentObject.Menu_AppendItem(spa.DropDown, "尼加拉瓜", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nicaragua_20x20, 19466)
      GH_DocumentObject.Menu_AppendItem(spa.DropDown, "巴拿马", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Panama_20x20, 6154)
      GH_DocumentObject.Menu_AppendItem(spa.DropDown, "波多黎各", AddressOf CultureClicked, My.Resources.Res_CultureFlags.PuertoRico_20x20, 20490)
      GH_DocumentObject.Menu_AppendItem(spa.DropDown, "萨尔瓦多", AddressOf CultureClicked, My.Resources.Res_CultureFlags.ElSalvador_20x20, 17418)
      GH_DocumentObject.Menu_AppendItem(spa.DropDown, "哥斯达黎加", AddressOf CultureClicked, My.Resources.Res_CultureFlags.costaRica_20x20, 5130)
      GH_DocumentObject.Menu_AppendItem(spa.DropDown, "多米尼加", AddressOf CultureClicked, My.Resources.Res_CultureFlags.DominicanRepublic_20x20, 7178)
      GH_DocumentObject.Menu_AppendItem(spa.DropDown, "危地马拉", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Guatemala_20x20, 4106)
      GH_DocumentObject.Menu_AppendItem(spa.DropDown, "洪都拉斯", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Honduras_20x20, 18442)
      GH_DocumentObject.Menu_AppendSeparator(lat.DropDown)
      ' The remaining Romance entries sit directly under lat with no nesting, so
      ' AddMenuItemHandlers reaches them at the same depth as 法语 and 西班牙语.
      GH_DocumentObject.Menu_AppendItem(lat.DropDown, "葡萄牙语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Portugal_20x20, 2070)
      GH_DocumentObject.Menu_AppendItem(lat.DropDown, "巴西葡语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Brazil_20x20, 1046)
      GH_DocumentObject.Menu_AppendItem(lat.DropDown, "意大利语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Italy_20x20, 1040)
      GH_DocumentObject.Menu_AppendItem(lat.DropDown, "瑞士意语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 2064)
      GH_DocumentObject.Menu_AppendItem(lat.DropDown, "加泰罗尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Catalonia_20x20, 1027)
      GH_DocumentObject.Menu_AppendItem(lat.DropDown, "罗曼什语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 1047)
      GH_DocumentObject.Menu_AppendItem(lat.DropDown, "罗马尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Romania_20x20, 1048)
      GH_DocumentObject.Menu_AppendItem(lat.DropDown, "加利西亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Galicean_20x20, 1110)
      GH_DocumentObject.Menu_AppendItem(lat.DropDown, "奥克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.France_20x20, 1154)
      GH_DocumentObject.Menu_AppendItem(lat.DropDown, "科西嘉语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Corsica_20x20, 1155)

      'Set cultures for armenia
      GH_DocumentObject.Menu_AppendItem(arm.DropDown, "亚美尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Armenia_20x20, 1067)

      'Set cultures for germanic languages
      GH_DocumentObject.Menu_AppendItem(gem.DropDown, "英格兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.UK_20x20, 2057)
      ' A nested group of eleven regional English leaves placed after the single 英格兰语 leaf in the
      ' gem drop-down.
      Dim eng As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(gem.DropDown, "英语组")
      ' Uses identifier 1033, the same one Menu_SetDefaultCulture builds, so picking this entry
      ' when that culture is already the single stored value ends at CultureClicked's guard with
      ' no undo record and no recompute.
      GH_DocumentObject.Menu_AppendItem(eng.DropDown, "USA", AddressOf CultureClicked, My.Resources.Res_CultureFlags.USA_20x20, 1033)
      GH_DocumentObject.Menu_AppendItem(eng.DropDown, "爱尔兰", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ireland_20x20, 6153)
      GH_DocumentObject.Menu_AppendItem(eng.DropDown, "澳大利亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Australia_20x20, 3081)
      GH_DocumentObject.Menu_AppendItem(eng.DropDown, "新西兰", AddressOf CultureClicked, My.Resources.Res_CultureFlags.NewZealand_20x20, 5129)
      GH_DocumentObject.Menu_AppendItem(eng.DropDown, "加拿大", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Canada_20x20, 4105)
      GH_DocumentObject.Menu_AppendItem(eng.DropDown, "新加坡", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Singapore_20x20, 18441)
      GH_DocumentObject.Menu_AppendItem(eng.DropDown, "伯利兹", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belize_20x20, 10249)
      ' Passes Nothing instead of a flag image; the entry still commits its identifier exactly
      ' like its neighbours.
      GH_DocumentObject.Menu_AppendItem(eng.DropDown, "加勒比地区", AddressOf CultureClicked, Nothing, 9225)
      GH_DocumentObject.Menu_AppendItem(eng.DropDown, "牙买加", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Jamaica_20x20, 8201)
      GH_DocumentObject.Menu_AppendItem(eng.DropDown, "多巴哥岛", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Trinidad_20x20, 11273)
      GH_DocumentObject.Menu_AppendItem(eng.DropDown, "津巴布韦", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Zimbabwe_20x20, 12297)

      ' Separators divide gem's direct leaves into blocks; group headers and separators sit side
      ' by side in one drop-down.
      GH_DocumentObject.Menu_AppendSeparator(gem.DropDown)
      GH_DocumentObject.Menu_AppendItem(gem.DropDown, "挪威语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Norway_20x20, 1044)
      GH_DocumentObject.Menu_AppendItem(gem.DropDown, "尼诺斯克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Norway_20x20, 2068)
      GH_DocumentObject.Menu_AppendItem(gem.DropDown, "丹麦语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Denmark_20x20, 1030)
      GH_DocumentObject.Menu_AppendItem(gem.DropDown, "瑞典语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sweden_20x20, 1053)
      GH_DocumentObject.Menu_AppendItem(gem.DropDown, "冰岛语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iceland_20x20, 1039)
      GH_DocumentObject.Menu_AppendItem(gem.DropDown, "法罗语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.FaroeIslands_20x20, 1080)
      ' Shares no identifier with 瑞典语 even though both are Swedish-language entries;
      ' CultureClicked compares only the identifier, so switching between them is always treated
      ' as a change.
      GH_DocumentObject.Menu_AppendItem(gem.DropDown, "芬兰瑞典语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Finsk_20x20, 2077)

      GH_DocumentObject.Menu_AppendSeparator(gem.DropDown)
      ' 德语 and its regional variants are direct leaves rather than a nested group, unlike the
      ' French and Spanish entries, so they need no recursion to receive the MouseDown handler.
      GH_DocumentObject.Menu_AppendItem(gem.DropDown, "德语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Germany_20x20, 1031)

      GH_DocumentObject.Menu_AppendItem(gem.DropDown, "奥地利德语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Austria_20x20, 3079)
      GH_DocumentObject.Menu_AppendItem(gem.DropDown, "瑞士德语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 2055)
      GH_DocumentObject.Menu_AppendItem(gem.DropDown, "卢森堡德语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 4103)
      GH_DocumentObject.Menu_AppendItem(gem.DropDown, "卢森堡语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 1134)
      GH_DocumentObject.Menu_AppendItem(gem.DropDown, "列支敦士登德语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lichtenstein_20x20, 5127)
      GH_DocumentObject.Menu_AppendItem(gem.DropDown, "阿尔萨斯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Alsace_20x20, 1156)
      GH_DocumentObject.Menu_AppendSeparator(gem.DropDown)

      ' Dutch-variety leaves follow the last separator; 南非荷语 here uses the same identifier that
      ' the geographic picker lists under 非洲.
      GH_DocumentObject.Menu_AppendItem(gem.DropDown, "荷兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Netherlands_20x20, 1043)
      GH_DocumentObject.Menu_AppendItem(gem.DropDown, "西弗里西语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Fryslan_20x20, 1122)
      GH_DocumentObject.Menu_AppendItem(gem.DropDown, "比利时荷语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belgium_20x20, 2067)
      GH_DocumentObject.Menu_AppendItem(gem.DropDown, "南非荷语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1078)

      'Set cultures for greek
      GH_DocumentObject.Menu_AppendItem(grk.DropDown, "希腊语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Greece_20x20, 1032)

      'Set cultures for Baltic languages
      GH_DocumentObject.Menu_AppendItem(bre.DropDown, "拉脱维亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Latvia_20x20, 1062)
      ' Both Baltic leaves sit directly under their header, so they are reached at the first level
      ' of recursion.
      GH_DocumentObject.Menu_AppendItem(bre.DropDown, "立陶宛语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lithuania_20x20, 1063)

      'Set cultures for Slavic languages
      GH_DocumentObject.Menu_AppendItem(sla.DropDown, "俄语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Russia_20x20, 1049)
      ' All Slavic entries are direct leaves of sla; the two Sorbian ones at the end share a flag
      ' and differ only by identifier.
      GH_DocumentObject.Menu_AppendItem(sla.DropDown, "捷克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Czech_20x20, 1029)
      GH_DocumentObject.Menu_AppendItem(sla.DropDown, "斯洛伐克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Slovakia_20x20, 1051)
      GH_DocumentObject.Menu_AppendItem(sla.DropDown, "波兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Poland_20x20, 1045)
      GH_DocumentObject.Menu_AppendItem(sla.DropDown, "乌克兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ukraine_20x20, 1058)
      GH_DocumentObject.Menu_AppendItem(sla.DropDown, "白俄罗斯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belarus_20x20, 1059)
      GH_DocumentObject.Menu_AppendItem(sla.DropDown, "保加利亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bulgaria_20x20, 1026)
      GH_DocumentObject.Menu_AppendItem(sla.DropDown, "克罗地亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Croatia_20x20, 1050)
      GH_DocumentObject.Menu_AppendItem(sla.DropDown, "塞尔维亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Serbia_20x20, 2074)
      GH_DocumentObject.Menu_AppendItem(sla.DropDown, "波斯尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bosnia_20x20, 5146)
      GH_DocumentObject.Menu_AppendItem(sla.DropDown, "黑山语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.MonteNegro_20x20, 6170)
      GH_DocumentObject.Menu_AppendItem(sla.DropDown, "马其顿语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Macedonia_20x20, 1071)
      GH_DocumentObject.Menu_AppendItem(sla.DropDown, "斯洛文尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Slovenia_20x20, 1060)
      GH_DocumentObject.Menu_AppendItem(sla.DropDown, "下索布语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sorbia_20x20, 2094)
      GH_DocumentObject.Menu_AppendItem(sla.DropDown, "上索布语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sorbia_20x20, 1070)

      'Set cultures for fin-ugric languages
      GH_DocumentObject.Menu_AppendItem(fin.DropDown, "匈牙利语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Hungary_20x20, 1038)
      ' The fin drop-down puts 匈牙利语 alone above a separator and the remaining entries below it.
      GH_DocumentObject.Menu_AppendSeparator(fin.DropDown)
      GH_DocumentObject.Menu_AppendItem(fin.DropDown, "爱沙尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Estonia_20x20, 1061)
      GH_DocumentObject.Menu_AppendItem(fin.DropDown, "芬兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Finland_20x20, 1035)
      ' Four Sami variants share one flag image; only their identifiers distinguish what gets
      ' stored.
      GH_DocumentObject.Menu_AppendItem(fin.DropDown, "萨米语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 7227)
      GH_DocumentObject.Menu_AppendItem(fin.DropDown, "吕勒萨米语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 5179)
      GH_DocumentObject.Menu_AppendItem(fin.DropDown, "伊纳里萨米语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 9275)
      GH_DocumentObject.Menu_AppendItem(fin.DropDown, "斯科尔特萨米语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 8251)

      'Set cultures for basque
      GH_DocumentObject.Menu_AppendItem(bas.DropDown, "巴斯克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Basque_20x20, 1069)

      'Set cultures for albanian and afro-asiatic languages
      GH_DocumentObject.Menu_AppendItem(alb.DropDown, "阿尔巴尼亚语族", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Albanian_20x20, 1052)
      GH_DocumentObject.Menu_AppendItem(ana.DropDown, "阿尔巴尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nigeria_20x20, 1128)
      GH_DocumentObject.Menu_AppendItem(ana.DropDown, "塔马齐格特语(柏柏尔人)", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tamazight_20x20, 2143)

      'Set cultures for semitic languages
      GH_DocumentObject.Menu_AppendItem(sem.DropDown, "阿拉伯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SaudiArabia_20x20, 1025)
      ' A nested group of fifteen regional leaves, placed after the plain 阿拉伯语 entry and before a
      ' separator; recursion reaches it like the other nested groups.
      Dim ara_alg As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(sem.DropDown, "阿拉伯语组")
      GH_DocumentObject.Menu_AppendItem(ara_alg.DropDown, "阿尔及利亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Algeria_20x20, 5121)
      GH_DocumentObject.Menu_AppendItem(ara_alg.DropDown, "巴哈尼", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bahrain_20x20, 15361)
      GH_DocumentObject.Menu_AppendItem(ara_alg.DropDown, "埃及", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Egypt_20x20, 3073)
      GH_DocumentObject.Menu_AppendItem(ara_alg.DropDown, "阿联酋", AddressOf CultureClicked, My.Resources.Res_CultureFlags.UnitedArabEmirates_20x20, 14337)
      GH_DocumentObject.Menu_AppendItem(ara_alg.DropDown, "伊拉克", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iraq_20x20, 2049)
      GH_DocumentObject.Menu_AppendItem(ara_alg.DropDown, "约旦", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Jordan_20x20, 11265)
      GH_DocumentObject.Menu_AppendItem(ara_alg.DropDown, "科威特", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kuwait_20x20, 13313)
      GH_DocumentObject.Menu_AppendItem(ara_alg.DropDown, "黎巴嫩", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lebanon_20x20, 12289)
      GH_DocumentObject.Menu_AppendItem(ara_alg.DropDown, "利比亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Libya_20x20, 4097)
      GH_DocumentObject.Menu_AppendItem(ara_alg.DropDown, "摩洛哥", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Marocco_20x20, 6145)
      GH_DocumentObject.Menu_AppendItem(ara_alg.DropDown, "阿曼", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Oman_20x20, 8193)
      GH_DocumentObject.Menu_AppendItem(ara_alg.DropDown, "卡塔尔", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Qatar_20x20, 16385)
      GH_DocumentObject.Menu_AppendItem(ara_alg.DropDown, "叙利亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Syria_20x20, 10241)
      GH_DocumentObject.Menu_AppendItem(ara_alg.DropDown, "突尼斯", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tunisia_20x20, 7169)
      GH_DocumentObject.Menu_AppendItem(ara_alg.DropDown, "也门", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Yemen_20x20, 9217)
      GH_DocumentObject.Menu_AppendSeparator(sem.DropDown)
      ' Entries after the separator sit directly in the sem drop-down, outside the nested regional
      ' group.
      GH_DocumentObject.Menu_AppendItem(sem.DropDown, "希伯来语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Israel_20x20, 1037)
      GH_DocumentObject.Menu_AppendItem(sem.DropDown, "马耳他语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Malta_20x20, 1082)
      GH_DocumentObject.Menu_AppendItem(sem.DropDown, "叙利亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Syria_20x20, 1114)
      GH_DocumentObject.Menu_AppendItem(sem.DropDown, "阿姆哈拉语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ethiopia_20x20, 1118)

      'Set cultures for nigerian-kordofian
      GH_DocumentObject.Menu_AppendItem(nir.DropDown, "茨瓦纳语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Setswana_20x20, 1074)
      ' The caption ends with a space; CultureClicked builds its undo label from item.Text, so
      ' that space becomes part of the label.
      GH_DocumentObject.Menu_AppendItem(nir.DropDown, "科萨语 ", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1076)
      GH_DocumentObject.Menu_AppendItem(nir.DropDown, "祖鲁语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1077)
      GH_DocumentObject.Menu_AppendItem(nir.DropDown, "斯瓦希里语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kenya_20x20, 1089)
      GH_DocumentObject.Menu_AppendItem(nir.DropDown, "约鲁巴语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nigeria_20x20, 1130)
      GH_DocumentObject.Menu_AppendItem(nir.DropDown, "塞索托语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sesotho_20x20, 1132)
      GH_DocumentObject.Menu_AppendItem(nir.DropDown, "伊博语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Igbo_20x20, 1136)
      GH_DocumentObject.Menu_AppendItem(nir.DropDown, "卢旺达语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Rwanda_20x20, 1159)
      GH_DocumentObject.Menu_AppendItem(nir.DropDown, "沃洛夫语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Senegal_20x20, 1160)

      'Set cultures for Altaic languages
      GH_DocumentObject.Menu_AppendItem(trk.DropDown, "土耳其语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Turkey_20x20, 1055)
      ' The trk entries are direct leaves; each commits only the identifier passed here, whatever
      ' flag it shows.
      GH_DocumentObject.Menu_AppendItem(trk.DropDown, "阿塞拜疆语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Azerbaijan_20x20, 1068)
      GH_DocumentObject.Menu_AppendItem(trk.DropDown, "哈萨克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kazakhstan_20x20, 1087)
      GH_DocumentObject.Menu_AppendItem(trk.DropDown, "柯尔克孜语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kyrgyzstan_20x20, 1088)
      GH_DocumentObject.Menu_AppendItem(trk.DropDown, "土库曼语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Turkmenistan_20x20, 1090)
      GH_DocumentObject.Menu_AppendItem(trk.DropDown, "乌孜别克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Uzbekistan_20x20, 1091)
      GH_DocumentObject.Menu_AppendItem(trk.DropDown, "鞑靼语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tatar_20x20, 1092)
      GH_DocumentObject.Menu_AppendItem(trk.DropDown, "巴什基尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bashkir_20x20, 1133)
      GH_DocumentObject.Menu_AppendItem(trk.DropDown, "维吾尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1152)
      ' Passes Nothing for the image, like the other flagless entries; the same identifier appears
      ' under 亚洲 in the geographic picker, also without an image.
      GH_DocumentObject.Menu_AppendItem(trk.DropDown, "雅库特语", AddressOf CultureClicked, Nothing, 1157)

      'Set cultures for Kaukasian languages
      GH_DocumentObject.Menu_AppendItem(cau.DropDown, "格鲁吉亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Georgia_20x20, 1079)

      'Set cultures for Mongolian languages
      GH_DocumentObject.Menu_AppendItem(mon.DropDown, "蒙古语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mongolia_20x20, 1104)
      ' Both Mongolian entries share one flag and differ only in identifier.
      GH_DocumentObject.Menu_AppendItem(mon.DropDown, "传统蒙古文", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mongolia_20x20, 2128)

      'Set Cultures for chinese languages
      GH_DocumentObject.Menu_AppendItem(chi.DropDown, "简体中文", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 2052)
      ' Leaves in chi are all direct children, so each receives CultureMouseDown without any
      ' nested group.
      GH_DocumentObject.Menu_AppendItem(chi.DropDown, "彝语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1144)

      GH_DocumentObject.Menu_AppendItem(chi.DropDown, "中华简中", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 4)
      GH_DocumentObject.Menu_AppendItem(chi.DropDown, "香港繁中", AddressOf CultureClicked, My.Resources.Res_CultureFlags.HongKong_20x20, 3076)
      GH_DocumentObject.Menu_AppendItem(chi.DropDown, "澳门繁中", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Macao_20x20, 5124)
      GH_DocumentObject.Menu_AppendItem(chi.DropDown, "台湾繁中", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Taiwan_20x20, 1028)
      GH_DocumentObject.Menu_AppendItem(chi.DropDown, "藏语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tibet_20x20, 1105)

      'Set cultures for japanese
      GH_DocumentObject.Menu_AppendItem(jpn.DropDown, "日语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Japan_20x20, 1041)

      'Set cultures for korean
      GH_DocumentObject.Menu_AppendItem(kor.DropDown, "韩语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Korea_20x20, 1042)

      'Set cultures for thai-language
      GH_DocumentObject.Menu_AppendItem(tai.DropDown, "泰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Thailand_20x20, 1054)
      GH_DocumentObject.Menu_AppendItem(chi.DropDown, "老挝语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1108)

      ' 越语支 and 高棉语 each hold a single leaf, so each header exists only to reach one culture.
      GH_DocumentObject.Menu_AppendItem(vie.DropDown, "越南语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Vietnam_20x20, 1066)
      GH_DocumentObject.Menu_AppendItem(kha.DropDown, "高棉语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Cambodia_20x20, 1107)

      'Set cultures for dravidian languages
      GH_DocumentObject.Menu_AppendItem(drv.DropDown, "泰米尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1097)
      ' Four Dravidian leaves all reuse the India flag; their identifiers are distinct.
      GH_DocumentObject.Menu_AppendItem(drv.DropDown, "泰卢固语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1098)
      GH_DocumentObject.Menu_AppendItem(drv.DropDown, "卡纳达语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1099)
      GH_DocumentObject.Menu_AppendItem(drv.DropDown, "马拉雅拉姆语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1100)

      'Set cultures for malay - polinesian
      GH_DocumentObject.Menu_AppendItem(mal.DropDown, "印尼语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Indonesia_20x20, 1057)
      ' The mal entries are direct leaves; 文莱 carries its own identifier separate from 马来语.
      GH_DocumentObject.Menu_AppendItem(mal.DropDown, "马来语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Malaysia_20x20, 1086)
      GH_DocumentObject.Menu_AppendItem(mal.DropDown, "文莱", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Brunei_20x20, 2110)
      GH_DocumentObject.Menu_AppendItem(mal.DropDown, "菲律宾语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Philippines_20x20, 1124)
      GH_DocumentObject.Menu_AppendItem(mal.DropDown, "毛利语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Maori_20x20, 1153)

      'Set cultures for eskimo languages
      GH_DocumentObject.Menu_AppendItem(eas.DropDown, "因纽特语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Inuktitut_20x20, 2141)
      ' Greenlandic is also listed under 北美洲 in the geographic picker with the same identifier.
      GH_DocumentObject.Menu_AppendItem(eas.DropDown, "格陵兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Greenland_20x20, 1135)

      'Set cultures for iroquoian
      GH_DocumentObject.Menu_AppendItem(iro.DropDown, "莫霍克语", AddressOf CultureClicked, Nothing, 1148)

      'Set cultures for maya
      GH_DocumentObject.Menu_AppendItem(mya.DropDown, "基切语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Guatemala_20x20, 1158)

      'Set cultures for quechua
      GH_DocumentObject.Menu_AppendItem(que.DropDown, "盖丘亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bolivia_20x20, 1131)

      'Set cultures for araucania
      GH_DocumentObject.Menu_AppendItem(ara.DropDown, "马普切语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mapudungun_20x20, 1146)

      ' Hooks are added only after every leaf exists, since AddMenuItemHandlers walks the tree
      ' once and items appended later would get no MouseDown handler. Starting from root limits
      ' MouseDown wiring to this picker's subtree.
      AddMenuItemHandlers(root)
      ' Walks from the whole context menu rather than from root, so every populated drop-down
      ' present at this point receives CultureClosing, including those from base items and the
      ' shortcut entries.
      AddMenuCloseHandlers(menu)
    End Sub
    ''' <summary>
    ''' Uses the same leaf format as the family picker, but groups entries by continent: 亚洲 is split
    ''' into three sub-regions and also has direct leaves, and 欧洲 is split into four. Most
    ''' identifiers repeat ones from the family tree; each picker creates its own item objects, so
    ''' handlers are attached to each copy separately.
    ''' </summary>
    Private Sub Menu_AddGeographicalPicker(ByVal menu As ToolStripDropDown)
      ' Reset again because this picker can be built on its own call path; a right-button press
      ' remembered from earlier cannot cancel this menu's closing.
      m_preventMenuClose = False
      ' Positioned through Menu_MoveItem by reference to the same caption as the family root, so
      ' both pickers are placed by the same rule.
      Dim root As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "按地理位置(&B)")
      GH_DocumentObject.Menu_MoveItem(root, False, {"设置文化(&S)"})

      ' Sub-region headers are appended to the asia and eu drop-downs before any leaves, so in 亚洲
      ' the three sub-region headers come first and the direct leaves appended later follow them.
      Dim af As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "非洲")
      Dim asia As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "亚洲")
      Dim indian As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(asia.DropDown, "南亚次大陆")
      Dim east As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(asia.DropDown, "中东")
      Dim far As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(asia.DropDown, "远东")
      ' 澳大利亚 is a continent header here; the entry of the same caption inside it is a separate
      ' leaf carrying an identifier.
      Dim aus As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "澳大利亚")
      Dim eu As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "欧洲")
      ' 欧洲 holds only these four sub-region headers, so its leaves are all reached through
      ' recursion from AddMenuItemHandlers(eu).
      Dim oe As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(eu.DropDown, "东欧")
      Dim no As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(eu.DropDown, "北欧")
      Dim so As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(eu.DropDown, "南欧")
      Dim we As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(eu.DropDown, "西欧")
      Dim na As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "北美洲")
      Dim sa As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(root.DropDown, "南美洲")

      'Set cultures for af
      GH_DocumentObject.Menu_AppendItem(af.DropDown, "南非荷语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1078)
      ' Like the other leaves in 非洲, it carries the same identifier as the matching entry in the
      ' family tree; picking either copy stores the same culture.
      GH_DocumentObject.Menu_AppendItem(af.DropDown, "科萨语 ", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1076)
      GH_DocumentObject.Menu_AppendItem(af.DropDown, "祖鲁语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1077)
      'Set cultures for african part of nord-africa
      GH_DocumentObject.Menu_AppendSeparator(af.DropDown)
      GH_DocumentObject.Menu_AppendItem(af.DropDown, "阿尔及利亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Algeria_20x20, 5121)
      GH_DocumentObject.Menu_AppendItem(af.DropDown, "埃及", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Egypt_20x20, 3073)
      GH_DocumentObject.Menu_AppendItem(af.DropDown, "利比亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Libya_20x20, 4097)
      GH_DocumentObject.Menu_AppendItem(af.DropDown, "摩洛哥", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Marocco_20x20, 6145)
      GH_DocumentObject.Menu_AppendItem(af.DropDown, "突尼斯", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tunisia_20x20, 7169)
      'Set cultures dialects of africa
      GH_DocumentObject.Menu_AppendSeparator(af.DropDown)
      ' The third block of 非洲 lists single-language entries; 津巴布韦 at its end carries the
      ' identifier that the family picker places under 英语组.
      GH_DocumentObject.Menu_AppendItem(af.DropDown, "阿姆哈拉语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ethiopia_20x20, 1118)
      GH_DocumentObject.Menu_AppendItem(af.DropDown, "阿尔巴尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nigeria_20x20, 1128)
      GH_DocumentObject.Menu_AppendItem(af.DropDown, "伊博语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Igbo_20x20, 1136)
      GH_DocumentObject.Menu_AppendItem(af.DropDown, "斯瓦希里语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kenya_20x20, 1089)
      GH_DocumentObject.Menu_AppendItem(af.DropDown, "卢旺达语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Rwanda_20x20, 1159)
      GH_DocumentObject.Menu_AppendItem(af.DropDown, "塞索托语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sesotho_20x20, 1132)
      GH_DocumentObject.Menu_AppendItem(af.DropDown, "茨瓦纳语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Setswana_20x20, 1074)
      GH_DocumentObject.Menu_AppendItem(af.DropDown, "塔马齐格特语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tamazight_20x20, 2143)
      GH_DocumentObject.Menu_AppendItem(af.DropDown, "沃洛夫语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Senegal_20x20, 1160)
      GH_DocumentObject.Menu_AppendItem(af.DropDown, "约鲁巴语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nigeria_20x20, 1130)
      GH_DocumentObject.Menu_AppendItem(af.DropDown, "津巴布韦", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Zimbabwe_20x20, 12297)

      'Set cultures for indo-aryan languages

      GH_DocumentObject.Menu_AppendItem(indian.DropDown, "孟加拉语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bangladesh_20x20, 2117)
      ' 南亚次大陆 is a sub-region of asia, so its leaves are reached by recursion from
      ' AddMenuItemHandlers(asia).
      GH_DocumentObject.Menu_AppendItem(indian.DropDown, "迪维西语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Maldives_20x20, 1125)
      GH_DocumentObject.Menu_AppendItem(indian.DropDown, "尼泊尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nepal_20x20, 1121)
      GH_DocumentObject.Menu_AppendItem(indian.DropDown, "乌尔都语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Pakistan_20x20, 1056)
      GH_DocumentObject.Menu_AppendItem(indian.DropDown, "僧伽罗语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SriLanka_20x20, 1115)
      ' The separator divides the sub-region into an upper block and a block whose entries all
      ' reuse the India flag with distinct identifiers.
      GH_DocumentObject.Menu_AppendSeparator(indian.DropDown)

      GH_DocumentObject.Menu_AppendItem(indian.DropDown, "古吉拉特语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1095)
      GH_DocumentObject.Menu_AppendItem(indian.DropDown, "印地语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1081)
      GH_DocumentObject.Menu_AppendItem(indian.DropDown, "卡纳达语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1099)
      GH_DocumentObject.Menu_AppendItem(indian.DropDown, "孔卡尼语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1111)
      GH_DocumentObject.Menu_AppendItem(indian.DropDown, "马拉雅拉姆语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1100)
      GH_DocumentObject.Menu_AppendItem(indian.DropDown, "马拉地语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1102)
      GH_DocumentObject.Menu_AppendItem(indian.DropDown, "奥里亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1096)
      GH_DocumentObject.Menu_AppendItem(indian.DropDown, "旁遮普语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1094)
      GH_DocumentObject.Menu_AppendItem(indian.DropDown, "梵语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1103)
      GH_DocumentObject.Menu_AppendItem(indian.DropDown, "泰米尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1097)
      GH_DocumentObject.Menu_AppendItem(indian.DropDown, "泰卢固语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1098)

      'Set cultures for middle east
      GH_DocumentObject.Menu_AppendItem(east.DropDown, "阿拉伯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SaudiArabia_20x20, 1025)
      ' 中东 mixes country-named and language-named leaves; each commits only its identifier, so the
      ' caption style has no effect on behaviour.
      GH_DocumentObject.Menu_AppendItem(east.DropDown, "巴哈尼", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bahrain_20x20, 15361)
      GH_DocumentObject.Menu_AppendItem(east.DropDown, "阿联酋", AddressOf CultureClicked, My.Resources.Res_CultureFlags.UnitedArabEmirates_20x20, 14337)
      GH_DocumentObject.Menu_AppendItem(east.DropDown, "希伯来语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Israel_20x20, 1037)
      GH_DocumentObject.Menu_AppendItem(east.DropDown, "伊拉克", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iraq_20x20, 2049)
      GH_DocumentObject.Menu_AppendItem(east.DropDown, "约旦", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Jordan_20x20, 11265)
      GH_DocumentObject.Menu_AppendItem(east.DropDown, "科威特", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kuwait_20x20, 13313)
      GH_DocumentObject.Menu_AppendItem(east.DropDown, "黎巴嫩", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lebanon_20x20, 12289)
      GH_DocumentObject.Menu_AppendItem(east.DropDown, "阿曼", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Oman_20x20, 8193)
      GH_DocumentObject.Menu_AppendItem(east.DropDown, "波斯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iran_20x20, 1065)
      GH_DocumentObject.Menu_AppendItem(east.DropDown, "卡塔尔", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Qatar_20x20, 16385)
      GH_DocumentObject.Menu_AppendItem(east.DropDown, "叙利亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Syria_20x20, 1114)
      GH_DocumentObject.Menu_AppendItem(east.DropDown, "叙利亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Syria_20x20, 10241)
      GH_DocumentObject.Menu_AppendItem(east.DropDown, "土耳其语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Turkey_20x20, 1055)
      GH_DocumentObject.Menu_AppendItem(east.DropDown, "也门", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Yemen_20x20, 9217)

      'Set cultures for far east
      GH_DocumentObject.Menu_AppendItem(far.DropDown, "简体中文", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 2052)
      ' 远东 leaves are direct children of the far drop-down; their identifiers match the same
      ' entries in the family tree.
      GH_DocumentObject.Menu_AppendItem(far.DropDown, "老挝语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1108)
      GH_DocumentObject.Menu_AppendItem(far.DropDown, "维吾尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1152)
      GH_DocumentObject.Menu_AppendItem(far.DropDown, "彝语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1144)

      GH_DocumentObject.Menu_AppendItem(far.DropDown, "中华简中", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 4)
      GH_DocumentObject.Menu_AppendItem(far.DropDown, "香港繁中", AddressOf CultureClicked, My.Resources.Res_CultureFlags.HongKong_20x20, 3076)
      GH_DocumentObject.Menu_AppendItem(far.DropDown, "澳门繁中", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Macao_20x20, 5124)
      GH_DocumentObject.Menu_AppendItem(far.DropDown, "台湾繁中", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Taiwan_20x20, 1028)
      GH_DocumentObject.Menu_AppendItem(far.DropDown, "藏语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tibet_20x20, 1105)
      ' The separator splits 远东 into a block with the China-group entries and a block with the
      ' remaining entries.
      GH_DocumentObject.Menu_AppendSeparator(far.DropDown)

      GH_DocumentObject.Menu_AppendItem(far.DropDown, "文莱", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Brunei_20x20, 2110)
      GH_DocumentObject.Menu_AppendItem(far.DropDown, "菲律宾语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Philippines_20x20, 1124)
      GH_DocumentObject.Menu_AppendItem(far.DropDown, "印尼语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Indonesia_20x20, 1057)
      GH_DocumentObject.Menu_AppendItem(far.DropDown, "日语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Japan_20x20, 1041)
      GH_DocumentObject.Menu_AppendItem(far.DropDown, "高棉语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Cambodia_20x20, 1107)
      GH_DocumentObject.Menu_AppendItem(far.DropDown, "韩语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Korea_20x20, 1042)
      GH_DocumentObject.Menu_AppendItem(far.DropDown, "马来语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Malaysia_20x20, 1086)
      GH_DocumentObject.Menu_AppendItem(far.DropDown, "蒙古语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mongolia_20x20, 1104)
      GH_DocumentObject.Menu_AppendItem(far.DropDown, "传统蒙古文", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mongolia_20x20, 2128)
      GH_DocumentObject.Menu_AppendItem(far.DropDown, "新加坡", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Singapore_20x20, 18441)
      GH_DocumentObject.Menu_AppendItem(far.DropDown, "泰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Thailand_20x20, 1054)
      GH_DocumentObject.Menu_AppendItem(far.DropDown, "越南语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Vietnam_20x20, 1066)

      'Set cultures for eurasia
      GH_DocumentObject.Menu_AppendItem(asia.DropDown, "亚美尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Armenia_20x20, 1067)
      ' These direct leaves of asia come after the three sub-region headers;
      ' AddMenuItemHandlers(asia) gives them MouseDown directly and recurses only into the
      ' sub-regions.
      GH_DocumentObject.Menu_AppendItem(asia.DropDown, "阿塞拜疆语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Azerbaijan_20x20, 1068)
      GH_DocumentObject.Menu_AppendItem(asia.DropDown, "巴什基尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bashkir_20x20, 1133)
      GH_DocumentObject.Menu_AppendItem(asia.DropDown, "达利语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Afganistan_20x20, 1164)
      GH_DocumentObject.Menu_AppendItem(asia.DropDown, "格鲁吉亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Georgia_20x20, 1079)
      GH_DocumentObject.Menu_AppendItem(asia.DropDown, "哈萨克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kazakhstan_20x20, 1087)
      GH_DocumentObject.Menu_AppendItem(asia.DropDown, "柯尔克孜语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kyrgyzstan_20x20, 1088)
      GH_DocumentObject.Menu_AppendItem(asia.DropDown, "普什图语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Afganistan_20x20, 1123)
      GH_DocumentObject.Menu_AppendItem(asia.DropDown, "塔吉克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tajikistan_20x20, 1064)
      GH_DocumentObject.Menu_AppendItem(asia.DropDown, "鞑靼语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tatar_20x20, 1092)
      GH_DocumentObject.Menu_AppendItem(asia.DropDown, "土库曼语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Turkmenistan_20x20, 1090)
      GH_DocumentObject.Menu_AppendItem(asia.DropDown, "乌孜别克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Uzbekistan_20x20, 1091)
      ' Another flagless entry; CultureClicked treats it exactly like the others because only Tag
      ' matters.
      GH_DocumentObject.Menu_AppendItem(asia.DropDown, "雅库特语", AddressOf CultureClicked, Nothing, 1157)

      'Set cultures for australian region
      GH_DocumentObject.Menu_AppendItem(aus.DropDown, "澳大利亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Australia_20x20, 3081)
      ' The aus drop-down holds three direct leaves, reached by AddMenuItemHandlers(aus) without
      ' further recursion.
      GH_DocumentObject.Menu_AppendItem(aus.DropDown, "新西兰", AddressOf CultureClicked, My.Resources.Res_CultureFlags.NewZealand_20x20, 5129)
      GH_DocumentObject.Menu_AppendItem(aus.DropDown, "毛利语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Maori_20x20, 1153)

      'Set cultures for east-europeen
      GH_DocumentObject.Menu_AppendItem(oe.DropDown, "阿尔巴尼亚语族", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Albanian_20x20, 1052)
      ' East-European leaves are direct children of oe; identifiers match their counterparts under
      ' the Slavic and Baltic families.
      GH_DocumentObject.Menu_AppendItem(oe.DropDown, "白俄罗斯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belarus_20x20, 1059)
      GH_DocumentObject.Menu_AppendItem(oe.DropDown, "保加利亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bulgaria_20x20, 1026)
      GH_DocumentObject.Menu_AppendItem(oe.DropDown, "波斯尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bosnia_20x20, 5146)
      GH_DocumentObject.Menu_AppendItem(oe.DropDown, "捷克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Czech_20x20, 1029)
      GH_DocumentObject.Menu_AppendItem(oe.DropDown, "克罗地亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Croatia_20x20, 1050)
      GH_DocumentObject.Menu_AppendItem(no.DropDown, "爱沙尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Estonia_20x20, 1061)
      GH_DocumentObject.Menu_AppendItem(oe.DropDown, "匈牙利语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Hungary_20x20, 1038)
      GH_DocumentObject.Menu_AppendItem(oe.DropDown, "立陶宛语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lithuania_20x20, 1063)
      GH_DocumentObject.Menu_AppendItem(oe.DropDown, "拉脱维亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Latvia_20x20, 1062)
      GH_DocumentObject.Menu_AppendItem(oe.DropDown, "马其顿语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Macedonia_20x20, 1071)
      GH_DocumentObject.Menu_AppendItem(oe.DropDown, "黑山语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.MonteNegro_20x20, 6170)
      GH_DocumentObject.Menu_AppendItem(oe.DropDown, "波兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Poland_20x20, 1045)
      GH_DocumentObject.Menu_AppendItem(oe.DropDown, "罗马尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Romania_20x20, 1048)
      GH_DocumentObject.Menu_AppendItem(oe.DropDown, "俄语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Russia_20x20, 1049)
      GH_DocumentObject.Menu_AppendItem(oe.DropDown, "塞尔维亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Serbia_20x20, 2074)
      GH_DocumentObject.Menu_AppendItem(oe.DropDown, "斯洛伐克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Slovakia_20x20, 1051)
      GH_DocumentObject.Menu_AppendItem(oe.DropDown, "斯洛文尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Slovenia_20x20, 1060)
      GH_DocumentObject.Menu_AppendItem(oe.DropDown, "下索布语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sorbia_20x20, 2094)
      GH_DocumentObject.Menu_AppendItem(oe.DropDown, "上索布语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sorbia_20x20, 1070)
      GH_DocumentObject.Menu_AppendItem(oe.DropDown, "乌克兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ukraine_20x20, 1058)

      'Set cultures for north-europeen
      GH_DocumentObject.Menu_AppendItem(no.DropDown, "丹麦语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Denmark_20x20, 1030)
      ' North-European leaves follow in the no drop-down; identifiers match their counterparts in
      ' the family tree.
      GH_DocumentObject.Menu_AppendItem(no.DropDown, "芬兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Finland_20x20, 1035)
      GH_DocumentObject.Menu_AppendItem(no.DropDown, "芬兰瑞典语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Finsk_20x20, 2077)
      GH_DocumentObject.Menu_AppendItem(no.DropDown, "法罗语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.FaroeIslands_20x20, 1080)
      GH_DocumentObject.Menu_AppendItem(no.DropDown, "冰岛语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iceland_20x20, 1039)
      GH_DocumentObject.Menu_AppendItem(no.DropDown, "挪威语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Norway_20x20, 1044)
      GH_DocumentObject.Menu_AppendItem(no.DropDown, "尼诺斯克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Norway_20x20, 2068)
      GH_DocumentObject.Menu_AppendItem(no.DropDown, "瑞典语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sweden_20x20, 1053)
      ' The separator places the four Sami variants below the other northern languages, in the
      ' same order as in the family tree.
      GH_DocumentObject.Menu_AppendSeparator(no.DropDown)
      GH_DocumentObject.Menu_AppendItem(no.DropDown, "萨米语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 7227)
      GH_DocumentObject.Menu_AppendItem(no.DropDown, "吕勒萨米语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 5179)
      GH_DocumentObject.Menu_AppendItem(no.DropDown, "伊纳里萨米语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 9275)
      GH_DocumentObject.Menu_AppendItem(no.DropDown, "斯科尔特萨米语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 8251)

      'Set cultures for south-europeen
      GH_DocumentObject.Menu_AppendItem(so.DropDown, "巴斯克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Basque_20x20, 1069)
      ' South-European entries are direct leaves of so; 罗曼什语 and 瑞士意语 both reuse the Switzerland
      ' flag with different identifiers.
      GH_DocumentObject.Menu_AppendItem(so.DropDown, "加泰罗尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Catalonia_20x20, 1027)
      GH_DocumentObject.Menu_AppendItem(so.DropDown, "科西嘉语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Corsica_20x20, 1155)
      GH_DocumentObject.Menu_AppendItem(so.DropDown, "希腊语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Greece_20x20, 1032)
      GH_DocumentObject.Menu_AppendItem(so.DropDown, "意大利语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Italy_20x20, 1040)
      GH_DocumentObject.Menu_AppendItem(so.DropDown, "葡萄牙语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Portugal_20x20, 2070)
      GH_DocumentObject.Menu_AppendItem(so.DropDown, "罗曼什语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 1047)
      GH_DocumentObject.Menu_AppendItem(so.DropDown, "西班牙语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Spain_20x20, 3082)
      GH_DocumentObject.Menu_AppendItem(so.DropDown, "瑞士意语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 2064)

      'Set cultures for westeuro
      GH_DocumentObject.Menu_AppendItem(we.DropDown, "奥地利德语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Austria_20x20, 3079)
      GH_DocumentObject.Menu_AppendItem(we.DropDown, "比利时荷语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belgium_20x20, 2067)
      GH_DocumentObject.Menu_AppendItem(we.DropDown, "布列塔尼语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Breton_20x20, 1150)
      ' The caption here differs from the family picker's 英格兰语, but the identifier is the same, so
      ' both store the same culture; only the undo label text differs.
      GH_DocumentObject.Menu_AppendItem(we.DropDown, "不列颠", AddressOf CultureClicked, My.Resources.Res_CultureFlags.UK_20x20, 2057)
      GH_DocumentObject.Menu_AppendItem(we.DropDown, "荷兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Netherlands_20x20, 1043)
      GH_DocumentObject.Menu_AppendItem(we.DropDown, "西弗里西语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Fryslan_20x20, 1122)
      GH_DocumentObject.Menu_AppendItem(we.DropDown, "盖尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.IrishGaelic_20x20, 2108)
      GH_DocumentObject.Menu_AppendItem(we.DropDown, "德语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Germany_20x20, 1031)
      GH_DocumentObject.Menu_AppendItem(we.DropDown, "爱尔兰", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ireland_20x20, 6153)
      GH_DocumentObject.Menu_AppendItem(we.DropDown, "列支敦士登德语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lichtenstein_20x20, 5127)
      GH_DocumentObject.Menu_AppendItem(we.DropDown, "卢森堡语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 1134)
      GH_DocumentObject.Menu_AppendItem(we.DropDown, "卢森堡德语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 4103)
      GH_DocumentObject.Menu_AppendItem(we.DropDown, "瑞士德语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 2055)
      GH_DocumentObject.Menu_AppendItem(we.DropDown, "威尔士语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Welsh_20x20, 1106)

      ' The separator splits 西欧 into a block of mostly Germanic entries and a block of mostly
      ' Romance ones.
      GH_DocumentObject.Menu_AppendSeparator(we.DropDown)
      GH_DocumentObject.Menu_AppendItem(we.DropDown, "阿尔萨斯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Alsace_20x20, 1156)
      GH_DocumentObject.Menu_AppendItem(we.DropDown, "比利时", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belgium_20x20, 2060)
      GH_DocumentObject.Menu_AppendItem(we.DropDown, "法语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.France_20x20, 1036)
      GH_DocumentObject.Menu_AppendItem(we.DropDown, "加利西亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Galicean_20x20, 1110)
      GH_DocumentObject.Menu_AppendItem(we.DropDown, "卢森堡", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 5132)
      GH_DocumentObject.Menu_AppendItem(we.DropDown, "马耳他语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Malta_20x20, 1082)
      GH_DocumentObject.Menu_AppendItem(we.DropDown, "摩纳哥", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Monaco_20x20, 6156)
      GH_DocumentObject.Menu_AppendItem(we.DropDown, "奥克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.France_20x20, 1154)
      GH_DocumentObject.Menu_AppendItem(we.DropDown, "瑞士", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 4108)

      'Set cultures for Americas
      GH_DocumentObject.Menu_AppendItem(na.DropDown, "美利坚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.USA_20x20, 1033)
      ' The two 加拿大 entries share caption and flag and differ only in identifier (4105 and 3084),
      ' so they store different cultures while CultureClicked gives both the same undo label.
      GH_DocumentObject.Menu_AppendItem(na.DropDown, "加拿大", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Canada_20x20, 4105)
      GH_DocumentObject.Menu_AppendItem(na.DropDown, "加拿大", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Canada_20x20, 3084)
      GH_DocumentObject.Menu_AppendItem(na.DropDown, "因纽特语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Inuktitut_20x20, 2141)
      GH_DocumentObject.Menu_AppendItem(na.DropDown, "莫霍克语", AddressOf CultureClicked, Nothing, 1148)
      ' The separator splits 北美洲 into the USA and Canada block and the Central American and
      ' Caribbean block.
      GH_DocumentObject.Menu_AppendSeparator(na.DropDown)
      GH_DocumentObject.Menu_AppendItem(na.DropDown, "伯利兹", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belize_20x20, 10249)
      ' Passes Nothing as the image, matching the flagless entry of the same identifier under 英语组.
      GH_DocumentObject.Menu_AppendItem(na.DropDown, "加勒比地区", AddressOf CultureClicked, Nothing, 9225)
      GH_DocumentObject.Menu_AppendItem(na.DropDown, "哥斯达黎加", AddressOf CultureClicked, My.Resources.Res_CultureFlags.costaRica_20x20, 5130)
      GH_DocumentObject.Menu_AppendItem(na.DropDown, "多米尼加", AddressOf CultureClicked, My.Resources.Res_CultureFlags.DominicanRepublic_20x20, 7178)
      GH_DocumentObject.Menu_AppendItem(na.DropDown, "格陵兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Greenland_20x20, 1135)
      GH_DocumentObject.Menu_AppendItem(na.DropDown, "危地马拉", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Guatemala_20x20, 4106)
      GH_DocumentObject.Menu_AppendItem(na.DropDown, "洪都拉斯", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Honduras_20x20, 18442)
      GH_DocumentObject.Menu_AppendItem(na.DropDown, "牙买加", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Jamaica_20x20, 8201)
      GH_DocumentObject.Menu_AppendItem(na.DropDown, "基切语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Guatemala_20x20, 1158)
      GH_DocumentObject.Menu_AppendItem(na.DropDown, "墨西哥", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mexico_20x20, 2058)
      GH_DocumentObject.Menu_AppendItem(na.DropDown, "尼加拉瓜", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nicaragua_20x20, 19466)
      GH_DocumentObject.Menu_AppendItem(na.DropDown, "巴拿马", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Panama_20x20, 6154)
      GH_DocumentObject.Menu_AppendItem(na.DropDown, "波多黎各", AddressOf CultureClicked, My.Resources.Res_CultureFlags.PuertoRico_20x20, 20490)
      GH_DocumentObject.Menu_AppendItem(na.DropDown, "萨尔瓦多", AddressOf CultureClicked, My.Resources.Res_CultureFlags.ElSalvador_20x20, 17418)
      ' South-American leaves go directly into sa, so AddMenuItemHandlers(sa) reaches them at its
      ' first level.
      GH_DocumentObject.Menu_AppendItem(sa.DropDown, "阿根廷", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Argentina_20x20, 11274)
      GH_DocumentObject.Menu_AppendItem(sa.DropDown, "玻利维亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bolivia_20x20, 16394)
      GH_DocumentObject.Menu_AppendItem(sa.DropDown, "巴西葡语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Brazil_20x20, 1046)
      GH_DocumentObject.Menu_AppendItem(sa.DropDown, "智利", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Chile_20x20, 13322)
      GH_DocumentObject.Menu_AppendItem(sa.DropDown, "哥伦比亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Colombia_20x20, 9226)
      GH_DocumentObject.Menu_AppendItem(sa.DropDown, "厄瓜多尔", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ecuador_20x20, 12298)
      GH_DocumentObject.Menu_AppendItem(sa.DropDown, "马普切语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mapudungun_20x20, 1146)
      GH_DocumentObject.Menu_AppendItem(sa.DropDown, "巴拉圭", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Paraguay_20x20, 15370)
      GH_DocumentObject.Menu_AppendItem(sa.DropDown, "秘鲁", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Peru_20x20, 10250)
      GH_DocumentObject.Menu_AppendItem(sa.DropDown, "盖丘亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bolivia_20x20, 1131)
      GH_DocumentObject.Menu_AppendItem(sa.DropDown, "多巴哥岛", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Trinidad_20x20, 11273)
      GH_DocumentObject.Menu_AppendItem(sa.DropDown, "乌拉圭", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Uruguay_20x20, 14346)
      GH_DocumentObject.Menu_AppendItem(sa.DropDown, "委内瑞拉", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Venezuela_20x20, 8202)

      ' Walks the whole menu again, now reaching the geographic drop-downs as well, which is why
      ' family-picker drop-downs end up with two CultureClosing handlers.
      AddMenuCloseHandlers(menu)
      ' MouseDown wiring is done per continent header because this picker's root is not passed;
      ' AddMenuItemHandlers(asia) recurses into the three sub-regions and also reaches the direct
      ' leaves of 亚洲.
      AddMenuItemHandlers(asia)
      AddMenuItemHandlers(af)
      AddMenuItemHandlers(eu)
      AddMenuItemHandlers(aus)
      AddMenuItemHandlers(na)
      AddMenuItemHandlers(sa)
    End Sub

    ''' <summary>
    ''' Commits the culture identified by the clicked leaf's Tag. Example: clicking 德语, whose Tag is
    ''' 1031, while the parameter holds one GH_Culture with LCID 1031 returns at the guard; with any
    ''' other single culture, or several, it records 设置德语 as the undo label, replaces the data with
    ''' that one culture and expires the solution.
    ''' </summary>
    Private Sub CultureClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' Handlers are wired only to menu items in the pickers, but TryCast keeps any other sender
      ' from reaching the Tag access.
      Dim item As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
      If item IsNot Nothing Then
        ' Every exception inside is caught and ignored, so a failed cast or an identifier the
        ' runtime rejects ends the click with no visible change.
        Try
          ' DirectCast needs a boxed Integer in Tag; any other type raises an exception here,
          ' before any state changes.
          Dim lcid As Integer = DirectCast(item.Tag, Integer)
          ' Same guard as the shortcuts: only a single stored value is compared, and an item or
          ' Value of Nothing falls through to replacement.
          If PersistentDataCount = 1 Then
            Dim culture As GH_Culture = PersistentData.FirstItem(False)
            If culture IsNot Nothing AndAlso culture.Value IsNot Nothing AndAlso culture.Value.LCID = lcid Then Return
          End If

          ' The CultureInfo is built before the undo record and Clear, so an identifier the
          ' runtime rejects throws here and leaves both undo history and persistent data
          ' untouched.
          Dim item_culture As New CultureInfo(lcid)
          ' The label combines 设置 with the menu caption, so captions shared by different
          ' identifiers give identical undo labels.
          RecordPersistentDataEvent(String.Format("设置{0}", item.Text))
          ' Clear then Append leaves exactly one culture, whatever count was stored before.
          PersistentData.Clear()
          PersistentData.Append(New GH_Culture(item_culture))
          ' Expiring last means the solution is requested only after the new value is in place.
          ExpireSolution(True)
        Catch ex As Exception
        End Try
      End If
    End Sub
    ''' <summary>
    ''' Attached only to picker leaves by AddMenuItemHandlers. A right-button press sets the flag
    ''' and any other button clears it, so the flag reflects the most recent press on a culture
    ''' leaf.
    ''' </summary>
    Private Sub CultureMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
      If e.Button = MouseButtons.Right Then
        m_preventMenuClose = True
      Else
        m_preventMenuClose = False
      End If
    End Sub
    ''' <summary>
    ''' Cancels a close only when its reason is ItemClicked and the flag is set; closes for other
    ''' reasons, such as keyboard or clicks outside the menu, go ahead. The flag is not cleared
    ''' here, so it stays set until the next press on a culture leaf. Example: a right press on a
    ''' leaf sets the flag, and an item-click close of the drop-down is then cancelled; a later left
    ''' press clears it and the next item click closes normally.
    ''' </summary>
    Private Sub CultureClosing(ByVal sender As Object, ByVal e As ToolStripDropDownClosingEventArgs)
      Select Case e.CloseReason
        Case ToolStripDropDownCloseReason.ItemClicked
          If m_preventMenuClose Then e.Cancel = True
        Case Else
      End Select
    End Sub
    ''' <summary>
    ''' Recursive walk that attaches CultureClosing to every drop-down that has items, starting from
    ''' the one passed in; empty drop-downs are neither hooked nor descended into.
    ''' </summary>
    Private Sub AddMenuCloseHandlers(ByVal dropdown As ToolStripDropDown)
      ' AddHandler does not check for an existing subscription, so calling this twice on the same
      ' drop-down attaches the handler twice.
      If dropdown.Items.Count > 0 Then AddHandler dropdown.Closing, AddressOf CultureClosing
      For Each item As ToolStripItem In dropdown.Items
        Dim oitem As ToolStripMenuItem = TryCast(item, ToolStripMenuItem)
        ' Only menu items whose drop-down has entries are descended into; separators and other
        ' item types fail the TryCast and are skipped.
        If oitem IsNot Nothing AndAlso oitem.DropDown.Items.Count > 0 Then
          AddMenuCloseHandlers(oitem.DropDown)
        End If
      Next
    End Sub
    ''' <summary>
    ''' Depth-first walk below a header: a child menu item with an empty drop-down is treated as a
    ''' leaf and gets CultureMouseDown, and one with entries is recursed into, so nested groups at
    ''' any depth are covered. The header passed in never gets the handler itself.
    ''' </summary>
    Private Sub AddMenuItemHandlers(ByVal item As ToolStripMenuItem)
      Dim children As ToolStripItemCollection = item.DropDown.Items
      For Each child As ToolStripItem In children
        Dim ichild As ToolStripMenuItem = TryCast(child, ToolStripMenuItem)
        If ichild IsNot Nothing Then
          ' The leaf test is based on child count alone, so a header left with no children would
          ' be treated as a leaf and given the MouseDown handler.
          If ichild.DropDown.Items.Count = 0 Then
            AddHandler ichild.MouseDown, AddressOf CultureMouseDown
          Else
            AddMenuItemHandlers(ichild)
          End If
        End If
      Next
    End Sub

    ''' <summary>
    ''' Shared by CultureMouseDown, which writes it, and CultureClosing, which reads it; set to
    ''' False by the constructor and at the start of each picker build. It belongs to the parameter
    ''' instance, so all drop-downs of one context menu share a single flag.
    ''' </summary>
    Dim m_preventMenuClose As Boolean

  End Class
End Namespace
