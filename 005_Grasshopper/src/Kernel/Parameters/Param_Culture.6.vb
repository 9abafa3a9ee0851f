Imports System.Windows.Forms
Imports System.Drawing
Imports System.Globalization
Imports System.ComponentModel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Attributes

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Persistent parameter holding GH_Culture values. Its context menu offers a text box, invariant
  ''' and default shortcuts, and two pickers (by language family and by region). Every menu choice
  ''' replaces the stored data with one culture and expires the solution.
  ''' </summary>
  Public Class Param_Culture
    Inherits GH_PersistentParam(Of GH_Culture)

    ''' <summary>
    ''' Initializes a new instance of the <see cref="Param_Culture" /> class.
    ''' </summary>
    Public Sub New()
      ' The category and subcategory strings decide where the parameter appears on the toolbar.
      MyBase.New(New GH_InstanceDescription("文化", "Culture", "包含一组文化说明符", "Params", "Primitive"))
    End Sub

    ''' <summary>
    ''' Supplies a new GH_Culture built with its parameterless constructor whenever the base class
    ''' asks for a blank instance of the parameter's type. Which culture that instance holds is
    ''' decided inside GH_Culture, not here. Nothing else in this class calls InstantiateT. Every
    ''' value that the menus and the text box store is built explicitly from a CultureInfo.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_Culture
      Return New GH_Culture()
    End Function

    ''' <summary>
    ''' Only a raw CultureInfo is wrapped here. Any other input returns Nothing, so this cast
    ''' produces no GH_Culture for it.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_Culture
      ' TypeOf gives False for Nothing, so a null input falls through to the final return without
      ' throwing. A subclass of CultureInfo also passes the test. DirectCast wraps that same
      ' object, because a cast of a reference type does not copy it.
      If TypeOf data Is CultureInfo Then
        Return New GH_Culture(DirectCast(data, CultureInfo))
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' This region overrides typical component functionality
    ''' </summary>
#Region "Standard methods"

    ''' <summary>
    ''' Provides an Icon for the component.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        ' The icon is read from the compiled resource set each time the property is queried. The
        ' getter keeps no copy of its own.
        Return My.Resources.Res_ObjectIcons.Param_Culture_24x24
      End Get
    End Property

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' A new Guid structure is parsed from the same literal on every read, so all calls return
        ' equal values. Callers can rely on equality between the results, not on identity.
        Return New Guid("{7FA15783-70DA-485C-98C0-A099E6988C3E}")
      End Get
    End Property
#End Region

    ''' <summary>
    ''' This region overrides the typical component layout
    ''' </summary>
#Region "UI methods"

    ''' <summary>
    ''' Interactive prompting is turned off for single values. Values come only from the menus, the
    ''' text box or connected sources.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Culture) As GH_GetterResult
      ' The ByRef value is never assigned, so whatever the caller passed in comes back unchanged
      ' with the cancel result.
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Prompting for multiple values is turned off in the same way.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Culture)) As GH_GetterResult
      ' The list passed ByRef is neither replaced nor modified before cancel is returned.
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Builds the single-value editor as a menu item whose drop-down holds one text box. Key
    ''' presses go to MenuSingleCultureValueKeyDown and each edit goes to
    ''' MenuSingleCultureValueTextChanged. Parsing, colouring and committing all happen in those two
    ''' handlers, not here.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      Dim cultureString As String = String.Empty
      ' The text box is prefilled only when there is exactly one persistent value. With none or
      ' several values it starts empty.
      If PersistentDataCount = 1 Then
        ' FirstItem can yield Nothing, and the next test then leaves the box empty. The text used
        ' is GH_Culture.ToString, the same form the Enter handler writes back after a commit, so
        ' reopening the menu shows what was last saved.
        Dim ghCulture As GH_Culture = PersistentData.FirstItem(False)
        If ghCulture IsNot Nothing Then
          cultureString = ghCulture.ToString()
        End If
      End If

      ' In Windows Forms, the ampersand in "(&S)" makes S the keyboard access key of the item. The
      ' same caption without the "(&S)" part, "设置文化", is also the undo label recorded when Enter
      ' commits a value.
      Dim menuItem = New ToolStripMenuItem($"设置{TypeName}(&S)")

      ' The text box goes into this item's own drop-down, so it appears only once the user opens
      ' the submenu. Both handlers are bound to this instance with AddressOf, so they read and
      ' change this parameter's persistent data.
      Dim textBox = GH_DocumentObject.Menu_AppendTextItem(menuItem.DropDown, cultureString, AddressOf MenuSingleCultureValueKeyDown, AddressOf MenuSingleCultureValueTextChanged, True, 200, True)

      Return menuItem
    End Function



    ''' <summary>
    ''' Colours the text live while the user types. Empty text stays in the normal colour and is not
    ''' treated as an error. Text that GH_Convert.ToCulture rejects at the Secondary level turns
    ''' red.
    ''' </summary>
    Private Sub MenuSingleCultureValueTextChanged(sender As GH_MenuTextBox, text As String)
      ' Only Length is tested, so text made of spaces does not count as empty. It goes through the
      ' conversion below and gets whatever colour that result gives.
      If text.Length = 0 Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      Else
        ' The parsed CultureInfo is thrown away and only the Boolean result decides the colour.
        ' Typing alone therefore never changes the stored data.
        Dim culture As CultureInfo = Nothing
        ' Uses the same conversion and level as the Enter handler, so red text marks exactly the
        ' input that Enter would discard.
        If GH_Convert.ToCulture(text, culture, GH_Conversion.Secondary) Then
          ' The colour has to be reset on success because it stays from one keystroke to the next.
          ' Without this line, text that turned red during a partial entry would stay red once it
          ' became valid.
          sender.TextBoxItem.ForeColor = SystemColors.WindowText
        Else
          ' Red text is the only error signal. No tooltip or message appears, and the text stays
          ' in the box so the user can keep editing it.
          sender.TextBoxItem.ForeColor = Color.Red
        End If
      End If
    End Sub

    ''' <summary>
    ''' Only Escape and Enter are handled. Every other key falls through the Select Case with
    ''' e.Handled left False, so ordinary typing is processed as usual.
    ''' </summary>
    Private Sub MenuSingleCultureValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Escape
          ' Escape closes every open level of the menu without touching the data. It records no
          ' undo entry, raises no change event and starts no recompute.
          sender.CloseEntireMenuStructure()

        Case Keys.Enter
          ' The text is read before any state changes, because a successful parse below overwrites
          ' sender.Text.
          Dim text As String = sender.Text
          ' Marks the key as handled so Enter is not also processed further by the menu.
          e.Handled = True
          ' The old value is cleared before the text is parsed. Text that does not parse leaves
          ' the parameter with no persistent data at all, not with the previous value, and the
          ' change is still announced and the solution still expired.
          RecordPersistentDataEvent($"设置{TypeName}")
          ' Worked example: two cultures are stored and the typed text fails to parse.
          ' RecordPersistentDataEvent first saves the two-item state, then Clear empties the data,
          ' the parse fails, and the parameter holds zero values. It stays that way until valid
          ' text is committed or the change is undone.
          PersistentData.Clear()
          Dim culture As CultureInfo = Nothing
          ' A successful parse always leaves exactly one stored value, whatever the count was
          ' before, because Clear has already run and only one Append follows.
          If GH_Convert.ToCulture(text, culture, GH_Conversion.Secondary) Then
            ' The parsed CultureInfo is wrapped once. That same wrapper is both stored and used
            ' for the display text below, so the box and the stored data show the same culture.
            Dim ghCulture As GH_Culture = New GH_Culture(culture)
            PersistentData.Append(ghCulture)
            ' Replaces the typed text with the stored culture's own string form, so the box shows
            ' what was actually saved.
            sender.Text = ghCulture.ToString()
          End If
          ' Announced even when nothing was appended, because the Clear above has already changed
          ' the data.
          OnObjectChanged(GH_ObjectEventType.PersistentData)
          ' The equality tests mean only Shift alone or Control alone closes the menus.
          ' Shift+Control together, or plain Enter, commits the value and leaves the text box open
          ' for more edits.
          If Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control Then
            ' Keys.Shift is 65536 and Keys.Control is 131072. Holding both makes ModifierKeys
            ' their combination, 196608, which equals neither value, so the test is False and the
            ' menus stay open.
            sender.CloseEntireMenuStructure()
          End If
          ' The recompute is requested after the decision about closing the menus. It also runs
          ' when the parse failed, so downstream objects see the now-empty parameter.
          ExpireSolution(True)
      End Select
    End Sub


    ''' <summary>
    ''' Adds the invariant and default shortcuts and then both pickers to the context menu. The base
    ''' call runs first, so the items the base class adds are already in the menu when the later
    ''' items are moved relative to the "设置文化(&amp;S)" caption.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)

      ' The items are enabled only while SourceCount is 0, that is, while no sources are connected
      ' to the parameter.
      Dim mnuInvariant = GH_DocumentObject.Menu_AppendItem(menu, "使用不变文化(&S)", AddressOf Menu_SetInvariantCulture, (SourceCount = 0))
      ' Each item is positioned against the item whose text is "设置文化(&S)". That text is built in
      ' Menu_CustomSingleValueItem as $"设置{TypeName}(&S)", so it only matches while TypeName
      ' returns "文化". Changing either string means this lookup no longer finds the item.
      Menu_MoveItem(mnuInvariant, False, "设置文化(&S)")
      ' The default item uses the same SourceCount = 0 rule as the invariant item. Worked example:
      ' with one connected source, SourceCount is 1, the expression is False and the item is
      ' disabled.
      Dim mnuDefault = GH_DocumentObject.Menu_AppendItem(menu, "使用默认文化(&S)", AddressOf Menu_SetDefaultCulture, (SourceCount = 0))
      Menu_MoveItem(mnuDefault, False, "设置文化(&S)")

      ' The tooltips are set on the returned items after they are created. They only describe the
      ' items, and no code in this class reads them.
      mnuInvariant.ToolTipText = "不变文化是基于英语，但没有具体的位置。"
      ' The tooltip's claim of US-English matches the 1033 used in Menu_SetDefaultCulture. Keep
      ' the two in step if either one changes.
      mnuDefault.ToolTipText = "Rhino和Grasshopper的默认文化是US-English。"

      ' The family picker runs first. It resets m_preventMenuClose and attaches close handlers to
      ' every drop-down that exists at that moment. The geographical submenu is not among them,
      ' because it is built on the next line.
      Menu_AddLanguageFamilyPicker(menu)
      ' The geographical picker resets the flag again and walks the whole menu once more. The
      ' drop-downs already wired by the previous call therefore get CultureClosing attached a
      ' second time. CultureClosing only sets e.Cancel, so it gives the same result however many
      ' times it runs. Any side effect added to it would run once per attachment.
      Menu_AddGeographicalPicker(menu)

    End Sub


    ''' <summary>
    ''' Replaces all stored data with CultureInfo.InvariantCulture. Worked example: two stored
    ''' invariant values give PersistentDataCount 2, so the early-return test is skipped. An undo
    ''' entry is recorded, both values are cleared and one invariant culture is appended. A second
    ''' click then finds count 1 with the invariant LCID and returns at once.
    ''' </summary>
    Private Sub Menu_SetInvariantCulture(sender As Object, e As EventArgs)

      If PersistentDataCount = 1 Then
        ' Value is tested for Nothing before LCID is read. The LCID it is compared with comes from
        ' the runtime's InvariantCulture, not from a literal.
        Dim firstItem = PersistentData.FirstItem(False)
        ' The LCID is compared rather than the CultureInfo object, so any stored culture with the
        ' invariant LCID counts as already set. A repeat click then adds no undo entry and no
        ' recompute.
        If firstItem.Value IsNot Nothing AndAlso firstItem.Value.LCID = CultureInfo.InvariantCulture.LCID Then Return
      End If

      ' The undo record is made before the data is cleared and replaced.
      RecordPersistentDataEvent("设为不变文化")
      ' Clear runs before Append, so the result is always exactly one value, whether none, one or
      ' many were stored before.
      PersistentData.Clear()
      ' InvariantCulture is passed in directly. Unlike the default-culture handler, this handler
      ' builds no new CultureInfo.
      PersistentData.Append(New GH_Culture(CultureInfo.InvariantCulture))
      ' A recompute is requested only on the path that changed the data. The early return above
      ' skips it.
      ExpireSolution(True)

    End Sub

    ''' <summary>
    ''' Works like the invariant handler, but stores a culture built from 1033. The leaf "美利坚" in
    ''' both pickers carries that same tag. Because both handlers compare LCIDs, the early return in
    ''' CultureClicked also fires when this shortcut set the value, and the early return here fires
    ''' when the leaf set it.
    ''' </summary>
    Private Sub Menu_SetDefaultCulture(sender As Object, e As EventArgs)

      ' A fresh CultureInfo is created on each call. Only its LCID takes part in the "already set"
      ' test below.
      Dim defaultCulture As New CultureInfo(1033)

      ' The early return mirrors Menu_SetInvariantCulture. It applies only when exactly one value
      ' is stored and that value has the default LCID.
      If PersistentDataCount = 1 Then
        Dim firstItem = PersistentData.FirstItem(False)
        ' Worked example: a culture stored by clicking "美利坚" has LCID 1033. The count is 1 and
        ' 1033 equals defaultCulture.LCID, so the handler returns without an undo entry or a
        ' recompute.
        If firstItem.Value IsNot Nothing AndAlso firstItem.Value.LCID = defaultCulture.LCID Then Return
      End If

      ' The undo entry has a fixed label that does not depend on which culture was stored before.
      RecordPersistentDataEvent("设为默认文化")
      PersistentData.Clear()
      ' Worked example: a stored culture with LCID 1031 fails the test above, because 1031 is not
      ' 1033. The handler records the undo entry, clears the data, appends the new culture and
      ' expires the solution.
      PersistentData.Append(New GH_Culture(defaultCulture))
      ExpireSolution(True)

    End Sub

    ''' <summary>
    ''' Several values are edited as multi-line text, one entry per line in the base editor.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      ' The multiline editor comes from the base helper. Splitting the lines and turning them into
      ' cultures happen there, and the text box handlers above do not apply to this editor.
      Return Menu_CreateMultilineTextEditItem()
    End Function


    ''' <summary>
    ''' This string is also part of the anchor text that the menu items in AppendAdditionalMenuItems
    ''' are positioned against.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
      Get
        ' This string is also spliced into the single-value caption and into the undo label
        ' recorded when Enter commits, so changing it changes both.
        Return "文化"
      End Get
    End Property

#End Region

    ''' <summary>
    ''' Shown in the secondary section and collapsed into a dropdown on the toolbar.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' The two GH_Exposure flags are combined with a bitwise Or into one value.
        Return GH_Exposure.dropdown Or GH_Exposure.secondary
      End Get
    End Property

#Region "Add Culture Pickers"

    ''' <summary>
    ''' Set by CultureMouseDown and read by CultureClosing. It is reset each time a picker is built,
    ''' so a right click from an earlier menu does not carry over.
    ''' </summary>
    Private m_preventMenuClose As Boolean = False

    ''' <summary>
    ''' Builds the "按语系" submenu. The family items are created first so that their order in the menu
    ''' is fixed before any cultures are added to them. Each leaf carries its LCID as the last
    ''' argument, which CultureClicked reads back from the item's tag.
    ''' </summary>
    Private Sub Menu_AddLanguageFamilyPicker(menu As ToolStripDropDown)
      m_preventMenuClose = False
      ' The submenu root has no click handler, so clicking it only opens its drop-down. Every
      ' selectable culture sits at least one level below it. "(&B)" makes B its access key, the
      ' same key the geographical root uses.
      Dim mnuLanguageFamilies = GH_DocumentObject.Menu_AppendItem(menu, "按语系(&B)")
      ' It is moved against the same caption as the two shortcut items, so the pickers and the
      ' shortcuts are all placed relative to the single-value item.
      Menu_MoveItem(mnuLanguageFamilies, False, "设置文化(&S)")

      ' Each family created here gets at least one culture further down. That keeps every family a
      ' branch with a non-empty drop-down for the two walkers called at the end of this method.
      Dim mnuFamilyGermanic = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "日耳曼语族")
      Dim mnuFamilyRoman = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "罗曼语族")
      Dim mnuFamilySlavic = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "斯拉夫语族")
      Dim mnuFamilyIndoAryan = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "印度-雅利安语族")
      Dim mnuFamilyIndia = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "中央印度")
      Dim mnuFamilyIran = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "伊朗语族")
      Dim mnuFamilyArmenian = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "亚美尼亚语族")
      Dim mnuFamilyCeltic = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "凯尔特语族")
      Dim mnuFamilyAlbanian = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "阿尔巴尼亚语族")
      Dim mnuFamilyGreek = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "希腊语族")
      Dim mnuFamilyBaltic = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "波罗的语族")
      ' Separators are not ToolStripMenuItem instances, so the TryCast in both walkers gives
      ' Nothing and they are skipped. Here they split the family list into three blocks.
      GH_DocumentObject.Menu_AppendSeparator(mnuLanguageFamilies.DropDown)

      Dim mnuFamilySemitic = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "闪米特语族")
      Dim mnuFamilyFinnoUgric = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "芬兰-乌戈尔语族")
      Dim mnuFamilyTurkic = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "突厥语族")
      Dim mnuFamilySinoTibetan = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "汉藏语系")
      Dim mnuFamilyJapanese = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "日本语系")
      Dim mnuFamilyKoreanic = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "朝鲜语系")
      Dim mnuFamilyAustronesian = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "马来－波利尼西亚语族")
      Dim mnuFamilyDravidian = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "达罗毗荼语系")
      Dim mnuFamilyNiger = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "尼日尔-刚果语系")
      GH_DocumentObject.Menu_AppendSeparator(mnuLanguageFamilies.DropDown)

      ' The family item and its only leaf share the label "巴斯克语". The family item has no handler,
      ' so only the leaf inside it sets a culture. The Khmer family is built the same way.
      Dim mnuFamilyBasque = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "巴斯克语")
      Dim mnuFamilyAfroAsiatic = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "亚非语系")
      Dim mnuFamilySouthCaucasian = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "南高加索语系")
      Dim mnuFamilyMongolian = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "蒙古语族")
      Dim mnuFamilyTaiKadai = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "壮侗语族")
      Dim mnuFamilyVietic = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "越语支")
      Dim mnuFamilyKhmer = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "高棉语")
      Dim mnuFamilyEskimoAleut = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "爱斯基摩-阿留申语系")
      Dim mnuFamilyIroquoian = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "易洛魁语系")
      Dim mnuFamilyMayan = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "马雅语系")
      Dim mnuFamilyQuechua = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "盖丘亚语系")
      Dim mnuFamilyArauconia = GH_DocumentObject.Menu_AppendItem(mnuLanguageFamilies.DropDown, "阿劳卡尼亚语系")
      ' Indo Aryan
      GH_DocumentObject.Menu_AppendItem(mnuFamilyIndoAryan.DropDown, "孟加拉语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bangladesh_20x20, 2117)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyIndoAryan.DropDown, "迪维西语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Maldives_20x20, 1125)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyIndoAryan.DropDown, "孔卡尼语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1111)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyIndoAryan.DropDown, "马拉地语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1102)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyIndoAryan.DropDown, "奥里亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1096)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyIndoAryan.DropDown, "梵语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1103)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyIndoAryan.DropDown, "僧伽罗语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SriLanka_20x20, 1115)
      ' Indian
      GH_DocumentObject.Menu_AppendItem(mnuFamilyIndia.DropDown, "乌尔都语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Pakistan_20x20, 1056)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyIndia.DropDown, "印地语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1081)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyIndia.DropDown, "旁遮普语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1094)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyIndia.DropDown, "古吉拉特语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1095)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyIndia.DropDown, "尼泊尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nepal_20x20, 1121)
      ' Iran
      GH_DocumentObject.Menu_AppendItem(mnuFamilyIran.DropDown, "塔吉克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tajikistan_20x20, 1064)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyIran.DropDown, "波斯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iran_20x20, 1065)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyIran.DropDown, "普什图语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Afganistan_20x20, 1123)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyIran.DropDown, "达利语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Afganistan_20x20, 1164)
      ' Celtic
      GH_DocumentObject.Menu_AppendItem(mnuFamilyCeltic.DropDown, "布列塔尼语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Breton_20x20, 1150)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyCeltic.DropDown, "盖尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.IrishGaelic_20x20, 2108)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyCeltic.DropDown, "威尔士语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Welsh_20x20, 1106)
      ' Roman = Italy, France
      GH_DocumentObject.Menu_AppendItem(mnuFamilyRoman.DropDown, "法语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.France_20x20, 1036)
      ' A nested group with no handler of its own. The French entries sit two levels below the
      ' family, and the recursive walkers reach them through this item because its drop-down is
      ' not empty.
      Dim mnuFR = GH_DocumentObject.Menu_AppendItem(mnuFamilyRoman.DropDown, "法语群组")
      ' The labels in this group name only a place. CultureClicked builds its undo label from
      ' mnu.Text, so clicking here records "设置比利时". The same tag in the geographical picker is
      ' labelled "比利时法语" and records "设置比利时法语".
      GH_DocumentObject.Menu_AppendItem(mnuFR.DropDown, "比利时", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belgium_20x20, 2060)
      GH_DocumentObject.Menu_AppendItem(mnuFR.DropDown, "卢森堡", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 5132)
      ' The label "加拿大" appears here with tag 3084 and again in the English group with tag 4105.
      ' The two clicks store different cultures but record the same undo label, "设置加拿大".
      GH_DocumentObject.Menu_AppendItem(mnuFR.DropDown, "加拿大", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Canada_20x20, 3084)
      GH_DocumentObject.Menu_AppendItem(mnuFR.DropDown, "摩纳哥", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Monaco_20x20, 6156)
      GH_DocumentObject.Menu_AppendItem(mnuFR.DropDown, "瑞士", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 4108)
      GH_DocumentObject.Menu_AppendSeparator(mnuFamilyRoman.DropDown)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyRoman.DropDown, "西班牙语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Spain_20x20, 3082)
      ' Built like the French group: a branch with no handler, holding region-labelled leaves
      ' under the Roman family. The walkers reach it through recursion.
      Dim mnuES = GH_DocumentObject.Menu_AppendItem(mnuFamilyRoman.DropDown, "西班牙语群组")
      GH_DocumentObject.Menu_AppendItem(mnuES.DropDown, "阿根廷", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Argentina_20x20, 11274)
      GH_DocumentObject.Menu_AppendItem(mnuES.DropDown, "玻利维亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bolivia_20x20, 16394)
      GH_DocumentObject.Menu_AppendItem(mnuES.DropDown, "智利", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Chile_20x20, 13322)
      GH_DocumentObject.Menu_AppendItem(mnuES.DropDown, "哥伦比亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Colombia_20x20, 9226)
      GH_DocumentObject.Menu_AppendItem(mnuES.DropDown, "厄瓜多尔", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ecuador_20x20, 12298)
      GH_DocumentObject.Menu_AppendItem(mnuES.DropDown, "巴拉圭", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Paraguay_20x20, 15370)
      GH_DocumentObject.Menu_AppendItem(mnuES.DropDown, "秘鲁", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Peru_20x20, 10250)
      GH_DocumentObject.Menu_AppendItem(mnuES.DropDown, "乌拉圭", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Uruguay_20x20, 14346)
      GH_DocumentObject.Menu_AppendItem(mnuES.DropDown, "委内瑞拉", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Venezuela_20x20, 8202)
      GH_DocumentObject.Menu_AppendItem(mnuES.DropDown, "墨西哥", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mexico_20x20, 2058)
      GH_DocumentObject.Menu_AppendItem(mnuES.DropDown, "尼加拉瓜", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nicaragua_20x20, 19466)
      GH_DocumentObject.Menu_AppendItem(mnuES.DropDown, "巴拿马", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Panama_20x20, 6154)
      GH_DocumentObject.Menu_AppendItem(mnuES.DropDown, "波多黎各", AddressOf CultureClicked, My.Resources.Res_CultureFlags.PuertoRico_20x20, 20490)
      GH_DocumentObject.Menu_AppendItem(mnuES.DropDown, "萨尔瓦多", AddressOf CultureClicked, My.Resources.Res_CultureFlags.ElSalvador_20x20, 17418)
      GH_DocumentObject.Menu_AppendItem(mnuES.DropDown, "哥斯达黎加", AddressOf CultureClicked, My.Resources.Res_CultureFlags.costaRica_20x20, 5130)
      GH_DocumentObject.Menu_AppendItem(mnuES.DropDown, "多米尼加", AddressOf CultureClicked, My.Resources.Res_CultureFlags.DominicanRepublic_20x20, 7178)
      GH_DocumentObject.Menu_AppendItem(mnuES.DropDown, "危地马拉", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Guatemala_20x20, 4106)
      GH_DocumentObject.Menu_AppendItem(mnuES.DropDown, "洪都拉斯", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Honduras_20x20, 18442)
      GH_DocumentObject.Menu_AppendSeparator(mnuFamilyRoman.DropDown)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyRoman.DropDown, "葡萄牙语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Portugal_20x20, 2070)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyRoman.DropDown, "巴西葡萄牙语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Brazil_20x20, 1046)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyRoman.DropDown, "意大利语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Italy_20x20, 1040)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyRoman.DropDown, "瑞士意大利语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 2064)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyRoman.DropDown, "加泰罗尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Catalonia_20x20, 1027)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyRoman.DropDown, "罗曼什语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 1047)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyRoman.DropDown, "罗马尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Romania_20x20, 1048)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyRoman.DropDown, "加利西亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Galicean_20x20, 1110)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyRoman.DropDown, "奥克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.France_20x20, 1154)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyRoman.DropDown, "科西嘉语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Corsica_20x20, 1155)
      ' Armenian
      GH_DocumentObject.Menu_AppendItem(mnuFamilyArmenian.DropDown, "亚美尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Armenia_20x20, 1067)
      ' Germanic
      GH_DocumentObject.Menu_AppendItem(mnuFamilyGermanic.DropDown, "英语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.UK_20x20, 2057)
      ' The regional English entries go into this group. The first English leaf, "英语", stays
      ' directly in the Germanic family above the group.
      Dim mnuEN = GH_DocumentObject.Menu_AppendItem(mnuFamilyGermanic.DropDown, "英语群组")
      ' Worked example: after "使用默认文化" was used, clicking this leaf finds one stored value with
      ' LCID 1033, which equals its tag. CultureClicked returns without an undo entry or a
      ' recompute.
      GH_DocumentObject.Menu_AppendItem(mnuEN.DropDown, "美利坚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.USA_20x20, 1033)
      GH_DocumentObject.Menu_AppendItem(mnuEN.DropDown, "爱尔兰英语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ireland_20x20, 6153)
      GH_DocumentObject.Menu_AppendItem(mnuEN.DropDown, "澳大利亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Australia_20x20, 3081)
      GH_DocumentObject.Menu_AppendItem(mnuEN.DropDown, "新西兰", AddressOf CultureClicked, My.Resources.Res_CultureFlags.NewZealand_20x20, 5129)
      GH_DocumentObject.Menu_AppendItem(mnuEN.DropDown, "加拿大", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Canada_20x20, 4105)
      GH_DocumentObject.Menu_AppendItem(mnuEN.DropDown, "新加坡", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Singapore_20x20, 18441)
      GH_DocumentObject.Menu_AppendItem(mnuEN.DropDown, "伯利兹", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belize_20x20, 10249)
      ' This leaf passes Nothing instead of a flag image. The handler and tag are passed as for
      ' the other leaves, so selecting it works the same way.
      GH_DocumentObject.Menu_AppendItem(mnuEN.DropDown, "加勒比地区", AddressOf CultureClicked, Nothing, 9225)
      GH_DocumentObject.Menu_AppendItem(mnuEN.DropDown, "牙买加", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Jamaica_20x20, 8201)
      GH_DocumentObject.Menu_AppendItem(mnuEN.DropDown, "多巴哥岛", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Trinidad_20x20, 11273)
      GH_DocumentObject.Menu_AppendItem(mnuEN.DropDown, "津巴布韦", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Zimbabwe_20x20, 12297)
      GH_DocumentObject.Menu_AppendSeparator(mnuFamilyGermanic.DropDown)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyGermanic.DropDown, "挪威语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Norway_20x20, 1044)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyGermanic.DropDown, "新挪威语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Norway_20x20, 2068)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyGermanic.DropDown, "丹麦语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Denmark_20x20, 1030)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyGermanic.DropDown, "瑞典语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sweden_20x20, 1053)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyGermanic.DropDown, "冰岛语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iceland_20x20, 1039)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyGermanic.DropDown, "法罗语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.FaroeIslands_20x20, 1080)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyGermanic.DropDown, "芬兰瑞典语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Finsk_20x20, 2077)
      GH_DocumentObject.Menu_AppendSeparator(mnuFamilyGermanic.DropDown)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyGermanic.DropDown, "德语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Germany_20x20, 1031)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyGermanic.DropDown, "奥地利德语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Austria_20x20, 3079)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyGermanic.DropDown, "瑞士德语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 2055)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyGermanic.DropDown, "卢森堡德语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 4103)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyGermanic.DropDown, "卢森堡语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 1134)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyGermanic.DropDown, "列支敦士登德语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lichtenstein_20x20, 5127)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyGermanic.DropDown, "阿尔萨斯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Alsace_20x20, 1156)
      GH_DocumentObject.Menu_AppendSeparator(mnuFamilyGermanic.DropDown)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyGermanic.DropDown, "荷兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Netherlands_20x20, 1043)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyGermanic.DropDown, "西弗里西语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Fryslan_20x20, 1122)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyGermanic.DropDown, "比利时荷兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belgium_20x20, 2067)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyGermanic.DropDown, "南非荷兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1078)
      ' This Greek leaf is appended between the Germanic and Baltic blocks, but it goes into the
      ' Greek family's own drop-down. Its place in the code therefore has no effect on the
      ' Germanic list.
      GH_DocumentObject.Menu_AppendItem(mnuFamilyGreek.DropDown, "希腊语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Greece_20x20, 1032)
      ' Baltic
      GH_DocumentObject.Menu_AppendItem(mnuFamilyBaltic.DropDown, "拉脱维亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Latvia_20x20, 1062)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyBaltic.DropDown, "立陶宛语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lithuania_20x20, 1063)
      ' Slavic
      GH_DocumentObject.Menu_AppendItem(mnuFamilySlavic.DropDown, "俄语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Russia_20x20, 1049)
      GH_DocumentObject.Menu_AppendItem(mnuFamilySlavic.DropDown, "捷克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Czech_20x20, 1029)
      GH_DocumentObject.Menu_AppendItem(mnuFamilySlavic.DropDown, "斯洛伐克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Slovakia_20x20, 1051)
      GH_DocumentObject.Menu_AppendItem(mnuFamilySlavic.DropDown, "波兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Poland_20x20, 1045)
      GH_DocumentObject.Menu_AppendItem(mnuFamilySlavic.DropDown, "乌克兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ukraine_20x20, 1058)
      GH_DocumentObject.Menu_AppendItem(mnuFamilySlavic.DropDown, "白俄罗斯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belarus_20x20, 1059)
      GH_DocumentObject.Menu_AppendItem(mnuFamilySlavic.DropDown, "保加利亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bulgaria_20x20, 1026)
      GH_DocumentObject.Menu_AppendItem(mnuFamilySlavic.DropDown, "克罗地亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Croatia_20x20, 1050)
      GH_DocumentObject.Menu_AppendItem(mnuFamilySlavic.DropDown, "塞尔维亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Serbia_20x20, 2074)
      GH_DocumentObject.Menu_AppendItem(mnuFamilySlavic.DropDown, "波斯尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bosnia_20x20, 5146)
      GH_DocumentObject.Menu_AppendItem(mnuFamilySlavic.DropDown, "黑山语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.MonteNegro_20x20, 6170)
      GH_DocumentObject.Menu_AppendItem(mnuFamilySlavic.DropDown, "马其顿语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Macedonia_20x20, 1071)
      GH_DocumentObject.Menu_AppendItem(mnuFamilySlavic.DropDown, "斯洛文尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Slovenia_20x20, 1060)
      GH_DocumentObject.Menu_AppendItem(mnuFamilySlavic.DropDown, "下索布语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sorbia_20x20, 2094)
      GH_DocumentObject.Menu_AppendItem(mnuFamilySlavic.DropDown, "上索布语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sorbia_20x20, 1070)
      ' Finno Ugric = Hungary
      GH_DocumentObject.Menu_AppendItem(mnuFamilyFinnoUgric.DropDown, "匈牙利语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Hungary_20x20, 1038)
      ' This separator leaves "匈牙利语" alone above the other Finno-Ugric entries.
      GH_DocumentObject.Menu_AppendSeparator(mnuFamilyFinnoUgric.DropDown)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyFinnoUgric.DropDown, "爱沙尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Estonia_20x20, 1061)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyFinnoUgric.DropDown, "芬兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Finland_20x20, 1035)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyFinnoUgric.DropDown, "萨米语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 7227)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyFinnoUgric.DropDown, "吕勒萨米语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 5179)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyFinnoUgric.DropDown, "伊纳里萨米语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 9275)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyFinnoUgric.DropDown, "斯科尔特萨米语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 8251)
      ' Basque
      GH_DocumentObject.Menu_AppendItem(mnuFamilyBasque.DropDown, "巴斯克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Basque_20x20, 1069)
      ' Albanian
      GH_DocumentObject.Menu_AppendItem(mnuFamilyAlbanian.DropDown, "阿尔巴尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Albanian_20x20, 1052)
      ' Afro Asiatic
      GH_DocumentObject.Menu_AppendItem(mnuFamilyAfroAsiatic.DropDown, "豪萨语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nigeria_20x20, 1128)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyAfroAsiatic.DropDown, "塔马齐格特语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tamazight_20x20, 2143)
      ' Semitic = Hebrew (Israel), Arabic and others
      GH_DocumentObject.Menu_AppendItem(mnuFamilySemitic.DropDown, "阿拉伯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SaudiArabia_20x20, 1025)
      ' Another branch without a handler. Its leaves carry the same tags as the country entries in
      ' the geographical picker's Africa and Middle East menus.
      Dim mnuAR = GH_DocumentObject.Menu_AppendItem(mnuFamilySemitic.DropDown, "阿拉伯语群组")
      GH_DocumentObject.Menu_AppendItem(mnuAR.DropDown, "阿尔及利亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Algeria_20x20, 5121)
      GH_DocumentObject.Menu_AppendItem(mnuAR.DropDown, "巴哈尼", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bahrain_20x20, 15361)
      GH_DocumentObject.Menu_AppendItem(mnuAR.DropDown, "埃及", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Egypt_20x20, 3073)
      GH_DocumentObject.Menu_AppendItem(mnuAR.DropDown, "阿联酋", AddressOf CultureClicked, My.Resources.Res_CultureFlags.UnitedArabEmirates_20x20, 14337)
      GH_DocumentObject.Menu_AppendItem(mnuAR.DropDown, "伊拉克", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iraq_20x20, 2049)
      GH_DocumentObject.Menu_AppendItem(mnuAR.DropDown, "约旦", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Jordan_20x20, 11265)
      GH_DocumentObject.Menu_AppendItem(mnuAR.DropDown, "科威特", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kuwait_20x20, 13313)
      GH_DocumentObject.Menu_AppendItem(mnuAR.DropDown, "黎巴嫩", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lebanon_20x20, 12289)
      GH_DocumentObject.Menu_AppendItem(mnuAR.DropDown, "利比亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Libya_20x20, 4097)
      GH_DocumentObject.Menu_AppendItem(mnuAR.DropDown, "摩洛哥", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Marocco_20x20, 6145)
      GH_DocumentObject.Menu_AppendItem(mnuAR.DropDown, "阿曼", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Oman_20x20, 8193)
      GH_DocumentObject.Menu_AppendItem(mnuAR.DropDown, "卡塔尔", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Qatar_20x20, 16385)
      GH_DocumentObject.Menu_AppendItem(mnuAR.DropDown, "叙利亚阿拉伯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Syria_20x20, 10241)
      GH_DocumentObject.Menu_AppendItem(mnuAR.DropDown, "突尼斯", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tunisia_20x20, 7169)
      GH_DocumentObject.Menu_AppendItem(mnuAR.DropDown, "也门", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Yemen_20x20, 9217)
      GH_DocumentObject.Menu_AppendSeparator(mnuFamilySemitic.DropDown)
      GH_DocumentObject.Menu_AppendItem(mnuFamilySemitic.DropDown, "希伯来语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Israel_20x20, 1037)
      GH_DocumentObject.Menu_AppendItem(mnuFamilySemitic.DropDown, "马耳他语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Malta_20x20, 1082)
      GH_DocumentObject.Menu_AppendItem(mnuFamilySemitic.DropDown, "叙利亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Syria_20x20, 1114)
      GH_DocumentObject.Menu_AppendItem(mnuFamilySemitic.DropDown, "阿姆哈拉语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ethiopia_20x20, 1118)
      ' Niger
      GH_DocumentObject.Menu_AppendItem(mnuFamilyNiger.DropDown, "茨瓦纳语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Setswana_20x20, 1074)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyNiger.DropDown, "科萨语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1076)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyNiger.DropDown, "祖鲁语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1077)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyNiger.DropDown, "斯瓦希里语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kenya_20x20, 1089)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyNiger.DropDown, "约鲁巴语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nigeria_20x20, 1130)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyNiger.DropDown, "塞索托语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sesotho_20x20, 1132)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyNiger.DropDown, "伊博语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Igbo_20x20, 1136)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyNiger.DropDown, "卢旺达语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Rwanda_20x20, 1159)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyNiger.DropDown, "沃洛夫语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Senegal_20x20, 1160)
      ' Turkic
      GH_DocumentObject.Menu_AppendItem(mnuFamilyTurkic.DropDown, "土耳其语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Turkey_20x20, 1055)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyTurkic.DropDown, "阿塞拜疆语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Azerbaijan_20x20, 1068)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyTurkic.DropDown, "哈萨克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kazakhstan_20x20, 1087)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyTurkic.DropDown, "柯尔克孜语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kyrgyzstan_20x20, 1088)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyTurkic.DropDown, "土库曼语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Turkmenistan_20x20, 1090)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyTurkic.DropDown, "乌孜别克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Uzbekistan_20x20, 1091)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyTurkic.DropDown, "鞑靼语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tatar_20x20, 1092)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyTurkic.DropDown, "巴什基尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bashkir_20x20, 1133)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyTurkic.DropDown, "维吾尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1152)
      ' Like the Mohawk leaf, this one passes Nothing for the image. Only the image differs from
      ' the other leaves.
      GH_DocumentObject.Menu_AppendItem(mnuFamilyTurkic.DropDown, "雅库特语", AddressOf CultureClicked, Nothing, 1157)
      ' South Caucasus
      GH_DocumentObject.Menu_AppendItem(mnuFamilySouthCaucasian.DropDown, "格鲁吉亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Georgia_20x20, 1079)
      ' Mongolian
      GH_DocumentObject.Menu_AppendItem(mnuFamilyMongolian.DropDown, "蒙古语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mongolia_20x20, 1104)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyMongolian.DropDown, "传统蒙古文", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mongolia_20x20, 2128)
      ' Sino Tibetan
      GH_DocumentObject.Menu_AppendItem(mnuFamilySinoTibetan.DropDown, "简体中文", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 2052)
      GH_DocumentObject.Menu_AppendItem(mnuFamilySinoTibetan.DropDown, "彝语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1144)
      ' The tag is not checked here. CultureClicked passes it unchanged to New CultureInfo.
      GH_DocumentObject.Menu_AppendItem(mnuFamilySinoTibetan.DropDown, "中华", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 4)
      GH_DocumentObject.Menu_AppendItem(mnuFamilySinoTibetan.DropDown, "香港", AddressOf CultureClicked, My.Resources.Res_CultureFlags.HongKong_20x20, 3076)
      GH_DocumentObject.Menu_AppendItem(mnuFamilySinoTibetan.DropDown, "澳门", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Macao_20x20, 5124)
      GH_DocumentObject.Menu_AppendItem(mnuFamilySinoTibetan.DropDown, "台湾", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Taiwan_20x20, 1028)
      GH_DocumentObject.Menu_AppendItem(mnuFamilySinoTibetan.DropDown, "藏语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tibet_20x20, 1105)
      ' Japanese
      GH_DocumentObject.Menu_AppendItem(mnuFamilyJapanese.DropDown, "日语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Japan_20x20, 1041)
      ' Koreanic
      GH_DocumentObject.Menu_AppendItem(mnuFamilyKoreanic.DropDown, "韩语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Korea_20x20, 1042)
      ' Tai-Kadai
      GH_DocumentObject.Menu_AppendItem(mnuFamilyTaiKadai.DropDown, "泰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Thailand_20x20, 1054)
      GH_DocumentObject.Menu_AppendItem(mnuFamilySinoTibetan.DropDown, "老挝语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1108)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyVietic.DropDown, "越南语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Vietnam_20x20, 1066)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyKhmer.DropDown, "高棉语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Cambodia_20x20, 1107)
      ' Dravidian
      GH_DocumentObject.Menu_AppendItem(mnuFamilyDravidian.DropDown, "泰米尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1097)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyDravidian.DropDown, "泰卢固语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1098)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyDravidian.DropDown, "卡纳达语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1099)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyDravidian.DropDown, "马拉雅拉姆语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1100)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyAustronesian.DropDown, "印尼语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Indonesia_20x20, 1057)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyAustronesian.DropDown, "马来语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Malaysia_20x20, 1086)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyAustronesian.DropDown, "文莱", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Brunei_20x20, 2110)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyAustronesian.DropDown, "菲律宾语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Philippines_20x20, 1124)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyAustronesian.DropDown, "毛利语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Maori_20x20, 1153)
      ' Eskimo Aleut = Greenland
      GH_DocumentObject.Menu_AppendItem(mnuFamilyEskimoAleut.DropDown, "因纽特语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Inuktitut_20x20, 2141)
      GH_DocumentObject.Menu_AppendItem(mnuFamilyEskimoAleut.DropDown, "格陵兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Greenland_20x20, 1135)
      ' Iroquois
      GH_DocumentObject.Menu_AppendItem(mnuFamilyIroquoian.DropDown, "莫霍克语", AddressOf CultureClicked, Nothing, 1148)
      ' Mayan
      GH_DocumentObject.Menu_AppendItem(mnuFamilyMayan.DropDown, "基切语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Guatemala_20x20, 1158)
      ' Quechua
      GH_DocumentObject.Menu_AppendItem(mnuFamilyQuechua.DropDown, "盖丘亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bolivia_20x20, 1131)
      ' Araucanian
      GH_DocumentObject.Menu_AppendItem(mnuFamilyArauconia.DropDown, "马普切语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mapudungun_20x20, 1146)

      ' The family items are wired starting from the root family item, so every leaf at any depth
      ' below it is covered.
      AddMenuItemHandlers(mnuLanguageFamilies)
      ' At this point the menu holds the base items, the two shortcuts and this picker. The "按语系"
      ' root and every family drop-down get CultureClosing, because each of them is non-empty.
      AddMenuCloseHandlers(menu)
    End Sub

    ''' <summary>
    ''' Builds the "按地理位置" submenu in the same way. Several cultures here duplicate entries in the
    ''' family picker, and a pick from either menu sets the same LCID.
    ''' </summary>
    Private Sub Menu_AddGeographicalPicker(menu As ToolStripDropDown)
      m_preventMenuClose = False
      ' Like the family root, this root has no handler and only holds the continent items below
      ' it.
      Dim mnuGeo = GH_DocumentObject.Menu_AppendItem(menu, "按地理位置(&B)")
      Menu_MoveItem(mnuGeo, False, "设置文化(&S)")

      ' All continent and subregion branches are created before any culture is added. Asia gets
      ' three subregion branches and also direct leaves. Europe gets only subregion branches, so
      ' its drop-down holds no culture leaves of its own.
      Dim mnuGeoAfrica = GH_DocumentObject.Menu_AppendItem(mnuGeo.DropDown, "非洲")
      Dim mnuGeoAsia = GH_DocumentObject.Menu_AppendItem(mnuGeo.DropDown, "亚洲")
      ' The three Asian subregions are created before the Central Asian cultures are added, so the
      ' subregions come first in the Asia menu.
      Dim mnuGeoIndia = GH_DocumentObject.Menu_AppendItem(mnuGeoAsia.DropDown, "南亚次大陆")
      Dim mnuGeoMiddleEast = GH_DocumentObject.Menu_AppendItem(mnuGeoAsia.DropDown, "中东")
      Dim mnuGeoFarEast = GH_DocumentObject.Menu_AppendItem(mnuGeoAsia.DropDown, "远东")
      ' "澳大利亚" is used both as this continent's label and as the label of a leaf inside it, tagged
      ' 3081. Only the leaf has a handler.
      Dim mnuGeoAustralia = GH_DocumentObject.Menu_AppendItem(mnuGeo.DropDown, "澳大利亚")
      Dim mnuGeoEurope = GH_DocumentObject.Menu_AppendItem(mnuGeo.DropDown, "欧洲")
      Dim mnuGeoEasternEurope = GH_DocumentObject.Menu_AppendItem(mnuGeoEurope.DropDown, "东欧")
      Dim mnuGeoNorthernEurope = GH_DocumentObject.Menu_AppendItem(mnuGeoEurope.DropDown, "北欧")
      Dim mnuGeoSouthernEurope = GH_DocumentObject.Menu_AppendItem(mnuGeoEurope.DropDown, "南欧")
      Dim mnuGeoWesternEurope = GH_DocumentObject.Menu_AppendItem(mnuGeoEurope.DropDown, "西欧")
      Dim mnuGeoNorthAmerica = GH_DocumentObject.Menu_AppendItem(mnuGeo.DropDown, "北美洲")
      Dim mnuGeoSouthAmerica = GH_DocumentObject.Menu_AppendItem(mnuGeo.DropDown, "南美洲")

      ' Africa
      GH_DocumentObject.Menu_AppendItem(mnuGeoAfrica.DropDown, "南非荷兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1078)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAfrica.DropDown, "科萨语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1076)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAfrica.DropDown, "祖鲁语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1077)
      GH_DocumentObject.Menu_AppendSeparator(mnuGeoAfrica.DropDown)
      ' The Arabic variants here carry country names only, with the same tags as the family
      ' picker's Arabic group. A culture chosen in one picker is therefore treated as already set
      ' when it is picked again in the other.
      GH_DocumentObject.Menu_AppendItem(mnuGeoAfrica.DropDown, "阿尔及利亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Algeria_20x20, 5121)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAfrica.DropDown, "埃及", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Egypt_20x20, 3073)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAfrica.DropDown, "利比亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Libya_20x20, 4097)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAfrica.DropDown, "摩洛哥", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Marocco_20x20, 6145)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAfrica.DropDown, "突尼斯", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tunisia_20x20, 7169)
      GH_DocumentObject.Menu_AppendSeparator(mnuGeoAfrica.DropDown)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAfrica.DropDown, "阿姆哈拉语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ethiopia_20x20, 1118)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAfrica.DropDown, "豪萨语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nigeria_20x20, 1128)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAfrica.DropDown, "伊博语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Igbo_20x20, 1136)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAfrica.DropDown, "斯瓦希里语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kenya_20x20, 1089)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAfrica.DropDown, "卢旺达语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Rwanda_20x20, 1159)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAfrica.DropDown, "塞索托语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sesotho_20x20, 1132)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAfrica.DropDown, "茨瓦纳语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Setswana_20x20, 1074)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAfrica.DropDown, "塔马齐格特语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tamazight_20x20, 2143)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAfrica.DropDown, "沃洛夫语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Senegal_20x20, 1160)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAfrica.DropDown, "约鲁巴语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nigeria_20x20, 1130)
      ' Tag 12297 is also the "津巴布韦" entry in the English group. The label is the same in both
      ' pickers, so the undo label is the same too.
      GH_DocumentObject.Menu_AppendItem(mnuGeoAfrica.DropDown, "津巴布韦", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Zimbabwe_20x20, 12297)

      ' Asia
      ' Southern Asia
      GH_DocumentObject.Menu_AppendItem(mnuGeoIndia.DropDown, "孟加拉语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bangladesh_20x20, 2117)
      GH_DocumentObject.Menu_AppendItem(mnuGeoIndia.DropDown, "迪维西语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Maldives_20x20, 1125)
      GH_DocumentObject.Menu_AppendItem(mnuGeoIndia.DropDown, "尼泊尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nepal_20x20, 1121)
      GH_DocumentObject.Menu_AppendItem(mnuGeoIndia.DropDown, "乌尔都语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Pakistan_20x20, 1056)
      GH_DocumentObject.Menu_AppendItem(mnuGeoIndia.DropDown, "僧伽罗语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SriLanka_20x20, 1115)
      GH_DocumentObject.Menu_AppendSeparator(mnuGeoIndia.DropDown)
      GH_DocumentObject.Menu_AppendItem(mnuGeoIndia.DropDown, "古吉拉特语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1095)
      GH_DocumentObject.Menu_AppendItem(mnuGeoIndia.DropDown, "印地语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1081)
      GH_DocumentObject.Menu_AppendItem(mnuGeoIndia.DropDown, "卡纳达语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1099)
      GH_DocumentObject.Menu_AppendItem(mnuGeoIndia.DropDown, "孔卡尼语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1111)
      GH_DocumentObject.Menu_AppendItem(mnuGeoIndia.DropDown, "马拉雅拉姆语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1100)
      GH_DocumentObject.Menu_AppendItem(mnuGeoIndia.DropDown, "马拉地语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1102)
      GH_DocumentObject.Menu_AppendItem(mnuGeoIndia.DropDown, "奥里亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1096)
      GH_DocumentObject.Menu_AppendItem(mnuGeoIndia.DropDown, "旁遮普语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1094)
      GH_DocumentObject.Menu_AppendItem(mnuGeoIndia.DropDown, "梵语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1103)
      GH_DocumentObject.Menu_AppendItem(mnuGeoIndia.DropDown, "泰米尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1097)
      GH_DocumentObject.Menu_AppendItem(mnuGeoIndia.DropDown, "泰卢固语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1098)

      ' Middle East
      GH_DocumentObject.Menu_AppendItem(mnuGeoMiddleEast.DropDown, "阿拉伯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SaudiArabia_20x20, 1025)
      GH_DocumentObject.Menu_AppendItem(mnuGeoMiddleEast.DropDown, "巴哈尼", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bahrain_20x20, 15361)
      GH_DocumentObject.Menu_AppendItem(mnuGeoMiddleEast.DropDown, "阿联酋", AddressOf CultureClicked, My.Resources.Res_CultureFlags.UnitedArabEmirates_20x20, 14337)
      GH_DocumentObject.Menu_AppendItem(mnuGeoMiddleEast.DropDown, "希伯来语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Israel_20x20, 1037)
      GH_DocumentObject.Menu_AppendItem(mnuGeoMiddleEast.DropDown, "伊拉克", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iraq_20x20, 2049)
      GH_DocumentObject.Menu_AppendItem(mnuGeoMiddleEast.DropDown, "约旦", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Jordan_20x20, 11265)
      GH_DocumentObject.Menu_AppendItem(mnuGeoMiddleEast.DropDown, "科威特", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kuwait_20x20, 13313)
      GH_DocumentObject.Menu_AppendItem(mnuGeoMiddleEast.DropDown, "黎巴嫩", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lebanon_20x20, 12289)
      GH_DocumentObject.Menu_AppendItem(mnuGeoMiddleEast.DropDown, "阿曼", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Oman_20x20, 8193)
      GH_DocumentObject.Menu_AppendItem(mnuGeoMiddleEast.DropDown, "波斯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iran_20x20, 1065)
      GH_DocumentObject.Menu_AppendItem(mnuGeoMiddleEast.DropDown, "卡塔尔", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Qatar_20x20, 16385)
      GH_DocumentObject.Menu_AppendItem(mnuGeoMiddleEast.DropDown, "叙利亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Syria_20x20, 1114)
      GH_DocumentObject.Menu_AppendItem(mnuGeoMiddleEast.DropDown, "叙利亚阿拉伯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Syria_20x20, 10241)
      GH_DocumentObject.Menu_AppendItem(mnuGeoMiddleEast.DropDown, "土耳其语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Turkey_20x20, 1055)
      GH_DocumentObject.Menu_AppendItem(mnuGeoMiddleEast.DropDown, "也门", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Yemen_20x20, 9217)

      ' Far East
      GH_DocumentObject.Menu_AppendItem(mnuGeoFarEast.DropDown, "简体中文", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 2052)
      GH_DocumentObject.Menu_AppendItem(mnuGeoFarEast.DropDown, "老挝语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1108)
      GH_DocumentObject.Menu_AppendItem(mnuGeoFarEast.DropDown, "维吾尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1152)
      GH_DocumentObject.Menu_AppendItem(mnuGeoFarEast.DropDown, "彝语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1144)
      GH_DocumentObject.Menu_AppendItem(mnuGeoFarEast.DropDown, "中华", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 4)
      GH_DocumentObject.Menu_AppendItem(mnuGeoFarEast.DropDown, "香港", AddressOf CultureClicked, My.Resources.Res_CultureFlags.HongKong_20x20, 3076)
      GH_DocumentObject.Menu_AppendItem(mnuGeoFarEast.DropDown, "澳门", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Macao_20x20, 5124)
      GH_DocumentObject.Menu_AppendItem(mnuGeoFarEast.DropDown, "台湾", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Taiwan_20x20, 1028)
      GH_DocumentObject.Menu_AppendItem(mnuGeoFarEast.DropDown, "藏语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tibet_20x20, 1105)
      GH_DocumentObject.Menu_AppendSeparator(mnuGeoFarEast.DropDown)
      GH_DocumentObject.Menu_AppendItem(mnuGeoFarEast.DropDown, "文莱", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Brunei_20x20, 2110)
      GH_DocumentObject.Menu_AppendItem(mnuGeoFarEast.DropDown, "菲律宾语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Philippines_20x20, 1124)
      GH_DocumentObject.Menu_AppendItem(mnuGeoFarEast.DropDown, "印尼语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Indonesia_20x20, 1057)
      GH_DocumentObject.Menu_AppendItem(mnuGeoFarEast.DropDown, "日语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Japan_20x20, 1041)
      GH_DocumentObject.Menu_AppendItem(mnuGeoFarEast.DropDown, "高棉语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Cambodia_20x20, 1107)
      GH_DocumentObject.Menu_AppendItem(mnuGeoFarEast.DropDown, "韩语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Korea_20x20, 1042)
      GH_DocumentObject.Menu_AppendItem(mnuGeoFarEast.DropDown, "马来语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Malaysia_20x20, 1086)
      GH_DocumentObject.Menu_AppendItem(mnuGeoFarEast.DropDown, "蒙古语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mongolia_20x20, 1104)
      GH_DocumentObject.Menu_AppendItem(mnuGeoFarEast.DropDown, "传统蒙古文", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mongolia_20x20, 2128)
      ' "新加坡" uses tag 18441 and the same label here and in the English group, so both pickers
      ' record the same undo label for it.
      GH_DocumentObject.Menu_AppendItem(mnuGeoFarEast.DropDown, "新加坡", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Singapore_20x20, 18441)
      GH_DocumentObject.Menu_AppendItem(mnuGeoFarEast.DropDown, "泰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Thailand_20x20, 1054)
      GH_DocumentObject.Menu_AppendItem(mnuGeoFarEast.DropDown, "越南语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Vietnam_20x20, 1066)

      ' Central Asia and Caucasus
      GH_DocumentObject.Menu_AppendItem(mnuGeoAsia.DropDown, "亚美尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Armenia_20x20, 1067)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAsia.DropDown, "阿塞拜疆语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Azerbaijan_20x20, 1068)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAsia.DropDown, "巴什基尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bashkir_20x20, 1133)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAsia.DropDown, "达利语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Afganistan_20x20, 1164)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAsia.DropDown, "格鲁吉亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Georgia_20x20, 1079)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAsia.DropDown, "哈萨克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kazakhstan_20x20, 1087)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAsia.DropDown, "柯尔克孜语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kyrgyzstan_20x20, 1088)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAsia.DropDown, "普什图语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Afganistan_20x20, 1123)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAsia.DropDown, "塔吉克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tajikistan_20x20, 1064)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAsia.DropDown, "鞑靼语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tatar_20x20, 1092)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAsia.DropDown, "土库曼语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Turkmenistan_20x20, 1090)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAsia.DropDown, "乌孜别克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Uzbekistan_20x20, 1091)
      ' The image is Nothing here too, as in the family picker's entry with tag 1157.
      GH_DocumentObject.Menu_AppendItem(mnuGeoAsia.DropDown, "雅库特语", AddressOf CultureClicked, Nothing, 1157)

      ' Australia
      GH_DocumentObject.Menu_AppendItem(mnuGeoAustralia.DropDown, "澳大利亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Australia_20x20, 3081)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAustralia.DropDown, "新西兰", AddressOf CultureClicked, My.Resources.Res_CultureFlags.NewZealand_20x20, 5129)
      GH_DocumentObject.Menu_AppendItem(mnuGeoAustralia.DropDown, "毛利语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Maori_20x20, 1153)

      ' Eastern Europe
      GH_DocumentObject.Menu_AppendItem(mnuGeoEasternEurope.DropDown, "阿尔巴尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Albanian_20x20, 1052)
      GH_DocumentObject.Menu_AppendItem(mnuGeoEasternEurope.DropDown, "白俄罗斯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belarus_20x20, 1059)
      GH_DocumentObject.Menu_AppendItem(mnuGeoEasternEurope.DropDown, "保加利亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bulgaria_20x20, 1026)
      GH_DocumentObject.Menu_AppendItem(mnuGeoEasternEurope.DropDown, "波斯尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bosnia_20x20, 5146)
      GH_DocumentObject.Menu_AppendItem(mnuGeoEasternEurope.DropDown, "捷克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Czech_20x20, 1029)
      GH_DocumentObject.Menu_AppendItem(mnuGeoEasternEurope.DropDown, "克罗地亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Croatia_20x20, 1050)
      ' This call runs before the Northern Europe block below, so "爱沙尼亚语" becomes the first entry
      ' in the Northern Europe submenu, ahead of "丹麦语".
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthernEurope.DropDown, "爱沙尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Estonia_20x20, 1061)
      GH_DocumentObject.Menu_AppendItem(mnuGeoEasternEurope.DropDown, "匈牙利语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Hungary_20x20, 1038)
      GH_DocumentObject.Menu_AppendItem(mnuGeoEasternEurope.DropDown, "立陶宛语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lithuania_20x20, 1063)
      GH_DocumentObject.Menu_AppendItem(mnuGeoEasternEurope.DropDown, "拉脱维亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Latvia_20x20, 1062)
      GH_DocumentObject.Menu_AppendItem(mnuGeoEasternEurope.DropDown, "马其顿语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Macedonia_20x20, 1071)
      GH_DocumentObject.Menu_AppendItem(mnuGeoEasternEurope.DropDown, "黑山语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.MonteNegro_20x20, 6170)
      GH_DocumentObject.Menu_AppendItem(mnuGeoEasternEurope.DropDown, "波兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Poland_20x20, 1045)
      GH_DocumentObject.Menu_AppendItem(mnuGeoEasternEurope.DropDown, "罗马尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Romania_20x20, 1048)
      GH_DocumentObject.Menu_AppendItem(mnuGeoEasternEurope.DropDown, "俄语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Russia_20x20, 1049)
      GH_DocumentObject.Menu_AppendItem(mnuGeoEasternEurope.DropDown, "塞尔维亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Serbia_20x20, 2074)
      GH_DocumentObject.Menu_AppendItem(mnuGeoEasternEurope.DropDown, "斯洛伐克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Slovakia_20x20, 1051)
      GH_DocumentObject.Menu_AppendItem(mnuGeoEasternEurope.DropDown, "斯洛文尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Slovenia_20x20, 1060)
      GH_DocumentObject.Menu_AppendItem(mnuGeoEasternEurope.DropDown, "下索布语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sorbia_20x20, 2094)
      GH_DocumentObject.Menu_AppendItem(mnuGeoEasternEurope.DropDown, "上索布语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sorbia_20x20, 1070)
      GH_DocumentObject.Menu_AppendItem(mnuGeoEasternEurope.DropDown, "乌克兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ukraine_20x20, 1058)

      ' Northern Europe
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthernEurope.DropDown, "丹麦语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Denmark_20x20, 1030)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthernEurope.DropDown, "芬兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Finland_20x20, 1035)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthernEurope.DropDown, "芬兰瑞典语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Finsk_20x20, 2077)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthernEurope.DropDown, "法罗语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.FaroeIslands_20x20, 1080)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthernEurope.DropDown, "冰岛语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iceland_20x20, 1039)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthernEurope.DropDown, "挪威语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Norway_20x20, 1044)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthernEurope.DropDown, "新挪威语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Norway_20x20, 2068)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthernEurope.DropDown, "瑞典语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sweden_20x20, 1053)
      GH_DocumentObject.Menu_AppendSeparator(mnuGeoNorthernEurope.DropDown)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthernEurope.DropDown, "萨米语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 7227)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthernEurope.DropDown, "吕勒萨米语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 5179)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthernEurope.DropDown, "伊纳里萨米语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 9275)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthernEurope.DropDown, "斯科尔特萨米语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 8251)

      ' Southern Europe
      GH_DocumentObject.Menu_AppendItem(mnuGeoSouthernEurope.DropDown, "巴斯克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Basque_20x20, 1069)
      GH_DocumentObject.Menu_AppendItem(mnuGeoSouthernEurope.DropDown, "加泰罗尼亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Catalonia_20x20, 1027)
      GH_DocumentObject.Menu_AppendItem(mnuGeoSouthernEurope.DropDown, "科西嘉语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Corsica_20x20, 1155)
      GH_DocumentObject.Menu_AppendItem(mnuGeoSouthernEurope.DropDown, "希腊语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Greece_20x20, 1032)
      GH_DocumentObject.Menu_AppendItem(mnuGeoSouthernEurope.DropDown, "意大利语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Italy_20x20, 1040)
      GH_DocumentObject.Menu_AppendItem(mnuGeoSouthernEurope.DropDown, "葡萄牙语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Portugal_20x20, 2070)
      GH_DocumentObject.Menu_AppendItem(mnuGeoSouthernEurope.DropDown, "罗曼什语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 1047)
      GH_DocumentObject.Menu_AppendItem(mnuGeoSouthernEurope.DropDown, "西班牙语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Spain_20x20, 3082)
      GH_DocumentObject.Menu_AppendItem(mnuGeoSouthernEurope.DropDown, "瑞士意大利语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 2064)

      ' Western Europe
      GH_DocumentObject.Menu_AppendItem(mnuGeoWesternEurope.DropDown, "奥地利德语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Austria_20x20, 3079)
      GH_DocumentObject.Menu_AppendItem(mnuGeoWesternEurope.DropDown, "比利时荷兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belgium_20x20, 2067)
      GH_DocumentObject.Menu_AppendItem(mnuGeoWesternEurope.DropDown, "布列塔尼语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Breton_20x20, 1150)
      GH_DocumentObject.Menu_AppendItem(mnuGeoWesternEurope.DropDown, "英国", AddressOf CultureClicked, My.Resources.Res_CultureFlags.UK_20x20, 2057)
      GH_DocumentObject.Menu_AppendItem(mnuGeoWesternEurope.DropDown, "荷兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Netherlands_20x20, 1043)
      GH_DocumentObject.Menu_AppendItem(mnuGeoWesternEurope.DropDown, "西弗里西语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Fryslan_20x20, 1122)
      GH_DocumentObject.Menu_AppendItem(mnuGeoWesternEurope.DropDown, "盖尔语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.IrishGaelic_20x20, 2108)
      GH_DocumentObject.Menu_AppendItem(mnuGeoWesternEurope.DropDown, "德语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Germany_20x20, 1031)
      GH_DocumentObject.Menu_AppendItem(mnuGeoWesternEurope.DropDown, "爱尔兰英语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ireland_20x20, 6153)
      ' This label is in English, unlike its neighbours, and CultureClicked uses it as it stands,
      ' so the undo entry reads "设置Liechtensteiner". The family picker's entry with the same tag
      ' 5127 records "设置列支敦士登德语".
      GH_DocumentObject.Menu_AppendItem(mnuGeoWesternEurope.DropDown, "Liechtensteiner", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lichtenstein_20x20, 5127)
      GH_DocumentObject.Menu_AppendItem(mnuGeoWesternEurope.DropDown, "卢森堡语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 1134)
      GH_DocumentObject.Menu_AppendItem(mnuGeoWesternEurope.DropDown, "卢森堡德语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 4103)
      GH_DocumentObject.Menu_AppendItem(mnuGeoWesternEurope.DropDown, "瑞士德语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 2055)
      GH_DocumentObject.Menu_AppendItem(mnuGeoWesternEurope.DropDown, "威尔士语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Welsh_20x20, 1106)
      GH_DocumentObject.Menu_AppendSeparator(mnuGeoWesternEurope.DropDown)
      GH_DocumentObject.Menu_AppendItem(mnuGeoWesternEurope.DropDown, "阿尔萨斯语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Alsace_20x20, 1156)
      GH_DocumentObject.Menu_AppendItem(mnuGeoWesternEurope.DropDown, "比利时法语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belgium_20x20, 2060)
      GH_DocumentObject.Menu_AppendItem(mnuGeoWesternEurope.DropDown, "法语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.France_20x20, 1036)
      GH_DocumentObject.Menu_AppendItem(mnuGeoWesternEurope.DropDown, "加利西亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Galicean_20x20, 1110)
      GH_DocumentObject.Menu_AppendItem(mnuGeoWesternEurope.DropDown, "卢森堡法语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 5132)
      GH_DocumentObject.Menu_AppendItem(mnuGeoWesternEurope.DropDown, "马耳他语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Malta_20x20, 1082)
      GH_DocumentObject.Menu_AppendItem(mnuGeoWesternEurope.DropDown, "摩纳哥法语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Monaco_20x20, 6156)
      GH_DocumentObject.Menu_AppendItem(mnuGeoWesternEurope.DropDown, "奥克语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.France_20x20, 1154)
      GH_DocumentObject.Menu_AppendItem(mnuGeoWesternEurope.DropDown, "瑞士法语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 4108)

      ' North America
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthAmerica.DropDown, "美利坚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.USA_20x20, 1033)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthAmerica.DropDown, "加拿大英语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Canada_20x20, 4105)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthAmerica.DropDown, "加拿大法语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Canada_20x20, 3084)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthAmerica.DropDown, "因纽特语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Inuktitut_20x20, 2141)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthAmerica.DropDown, "莫霍克语", AddressOf CultureClicked, Nothing, 1148)
      GH_DocumentObject.Menu_AppendSeparator(mnuGeoNorthAmerica.DropDown)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthAmerica.DropDown, "伯利兹", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belize_20x20, 10249)
      ' Passes Nothing for the image and carries tag 9225, the same tag as "加勒比地区" in the English
      ' group.
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthAmerica.DropDown, "加勒比地区", AddressOf CultureClicked, Nothing, 9225)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthAmerica.DropDown, "哥斯达黎加", AddressOf CultureClicked, My.Resources.Res_CultureFlags.costaRica_20x20, 5130)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthAmerica.DropDown, "多米尼加", AddressOf CultureClicked, My.Resources.Res_CultureFlags.DominicanRepublic_20x20, 7178)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthAmerica.DropDown, "格陵兰语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Greenland_20x20, 1135)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthAmerica.DropDown, "危地马拉", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Guatemala_20x20, 4106)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthAmerica.DropDown, "洪都拉斯", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Honduras_20x20, 18442)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthAmerica.DropDown, "牙买加", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Jamaica_20x20, 8201)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthAmerica.DropDown, "基切语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Guatemala_20x20, 1158)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthAmerica.DropDown, "墨西哥", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mexico_20x20, 2058)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthAmerica.DropDown, "尼加拉瓜", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nicaragua_20x20, 19466)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthAmerica.DropDown, "巴拿马", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Panama_20x20, 6154)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthAmerica.DropDown, "波多黎各", AddressOf CultureClicked, My.Resources.Res_CultureFlags.PuertoRico_20x20, 20490)
      GH_DocumentObject.Menu_AppendItem(mnuGeoNorthAmerica.DropDown, "萨尔瓦多", AddressOf CultureClicked, My.Resources.Res_CultureFlags.ElSalvador_20x20, 17418)

      ' South America
      GH_DocumentObject.Menu_AppendItem(mnuGeoSouthAmerica.DropDown, "阿根廷", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Argentina_20x20, 11274)
      GH_DocumentObject.Menu_AppendItem(mnuGeoSouthAmerica.DropDown, "玻利维亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bolivia_20x20, 16394)
      GH_DocumentObject.Menu_AppendItem(mnuGeoSouthAmerica.DropDown, "巴西葡萄牙语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Brazil_20x20, 1046)
      GH_DocumentObject.Menu_AppendItem(mnuGeoSouthAmerica.DropDown, "智利", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Chile_20x20, 13322)
      GH_DocumentObject.Menu_AppendItem(mnuGeoSouthAmerica.DropDown, "哥伦比亚", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Colombia_20x20, 9226)
      GH_DocumentObject.Menu_AppendItem(mnuGeoSouthAmerica.DropDown, "厄瓜多尔", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ecuador_20x20, 12298)
      GH_DocumentObject.Menu_AppendItem(mnuGeoSouthAmerica.DropDown, "马普切语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mapudungun_20x20, 1146)
      GH_DocumentObject.Menu_AppendItem(mnuGeoSouthAmerica.DropDown, "巴拉圭", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Paraguay_20x20, 15370)
      GH_DocumentObject.Menu_AppendItem(mnuGeoSouthAmerica.DropDown, "秘鲁", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Peru_20x20, 10250)
      GH_DocumentObject.Menu_AppendItem(mnuGeoSouthAmerica.DropDown, "盖丘亚语", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bolivia_20x20, 1131)
      GH_DocumentObject.Menu_AppendItem(mnuGeoSouthAmerica.DropDown, "多巴哥岛", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Trinidad_20x20, 11273)
      GH_DocumentObject.Menu_AppendItem(mnuGeoSouthAmerica.DropDown, "乌拉圭", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Uruguay_20x20, 14346)
      GH_DocumentObject.Menu_AppendItem(mnuGeoSouthAmerica.DropDown, "委内瑞拉", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Venezuela_20x20, 8202)

      ' AddMenuCloseHandlers walks the whole context menu, including both pickers and the items
      ' added by the base class. Every drop-down in the tree can then have its item-click close
      ' cancelled after a right-button press.
      AddMenuCloseHandlers(menu)
      ' Each continent root is wired separately because mnuGeo itself is not passed in. A new
      ' continent added above also needs its own call here.
      AddMenuItemHandlers(mnuGeoAsia)
      AddMenuItemHandlers(mnuGeoAfrica)
      AddMenuItemHandlers(mnuGeoEurope)
      AddMenuItemHandlers(mnuGeoAustralia)
      AddMenuItemHandlers(mnuGeoNorthAmerica)
      ' Australia and the Americas hold only leaves, so these calls wire their leaves directly.
      ' The calls for Asia and Europe recurse into their subregions.
      AddMenuItemHandlers(mnuGeoSouthAmerica)

    End Sub

#End Region

#Region "Implementation of event handler"

    ''' <summary>
    ''' Only the tag decides the culture. The two pickers list the same LCID under different labels
    ''' (2057 appears as both "英语" and "英国"), and both select the same culture.
    ''' </summary>
    Private Sub CultureClicked(sender As Object, e As EventArgs)
      ' Every picker leaf is wired to this handler. For a sender that is not a ToolStripMenuItem,
      ' TryCast returns Nothing and the handler returns before the Try, so nothing is recorded.
      Dim mnu = TryCast(sender, ToolStripMenuItem)
      If mnu Is Nothing Then Return
      Try
        ' The tag must be the boxed Integer passed as the last argument when the item was added.
        ' Anything else throws here and is swallowed below, which leaves the data untouched.
        Dim lcid As Integer = DirectCast(mnu.Tag, Integer)


        ' Picking the culture that is already the single stored value returns early. No undo
        ' record is made and no new solution is run.
        If PersistentDataCount = 1 Then
          ' FirstItem may return Nothing and its Value may be Nothing, so both are tested before
          ' LCID is read. Worked example: with one stored value of LCID 1031, a click on a leaf
          ' tagged 1031 returns here, while a leaf tagged 3079 carries on.
          Dim firstCulture = PersistentData.FirstItem(False)
          If firstCulture IsNot Nothing AndAlso firstCulture.Value IsNot Nothing AndAlso firstCulture.Value.LCID = lcid Then Return
        End If

        ' The CultureInfo is built before anything is recorded or cleared. An LCID the runtime
        ' cannot create throws here, while the existing value is still in place.
        Dim ci = New CultureInfo(lcid)
        ' The undo entry is named from the clicked item's label. The same culture picked from the
        ' other picker gets a differently named entry.
        RecordPersistentDataEvent($"设置{mnu.Text}")
        ' The new value replaces all existing items, so after a pick the parameter always holds
        ' exactly one culture.
        PersistentData.Clear()
        ' The new CultureInfo ci is wrapped, not the tag. The stored value is whatever culture the
        ' runtime builds for that LCID.
        PersistentData.Append(New GH_Culture(ci))
        ' ExpireSolution is the last step, so a recompute starts only after the new value is in
        ' place.
        ExpireSolution(True)
      Catch ex As Exception

      End Try
    End Sub

    ''' <summary>
    ''' This runs on every mouse press on a leaf culture item, so the flag always reflects the last
    ''' button pressed. A later left click clears it again.
    ''' </summary>
    Private Sub CultureMouseDown(sender As Object, e As MouseEventArgs)
      ' A right press sets the flag, and any other button clears it. MouseDown fires before the
      ' click that would close the menu, so the flag is already current when CultureClosing checks
      ' the close reason. Items outside the pickers have no MouseDown handler, so pressing them
      ' leaves the flag as the last leaf press set it.
      If e.Button = Windows.Forms.MouseButtons.Right Then
        m_preventMenuClose = True
      Else
        m_preventMenuClose = False
      End If
    End Sub
    ''' <summary>
    ''' This cancels only closes caused by an item click, and only after a right-button press on a
    ''' leaf item. Closes caused by Escape, focus loss or clicking elsewhere still go through.
    ''' </summary>
    Private Sub CultureClosing(sender As Object, e As ToolStripDropDownClosingEventArgs)
      Dim reason = e.CloseReason
      ' Worked example: a right press on "德语" sets the flag, and the item-click close that follows
      ' arrives with reason ItemClicked and the flag True, so Cancel is set and the menu stays
      ' open. After a left press the flag is False, and the same close goes through.
      If reason = ToolStripDropDownCloseReason.ItemClicked AndAlso m_preventMenuClose Then
        e.Cancel = True
      End If
    End Sub
    ''' <summary>
    ''' Attaches CultureClosing to this drop-down and, recursively, to every non-empty submenu below
    ''' it. Empty drop-downs and separators are skipped.
    ''' </summary>
    Private Sub AddMenuCloseHandlers(dropdown As ToolStripDropDown)
      ' The top context menu gets the handler as well as the submenus, because the only condition
      ' is that the drop-down has items.
      If dropdown.Items.Count > 0 Then
        AddHandler dropdown.Closing, AddressOf CultureClosing
      End If
      ' Only this drop-down's own items are looped over. Deeper levels are reached through the
      ' recursive call, so nesting of any depth is covered.
      For Each item As Windows.Forms.ToolStripItem In dropdown.Items
        ' Separators and any other item that is not a ToolStripMenuItem fail the cast and are
        ' skipped, together with anything below them.
        Dim itm = TryCast(item, ToolStripMenuItem)
        If itm Is Nothing Then Continue For
        If itm.DropDown.Items.Count > 0 Then
          AddMenuCloseHandlers(itm.DropDown)
        End If
      Next
    End Sub
    ''' <summary>
    ''' Only leaf items, those without a submenu, get the MouseDown handler. Branch items are
    ''' recursed into instead, so a right click on a branch never sets the flag.
    ''' </summary>
    Private Sub AddMenuItemHandlers(item As ToolStripMenuItem)
      ' Takes a menu item rather than a drop-down, so the root passed in never gets the MouseDown
      ' handler itself. Only its descendants can.
      For Each it As Windows.Forms.ToolStripItem In item.DropDown.Items
        Dim itm = TryCast(it, ToolStripMenuItem)
        If itm Is Nothing Then Continue For
        ' Leaves are found by item count, so any item with an empty drop-down counts as a leaf.
        ' Worked example: "美利坚" has no children and gets the handler, while "英语群组" has eleven
        ' children and is recursed into.
        If itm.DropDown.Items.Count = 0 Then
          AddHandler itm.MouseDown, AddressOf CultureMouseDown
        Else
          ' Each call goes down one level. "美利坚" is reached from the "按语系" root, then through the
          ' Germanic family, then through the English group.
          AddMenuItemHandlers(itm)
        End If
      Next
    End Sub

#End Region
  End Class
End Namespace
