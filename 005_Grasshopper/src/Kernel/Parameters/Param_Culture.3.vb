' Defines a persistent Grasshopper parameter that stores culture values as GH_Culture items, which
' users set only through its context menu. There are three ways to set a value: fixed Invariant
' and Default items, a text box parsed by GH_Convert.ToCulture, and two large cascading pickers
' that list cultures by language family and by geography. A successful selection replaces
' PersistentData with one GH_Culture and expires the solution. The three click routes first skip
' all work when exactly one stored culture already has the chosen LCID. Both pickers share the
' m_preventMenuClose flag: leaf MouseDown handlers write it and dropdown Closing handlers read it,
' so a right-pressed leaf keeps the menu open after its click.
Imports System.Drawing
Imports System.Globalization
Imports System.Windows.Forms
Imports Grasshopper.GUI

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' GH_PersistentParam(Of GH_Culture) supplies the PersistentData store and the menu helpers used
  ''' throughout. This class adds conversion from CultureInfo and the culture-specific menu entries.
  ''' </summary>
  Public Class Param_Culture
    Inherits GH_PersistentParam(Of Types.GH_Culture)

    ''' <summary>
    ''' Passes the display name, nickname, description, category and subcategory strings to the base
    ''' class. The nickname and TypeName both use "Culture".
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("地区", "Culture", "包含一组区域性语言文化的集合", "参数", "初始"))
    End Sub

    ''' <summary>
    ''' Gives the base class a blank GH_Culture whenever it needs a fresh instance of the stored
    ''' type.
    ''' </summary>
    Protected Overrides Function InstantiateT() As Types.GH_Culture
      Return New Types.GH_Culture
    End Function

    ''' <summary>
    ''' Only a raw System.Globalization.CultureInfo is converted here, by wrapping it in a new
    ''' GH_Culture. Any other object gives Nothing, and so does Nothing itself, because TypeOf on
    ''' Nothing is False.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As Types.GH_Culture
      If TypeOf data Is CultureInfo Then
        Return New Types.GH_Culture(CType(data, CultureInfo))
      End If
      ' Nothing signals that this override offers no preferred conversion for the input.
      Return Nothing
    End Function

    ''' <summary>
    ''' Returns cancel unconditionally and never assigns value, so no culture can be picked through
    ''' the singular prompt. Values come from the menu entries built below.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As Types.GH_Culture) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Mirrors the singular prompt: the plural prompt also cancels every time and leaves the list
    ''' untouched.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of Types.GH_Culture)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

#Region "Menu and Param UI extensions"

    ''' <summary>
    ''' Type label for this parameter. Menu_CustomSingleValueItem also formats it into its submenu
    ''' caption, so changing it renames that submenu too.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Culture"
      End Get
    End Property

    ''' <summary>
    ''' The base items are appended first because every new entry is repositioned with Menu_MoveItem
    ''' relative to the base menu's existing "Set Culture" entry. The two pickers are appended last,
    ''' after both fixed items have been placed.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)

      ' The SourceCount = 0 expression is passed as the item's Boolean state. This ties the item
      ' to the parameter having no wired sources.
      Dim menu_setinvariant = Menu_AppendItem(menu, "设置 固定地区", AddressOf Menu_SetInvariantCulture, SourceCount = 0)
      ' Moved relative to the same "Set Culture" anchor as every other entry added in this method.
      Menu_MoveItem(menu_setinvariant, False, "Set Culture")

      Dim menu_setdefault = Menu_AppendItem(menu, "设置 默认地区", AddressOf Menu_SetDefaultCulture, SourceCount = 0)
      Menu_MoveItem(menu_setdefault, False, "Set Culture")

      ' Tooltips are set after both items exist. Only these two fixed entries get explanatory
      ' text; the picker leaves get none.
      menu_setinvariant.ToolTipText = "固定区域性以英语为基础，但不对应任何特定地区。"
      menu_setdefault.ToolTipText = "Rhino 与 Grasshopper 的默认区域性（Default Culture）为美国英语（US-English）"

      ' Each builder resets m_preventMenuClose and attaches its own close and mouse handlers.
      ' Calling either builder alone still gives a working picker.
      Menu_AddLanguageFamilyPicker(menu)
      Menu_AddGeographicalPicker(menu)
    End Sub
    ''' <summary>
    ''' Replaces the stored data with CultureInfo.InvariantCulture. The early exit applies only when
    ''' exactly one item is stored and its value has the invariant LCID. With zero items, several
    ''' items or a null value, the data is rebuilt, so a list of several cultures collapses to the
    ''' single invariant one.
    ''' </summary>
    Private Sub Menu_SetInvariantCulture(sender As Object, e As EventArgs)
      ' The comparison is skipped for any count other than one, because a single-item list is the
      ' only state this handler could leave unchanged.
      If PersistentDataCount = 1 Then
        Dim item = PersistentData.FirstItem(False)
        If item.Value IsNot Nothing Then
          ' Returning here skips the undo record and the solution expiry, so a repeated click
          ' costs nothing.
          If item.Value.LCID = CultureInfo.InvariantCulture.LCID Then Exit Sub
        End If
      End If

      ' The undo event is recorded while PersistentData still holds the old contents, before Clear
      ' and Append change it.
      RecordPersistentDataEvent("Set Invariant Culture")
      ' Clear comes before Append, so the result holds exactly one item whatever was stored
      ' before.
      PersistentData.Clear()
      PersistentData.Append(New Types.GH_Culture(CultureInfo.InvariantCulture))
      ' Passing True asks for a recompute, so downstream components receive the new culture.
      Me.ExpireSolution(True)
    End Sub
    ''' <summary>
    ''' Follows the same flow as the invariant handler, but uses the culture the tooltip above
    ''' describes as the default. For example, if PersistentData holds one GH_Culture whose LCID
    ''' equals ci.LCID, the handler returns without an undo record or expiry. One item with a
    ''' different LCID, or two items of any kind, are cleared and replaced by ci.
    ''' </summary>
    Private Sub Menu_SetDefaultCulture(sender As Object, e As EventArgs)
      ' A new CultureInfo is built on each click. It serves both as the comparison value and as
      ' the value that gets stored.
      Dim ci As New CultureInfo(&H409)
      If PersistentDataCount = 1 Then
        Dim item = PersistentData.FirstItem(False)
        If item.Value IsNot Nothing Then
          If item.Value.LCID = ci.LCID Then Exit Sub
        End If
      End If

      ' The undo label names the action, so undoing restores the list that existed before the
      ' click.
      RecordPersistentDataEvent("Set Default Culture")
      PersistentData.Clear()
      PersistentData.Append(New Types.GH_Culture(ci))
      Me.ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' The two GH_Exposure flags are combined with a bitwise Or, so the parameter carries both the
    ''' secondary and the dropdown exposure.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        ' Read from the embedded resources on each access of the property.
        Return My.Resources.Res_ObjectIcons.Param_Culture_24x24
      End Get
    End Property
    ''' <summary>
    ''' Builds a new Guid object on each call, but always from the same literal. That constant value
    ''' identifies this parameter type.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{7fa15783-70da-485c-98c0-a099e6988c3e}")
      End Get
    End Property

    ''' <summary>
    ''' Builds the "set one value" submenu: a text box prefilled with the current value, whose key
    ''' and text-change handlers check and commit what is typed.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim culture As String = String.Empty
      ' With zero or several stored items the box starts empty rather than showing one arbitrary
      ' entry.
      If PersistentDataCount = 1 Then
        Dim item = PersistentData.FirstItem(False)
        If item IsNot Nothing Then
          ' GH_Culture's ToString gives the same text the Enter handler writes back into the box,
          ' so a committed value reappears unchanged next time.
          culture = item.ToString()
        End If
      End If

      ' The caption is formatted from TypeName, so it reads "设置一个 Culture".
      Dim menu_textbox = New ToolStripMenuItem(String.Format("设置一个 {0}", TypeName))
      ' MenuSingleCultureValueKeyDown commits on Enter. MenuSingleCultureValueTextChanged only
      ' recolours the text while it is typed.
      Menu_AppendTextItem(menu_textbox.DropDown, culture, AddressOf MenuSingleCultureValueKeyDown, AddressOf MenuSingleCultureValueTextChanged, True, 200, True)

      Return menu_textbox
    End Function

    ''' <summary>
    ''' Gives live feedback only and never stores anything. Empty text is shown in the normal window
    ''' colour. Other text turns red when GH_Convert.ToCulture rejects it. The Enter handler uses
    ''' the same call with the same GH_Conversion.Secondary level, so red text is text that Enter
    ''' would fail to store.
    ''' </summary>
    Private Sub MenuSingleCultureValueTextChanged(sender As GH_MenuTextBox, text As String)
      ' Empty input is not flagged as an error, even though pressing Enter on it leaves the
      ' parameter empty.
      If text.Length = 0 Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      Else
        Dim smh As String = text, culture As CultureInfo = Nothing
        ' The parsed CultureInfo is discarded. Only the Boolean result decides the colour.
        If GH_Convert.ToCulture(smh, culture, GH_Conversion.Secondary) Then sender.TextBoxItem.ForeColor = SystemColors.WindowText Else sender.TextBoxItem.ForeColor = Color.Red
      End If
    End Sub
    ''' <summary>
    ''' Enter commits the typed text and Escape closes every level of the menu. Other keys reach
    ''' neither branch and are left to the text box.
    ''' </summary>
    Private Sub MenuSingleCultureValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      Select Case e.KeyCode

        Case Keys.Enter
          ' The text is read before any state changes, because the box is rewritten later in this
          ' branch.
          Dim text As String = sender.Text
          ' Marking the key handled stops Enter from also being processed by the text box or the
          ' menu.
          e.Handled = True
          ' Clearing happens before parsing, so text that GH_Convert.ToCulture rejects leaves
          ' PersistentData empty rather than keeping the previous culture.
          PersistentData.Clear()

          Dim c As CultureInfo = Nothing
          ' The same conversion call as in the live check. Parsed text becomes a single stored
          ' item.
          If GH_Convert.ToCulture(text, c, GH_Conversion.Secondary) Then
            Dim g As New Types.GH_Culture(c)
            PersistentData.Append(g)
            ' The box is rewritten with the GH_Culture's own string form, which shows how the
            ' input was read. For example, text that parses to a culture shows that culture's text
            ' form rather than what was typed.
            sender.Text = g.ToString
          End If

          ' The change is raised whether parsing succeeded or not, because the data was cleared
          ' either way.
          OnObjectChanged(GH_ObjectEventType.PersistentData)
          ' ModifierKeys is compared for equality, so the menu closes only when Shift alone or
          ' Control alone is held. A plain Enter, or Shift and Control together, keeps the menu
          ' open for more editing.
          If Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control Then sender.CloseEntireMenuStructure()
          ' Expires after the change notification, so the recompute sees the new or emptied data.
          ExpireSolution(True)

        Case Keys.Escape
          ' Escape discards the typed text: nothing is parsed and PersistentData is left as it
          ' was.
          sender.CloseEntireMenuStructure()

      End Select
    End Sub

    ''' <summary>
    ''' Several values are edited through the base class's generic multiline text editor rather than
    ''' a culture-specific one.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Menu_CreateMultilineTextEditItem()
    End Function

#End Region

#Region "Main Menu Generation"

    ''' <summary>
    ''' CultureMouseDown writes this flag and CultureClosing reads it. True means the last mouse
    ''' press on a picker leaf was a right press, so the next close caused by an item click is
    ''' cancelled. Both picker builders set it back to False each time the menu is built.
    ''' </summary>
    Private m_preventMenuClose As Boolean = False

    ''' <summary>
    ''' Handles the creation of handlers for the main drop-down menu.
    ''' </summary>
    Private Sub Menu_AddLanguageFamilyPicker(menu As ToolStripDropDown)
      ' Reset so that a right press from an earlier menu session cannot keep this freshly built
      ' menu open.
      m_preventMenuClose = False

      ' Top-level entry for the language-family picker, moved next to the "Set Culture" anchor
      ' like the fixed items.
      Dim main = Menu_AppendItem(menu, "按语系划分")
      Menu_MoveItem(main, False, "Set Culture")

      'Declare Sub-Categories
      Dim ce_IndoAryan = Menu_AppendItem(main.DropDown, "日耳曼语族")
      ' Family submenus are created here in display order and filled further down in a different
      ' order. Filling order does not change where a family appears.
      Dim ro = Menu_AppendItem(main.DropDown, "罗曼语族")
      Dim sl = Menu_AppendItem(main.DropDown, "斯拉夫语族")
      Dim in_IndoAryan = Menu_AppendItem(main.DropDown, "印度-雅利安语族")
      Dim in_IndoChinese = Menu_AppendItem(main.DropDown, "印度中部语族")
      Dim ir = Menu_AppendItem(main.DropDown, "伊朗语族")
      Dim hy = Menu_AppendItem(main.DropDown, "亚美尼亚语族")
      Dim cel = Menu_AppendItem(main.DropDown, "凯尔特语族")
      Dim sq = Menu_AppendItem(main.DropDown, "阿尔巴尼亚语族")
      Dim el = Menu_AppendItem(main.DropDown, "希腊语族")
      Dim bl = Menu_AppendItem(main.DropDown, "波罗的语族")
      ' Separators only split the family list into visual groups. They are not ToolStripMenuItems,
      ' so both handler walkers skip them through TryCast.
      Menu_AppendSeparator(main.DropDown)
      Dim semitic = Menu_AppendItem(main.DropDown, "闪米特语族")
      Dim uf = Menu_AppendItem(main.DropDown, "芬兰-乌戈尔语族")
      Dim ot = Menu_AppendItem(main.DropDown, "突厥语族")
      Dim zh = Menu_AppendItem(main.DropDown, "汉藏语族")
      Dim ja = Menu_AppendItem(main.DropDown, "日本语族")
      Dim ko = Menu_AppendItem(main.DropDown, "朝鲜语族")
      Dim an = Menu_AppendItem(main.DropDown, "南岛语族")
      Dim dr = Menu_AppendItem(main.DropDown, "达罗毗荼语族")
      Dim nc = Menu_AppendItem(main.DropDown, "尼日尔-刚果语族")
      Menu_AppendSeparator(main.DropDown)
      ' Groups after the second separator start with single-language families. Each still gets its
      ' own submenu, even when it holds a single entry.
      Dim eu = Menu_AppendItem(main.DropDown, "巴斯克语")
      Dim ho = Menu_AppendItem(main.DropDown, "亚非语系")
      Dim ca = Menu_AppendItem(main.DropDown, "卡特维利亚语族")
      Dim xo = Menu_AppendItem(main.DropDown, "蒙古语族")
      Dim th = Menu_AppendItem(main.DropDown, "台-卡岱语族")
      Dim vi = Menu_AppendItem(main.DropDown, "越芒语族")
      Dim km = Menu_AppendItem(main.DropDown, "高棉语")
      Dim esk = Menu_AppendItem(main.DropDown, "爱斯基摩-阿留申语族")
      Dim iro = Menu_AppendItem(main.DropDown, "伊罗魁语族")
      Dim myn = Menu_AppendItem(main.DropDown, "玛雅语族")
      Dim qya = Menu_AppendItem(main.DropDown, "克丘亚语族")
      Dim arn = Menu_AppendItem(main.DropDown, "阿劳科尼亚语族")

      'Build Indo-Aryan sub-sub-categories
      Menu_AppendItem(in_IndoAryan.DropDown, "孟加拉语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bangladesh_20x20, &H845)
      ' Each leaf passes a label, a 20x20 flag bitmap and an integer culture identifier, and is
      ' wired to CultureClicked. CultureClicked reads that Integer back from the clicked item's
      ' Tag and hands it to the CultureInfo constructor.
      Menu_AppendItem(in_IndoAryan.DropDown, "迪维希语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Maldives_20x20, &H465)
      Menu_AppendItem(in_IndoAryan.DropDown, "孔卡尼语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, &H457)
      Menu_AppendItem(in_IndoAryan.DropDown, "马拉地语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, &H44E)
      Menu_AppendItem(in_IndoAryan.DropDown, "奥里亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, &H448)
      Menu_AppendItem(in_IndoAryan.DropDown, "梵语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, &H44F)
      Menu_AppendItem(in_IndoAryan.DropDown, "僧伽罗语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SriLanka_20x20, &H45B)

      'Build Indo-Chinese sub-sub-categories
      Menu_AppendItem(in_IndoChinese.DropDown, "乌尔都语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Pakistan_20x20, &H420)
      Menu_AppendItem(in_IndoChinese.DropDown, "印地语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, &H439)
      Menu_AppendItem(in_IndoChinese.DropDown, "旁遮普语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, &H446)
      Menu_AppendItem(in_IndoChinese.DropDown, "古吉拉特语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, &H447)
      Menu_AppendItem(in_IndoChinese.DropDown, "尼泊尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nepal_20x20, &H461)

      'Build Iranian sub-sub-categories
      Menu_AppendItem(ir.DropDown, "塔吉克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tajikistan_20x20, &H428)
      Menu_AppendItem(ir.DropDown, "波斯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iran_20x20, &H429)
      Menu_AppendItem(ir.DropDown, "普什图语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Afganistan_20x20, &H463)
      Menu_AppendItem(ir.DropDown, "达里语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Afganistan_20x20, &H48C)

      'Build Celtic sub-sub-categories
      Menu_AppendItem(cel.DropDown, "布列塔尼语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Breton_20x20, &H47E)
      Menu_AppendItem(cel.DropDown, "盖尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.IrishGaelic_20x20, &H83C)
      Menu_AppendItem(cel.DropDown, "威尔士语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Welsh_20x20, &H452)

      'Build Romance Sub-category
      Menu_AppendItem(ro.DropDown, "法语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.France_20x20, 1036)
      ' A plain grouping item with no click handler. Because it has children, AddMenuItemHandlers
      ' descends into it instead of giving it a MouseDown handler.
      Dim ro_fr = Menu_AppendItem(ro.DropDown, "法语分组")
      Menu_AppendItem(ro_fr.DropDown, "比利时", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belgium_20x20, &H80C)
      Menu_AppendItem(ro_fr.DropDown, "卢森堡", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, &H140C)
      Menu_AppendItem(ro_fr.DropDown, "加拿大", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Canada_20x20, &HC0C)
      Menu_AppendItem(ro_fr.DropDown, "摩纳哥", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Monaco_20x20, &H180C)
      Menu_AppendItem(ro_fr.DropDown, "瑞士", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, &H100C)
      ' Separators inside a family submenu split the language groups. They are skipped by both
      ' handler walkers.
      Menu_AppendSeparator(ro.DropDown)
      Menu_AppendItem(ro.DropDown, "西班牙语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Spain_20x20, &HC0A)
      ' Regional Spanish variants are nested one level deeper, like the French group above, while
      ' the base Spanish entry stays directly in the family submenu.
      Dim ro_es = Menu_AppendItem(ro.DropDown, "西班牙语分组")
      Menu_AppendItem(ro_es.DropDown, "阿根廷", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Argentina_20x20, &H2C0A)
      Menu_AppendItem(ro_es.DropDown, "玻利维亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bolivia_20x20, &H400A)
      Menu_AppendItem(ro_es.DropDown, "智利", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Chile_20x20, &H340A)
      Menu_AppendItem(ro_es.DropDown, "哥伦比亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Colombia_20x20, &H240A)
      Menu_AppendItem(ro_es.DropDown, "厄瓜多尔", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ecuador_20x20, &H300A)
      Menu_AppendItem(ro_es.DropDown, "巴拉圭", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Paraguay_20x20, &H3C0A)
      Menu_AppendItem(ro_es.DropDown, "秘鲁", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Peru_20x20, &H280A)
      Menu_AppendItem(ro_es.DropDown, "乌拉圭", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Uruguay_20x20, &H380A)
      Menu_AppendItem(ro_es.DropDown, "委内瑞拉", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Venezuela_20x20, &H200A)
      Menu_AppendItem(ro_es.DropDown, "墨西哥", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mexico_20x20, &H80A)
      Menu_AppendItem(ro_es.DropDown, "尼加拉瓜", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nicaragua_20x20, &H4C0A)
      Menu_AppendItem(ro_es.DropDown, "巴拿马", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Panama_20x20, &H180A)
      Menu_AppendItem(ro_es.DropDown, "波多黎各", AddressOf CultureClicked, My.Resources.Res_CultureFlags.PuertoRico_20x20, &H500A)
      Menu_AppendItem(ro_es.DropDown, "萨尔瓦多", AddressOf CultureClicked, My.Resources.Res_CultureFlags.ElSalvador_20x20, &H440A)
      Menu_AppendItem(ro_es.DropDown, "哥斯达黎加", AddressOf CultureClicked, My.Resources.Res_CultureFlags.costaRica_20x20, &H140A)
      Menu_AppendItem(ro_es.DropDown, "多米尼加", AddressOf CultureClicked, My.Resources.Res_CultureFlags.DominicanRepublic_20x20, &H1C0A)
      Menu_AppendItem(ro_es.DropDown, "危地马拉", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Guatemala_20x20, &H100A)
      Menu_AppendItem(ro_es.DropDown, "洪都拉斯", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Honduras_20x20, &H480A)
      Menu_AppendSeparator(ro.DropDown)
      ' Entries after this separator sit directly in the Romance submenu, with no further grouping
      ' item.
      Menu_AppendItem(ro.DropDown, "葡萄牙语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Portugal_20x20, &H816)
      Menu_AppendItem(ro.DropDown, "巴西葡萄牙语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Brazil_20x20, &H416)
      Menu_AppendItem(ro.DropDown, "意大利语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Italy_20x20, &H410)
      Menu_AppendItem(ro.DropDown, "瑞士意大利语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, &H810)
      Menu_AppendItem(ro.DropDown, "加泰罗尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Catalonia_20x20, &H403)
      Menu_AppendItem(ro.DropDown, "罗曼什语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, &H417)
      Menu_AppendItem(ro.DropDown, "罗马尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Romania_20x20, &H418)
      Menu_AppendItem(ro.DropDown, "加利西亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Galicean_20x20, &H456)
      Menu_AppendItem(ro.DropDown, "奥克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.France_20x20, &H482)
      Menu_AppendItem(ro.DropDown, "科西嘉语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Corsica_20x20, &H483)

      'Build Armenian location
      Menu_AppendItem(hy.DropDown, "亚美尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Armenia_20x20, &H42B)

      'Build Germanic sub-sub-categories
      Menu_AppendItem(ce_IndoAryan.DropDown, "英语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.UK_20x20, &H809)
      ' The English regional variants follow the same nested pattern. The entry above it stays
      ' directly in the family submenu.
      Dim ce_en = Menu_AppendItem(ce_IndoAryan.DropDown, "英语分组")
      Menu_AppendItem(ce_en.DropDown, "美国", AddressOf CultureClicked, My.Resources.Res_CultureFlags.USA_20x20, &H409)
      Menu_AppendItem(ce_en.DropDown, "爱尔兰", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ireland_20x20, &H1809)
      Menu_AppendItem(ce_en.DropDown, "澳大利亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Australia_20x20, &HC09)
      Menu_AppendItem(ce_en.DropDown, "新西兰", AddressOf CultureClicked, My.Resources.Res_CultureFlags.NewZealand_20x20, &H1409)
      Menu_AppendItem(ce_en.DropDown, "加拿大", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Canada_20x20, &H1009)
      Menu_AppendItem(ce_en.DropDown, "新加坡", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Singapore_20x20, &H4809)
      Menu_AppendItem(ce_en.DropDown, "伯利兹", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belize_20x20, &H2809)
      ' Nothing is passed as the image for entries without a flag bitmap. The entry still carries
      ' its identifier and behaves like any other leaf.
      Menu_AppendItem(ce_en.DropDown, "加勒比", AddressOf CultureClicked, Nothing, &H2409)
      Menu_AppendItem(ce_en.DropDown, "牙买加", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Jamaica_20x20, &H2009)
      Menu_AppendItem(ce_en.DropDown, "特立尼达", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Trinidad_20x20, &H2C09)
      Menu_AppendItem(ce_en.DropDown, "津巴布韦", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Zimbabwe_20x20, &H3009)
      ' Separators in the Germanic submenu mark where the next group of entries begins.
      Menu_AppendSeparator(ce_IndoAryan.DropDown)
      Menu_AppendItem(ce_IndoAryan.DropDown, "挪威语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Norway_20x20, &H414)
      Menu_AppendItem(ce_IndoAryan.DropDown, "新挪威语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Norway_20x20, &H814)
      Menu_AppendItem(ce_IndoAryan.DropDown, "丹麦语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Denmark_20x20, &H406)
      Menu_AppendItem(ce_IndoAryan.DropDown, "瑞典语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sweden_20x20, &H41D)
      Menu_AppendItem(ce_IndoAryan.DropDown, "冰岛语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iceland_20x20, &H40F)
      Menu_AppendItem(ce_IndoAryan.DropDown, "法罗语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.FaroeIslands_20x20, &H438)
      Menu_AppendItem(ce_IndoAryan.DropDown, "芬兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Finsk_20x20, &H81D)
      Menu_AppendSeparator(ce_IndoAryan.DropDown)
      Menu_AppendItem(ce_IndoAryan.DropDown, "德语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Germany_20x20, &H407)
      Menu_AppendItem(ce_IndoAryan.DropDown, "奥地利德语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Austria_20x20, &HC07)
      Menu_AppendItem(ce_IndoAryan.DropDown, "瑞士德语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, &H807)
      Menu_AppendItem(ce_IndoAryan.DropDown, "卢森堡德语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, &H1007)
      Menu_AppendItem(ce_IndoAryan.DropDown, "卢森堡语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, &H46E)
      Menu_AppendItem(ce_IndoAryan.DropDown, "列支敦士登德语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lichtenstein_20x20, &H1407)
      Menu_AppendItem(ce_IndoAryan.DropDown, "阿尔萨斯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Alsace_20x20, &H484)
      Menu_AppendSeparator(ce_IndoAryan.DropDown)
      Menu_AppendItem(ce_IndoAryan.DropDown, "荷兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Netherlands_20x20, &H413)
      Menu_AppendItem(ce_IndoAryan.DropDown, "弗里斯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Fryslan_20x20, &H462)
      Menu_AppendItem(ce_IndoAryan.DropDown, "比利时荷兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belgium_20x20, &H813)
      Menu_AppendItem(ce_IndoAryan.DropDown, "南非荷兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, &H436)

      'Build Greek sub-sub-category
      Menu_AppendItem(el.DropDown, "希腊语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Greece_20x20, &H408)

      'Build Baltic sub-sub-category
      Menu_AppendItem(bl.DropDown, "拉脱维亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Latvia_20x20, &H426)
      Menu_AppendItem(bl.DropDown, "立陶宛语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lithuania_20x20, &H427)

      'Build Slavic sub-sub-categories
      Menu_AppendItem(sl.DropDown, "俄语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Russia_20x20, &H419)
      Menu_AppendItem(sl.DropDown, "捷克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Czech_20x20, &H405)
      Menu_AppendItem(sl.DropDown, "斯洛伐克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Slovakia_20x20, &H41B)
      Menu_AppendItem(sl.DropDown, "波兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Poland_20x20, &H415)
      Menu_AppendItem(sl.DropDown, "乌克兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ukraine_20x20, &H422)
      Menu_AppendItem(sl.DropDown, "白俄罗斯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belarus_20x20, &H423)
      Menu_AppendItem(sl.DropDown, "保加利亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bulgaria_20x20, &H402)
      Menu_AppendItem(sl.DropDown, "克罗地亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Croatia_20x20, &H41A)
      Menu_AppendItem(sl.DropDown, "塞尔维亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Serbia_20x20, &H81A)
      Menu_AppendItem(sl.DropDown, "波斯尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bosnia_20x20, &H141A)
      Menu_AppendItem(sl.DropDown, "黑山语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.MonteNegro_20x20, &H181A)
      Menu_AppendItem(sl.DropDown, "马其顿语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Macedonia_20x20, &H42F)
      Menu_AppendItem(sl.DropDown, "斯洛文尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Slovenia_20x20, &H424)
      Menu_AppendItem(sl.DropDown, "下索布语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sorbia_20x20, &H82E)
      Menu_AppendItem(sl.DropDown, "上索布语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sorbia_20x20, &H42E)

      'Build Uralic sub-sub-categories
      Menu_AppendItem(uf.DropDown, "匈牙利语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Hungary_20x20, &H40E)
      Menu_AppendSeparator(uf.DropDown)
      Menu_AppendItem(uf.DropDown, "爱沙尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Estonia_20x20, &H425)
      Menu_AppendItem(uf.DropDown, "芬兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Finland_20x20, &H40B)
      Menu_AppendItem(uf.DropDown, "萨米语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, &H1C3B)
      Menu_AppendItem(uf.DropDown, "卢勒萨米语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, &H143B)
      Menu_AppendItem(uf.DropDown, "伊纳里萨米语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, &H243B)
      Menu_AppendItem(uf.DropDown, "斯科尔特萨米语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, &H203B)

      'Basque and unknown classification
      Menu_AppendItem(eu.DropDown, "巴斯克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Basque_20x20, &H42D)

      'Build Albanian sub-sub-category
      Menu_AppendItem(sq.DropDown, "阿尔巴尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Albanian_20x20, &H41C)

      'Build Afro-Asiatic sub-sub-categories
      Menu_AppendItem(ho.DropDown, "豪萨语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nigeria_20x20, &H468) 'Cuchitc
      Menu_AppendItem(ho.DropDown, "塔马齐格特语（柏柏尔语）", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tamazight_20x20, &H85F) 'Amazigh

      'Build Semitic sub-sub-categories
      Menu_AppendItem(semitic.DropDown, "阿拉伯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SaudiArabia_20x20, &H401)
      ' Country variants are nested under a grouping item. The base entry above it stays a direct
      ' leaf.
      Dim semitic_ar = Menu_AppendItem(semitic.DropDown, "阿拉伯语分组")
      Menu_AppendItem(semitic_ar.DropDown, "阿尔及利亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Algeria_20x20, &H1401)
      Menu_AppendItem(semitic_ar.DropDown, "巴林", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bahrain_20x20, &H3C01)
      Menu_AppendItem(semitic_ar.DropDown, "埃及", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Egypt_20x20, &HC01)
      Menu_AppendItem(semitic_ar.DropDown, "阿联酋", AddressOf CultureClicked, My.Resources.Res_CultureFlags.UnitedArabEmirates_20x20, &H3801)
      Menu_AppendItem(semitic_ar.DropDown, "伊拉克", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iraq_20x20, &H801)
      Menu_AppendItem(semitic_ar.DropDown, "约旦", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Jordan_20x20, &H2C01)
      Menu_AppendItem(semitic_ar.DropDown, "科威特", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kuwait_20x20, &H3401)
      Menu_AppendItem(semitic_ar.DropDown, "黎巴嫩", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lebanon_20x20, &H3001)
      Menu_AppendItem(semitic_ar.DropDown, "利比亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Libya_20x20, &H1001)
      Menu_AppendItem(semitic_ar.DropDown, "摩洛哥", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Marocco_20x20, &H1801)
      Menu_AppendItem(semitic_ar.DropDown, "阿曼", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Oman_20x20, &H2001)
      Menu_AppendItem(semitic_ar.DropDown, "卡塔尔", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Qatar_20x20, &H4001)
      Menu_AppendItem(semitic_ar.DropDown, "叙利亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Syria_20x20, &H2801)
      Menu_AppendItem(semitic_ar.DropDown, "突尼斯", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tunisia_20x20, &H1C01)
      Menu_AppendItem(semitic_ar.DropDown, "也门", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Yemen_20x20, &H2401)
      ' Entries below this separator are placed directly in the Semitic submenu.
      Menu_AppendSeparator(semitic.DropDown)
      Menu_AppendItem(semitic.DropDown, "希伯来语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Israel_20x20, &H40D)
      Menu_AppendItem(semitic.DropDown, "马耳他语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Malta_20x20, &H43A)
      Menu_AppendItem(semitic.DropDown, "叙利亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Syria_20x20, &H45A)
      Menu_AppendItem(semitic.DropDown, "阿姆哈拉语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ethiopia_20x20, &H45E) 'Ethiopian

      'Build Niger-Congo sub-sub-categories
      Menu_AppendItem(nc.DropDown, "茨瓦纳语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Setswana_20x20, &H432) 'Bantu
      Menu_AppendItem(nc.DropDown, "南非科萨语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, &H434) 'Bantu
      Menu_AppendItem(nc.DropDown, "南非祖鲁语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, &H435) 'Bantu
      Menu_AppendItem(nc.DropDown, "斯瓦希里语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kenya_20x20, &H441) 'Bantu
      Menu_AppendItem(nc.DropDown, "约鲁巴语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nigeria_20x20, &H46A) 'Yoruba
      Menu_AppendItem(nc.DropDown, "塞索托语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sesotho_20x20, &H46C) ' Bantu
      Menu_AppendItem(nc.DropDown, "伊博语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Igbo_20x20, &H470) ' Igbo
      Menu_AppendItem(nc.DropDown, "卢旺达语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Rwanda_20x20, &H487) ' Bantu
      Menu_AppendItem(nc.DropDown, "沃洛夫语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Senegal_20x20, &H488) ' Attestations Only

      'Build Turkic sub-sub-categories
      Menu_AppendItem(ot.DropDown, "土耳其语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Turkey_20x20, &H41F)
      Menu_AppendItem(ot.DropDown, "阿塞拜疆语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Azerbaijan_20x20, &H42C)
      Menu_AppendItem(ot.DropDown, "哈萨克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kazakhstan_20x20, &H43F)
      Menu_AppendItem(ot.DropDown, "吉尔吉斯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kyrgyzstan_20x20, &H440)
      Menu_AppendItem(ot.DropDown, "土库曼语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Turkmenistan_20x20, &H442)
      Menu_AppendItem(ot.DropDown, "乌兹别克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Uzbekistan_20x20, &H443)
      Menu_AppendItem(ot.DropDown, "鞑靼语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tatar_20x20, &H444)
      Menu_AppendItem(ot.DropDown, "巴什基尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bashkir_20x20, &H46D)
      Menu_AppendItem(ot.DropDown, "维吾尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, &H480) ' Limited Attestions
      ' Another leaf without a flag image. Only the icon is missing; selection works as for the
      ' others.
      Menu_AppendItem(ot.DropDown, "雅库特语", AddressOf CultureClicked, Nothing, &H485) ' Limited Attestations

      'Build Caucusus sub-sub-categories
      Menu_AppendItem(ca.DropDown, "格鲁吉亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Georgia_20x20, &H437)

      'Build Mongolian sub-sub-categories
      Menu_AppendItem(xo.DropDown, "蒙古语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mongolia_20x20, &H450)
      Menu_AppendItem(xo.DropDown, "传统蒙古语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mongolia_20x20, &H850)

      'Sinitic
      Menu_AppendItem(zh.DropDown, "简体中文", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, &H804) 'Sinitic
      Menu_AppendItem(zh.DropDown, "彝语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, &H478) 'Sinitic
      Menu_AppendItem(zh.DropDown, "中国简体-旧版", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, &H4) 'Sinitic
      Menu_AppendItem(zh.DropDown, "中国香港", AddressOf CultureClicked, My.Resources.Res_CultureFlags.HongKong_20x20, &HC04) 'Sinitic
      Menu_AppendItem(zh.DropDown, "中国澳门", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Macao_20x20, &H1404) 'Sinitic
      Menu_AppendItem(zh.DropDown, "中国台湾", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Taiwan_20x20, &H404) 'Sinitic
      Menu_AppendItem(zh.DropDown, "藏语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tibet_20x20, &H451) 'Sinitic

      'Build East Asian sub-sub-categories
      Menu_AppendItem(ja.DropDown, "日语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Japan_20x20, &H411)
      Menu_AppendItem(ko.DropDown, "韩语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Korea_20x20, &H412)
      Menu_AppendItem(th.DropDown, "泰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Thailand_20x20, &H41E)
      Menu_AppendItem(zh.DropDown, "老挝语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, &H454) ' Sinitic
      Menu_AppendItem(vi.DropDown, "越南语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Vietnam_20x20, &H42A)
      Menu_AppendItem(km.DropDown, "高棉语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Cambodia_20x20, &H453)

      'Build Dravidian sub-sub-categories
      Menu_AppendItem(dr.DropDown, "泰米尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, &H449)
      Menu_AppendItem(dr.DropDown, "泰卢固语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, &H44A)
      Menu_AppendItem(dr.DropDown, "卡纳达语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, &H44B)
      Menu_AppendItem(dr.DropDown, "马拉雅拉姆语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, &H44C)

      'Build Austronesian sub-sub-categories
      Menu_AppendItem(an.DropDown, "印度尼西亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Indonesia_20x20, &H421)
      Menu_AppendItem(an.DropDown, "马来语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Malaysia_20x20, &H43E)
      Menu_AppendItem(an.DropDown, "文莱语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Brunei_20x20, &H83E)
      Menu_AppendItem(an.DropDown, "菲律宾语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Philippines_20x20, &H464)
      Menu_AppendItem(an.DropDown, "毛利语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Maori_20x20, &H481)

      'Eskimo-Aleut
      Menu_AppendItem(esk.DropDown, "因纽特语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Inuktitut_20x20, &H85D)
      Menu_AppendItem(esk.DropDown, "格陵兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Greenland_20x20, &H46F)

      'Iroquoian
      Menu_AppendItem(iro.DropDown, "莫霍克语", AddressOf CultureClicked, Nothing, &H47C) 'Native North America Attestations Only

      'Maya
      Menu_AppendItem(myn.DropDown, "基切语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Guatemala_20x20, &H486) 'Mayan

      'Quechua
      Menu_AppendItem(qya.DropDown, "克丘亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bolivia_20x20, &H46B)

      'Araucanian
      Menu_AppendItem(arn.DropDown, "马普切语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mapudungun_20x20, &H47A)

      'Add the auto-close handlers to the menu.
      AddMenuItemHandlers(main)
      ' AddMenuItemHandlers walks only the family branch below main. AddMenuCloseHandlers starts
      ' at the whole context menu, so every non-empty dropdown in it, including submenus built by
      ' the base class, gets a Closing handler.
      AddMenuCloseHandlers(menu)
    End Sub
    ''' <summary>
    ''' Builds the second picker, which groups culture entries by region instead of by family. Many
    ''' identifiers also appear in the family picker; both copies lead to CultureClicked and store
    ''' the same culture. Asia and Europe contain nested region submenus, while Africa, Oceania and
    ''' the two Americas hold leaves directly. Asia also holds direct leaves below its sub-regions.
    ''' </summary>
    Private Sub Menu_AddGeographicalPicker(menu As ToolStripDropDown)
      ' The family picker has just reset the flag in the same menu build, so this reset leaves it
      ' False.
      m_preventMenuClose = False

      Dim main = Menu_AppendItem(menu, "按地理位置")
      Menu_MoveItem(main, False, "Set Culture")

      'Declare Sub-Categories
      Dim af = Menu_AppendItem(main.DropDown, "非洲")
      Dim as_Main = Menu_AppendItem(main.DropDown, "亚洲")
      ' The three Asian sub-regions are created before any leaves are added to as_Main, so they
      ' appear at the top of that submenu.
      Dim as_SouthAsian = Menu_AppendItem(as_Main.DropDown, "南亚次大陆")
      Dim as_SouthwestAsian = Menu_AppendItem(as_Main.DropDown, "中东")
      Dim as_EastAsian = Menu_AppendItem(as_Main.DropDown, "远东")
      Dim au = Menu_AppendItem(main.DropDown, "大洋洲")
      ' Europe holds only the four sub-region submenus created next and no direct leaves.
      Dim em_Main = Menu_AppendItem(main.DropDown, "欧洲")
      Dim em_EastEuropean = Menu_AppendItem(em_Main.DropDown, "东欧")
      Dim em_NorthEuropean = Menu_AppendItem(em_Main.DropDown, "北欧")
      Dim em_SouthEuropean = Menu_AppendItem(em_Main.DropDown, "南欧")
      Dim em_WestEuropean = Menu_AppendItem(em_Main.DropDown, "西欧")
      Dim na = Menu_AppendItem(main.DropDown, "北美洲")
      Dim sa = Menu_AppendItem(main.DropDown, "南美洲")

      'Build African Languages
      Menu_AppendItem(af.DropDown, "南非荷兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, &H436)
      Menu_AppendItem(af.DropDown, "南非科萨语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, &H434) 'Limited to South Africa
      Menu_AppendItem(af.DropDown, "南非祖鲁语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, &H435) ' Limited to South Africa
      ' Separators split the African list into visual groups. The walkers skip them.
      Menu_AppendSeparator(af.DropDown)
      Menu_AppendItem(af.DropDown, "阿尔及利亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Algeria_20x20, &H1401)
      Menu_AppendItem(af.DropDown, "埃及", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Egypt_20x20, &HC01)
      Menu_AppendItem(af.DropDown, "利比亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Libya_20x20, &H1001)
      Menu_AppendItem(af.DropDown, "摩洛哥", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Marocco_20x20, &H1801)
      Menu_AppendItem(af.DropDown, "突尼斯", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tunisia_20x20, &H1C01)
      Menu_AppendSeparator(af.DropDown)
      Menu_AppendItem(af.DropDown, "阿姆哈拉语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ethiopia_20x20, &H45E)
      Menu_AppendItem(af.DropDown, "豪萨语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nigeria_20x20, &H468)
      Menu_AppendItem(af.DropDown, "伊博语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Igbo_20x20, &H470)
      Menu_AppendItem(af.DropDown, "斯瓦希里语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kenya_20x20, &H441)
      Menu_AppendItem(af.DropDown, "卢旺达语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Rwanda_20x20, &H487)
      Menu_AppendItem(af.DropDown, "塞索托语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sesotho_20x20, &H46C)
      Menu_AppendItem(af.DropDown, "茨瓦纳语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Setswana_20x20, &H432)
      Menu_AppendItem(af.DropDown, "塔马齐格特语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tamazight_20x20, &H85F)
      Menu_AppendItem(af.DropDown, "沃洛夫语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Senegal_20x20, &H488)
      Menu_AppendItem(af.DropDown, "约鲁巴语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nigeria_20x20, &H46A)
      Menu_AppendItem(af.DropDown, "津巴布韦", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Zimbabwe_20x20, &H3009)

      'Build South Asian languages
      Menu_AppendItem(as_SouthAsian.DropDown, "孟加拉语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bangladesh_20x20, &H845) 'Bangladesh
      Menu_AppendItem(as_SouthAsian.DropDown, "迪维希语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Maldives_20x20, &H465) 'Maldives
      Menu_AppendItem(as_SouthAsian.DropDown, "尼泊尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nepal_20x20, &H461)
      Menu_AppendItem(as_SouthAsian.DropDown, "乌尔都语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Pakistan_20x20, &H420)
      Menu_AppendItem(as_SouthAsian.DropDown, "僧伽罗语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SriLanka_20x20, &H45B)
      ' Entries after this separator all share the India flag bitmap.
      Menu_AppendSeparator(as_SouthAsian.DropDown)
      Menu_AppendItem(as_SouthAsian.DropDown, "古吉拉特语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, &H447)
      Menu_AppendItem(as_SouthAsian.DropDown, "印地语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, &H439)
      Menu_AppendItem(as_SouthAsian.DropDown, "卡纳达语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, &H44B)
      Menu_AppendItem(as_SouthAsian.DropDown, "孔卡尼语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, &H457)
      Menu_AppendItem(as_SouthAsian.DropDown, "马拉雅拉姆语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, &H44C)
      Menu_AppendItem(as_SouthAsian.DropDown, "马拉地语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, &H44E)
      Menu_AppendItem(as_SouthAsian.DropDown, "奥里亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, &H448)
      Menu_AppendItem(as_SouthAsian.DropDown, "旁遮普语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, &H446)
      Menu_AppendItem(as_SouthAsian.DropDown, "梵语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, &H44F)
      Menu_AppendItem(as_SouthAsian.DropDown, "泰米尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, &H449)
      Menu_AppendItem(as_SouthAsian.DropDown, "泰卢固语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, &H44A)

      'Build South Western Asian languages
      Menu_AppendItem(as_SouthwestAsian.DropDown, "阿拉伯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SaudiArabia_20x20, &H401)
      Menu_AppendItem(as_SouthwestAsian.DropDown, "巴林", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bahrain_20x20, &H3C01)
      Menu_AppendItem(as_SouthwestAsian.DropDown, "阿联酋", AddressOf CultureClicked, My.Resources.Res_CultureFlags.UnitedArabEmirates_20x20, &H3801)
      Menu_AppendItem(as_SouthwestAsian.DropDown, "希伯来语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Israel_20x20, &H40D)
      Menu_AppendItem(as_SouthwestAsian.DropDown, "伊拉克", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iraq_20x20, &H801)
      Menu_AppendItem(as_SouthwestAsian.DropDown, "约旦", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Jordan_20x20, &H2C01)
      Menu_AppendItem(as_SouthwestAsian.DropDown, "科威特", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kuwait_20x20, &H3401)
      Menu_AppendItem(as_SouthwestAsian.DropDown, "黎巴嫩", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lebanon_20x20, &H3001)
      Menu_AppendItem(as_SouthwestAsian.DropDown, "阿曼", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Oman_20x20, &H2001)
      Menu_AppendItem(as_SouthwestAsian.DropDown, "波斯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iran_20x20, &H429)
      Menu_AppendItem(as_SouthwestAsian.DropDown, "卡塔尔", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Qatar_20x20, &H4001)
      Menu_AppendItem(as_SouthwestAsian.DropDown, "叙利亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Syria_20x20, &H45A)
      Menu_AppendItem(as_SouthwestAsian.DropDown, "叙利亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Syria_20x20, &H2801)
      Menu_AppendItem(as_SouthwestAsian.DropDown, "土耳其语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Turkey_20x20, &H41F)
      Menu_AppendItem(as_SouthwestAsian.DropDown, "也门", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Yemen_20x20, &H2401)

      'Build East Asian Langauges
      Menu_AppendItem(as_EastAsian.DropDown, "简体中文", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, &H804) 'Sinitic
      Menu_AppendItem(as_EastAsian.DropDown, "老挝语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, &H454) 'Sinitic
      Menu_AppendItem(as_EastAsian.DropDown, "维吾尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, &H480) 'Likely Attestions Only
      Menu_AppendItem(as_EastAsian.DropDown, "彝语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, &H478)
      Menu_AppendItem(as_EastAsian.DropDown, "中国简体-旧版", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, &H4) 'Old Chinese-Simplified
      Menu_AppendItem(as_EastAsian.DropDown, "中国香港", AddressOf CultureClicked, My.Resources.Res_CultureFlags.HongKong_20x20, &HC04)
      Menu_AppendItem(as_EastAsian.DropDown, "中国澳门", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Macao_20x20, &H1404)
      Menu_AppendItem(as_EastAsian.DropDown, "中国台湾", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Taiwan_20x20, &H404)
      Menu_AppendItem(as_EastAsian.DropDown, "藏语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tibet_20x20, &H451)
      ' Entries below this separator continue the same East Asian submenu.
      Menu_AppendSeparator(as_EastAsian.DropDown)
      Menu_AppendItem(as_EastAsian.DropDown, "文莱语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Brunei_20x20, &H83E)
      Menu_AppendItem(as_EastAsian.DropDown, "菲律宾语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Philippines_20x20, &H464)
      Menu_AppendItem(as_EastAsian.DropDown, "印度尼西亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Indonesia_20x20, &H421)
      Menu_AppendItem(as_EastAsian.DropDown, "日语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Japan_20x20, &H411)
      Menu_AppendItem(as_EastAsian.DropDown, "高棉语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Cambodia_20x20, &H453)
      Menu_AppendItem(as_EastAsian.DropDown, "韩语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Korea_20x20, &H412)
      Menu_AppendItem(as_EastAsian.DropDown, "马来语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Malaysia_20x20, &H43E)
      Menu_AppendItem(as_EastAsian.DropDown, "蒙古语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mongolia_20x20, &H450)
      Menu_AppendItem(as_EastAsian.DropDown, "传统蒙古语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mongolia_20x20, &H850)
      Menu_AppendItem(as_EastAsian.DropDown, "新加坡", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Singapore_20x20, &H4809)
      Menu_AppendItem(as_EastAsian.DropDown, "泰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Thailand_20x20, &H41E)
      Menu_AppendItem(as_EastAsian.DropDown, "越南语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Vietnam_20x20, &H42A)

      'Build Euro-Asian Langauges
      Menu_AppendItem(as_Main.DropDown, "亚美尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Armenia_20x20, &H42B)
      Menu_AppendItem(as_Main.DropDown, "阿塞拜疆语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Azerbaijan_20x20, &H42C)
      Menu_AppendItem(as_Main.DropDown, "巴什基尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bashkir_20x20, &H46D)
      Menu_AppendItem(as_Main.DropDown, "达里语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Afganistan_20x20, &H48C)
      Menu_AppendItem(as_Main.DropDown, "格鲁吉亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Georgia_20x20, &H437)
      Menu_AppendItem(as_Main.DropDown, "哈萨克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kazakhstan_20x20, &H43F)
      Menu_AppendItem(as_Main.DropDown, "吉尔吉斯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kyrgyzstan_20x20, &H440)
      Menu_AppendItem(as_Main.DropDown, "普什图语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Afganistan_20x20, &H463)
      Menu_AppendItem(as_Main.DropDown, "塔吉克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tajikistan_20x20, &H428)
      Menu_AppendItem(as_Main.DropDown, "鞑靼语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tatar_20x20, &H444)
      Menu_AppendItem(as_Main.DropDown, "土库曼语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Turkmenistan_20x20, &H442)
      Menu_AppendItem(as_Main.DropDown, "乌兹别克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Uzbekistan_20x20, &H443)
      Menu_AppendItem(as_Main.DropDown, "雅库特语", AddressOf CultureClicked, Nothing, &H485) ' Likely Attestations Only

      'Build South Pacific Langauges
      Menu_AppendItem(au.DropDown, "澳大利亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Australia_20x20, &HC09)
      Menu_AppendItem(au.DropDown, "新西兰", AddressOf CultureClicked, My.Resources.Res_CultureFlags.NewZealand_20x20, &H1409)
      Menu_AppendItem(au.DropDown, "毛利语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Maori_20x20, &H481)

      'Build Eastern Europe Languages
      Menu_AppendItem(em_EastEuropean.DropDown, "阿尔巴尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Albanian_20x20, &H41C)
      Menu_AppendItem(em_EastEuropean.DropDown, "白俄罗斯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belarus_20x20, &H423)
      Menu_AppendItem(em_EastEuropean.DropDown, "保加利亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bulgaria_20x20, &H402)
      Menu_AppendItem(em_EastEuropean.DropDown, "波斯尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bosnia_20x20, &H141A)
      Menu_AppendItem(em_EastEuropean.DropDown, "捷克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Czech_20x20, &H405)
      Menu_AppendItem(em_EastEuropean.DropDown, "克罗地亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Croatia_20x20, &H41A)
      ' This entry goes into em_NorthEuropean even though it is listed with the Eastern European
      ' calls. Display order within that submenu follows call order, so it appears above the
      ' Danish entry.
      Menu_AppendItem(em_NorthEuropean.DropDown, "爱沙尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Estonia_20x20, &H425)
      Menu_AppendItem(em_EastEuropean.DropDown, "匈牙利语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Hungary_20x20, &H40E)
      Menu_AppendItem(em_EastEuropean.DropDown, "立陶宛语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lithuania_20x20, &H427)
      Menu_AppendItem(em_EastEuropean.DropDown, "拉脱维亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Latvia_20x20, &H426)
      Menu_AppendItem(em_EastEuropean.DropDown, "马其顿语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Macedonia_20x20, &H42F)
      Menu_AppendItem(em_EastEuropean.DropDown, "黑山语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.MonteNegro_20x20, &H181A)
      Menu_AppendItem(em_EastEuropean.DropDown, "波兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Poland_20x20, &H415)
      Menu_AppendItem(em_EastEuropean.DropDown, "罗马尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Romania_20x20, &H418)
      Menu_AppendItem(em_EastEuropean.DropDown, "俄语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Russia_20x20, &H419)
      Menu_AppendItem(em_EastEuropean.DropDown, "塞尔维亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Serbia_20x20, &H81A)
      Menu_AppendItem(em_EastEuropean.DropDown, "斯洛伐克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Slovakia_20x20, &H41B)
      Menu_AppendItem(em_EastEuropean.DropDown, "斯洛文尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Slovenia_20x20, &H424)
      Menu_AppendItem(em_EastEuropean.DropDown, "下索布语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sorbia_20x20, &H82E)
      Menu_AppendItem(em_EastEuropean.DropDown, "上索布语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sorbia_20x20, &H42E)
      Menu_AppendItem(em_EastEuropean.DropDown, "乌克兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ukraine_20x20, &H422)

      'Build Nothern European Languages
      Menu_AppendItem(em_NorthEuropean.DropDown, "丹麦语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Denmark_20x20, &H406)
      Menu_AppendItem(em_NorthEuropean.DropDown, "芬兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Finland_20x20, &H40B)
      ' The identifier matches an entry in the Germanic family list that carries a different
      ' label. CultureClicked uses only the identifier, so both entries store the same culture.
      Menu_AppendItem(em_NorthEuropean.DropDown, "芬瑞典语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Finsk_20x20, &H81D)
      Menu_AppendItem(em_NorthEuropean.DropDown, "法罗语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.FaroeIslands_20x20, &H438)
      Menu_AppendItem(em_NorthEuropean.DropDown, "冰岛语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iceland_20x20, &H40F)
      Menu_AppendItem(em_NorthEuropean.DropDown, "挪威语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Norway_20x20, &H414)
      Menu_AppendItem(em_NorthEuropean.DropDown, "新挪威语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Norway_20x20, &H814)
      Menu_AppendItem(em_NorthEuropean.DropDown, "瑞典语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sweden_20x20, &H41D)
      Menu_AppendSeparator(em_NorthEuropean.DropDown)
      Menu_AppendItem(em_NorthEuropean.DropDown, "萨米语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, &H1C3B)
      Menu_AppendItem(em_NorthEuropean.DropDown, "卢勒萨米语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, &H143B)
      Menu_AppendItem(em_NorthEuropean.DropDown, "伊纳里萨米语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, &H243B)
      Menu_AppendItem(em_NorthEuropean.DropDown, "斯科尔特萨米语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, &H203B)

      'Build Southern Europe Languages
      Menu_AppendItem(em_SouthEuropean.DropDown, "巴斯克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Basque_20x20, &H42D)
      Menu_AppendItem(em_SouthEuropean.DropDown, "加泰罗尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Catalonia_20x20, &H403)
      Menu_AppendItem(em_SouthEuropean.DropDown, "科西嘉语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Corsica_20x20, &H483)
      Menu_AppendItem(em_SouthEuropean.DropDown, "希腊语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Greece_20x20, &H408)
      Menu_AppendItem(em_SouthEuropean.DropDown, "意大利语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Italy_20x20, &H410)
      Menu_AppendItem(em_SouthEuropean.DropDown, "葡萄牙语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Portugal_20x20, &H816)
      Menu_AppendItem(em_SouthEuropean.DropDown, "罗曼什语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, &H417)
      Menu_AppendItem(em_SouthEuropean.DropDown, "西班牙语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Spain_20x20, &HC0A)
      Menu_AppendItem(em_SouthEuropean.DropDown, "瑞士意大利语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, &H810)

      'Build Western Europe Languages
      Menu_AppendItem(em_WestEuropean.DropDown, "奥地利", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Austria_20x20, &HC07)
      Menu_AppendItem(em_WestEuropean.DropDown, "比利时", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belgium_20x20, &H813)
      Menu_AppendItem(em_WestEuropean.DropDown, "布列塔尼", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Breton_20x20, &H47E)
      Menu_AppendItem(em_WestEuropean.DropDown, "英国", AddressOf CultureClicked, My.Resources.Res_CultureFlags.UK_20x20, &H809)
      Menu_AppendItem(em_WestEuropean.DropDown, "荷兰", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Netherlands_20x20, &H413)
      Menu_AppendItem(em_WestEuropean.DropDown, "弗里斯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Fryslan_20x20, &H462)
      Menu_AppendItem(em_WestEuropean.DropDown, "盖尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.IrishGaelic_20x20, &H83C)
      Menu_AppendItem(em_WestEuropean.DropDown, "德国", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Germany_20x20, &H407)
      Menu_AppendItem(em_WestEuropean.DropDown, "爱尔兰", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ireland_20x20, &H1809)
      Menu_AppendItem(em_WestEuropean.DropDown, "列支敦士登", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lichtenstein_20x20, &H1407)
      Menu_AppendItem(em_WestEuropean.DropDown, "卢森堡语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, &H46E)
      Menu_AppendItem(em_WestEuropean.DropDown, "卢森堡德语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, &H1007)
      Menu_AppendItem(em_WestEuropean.DropDown, "瑞士", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, &H807)
      Menu_AppendItem(em_WestEuropean.DropDown, "威尔士", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Welsh_20x20, &H452)
      ' The label 比利时 appears both above and below this separator with different identifiers. Each
      ' item stores its own identifier, so the two select different cultures.
      Menu_AppendSeparator(em_WestEuropean.DropDown)
      Menu_AppendItem(em_WestEuropean.DropDown, "阿尔萨斯", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Alsace_20x20, &H484)
      Menu_AppendItem(em_WestEuropean.DropDown, "比利时", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belgium_20x20, &H80C)
      Menu_AppendItem(em_WestEuropean.DropDown, "法国", AddressOf CultureClicked, My.Resources.Res_CultureFlags.France_20x20, &H40C)
      Menu_AppendItem(em_WestEuropean.DropDown, "加利西亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Galicean_20x20, &H456)
      Menu_AppendItem(em_WestEuropean.DropDown, "卢森堡", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, &H140C)
      Menu_AppendItem(em_WestEuropean.DropDown, "马耳他", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Malta_20x20, &H43A)
      Menu_AppendItem(em_WestEuropean.DropDown, "摩纳哥", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Monaco_20x20, &H180C)
      Menu_AppendItem(em_WestEuropean.DropDown, "奥克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.France_20x20, &H482)
      Menu_AppendItem(em_WestEuropean.DropDown, "瑞士法语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, &H100C)

      'Build North America Languages
      Menu_AppendItem(na.DropDown, "美国", AddressOf CultureClicked, My.Resources.Res_CultureFlags.USA_20x20, &H409)
      Menu_AppendItem(na.DropDown, "加拿大英语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Canada_20x20, &H1009)
      Menu_AppendItem(na.DropDown, "加拿大法语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Canada_20x20, &HC0C)
      Menu_AppendItem(na.DropDown, "因纽特语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Inuktitut_20x20, &H85D)
      Menu_AppendItem(na.DropDown, "莫霍克语", AddressOf CultureClicked, Nothing, &H47C) 'Native North America Attestions Only
      ' Below this separator the list continues with more country and region leaves, including a
      ' second entry without a flag image.
      Menu_AppendSeparator(na.DropDown)
      Menu_AppendItem(na.DropDown, "伯利兹", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belize_20x20, &H2809)
      Menu_AppendItem(na.DropDown, "加勒比", AddressOf CultureClicked, Nothing, &H2409)
      Menu_AppendItem(na.DropDown, "哥斯达黎加", AddressOf CultureClicked, My.Resources.Res_CultureFlags.costaRica_20x20, &H140A)
      Menu_AppendItem(na.DropDown, "多米尼加", AddressOf CultureClicked, My.Resources.Res_CultureFlags.DominicanRepublic_20x20, &H1C0A)
      Menu_AppendItem(na.DropDown, "格陵兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Greenland_20x20, &H46F)
      Menu_AppendItem(na.DropDown, "危地马拉", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Guatemala_20x20, &H100A)
      Menu_AppendItem(na.DropDown, "洪都拉斯", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Honduras_20x20, &H480A)
      Menu_AppendItem(na.DropDown, "牙买加", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Jamaica_20x20, &H2009)
      Menu_AppendItem(na.DropDown, "基切语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Guatemala_20x20, &H486) 'Mayan
      Menu_AppendItem(na.DropDown, "墨西哥", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mexico_20x20, &H80A)
      Menu_AppendItem(na.DropDown, "尼加拉瓜", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nicaragua_20x20, &H4C0A)
      Menu_AppendItem(na.DropDown, "巴拿马", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Panama_20x20, &H180A)
      Menu_AppendItem(na.DropDown, "波多黎各", AddressOf CultureClicked, My.Resources.Res_CultureFlags.PuertoRico_20x20, &H500A)
      Menu_AppendItem(na.DropDown, "萨尔瓦多", AddressOf CultureClicked, My.Resources.Res_CultureFlags.ElSalvador_20x20, &H440A)

      'Build South America Languages
      Menu_AppendItem(sa.DropDown, "阿根廷", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Argentina_20x20, &H2C0A)
      Menu_AppendItem(sa.DropDown, "玻利维亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bolivia_20x20, &H400A)
      Menu_AppendItem(sa.DropDown, "巴西葡萄牙语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Brazil_20x20, &H416)
      Menu_AppendItem(sa.DropDown, "智利", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Chile_20x20, &H340A)
      Menu_AppendItem(sa.DropDown, "哥伦比亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Colombia_20x20, &H240A)
      Menu_AppendItem(sa.DropDown, "厄瓜多尔", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ecuador_20x20, &H300A)
      Menu_AppendItem(sa.DropDown, "马普敦衮语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mapudungun_20x20, &H47A)
      Menu_AppendItem(sa.DropDown, "巴拉圭", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Paraguay_20x20, &H3C0A)
      Menu_AppendItem(sa.DropDown, "秘鲁", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Peru_20x20, &H280A)
      Menu_AppendItem(sa.DropDown, "克丘亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bolivia_20x20, &H46B)
      Menu_AppendItem(sa.DropDown, "特立尼达", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Trinidad_20x20, &H2C09)
      Menu_AppendItem(sa.DropDown, "乌拉圭", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Uruguay_20x20, &H380A)
      Menu_AppendItem(sa.DropDown, "委内瑞拉", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Venezuela_20x20, &H200A)

      'Add menu handlers for closing and auto-opening the structure.
      AddMenuCloseHandlers(menu)
      ' Only leaves under these items get the mouse-down handler. as_EastAsian sits inside
      ' as_Main, so its leaves are reached by both calls. Leaves under every European list and
      ' under South America are reached as well.
      AddMenuItemHandlers(as_Main)
      AddMenuItemHandlers(af)
      AddMenuItemHandlers(au)
      ' A second subscription on these leaves does not change the outcome, because
      ' CultureMouseDown only assigns the flag from the button that was pressed.
      AddMenuItemHandlers(as_EastAsian)
      AddMenuItemHandlers(em_WestEuropean)
      AddMenuItemHandlers(em_EastEuropean)
      AddMenuItemHandlers(em_NorthEuropean)
      AddMenuItemHandlers(em_SouthEuropean)
      AddMenuItemHandlers(na)
      AddMenuItemHandlers(sa)
    End Sub

    ''' <summary>
    ''' Recursively attaches CultureClosing to the given dropdown and to every nested dropdown that
    ''' has items. Because it runs after each picker on the same root menu, dropdowns reached by the
    ''' first call are subscribed again. CultureClosing only sets e.Cancel, so repeated
    ''' subscriptions give the same result.
    ''' </summary>
    Private Sub AddMenuCloseHandlers(ByVal dropdown As ToolStripDropDown)
      ' Empty dropdowns are skipped. Leaf menu items own an empty DropDown too, and without this
      ' test each leaf would get a handler.
      If dropdown.Items.Count > 0 Then
        AddHandler dropdown.Closing, AddressOf CultureClosing
      End If

      ' Items are typed as Object because separators and other ToolStripItems share the
      ' collection. TryCast filters them down to menu items.
      For Each item As Object In dropdown.Items
        Dim menu_item = TryCast(item, ToolStripMenuItem)
        If menu_item IsNot Nothing Then
          ' Descends only into non-empty dropdowns, so the recursion ends at the leaves.
          If menu_item.DropDown.Items.Count > 0 Then AddMenuCloseHandlers(menu_item.DropDown)
        End If
      Next
    End Sub
    ''' <summary>
    ''' Walks the item's submenu depth-first. A ToolStripMenuItem with no children counts as a
    ''' pickable leaf and gets CultureMouseDown; one with children is descended into. For example,
    ''' starting at main, ro and then ro_fr are descended, and both the 比利时 leaf inside ro_fr and
    ''' the 法语 leaf directly under ro get the handler. The item passed in never gets the handler
    ''' itself.
    ''' </summary>
    Private Sub AddMenuItemHandlers(ByVal item As ToolStripMenuItem)
      For Each sub_item As Object In item.DropDown.Items
        Dim sub_menu_item = TryCast(sub_item, ToolStripMenuItem)
        If sub_menu_item IsNot Nothing Then
          ' An empty dropdown is how a leaf is recognised, so a grouping item that was declared
          ' but never filled would also be treated as a leaf.
          If sub_menu_item.DropDown.Items.Count = 0 Then
            AddHandler sub_menu_item.MouseDown, AddressOf CultureMouseDown
          Else
            AddMenuItemHandlers(sub_menu_item)
          End If
        End If
      Next
    End Sub

    ''' <summary>
    ''' The shared click handler for every picker leaf. It reads the Integer identifier from the
    ''' item's Tag and returns early when exactly one stored culture has that LCID; otherwise it
    ''' builds the CultureInfo before changing any state. For example, clicking the leaf tagged
    ''' &amp;H80C while the single stored culture has LCID &amp;H80C does nothing. With LCID
    ''' &amp;H40C stored instead, the data is replaced by the &amp;H80C culture.
    ''' </summary>
    Private Sub CultureClicked(sender As Object, e As System.EventArgs)
      ' Non-menu senders give Nothing here and are ignored.
      Dim item = TryCast(sender, ToolStripMenuItem)
      If item IsNot Nothing Then
        ' DirectCast throws when Tag is not a boxed Integer, and the CultureInfo constructor
        ' throws for identifiers the runtime does not recognise. Both land in the Catch, which
        ' drops the exception, so that click has no effect.
        Try
          'Clicked Items.
          Dim carray = DirectCast(item.Tag, Integer)
          Dim ci As CultureInfo

          ' The no-op check only runs for a single stored item. With none or several, a click
          ' replaces the whole list with one culture.
          If PersistentDataCount = 1 Then
            Dim g As Types.GH_Culture = Me.PersistentData.FirstItem(False)
            ' The item and its Value can each be Nothing, so both are tested before LCID is read.
            If g IsNot Nothing AndAlso g.Value IsNot Nothing AndAlso g.Value.LCID = carray Then
              'No changes. - Pointless to update.
              Exit Sub
            End If
          End If

          'Changes made, update.
          ci = New CultureInfo(carray)
          ' Runs after the CultureInfo is built, so a rejected identifier throws first and leaves
          ' both the undo history and PersistentData unchanged. The label includes the menu item's
          ' text, naming what was picked.
          Me.RecordPersistentDataEvent(String.Format("设置一个 {0}", item.Text))
          Me.PersistentData.Clear()
          Me.PersistentData.Append(New Types.GH_Culture(ci))
          ' Passing True requests a recompute with the new culture. It is the last step, after the
          ' data is fully replaced.
          Me.ExpireSolution(True)
        Catch ex As Exception
          'Failed to create CultureInfo class.
        End Try
      End If
    End Sub

    ''' <summary>
    ''' MouseDown fires on the press, before the click closes the dropdown, so the flag is set by
    ''' the time CultureClosing reads it.
    ''' </summary>
    Private Sub CultureMouseDown(ByVal sender As Object, ByVal e As Windows.Forms.MouseEventArgs)
      ' Any button other than the right one clears the flag, so a left press after a right press
      ' lets the menu close again.
      If (e.Button = Windows.Forms.MouseButtons.Right) Then
        m_preventMenuClose = True
      Else
        m_preventMenuClose = False
      End If
    End Sub
    ''' <summary>
    ''' Cancels a close only when it was caused by an item click after a right press. Closes for any
    ''' other reason go ahead, so the menu can still be dismissed by clicking elsewhere or by
    ''' keyboard.
    ''' </summary>
    Private Sub CultureClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripDropDownClosingEventArgs)
      ' Only the ItemClicked reason is examined. Every other close reason falls outside the Select
      ' and leaves e.Cancel untouched.
      Select Case e.CloseReason
        Case Windows.Forms.ToolStripDropDownCloseReason.ItemClicked
          If m_preventMenuClose Then
            e.Cancel = True
          End If
      End Select
    End Sub

#End Region
  End Class
End Namespace
