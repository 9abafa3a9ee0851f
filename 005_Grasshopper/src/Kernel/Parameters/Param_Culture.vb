' Implements a persistent parameter for GH_Culture values that are set from its context menu. The
' menu offers two quick commands, a validated text box, and two flag pickers grouped by language
' family and by region. Each menu path defined here clears PersistentData, appends at most one
' GH_Culture and expires the solution; the quick commands and picker clicks first ask
' HoldsOnlyCulture whether the request would change anything. Picker leaves carry an integer
' culture identifier that CultureClicked turns into a CultureInfo. The field m_preventMenuClose
' links CultureMouseDown, which notes the button pressed on a leaf, to CultureClosing, which
' cancels item-click closes after a right-button press.
Imports System.Globalization
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Derives from GH_PersistentParam(Of GH_Culture), so PersistentData, the undo recording, and the
  ''' multiline editor called below all come from the base class.
  ''' </summary>
  Public Class Param_Culture
    Inherits GH_PersistentParam(Of GH_Culture)

    ''' <summary>
    ''' Type label for the parameter; Menu_CustomSingleValueItem turns it into the title "Set
    ''' Culture", which is also the anchor string passed to Menu_MoveItem.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Culture"
      End Get
    End Property

    ''' <summary>
    ''' Base menu items come first; the two quick-set commands and the two pickers are appended
    ''' after them, each passed to Menu_MoveItem with "Set Culture" as the reference text.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)

      'Append invariant
      Dim ItemInvariant As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Set Invariant Culture", AddressOf Menu_SetInvariantCulture, SourceCount = 0)
      ' The Boolean SourceCount = 0 given when appending is True only while nothing is wired into
      ' the parameter, so these commands follow the wiring state.
      GH_DocumentObject.Menu_MoveItem(ItemInvariant, False, "Set Culture")
      ' Built exactly like the invariant item, but pointing at the default-culture handler.
      Dim ItemDefault As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Set Default Culture", AddressOf Menu_SetDefaultCulture, SourceCount = 0)
      GH_DocumentObject.Menu_MoveItem(ItemDefault, False, "Set Culture")

      ' Tooltips are set through the returned item references after the items have been placed, so
      ' the moves do not affect them.
      ItemInvariant.ToolTipText = "The Invariant Culture is based on English but has no specific location."
      ItemDefault.ToolTipText = "The Default Culture of Rhino and Grasshopper is US-English."

      ' Both pickers append into the same menu: the linguistic root first, then the geographic
      ' root.
      Menu_AddLanguageFamilyPicker(menu)
      Menu_AddGeographicalPicker(menu)
    End Sub

    ''' <summary>
    ''' True when the parameter holds exactly one stored value and that culture has this LCID.
    ''' LCIDs are compared, not CultureInfo instances, so a stored culture that was built some
    ''' other way still matches if the identifiers agree. FirstItem can return Nothing, and a
    ''' GH_Culture can hold no value; either case is no match.
    ''' </summary>
    Private Function HoldsOnlyCulture(lcid As Integer) As Boolean
      ' Because the count is checked first, zero or several stored values never match; with two
      ' identical cultures stored, a pick still goes ahead and collapses them into one value.
      If PersistentDataCount <> 1 Then Return False
      Dim first = PersistentData.FirstItem(False)
      Return first IsNot Nothing AndAlso first.Value IsNot Nothing AndAlso first.Value.LCID = lcid
    End Function

    ''' <summary>
    ''' Replaces whatever is stored with one invariant culture; HoldsOnlyCulture short-circuits the
    ''' case where that would change nothing, so no undo step or recomputation is created then.
    ''' </summary>
    Private Sub Menu_SetInvariantCulture(sender As Object, e As EventArgs)

      If HoldsOnlyCulture(CultureInfo.InvariantCulture.LCID) Then Return

      ' The undo step is recorded before Clear, while the old values are still present.
      RecordPersistentDataEvent("Set Invariant Culture")
      PersistentData.Clear()
      ' Whatever was stored before, exactly one item remains after this line.
      PersistentData.Append(New GH_Culture(CultureInfo.InvariantCulture))

      ' Expiring with True triggers a recomputation, so downstream objects see the new culture.
      ExpireSolution(True)

    End Sub
    ''' <summary>
    ''' Same pattern with identifier 1033. The picker entries "USA" and "American" carry the same
    ''' number, so once this command has run, clicking them does nothing.
    ''' </summary>
    Private Sub Menu_SetDefaultCulture(sender As Object, e As EventArgs)

      ' A fresh CultureInfo is created on every call, even when HoldsOnlyCulture then returns
      ' early.
      Dim default_culture As New CultureInfo(1033)

      ' The comparison is by LCID, so a stored culture that came from the text box and resolved to
      ' 1033 also counts as already set.
      If HoldsOnlyCulture(default_culture.LCID) Then Return

      ' This undo label differs from the invariant command's label.
      RecordPersistentDataEvent("Set Default Culture")
      PersistentData.Clear()
      PersistentData.Append(New GH_Culture(default_culture))

      ExpireSolution(True)

    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Two exposure flags are combined with Or into a single value.
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        ' The icon is read from the embedded resources each time the property is accessed.
        Return My.Resources.Res_ObjectIcons.Param_Culture_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        ' Constant identifier for the parameter type; the literal must stay unchanged so saved
        ' documents still resolve to this class.
        Return New Guid("{7FA15783-70DA-485C-98C0-A099E6988C3E}")
      End Get
    End Property

    Public Sub New()
      ' Fixed descriptive strings, the same for every instance.
      MyBase.New(New GH_InstanceDescription("Culture", "Culture", "Contains a collection of culture specifiers", "Params", "Primitive"))
    End Sub

    Protected Overrides Function InstantiateT() As Types.GH_Culture
      ' Blank-instance factory that the base class calls when it needs a new GH_Culture.
      Return New GH_Culture()
    End Function

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Culture
      ' Only CultureInfo objects are converted here; the parentheses around data do not change the
      ' type test.
      If TypeOf (data) Is CultureInfo Then
        Return New GH_Culture(DirectCast(data, CultureInfo))
      End If

      ' Everything else, Nothing included, gets Nothing back, meaning this override offers no
      ' conversion for it.
      Return Nothing
    End Function

    ''' <summary>
    ''' No interactive prompt exists for a single culture; the menu commands take its place.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Culture) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' The plural prompt also cancels and leaves the list argument unchanged.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Culture)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Menu_CustomSingleValueItem() As System.Windows.Forms.ToolStripMenuItem
      ' Stays empty unless exactly one value is stored, so a list of values opens the box blank.
      Dim culture As String = String.Empty
      If PersistentDataCount = 1 Then
        Dim first = PersistentData.FirstItem(False)
        ' VB evaluates comparison operators left to right, so this reads as (first Is Nothing) =
        ' False, that is, first is not Nothing.
        If first Is Nothing = False Then culture = first.ToString()
      End If

      ' The title is "Set " followed by TypeName, which gives "Set Culture".
      Dim menu As New ToolStripMenuItem(String.Format("Set {0}", TypeName))
      ' The text box is seeded with the current single value; key presses go to the KeyDown
      ' handler and every edit goes to the TextChanged handler.
      Dim textbox = GH_DocumentObject.Menu_AppendTextItem(menu.DropDown,
                                                          culture,
                                                          AddressOf MenuSingleCultureValueKeyDown,
                                                          AddressOf MenuSingleCultureValueTextChanged,
                                                          True, 200, True)
      ' The caller receives only the menu item; the text box reference stays in a local variable.
      Return menu
    End Function
    ''' <summary>
    ''' Colours the text as the user types and never writes PersistentData.
    ''' </summary>
    Private Sub MenuSingleCultureValueTextChanged(ByVal sender As GH_MenuTextBox, ByVal text As String)
      ' Empty text counts as neutral and gets the normal window text colour.
      If text.Length = 0 Then
        CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = System.Drawing.SystemColors.WindowText
      Else
        Dim temporary_value As String = text
        Dim culture As CultureInfo = Nothing

        ' Validation uses the same ToCulture call and GH_Conversion.Secondary mode as the Enter
        ' handler, so red text means Enter would store nothing.
        If GH_Convert.ToCulture(temporary_value, culture, GH_Conversion.Secondary) Then
          CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = System.Drawing.SystemColors.WindowText
        Else
          ' Text that ToCulture rejects is shown in red.
          CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = System.Drawing.Color.Red
        End If
      End If
    End Sub
    ''' <summary>
    ''' Enter commits the text, Escape closes the menu tree, and other keys are ignored here.
    ''' </summary>
    Private Sub MenuSingleCultureValueKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As System.Windows.Forms.KeyEventArgs)
      Select Case e.KeyCode
        ' Keys.Enter and Keys.Return are the same WinForms value, so this case matches the Return
        ' key.
        Case Keys.Enter
          Dim item As String = sender.Text

          e.Handled = True
          ' Unlike the picker paths, there is no no-change check here: Enter always records an
          ' undo step, even for the current value or for text that fails to parse.
          RecordPersistentDataEvent("Set Culture")
          ' The data is cleared before parsing, so rejected text leaves the parameter with no
          ' stored values rather than the previous culture.
          PersistentData.Clear()

          Dim culture As CultureInfo = Nothing
          ' On success exactly one GH_Culture is appended; on failure nothing is appended and
          ' culture stays Nothing.
          If GH_Convert.ToCulture(item, culture, GH_Conversion.Secondary) Then
            Dim goo As New GH_Culture(culture)
            PersistentData.Append(goo)
            ' The box is rewritten to the stored value's ToString form, replacing what the user
            ' typed.
            sender.Text = goo.ToString()
          End If

          ' Listeners are notified of the persistent-data change in both outcomes, because Clear
          ' ran either way.
          OnObjectChanged(GH_ObjectEventType.PersistentData)

          ' ModifierKeys is compared for equality, so exactly Shift or exactly Control closes the
          ' menu tree. Pressing both together gives Keys.Shift Or Keys.Control, which matches
          ' neither, so the menu stays open.
          If (Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control) Then sender.CloseEntireMenuStructure()
          ' The solution is expired in both outcomes, because the stored data changed either to
          ' the new value or to empty.
          ExpireSolution(True)

        Case Keys.Escape
          ' Escape only closes the menus; the last committed value is kept.
          sender.CloseEntireMenuStructure()
      End Select
    End Sub

    ''' <summary>
    ''' The multi-value entry is the base class's multiline editor, with no culture colouring.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Menu_CreateMultilineTextEditItem()
    End Function


#Region "Language Family Menu"
    ''' <summary>
    ''' Creates the linguistic-family picker: the root item, the family headers in display order,
    ''' the leaves appended into those headers, and then the handler walks. All headers are created
    ''' before any leaf, so the leaf sections can appear in any order in the source.
    ''' </summary>
    Private Sub Menu_AddLanguageFamilyPicker(menu As ToolStripDropDown)

      ' Cleared so that a right-press from an earlier menu session cannot block closing of this
      ' menu.
      m_preventMenuClose = False
      'Example: Swiss-Chinese, Luxemburg-German

      'Add Riveting Cultures
      Dim item As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "By Linguistic Family")

      ' The root item is anchored at the "Set Culture" entry, like the other items this class
      ' adds.
      GH_DocumentObject.Menu_MoveItem(item, False, "Set Culture")

      'Germanic
      Dim germanic_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Germanic")

      'Romance Class
      Dim romance_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Romance")

      'Slavic Class
      Dim slavic_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Slavic")

      'Indo-Aryan Clas
      Dim indoaryan_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Indo-Aryan")

      ' Header items get no handler or tag; they become submenus once leaves are appended to their
      ' DropDown.
      Dim centralindic_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Central Indic")

      'Iranian
      Dim iranian_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Iranian")

      'Armenian

      Dim armenian_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Armenian")

      'Celtic 

      Dim celtic_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Celtic")

      'Albanian
      Dim albanian_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Albanian")

      'Helllenic
      Dim hellenic_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Hellenic")

      'Baltic
      Dim baltic_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Baltic")

      'separator
      GH_DocumentObject.Menu_AppendSeparator(item.DropDown)

      'Semitic

      Dim semitic_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Semitic")

      'Fenno-Ugric
      Dim fenno_ugric_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Fenno-Ugric")

      'Turkic
      Dim turkic_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Turkic")

      'Sino-Tibetan
      Dim SinoTibetan_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Sino-Tibetan")

      'Japonic
      Dim japonic_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Japonic")

      'Koreanic
      Dim Koreanic_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Koreanic")

      'Malayo-Polynesian
      Dim malayo_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Malayo-Polynesian")

      'Dravidian
      Dim dravidian = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Dravidian")

      'Niger-Congo
      Dim nigercongo_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Niger-Congo")

      ' A second separator among the headers; its position follows the append order.
      GH_DocumentObject.Menu_AppendSeparator(item.DropDown)

      'Basque
      Dim basque_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Basque")

      'Afro-Asiatic
      Dim AfroAsiatic_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Afro-Asiatic")

      'Kartvelian
      Dim Kartvelian_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Kartvelian")

      'Mongolic
      Dim Mongolic_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Mongolic")

      'Tai-Kadai
      Dim tai_kadai_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Tai-Kadai")

      'Vietic
      Dim vietnamese_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Vietic")

      'Austro-Viternamese
      Dim Austro_Vietnamese_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Khmer")

      'Eskimo-Aleut
      Dim Eskimo_Aleut_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Eskimo-Aleut")

      'Iroquoian
      Dim Iroquoian_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Iroquoian")

      'Mayan
      Dim Mayan_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Mayan")

      'Quechuan
      Dim Quechuan_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Quechua")

      'Arauconian
      Dim Arauconian_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Arauconian")


      '-------------- Indo-Aryan -------------- '

      GH_DocumentObject.Menu_AppendItem(indoaryan_item.DropDown, "Bengali", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bangladesh_20x20, 2117)
      ' Each leaf carries a label, a flag image and an integer, and CultureClicked reads that
      ' integer from the clicked item's Tag. Clicking "Divehi" therefore ends up as
      ' CultureInfo(1125) with the undo text "Set Divehi".
      GH_DocumentObject.Menu_AppendItem(indoaryan_item.DropDown, "Divehi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Maldives_20x20, 1125)
      GH_DocumentObject.Menu_AppendItem(indoaryan_item.DropDown, "Konkani", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1111)
      GH_DocumentObject.Menu_AppendItem(indoaryan_item.DropDown, "Marathi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1102)
      GH_DocumentObject.Menu_AppendItem(indoaryan_item.DropDown, "Oriya", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1096)
      GH_DocumentObject.Menu_AppendItem(indoaryan_item.DropDown, "Sanskrit", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1103)
      GH_DocumentObject.Menu_AppendItem(indoaryan_item.DropDown, "Sinhala", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SriLanka_20x20, 1115)

      '-------------- Central Indic -------------- '
      GH_DocumentObject.Menu_AppendItem(centralindic_item.DropDown, "Urdu", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Pakistan_20x20, 1056)
      ' India_20x20 is reused by several entries, so identifiers such as 1081 for Hindi and 1094
      ' for Punjabi keep them distinct.
      GH_DocumentObject.Menu_AppendItem(centralindic_item.DropDown, "Hindi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1081)
      GH_DocumentObject.Menu_AppendItem(centralindic_item.DropDown, "Punjabi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1094)
      GH_DocumentObject.Menu_AppendItem(centralindic_item.DropDown, "Gujarati", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1095)
      GH_DocumentObject.Menu_AppendItem(centralindic_item.DropDown, "Nepali", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nepal_20x20, 1121)

      '----------- Iranian ----------- '

      GH_DocumentObject.Menu_AppendItem(iranian_item.DropDown, "Tajik", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tajikistan_20x20, 1064)
      ' Persian, Pashto and Dari: the last two share an image but not an identifier, 1123 against
      ' 1164.
      GH_DocumentObject.Menu_AppendItem(iranian_item.DropDown, "Persian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iran_20x20, 1065)
      GH_DocumentObject.Menu_AppendItem(iranian_item.DropDown, "Pashto", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Afganistan_20x20, 1123)
      GH_DocumentObject.Menu_AppendItem(iranian_item.DropDown, "Dari", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Afganistan_20x20, 1164)


      '----------- Celtic ----------- '

      GH_DocumentObject.Menu_AppendItem(celtic_item.DropDown, "Breton", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Breton_20x20, 1150)
      ' The Celtic header is filled with three leaves, each with its own image.
      GH_DocumentObject.Menu_AppendItem(celtic_item.DropDown, "Gaelic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.IrishGaelic_20x20, 2108)
      GH_DocumentObject.Menu_AppendItem(celtic_item.DropDown, "Welsh", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Welsh_20x20, 1106)

      '----------- Romance ----------- '

      'Western Romance
      GH_DocumentObject.Menu_AppendItem(romance_item.DropDown, "French", AddressOf CultureClicked, My.Resources.Res_CultureFlags.France_20x20, 1036)

      'Subgroup: Franco-Italic
      Dim stub = GH_DocumentObject.Menu_AppendItem(romance_item.DropDown, "French Group")

      ' Children of the French group; the group item itself has no handler, so only these leaves
      ' reach CultureClicked.
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Belges", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belgium_20x20, 2060)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Luxembourgeois", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 5132)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Canadiens", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Canada_20x20, 3084)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Monaco", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Monaco_20x20, 6156)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Suisses", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 4108)

      ' Separator between the French and Spanish blocks of the Romance submenu.
      GH_DocumentObject.Menu_AppendSeparator(romance_item.DropDown)


      'Subgroup: Ibero-Romance

      'Spanish Romance

      GH_DocumentObject.Menu_AppendItem(romance_item.DropDown, "Spanish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Spain_20x20, 3082)

      ' stub is reused here. All children of the French group were appended above, so reassigning
      ' it now only changes which DropDown the following lines target; a French-group line moved
      ' below this point would land in the Spanish group.
      stub = GH_DocumentObject.Menu_AppendItem(romance_item.DropDown, "Spanish Group")

      ' Spanish variants with distinct identifiers from 2058 up to 20490, each stored as a
      ' separate culture.
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Argentinian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Argentina_20x20, 11274)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Bolivian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bolivia_20x20, 16394)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Chilean", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Chile_20x20, 13322)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Colombian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Colombia_20x20, 9226)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Equadorian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ecuador_20x20, 12298)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Paraguayan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Paraguay_20x20, 15370)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Peruvian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Peru_20x20, 10250)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Uruguayan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Uruguay_20x20, 14346)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Venezuelan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Venezuela_20x20, 8202)

      ' These entries continue in the same Spanish group; blank lines in the source do not create
      ' separators.
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Mexican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mexico_20x20, 2058)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Nicaraguan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nicaragua_20x20, 19466)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Panamanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Panama_20x20, 6154)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Puerto Rican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.PuertoRico_20x20, 20490)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Salvadoran", AddressOf CultureClicked, My.Resources.Res_CultureFlags.ElSalvador_20x20, 17418)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Costa Rican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.costaRica_20x20, 5130)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Dominican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.DominicanRepublic_20x20, 7178)

      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Guatemalan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Guatemala_20x20, 4106)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Honduran", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Honduras_20x20, 18442)

      ' Separator before the remaining Romance leaves.
      GH_DocumentObject.Menu_AppendSeparator(romance_item.DropDown)

      'Portuguese Romance
      GH_DocumentObject.Menu_AppendItem(romance_item.DropDown, "Portuguese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Portugal_20x20, 2070)
      ' Brazilian (1046) is a sibling of Portuguese (2070). Choosing one after the other replaces
      ' the stored culture rather than adding to it, because CultureClicked clears first.
      GH_DocumentObject.Menu_AppendItem(romance_item.DropDown, "Brazilian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Brazil_20x20, 1046)

      'Subgroup franco-italic Romance
      GH_DocumentObject.Menu_AppendItem(romance_item.DropDown, "Italian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Italy_20x20, 1040)
      ' Svizzera and Romansh reuse the Switzerland image that Suisses used in the French group.
      GH_DocumentObject.Menu_AppendItem(romance_item.DropDown, "Svizzera", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 2064)
      GH_DocumentObject.Menu_AppendItem(romance_item.DropDown, "Catalan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Catalonia_20x20, 1027)
      GH_DocumentObject.Menu_AppendItem(romance_item.DropDown, "Romansh", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 1047)
      GH_DocumentObject.Menu_AppendItem(romance_item.DropDown, "Romanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Romania_20x20, 1048)
      GH_DocumentObject.Menu_AppendItem(romance_item.DropDown, "Galician", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Galicean_20x20, 1110)

      GH_DocumentObject.Menu_AppendItem(romance_item.DropDown, "Occitan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.France_20x20, 1154)
      GH_DocumentObject.Menu_AppendItem(romance_item.DropDown, "Corsican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Corsica_20x20, 1155)

      '----------- Armenian ----------- '
      GH_DocumentObject.Menu_AppendItem(armenian_item.DropDown, "Armenian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Armenia_20x20, 1067)

      '---------------- Germanic ---------------'
      'Also called Teutonic
      'Western Germanic

      'Anglo-Frisian
      GH_DocumentObject.Menu_AppendItem(germanic_item.DropDown, "English", AddressOf CultureClicked, My.Resources.Res_CultureFlags.UK_20x20, 2057)

      ' stub now points at the English group, which is appended right after the "English" leaf
      ' (2057).
      stub = GH_DocumentObject.Menu_AppendItem(germanic_item.DropDown, "English Group")

      ' This 1033 matches the identifier used by Menu_SetDefaultCulture.
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "USA", AddressOf CultureClicked, My.Resources.Res_CultureFlags.USA_20x20, 1033)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Irish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ireland_20x20, 6153)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Australian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Australia_20x20, 3081)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "New Zealand", AddressOf CultureClicked, My.Resources.Res_CultureFlags.NewZealand_20x20, 5129)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Canadian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Canada_20x20, 4105)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Singapore", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Singapore_20x20, 18441)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Belize", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belize_20x20, 10249)
      ' Nothing is passed as the image, so this entry shows no flag but still clicks through
      ' normally, since CultureClicked reads only Tag and Text.
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Caribbean", AddressOf CultureClicked, Nothing, 9225)

      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Jamaican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Jamaica_20x20, 8201)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Tobago", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Trinidad_20x20, 11273)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Zimbabwean", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Zimbabwe_20x20, 12297)


      'North Germanic
      'AKA Scandinavian
      GH_DocumentObject.Menu_AppendSeparator(germanic_item.DropDown)
      ' The North Germanic block follows a separator; separators in the Germanic submenu follow
      ' the append order.
      GH_DocumentObject.Menu_AppendItem(germanic_item.DropDown, "Norwegian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Norway_20x20, 1044)
      GH_DocumentObject.Menu_AppendItem(germanic_item.DropDown, "Nynorsk", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Norway_20x20, 2068)
      GH_DocumentObject.Menu_AppendItem(germanic_item.DropDown, "Danish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Denmark_20x20, 1030)
      GH_DocumentObject.Menu_AppendItem(germanic_item.DropDown, "Swedish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sweden_20x20, 1053)
      GH_DocumentObject.Menu_AppendItem(germanic_item.DropDown, "Icelandic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iceland_20x20, 1039)
      GH_DocumentObject.Menu_AppendItem(germanic_item.DropDown, "Faroese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.FaroeIslands_20x20, 1080)
      GH_DocumentObject.Menu_AppendItem(germanic_item.DropDown, "Finsk", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Finsk_20x20, 2077)

      'West Germanic
      GH_DocumentObject.Menu_AppendSeparator(germanic_item.DropDown)
      ' German variants after another separator, each with its own identifier.
      GH_DocumentObject.Menu_AppendItem(germanic_item.DropDown, "German", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Germany_20x20, 1031)
      GH_DocumentObject.Menu_AppendItem(germanic_item.DropDown, "Austrian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Austria_20x20, 3079)
      GH_DocumentObject.Menu_AppendItem(germanic_item.DropDown, "Swiss", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 2055)
      ' Luxemburger 4103 and Luxembourgish 1134 share an image but store different cultures.
      GH_DocumentObject.Menu_AppendItem(germanic_item.DropDown, "Luxemburger", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 4103)
      GH_DocumentObject.Menu_AppendItem(germanic_item.DropDown, "Luxembourgish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 1134)
      GH_DocumentObject.Menu_AppendItem(germanic_item.DropDown, "Liechtensteiner", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lichtenstein_20x20, 5127)
      GH_DocumentObject.Menu_AppendItem(germanic_item.DropDown, "Alsatian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Alsace_20x20, 1156)

      ' The final Germanic block: Dutch, Frisian, Belgian and Afrikaans.
      GH_DocumentObject.Menu_AppendSeparator(germanic_item.DropDown)
      GH_DocumentObject.Menu_AppendItem(germanic_item.DropDown, "Dutch", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Netherlands_20x20, 1043)
      GH_DocumentObject.Menu_AppendItem(germanic_item.DropDown, "Frisian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Fryslan_20x20, 1122)
      GH_DocumentObject.Menu_AppendItem(germanic_item.DropDown, "Belgian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belgium_20x20, 2067)
      GH_DocumentObject.Menu_AppendItem(germanic_item.DropDown, "Afrikaans", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1078)

      '----------- Helenic ----------- '

      GH_DocumentObject.Menu_AppendItem(hellenic_item.DropDown, "Greek", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Greece_20x20, 1032)

      '----------- Baltic ----------- '

      GH_DocumentObject.Menu_AppendItem(baltic_item.DropDown, "Latvian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Latvia_20x20, 1062)
      ' The Baltic pair completes the header with 1062 and 1063.
      GH_DocumentObject.Menu_AppendItem(baltic_item.DropDown, "Lithuanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lithuania_20x20, 1063)

      '----------- Slavic ----------- '

      'East Slavic
      GH_DocumentObject.Menu_AppendItem(slavic_item.DropDown, "Russian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Russia_20x20, 1049)

      'West Slavic
      GH_DocumentObject.Menu_AppendItem(slavic_item.DropDown, "Czech", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Czech_20x20, 1029)
      ' The Slavic leaves form one flat list with no separators; the blank lines only group the
      ' source.
      GH_DocumentObject.Menu_AppendItem(slavic_item.DropDown, "Slovak", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Slovakia_20x20, 1051)
      GH_DocumentObject.Menu_AppendItem(slavic_item.DropDown, "Polish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Poland_20x20, 1045)

      GH_DocumentObject.Menu_AppendItem(slavic_item.DropDown, "Ukrainian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ukraine_20x20, 1058)
      GH_DocumentObject.Menu_AppendItem(slavic_item.DropDown, "Belarusian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belarus_20x20, 1059)

      ' The remaining Slavic entries continue in the same list.
      GH_DocumentObject.Menu_AppendItem(slavic_item.DropDown, "Bulgarian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bulgaria_20x20, 1026)
      GH_DocumentObject.Menu_AppendItem(slavic_item.DropDown, "Croatian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Croatia_20x20, 1050)
      GH_DocumentObject.Menu_AppendItem(slavic_item.DropDown, "Serbian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Serbia_20x20, 2074)
      GH_DocumentObject.Menu_AppendItem(slavic_item.DropDown, "Bosnian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bosnia_20x20, 5146)
      GH_DocumentObject.Menu_AppendItem(slavic_item.DropDown, "Montenegrin", AddressOf CultureClicked, My.Resources.Res_CultureFlags.MonteNegro_20x20, 6170)
      GH_DocumentObject.Menu_AppendItem(slavic_item.DropDown, "Macedonian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Macedonia_20x20, 1071)
      GH_DocumentObject.Menu_AppendItem(slavic_item.DropDown, "Slovenian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Slovenia_20x20, 1060)

      ' The two Sorbian entries differ only by identifier, 2094 and 1070.
      GH_DocumentObject.Menu_AppendItem(slavic_item.DropDown, "Sorbian (Lower)", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sorbia_20x20, 2094)
      GH_DocumentObject.Menu_AppendItem(slavic_item.DropDown, "Sorbian (Upper)", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sorbia_20x20, 1070)


      '----------- Fenno-Ugric ----------- '
      'AKA Uralic
      GH_DocumentObject.Menu_AppendItem(fenno_ugric_item.DropDown, "Hungarian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Hungary_20x20, 1038)

      ' A separator keeps Hungarian apart from the entries below it.
      GH_DocumentObject.Menu_AppendSeparator(fenno_ugric_item.DropDown)

      'Figno Branch
      GH_DocumentObject.Menu_AppendItem(fenno_ugric_item.DropDown, "Estonian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Estonia_20x20, 1061)
      ' Finnish, then four Sami entries that share one image and differ by identifier: 7227, 5179,
      ' 9275 and 8251.
      GH_DocumentObject.Menu_AppendItem(fenno_ugric_item.DropDown, "Finnish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Finland_20x20, 1035)
      GH_DocumentObject.Menu_AppendItem(fenno_ugric_item.DropDown, "Sami", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 7227)
      GH_DocumentObject.Menu_AppendItem(fenno_ugric_item.DropDown, "Lule", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 5179)
      GH_DocumentObject.Menu_AppendItem(fenno_ugric_item.DropDown, "Inari", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 9275)
      GH_DocumentObject.Menu_AppendItem(fenno_ugric_item.DropDown, "Skolt", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 8251)

      '-------------- Basque-------------- '
      GH_DocumentObject.Menu_AppendItem(basque_item.DropDown, "Basque", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Basque_20x20, 1069)

      '-------------- Albanian -------------- '
      GH_DocumentObject.Menu_AppendItem(albanian_item.DropDown, "Albanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Albanian_20x20, 1052)

      '----------- Afroasiatic ----------- '
      GH_DocumentObject.Menu_AppendItem(AfroAsiatic_item.DropDown, "Hausa", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nigeria_20x20, 1128)
      ' CultureClicked copies this label into the undo text as "Set Tamazight (Berber)".
      GH_DocumentObject.Menu_AppendItem(AfroAsiatic_item.DropDown, "Tamazight (Berber)", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tamazight_20x20, 2143)

      '----------- Semitic ----------- '
      GH_DocumentObject.Menu_AppendItem(semitic_item.DropDown, "Arabic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SaudiArabia_20x20, 1025)
      ' stub is reassigned to the Arabic group; the earlier groups are already complete at this
      ' point.
      stub = GH_DocumentObject.Menu_AppendItem(semitic_item.DropDown, "Arabic Group")
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Algerian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Algeria_20x20, 5121)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Bahrani", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bahrain_20x20, 15361)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Egyptian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Egypt_20x20, 3073)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Emirati", AddressOf CultureClicked, My.Resources.Res_CultureFlags.UnitedArabEmirates_20x20, 14337)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Iraqi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iraq_20x20, 2049)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Jordanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Jordan_20x20, 11265)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Kuwaiti", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kuwait_20x20, 13313)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Lebanese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lebanon_20x20, 12289)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Libyan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Libya_20x20, 4097)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Moroccan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Marocco_20x20, 6145)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Omani", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Oman_20x20, 8193)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Qatar", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Qatar_20x20, 16385)

      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Syrian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Syria_20x20, 10241)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Tunis", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tunisia_20x20, 7169)
      GH_DocumentObject.Menu_AppendItem(stub.DropDown, "Yemeni", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Yemen_20x20, 9217)

      ' Separator between the Arabic group and the other Semitic leaves.
      GH_DocumentObject.Menu_AppendSeparator(semitic_item.DropDown)

      GH_DocumentObject.Menu_AppendItem(semitic_item.DropDown, "Hebrew", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Israel_20x20, 1037)
      GH_DocumentObject.Menu_AppendItem(semitic_item.DropDown, "Maltese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Malta_20x20, 1082)
      GH_DocumentObject.Menu_AppendItem(semitic_item.DropDown, "Syriac", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Syria_20x20, 1114)
      GH_DocumentObject.Menu_AppendItem(semitic_item.DropDown, "Amharic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ethiopia_20x20, 1118)

      '----------- Niger-Congo ----------- '
      GH_DocumentObject.Menu_AppendItem(nigercongo_item.DropDown, "Setswana", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Setswana_20x20, 1074)
      ' Niger-Congo leaves; several share the South Africa and Nigeria images with Germanic and
      ' Afro-Asiatic entries.
      GH_DocumentObject.Menu_AppendItem(nigercongo_item.DropDown, "isiXhosa ", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1076)
      GH_DocumentObject.Menu_AppendItem(nigercongo_item.DropDown, "isiZulu", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1077)
      GH_DocumentObject.Menu_AppendItem(nigercongo_item.DropDown, "Kiswahili", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kenya_20x20, 1089)
      GH_DocumentObject.Menu_AppendItem(nigercongo_item.DropDown, "Yoruba", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nigeria_20x20, 1130)
      GH_DocumentObject.Menu_AppendItem(nigercongo_item.DropDown, "Sesotho", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sesotho_20x20, 1132)
      GH_DocumentObject.Menu_AppendItem(nigercongo_item.DropDown, "Igbo", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Igbo_20x20, 1136)
      GH_DocumentObject.Menu_AppendItem(nigercongo_item.DropDown, "Kinyarwanda", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Rwanda_20x20, 1159)
      GH_DocumentObject.Menu_AppendItem(nigercongo_item.DropDown, "Wolof", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Senegal_20x20, 1160)

      '----------- Turkic ----------- '

      GH_DocumentObject.Menu_AppendItem(turkic_item.DropDown, "Turkish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Turkey_20x20, 1055)
      ' Turkic leaves, reused with the same identifiers under Asia and Middle East in the
      ' geographic tree.
      GH_DocumentObject.Menu_AppendItem(turkic_item.DropDown, "Azeri", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Azerbaijan_20x20, 1068)
      GH_DocumentObject.Menu_AppendItem(turkic_item.DropDown, "Kazakh", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kazakhstan_20x20, 1087)
      GH_DocumentObject.Menu_AppendItem(turkic_item.DropDown, "Kyrgyz", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kyrgyzstan_20x20, 1088)
      GH_DocumentObject.Menu_AppendItem(turkic_item.DropDown, "Turkmen", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Turkmenistan_20x20, 1090)
      GH_DocumentObject.Menu_AppendItem(turkic_item.DropDown, "Uzbek", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Uzbekistan_20x20, 1091)
      GH_DocumentObject.Menu_AppendItem(turkic_item.DropDown, "Tatar", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tatar_20x20, 1092)
      GH_DocumentObject.Menu_AppendItem(turkic_item.DropDown, "Bashkir", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bashkir_20x20, 1133)
      GH_DocumentObject.Menu_AppendItem(turkic_item.DropDown, "Uyghur", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1152)
      GH_DocumentObject.Menu_AppendItem(turkic_item.DropDown, "Yakut", AddressOf CultureClicked, Nothing, 1157) 'Yakut

      '----------- Kartvelian ----------- '

      GH_DocumentObject.Menu_AppendItem(Kartvelian_item.DropDown, "Georgian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Georgia_20x20, 1079)

      '----------- Mongolic ----------- '
      GH_DocumentObject.Menu_AppendItem(Mongolic_item.DropDown, "Mongol", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mongolia_20x20, 1104)
      ' Two Mongol entries with identifiers 1104 and 2128.
      GH_DocumentObject.Menu_AppendItem(Mongolic_item.DropDown, "Mongɣol", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mongolia_20x20, 2128)

      '----------- Sino-Tibetan ----------- '
      GH_DocumentObject.Menu_AppendItem(SinoTibetan_item.DropDown, "Chinese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 2052)
      ' Sino-Tibetan leaves, most of them using China_20x20.
      GH_DocumentObject.Menu_AppendItem(SinoTibetan_item.DropDown, "Yi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1144)
      GH_DocumentObject.Menu_AppendItem(SinoTibetan_item.DropDown, "Zhonghua", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 4)
      GH_DocumentObject.Menu_AppendItem(SinoTibetan_item.DropDown, "Hong Kong", AddressOf CultureClicked, My.Resources.Res_CultureFlags.HongKong_20x20, 3076)
      GH_DocumentObject.Menu_AppendItem(SinoTibetan_item.DropDown, "Macao", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Macao_20x20, 5124)
      GH_DocumentObject.Menu_AppendItem(SinoTibetan_item.DropDown, "Taiwanese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Taiwan_20x20, 1028)
      GH_DocumentObject.Menu_AppendItem(SinoTibetan_item.DropDown, "Tibetan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tibet_20x20, 1105)

      '----------- Japonic ----------- '
      GH_DocumentObject.Menu_AppendItem(japonic_item.DropDown, "Japanese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Japan_20x20, 1041)

      '----------- Koreanic ----------- '
      GH_DocumentObject.Menu_AppendItem(Koreanic_item.DropDown, "Korean", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Korea_20x20, 1042)

      '----------- Tai-Kadai ----------- '
      GH_DocumentObject.Menu_AppendItem(tai_kadai_item.DropDown, "Thai", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Thailand_20x20, 1054)
      GH_DocumentObject.Menu_AppendItem(SinoTibetan_item.DropDown, "Lao", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1108)
      '----------- Vietic ----------- '
      GH_DocumentObject.Menu_AppendItem(vietnamese_item.DropDown, "Vietnamese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Vietnam_20x20, 1066)
      ' The Khmer header receives its single leaf, 1107.
      GH_DocumentObject.Menu_AppendItem(Austro_Vietnamese_item.DropDown, "Khmer", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Cambodia_20x20, 1107)

      '----------- Dravidian ----------- '
      GH_DocumentObject.Menu_AppendItem(dravidian.DropDown, "Tamil", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1097)
      ' The Dravidian leaves all use India_20x20.
      GH_DocumentObject.Menu_AppendItem(dravidian.DropDown, "Telugu", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1098)
      GH_DocumentObject.Menu_AppendItem(dravidian.DropDown, "Kannada", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1099)
      GH_DocumentObject.Menu_AppendItem(dravidian.DropDown, "Malayalam", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1100)

      '----------- Malayo-Polynesian ----------- '
      GH_DocumentObject.Menu_AppendItem(malayo_item.DropDown, "Indonesian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Indonesia_20x20, 1057)
      ' Malayo-Polynesian leaves; Maori appears again under Australia in the geographic tree.
      GH_DocumentObject.Menu_AppendItem(malayo_item.DropDown, "Malay", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Malaysia_20x20, 1086)
      GH_DocumentObject.Menu_AppendItem(malayo_item.DropDown, "Brunei Darussalam", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Brunei_20x20, 2110)
      GH_DocumentObject.Menu_AppendItem(malayo_item.DropDown, "Filipino", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Philippines_20x20, 1124)
      GH_DocumentObject.Menu_AppendItem(malayo_item.DropDown, "Maori", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Maori_20x20, 1153)

      '----------- Eskimo-Aleut ----------- '
      GH_DocumentObject.Menu_AppendItem(Eskimo_Aleut_item.DropDown, "Inuktitut", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Inuktitut_20x20, 2141)
      ' Inuktitut and Greenlandic carry 2141 and 1135.
      GH_DocumentObject.Menu_AppendItem(Eskimo_Aleut_item.DropDown, "Greenlandic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Greenland_20x20, 1135)

      '----------- Iroquoian ----------- '
      GH_DocumentObject.Menu_AppendItem(Iroquoian_item.DropDown, "Mohawk", AddressOf CultureClicked, Nothing, 1148) 'Culture from 2010 list

      '----------- Mayan ----------- '
      GH_DocumentObject.Menu_AppendItem(Mayan_item.DropDown, "K'iche", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Guatemala_20x20, 1158) 'Culture from 2010 list

      '----------- Quechuan ----------- '
      GH_DocumentObject.Menu_AppendItem(Quechuan_item.DropDown, "Quechua", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bolivia_20x20, 1131)

      '----------- Arauconian ----------- '
      GH_DocumentObject.Menu_AppendItem(Arauconian_item.DropDown, "Mapudungun", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mapudungun_20x20, 1146)

      ' This call must follow all leaf appends, because the walk attaches CultureMouseDown only to
      ' the childless items that exist at this point.
      AddMenuItemHandlers(item)
      ' Closing is hooked on the root menu and on each non-empty submenu found at this point.
      AddMenuCloseHandlers(menu)

    End Sub

#End Region

#Region "Geographical Menu"

    ''' <summary>
    ''' Geographic picker: regions and subregions, then leaves, then the close and item handler
    ''' walks. Most leaves repeat linguistic entries with identical identifiers.
    ''' </summary>
    Private Sub Menu_AddGeographicalPicker(menu As ToolStripDropDown)

      ' The flag is reset again so it starts False whichever picker was built last.
      m_preventMenuClose = False

      'Add Riveting Cultures

      Dim item As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "By Geographic Location")

      ' The root item is anchored with the same "Set Culture" string.
      GH_DocumentObject.Menu_MoveItem(item, False, "Set Culture")

      'First level of geography
      Dim africa_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Africa")
      ' Regions are appended in display order, and Asia's subregions are created right after Asia.
      Dim asia_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Asia")

      'Asia subregiobns
      Dim indian_subcontinent_item = GH_DocumentObject.Menu_AppendItem(asia_item.DropDown, "Indian Subcontinent")
      ' Middle East and Far East subregions; Asia's direct leaves are appended later and so appear
      ' below them.
      Dim mideast_item = GH_DocumentObject.Menu_AppendItem(asia_item.DropDown, "Middle East")
      Dim far_east_item = GH_DocumentObject.Menu_AppendItem(asia_item.DropDown, "Far East")

      ' The "Australia" region receives three leaves further down.
      Dim oceania_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Australia")
      Dim europe_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "Europe")

      'Europe subregions
      Dim eastern_item = GH_DocumentObject.Menu_AppendItem(europe_item.DropDown, "Eastern")
      ' Europe receives only subregion headers and no direct leaves.
      Dim northern_item = GH_DocumentObject.Menu_AppendItem(europe_item.DropDown, "Northern")
      Dim southern_item = GH_DocumentObject.Menu_AppendItem(europe_item.DropDown, "Southern")
      Dim western_item = GH_DocumentObject.Menu_AppendItem(europe_item.DropDown, "Western")

      ' The Americas are split into two regions.
      Dim north_american_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "North America")
      Dim south_america_item = GH_DocumentObject.Menu_AppendItem(item.DropDown, "South America")

      'Africa
      GH_DocumentObject.Menu_AppendItem(africa_item.DropDown, "Afrikaans", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1078)
      ' Africa opens with entries using the South Africa image, followed by two blocks set off by
      ' separators.
      GH_DocumentObject.Menu_AppendItem(africa_item.DropDown, "isiXhosa ", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1076)
      GH_DocumentObject.Menu_AppendItem(africa_item.DropDown, "isiZulu", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1077)

      ' Separator before the North African Arabic variants.
      GH_DocumentObject.Menu_AppendSeparator(africa_item.DropDown)

      GH_DocumentObject.Menu_AppendItem(africa_item.DropDown, "Algerian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Algeria_20x20, 5121)
      GH_DocumentObject.Menu_AppendItem(africa_item.DropDown, "Egyptian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Egypt_20x20, 3073)
      GH_DocumentObject.Menu_AppendItem(africa_item.DropDown, "Libyan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Libya_20x20, 4097)
      GH_DocumentObject.Menu_AppendItem(africa_item.DropDown, "Moroccan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Marocco_20x20, 6145)
      GH_DocumentObject.Menu_AppendItem(africa_item.DropDown, "Tunis", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tunisia_20x20, 7169)

      ' Separator before the remaining African entries, which are listed without groups.
      GH_DocumentObject.Menu_AppendSeparator(africa_item.DropDown)
      GH_DocumentObject.Menu_AppendItem(africa_item.DropDown, "Amharic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ethiopia_20x20, 1118)
      GH_DocumentObject.Menu_AppendItem(africa_item.DropDown, "Hausa", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nigeria_20x20, 1128)
      GH_DocumentObject.Menu_AppendItem(africa_item.DropDown, "Igbo", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Igbo_20x20, 1136)
      GH_DocumentObject.Menu_AppendItem(africa_item.DropDown, "Kiswahili", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kenya_20x20, 1089)
      GH_DocumentObject.Menu_AppendItem(africa_item.DropDown, "Kinyarwanda", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Rwanda_20x20, 1159)
      GH_DocumentObject.Menu_AppendItem(africa_item.DropDown, "Sesotho", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sesotho_20x20, 1132)
      GH_DocumentObject.Menu_AppendItem(africa_item.DropDown, "Setswana", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Setswana_20x20, 1074)
      GH_DocumentObject.Menu_AppendItem(africa_item.DropDown, "Tamazight", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tamazight_20x20, 2143)
      GH_DocumentObject.Menu_AppendItem(africa_item.DropDown, "Wolof", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Senegal_20x20, 1160)
      GH_DocumentObject.Menu_AppendItem(africa_item.DropDown, "Yoruba", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nigeria_20x20, 1130)
      GH_DocumentObject.Menu_AppendItem(africa_item.DropDown, "Zimbabwean", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Zimbabwe_20x20, 12297)

      'South Asia
      GH_DocumentObject.Menu_AppendItem(indian_subcontinent_item.DropDown, "Bengali", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bangladesh_20x20, 2117)
      ' Entries with other images come before the separator, and the India_20x20 entries follow
      ' it.
      GH_DocumentObject.Menu_AppendItem(indian_subcontinent_item.DropDown, "Divehi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Maldives_20x20, 1125)
      GH_DocumentObject.Menu_AppendItem(indian_subcontinent_item.DropDown, "Nepali", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nepal_20x20, 1121)
      GH_DocumentObject.Menu_AppendItem(indian_subcontinent_item.DropDown, "Urdu", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Pakistan_20x20, 1056)
      GH_DocumentObject.Menu_AppendItem(indian_subcontinent_item.DropDown, "Sinhala", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SriLanka_20x20, 1115)

      ' Separator between the two blocks of the Indian Subcontinent submenu.
      GH_DocumentObject.Menu_AppendSeparator(indian_subcontinent_item.DropDown)
      GH_DocumentObject.Menu_AppendItem(indian_subcontinent_item.DropDown, "Gujarati", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1095)
      GH_DocumentObject.Menu_AppendItem(indian_subcontinent_item.DropDown, "Hindi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1081)
      GH_DocumentObject.Menu_AppendItem(indian_subcontinent_item.DropDown, "Kannada", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1099)
      GH_DocumentObject.Menu_AppendItem(indian_subcontinent_item.DropDown, "Konkani", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1111)
      GH_DocumentObject.Menu_AppendItem(indian_subcontinent_item.DropDown, "Malayalam", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1100)
      GH_DocumentObject.Menu_AppendItem(indian_subcontinent_item.DropDown, "Marathi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1102)
      GH_DocumentObject.Menu_AppendItem(indian_subcontinent_item.DropDown, "Oriya", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1096)
      GH_DocumentObject.Menu_AppendItem(indian_subcontinent_item.DropDown, "Punjabi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1094)
      GH_DocumentObject.Menu_AppendItem(indian_subcontinent_item.DropDown, "Sanskrit", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1103)
      GH_DocumentObject.Menu_AppendItem(indian_subcontinent_item.DropDown, "Tamil", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1097)
      GH_DocumentObject.Menu_AppendItem(indian_subcontinent_item.DropDown, "Telugu", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1098)

      'Middle East
      GH_DocumentObject.Menu_AppendItem(mideast_item.DropDown, "Arabic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SaudiArabia_20x20, 1025)
      ' Middle East mixes Arabic variants with Hebrew, Persian, Syriac and Turkish in one list.
      GH_DocumentObject.Menu_AppendItem(mideast_item.DropDown, "Bahrani", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bahrain_20x20, 15361)
      GH_DocumentObject.Menu_AppendItem(mideast_item.DropDown, "Emirati", AddressOf CultureClicked, My.Resources.Res_CultureFlags.UnitedArabEmirates_20x20, 14337)
      GH_DocumentObject.Menu_AppendItem(mideast_item.DropDown, "Hebrew", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Israel_20x20, 1037)
      GH_DocumentObject.Menu_AppendItem(mideast_item.DropDown, "Iraqi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iraq_20x20, 2049)
      GH_DocumentObject.Menu_AppendItem(mideast_item.DropDown, "Jordanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Jordan_20x20, 11265)
      GH_DocumentObject.Menu_AppendItem(mideast_item.DropDown, "Kuwaiti", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kuwait_20x20, 13313)
      GH_DocumentObject.Menu_AppendItem(mideast_item.DropDown, "Lebanese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lebanon_20x20, 12289)
      GH_DocumentObject.Menu_AppendItem(mideast_item.DropDown, "Omani", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Oman_20x20, 8193)
      GH_DocumentObject.Menu_AppendItem(mideast_item.DropDown, "Persian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iran_20x20, 1065)
      GH_DocumentObject.Menu_AppendItem(mideast_item.DropDown, "Qatar", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Qatar_20x20, 16385)
      GH_DocumentObject.Menu_AppendItem(mideast_item.DropDown, "Syriac", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Syria_20x20, 1114)
      GH_DocumentObject.Menu_AppendItem(mideast_item.DropDown, "Syrian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Syria_20x20, 10241)
      GH_DocumentObject.Menu_AppendItem(mideast_item.DropDown, "Turkish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Turkey_20x20, 1055)
      GH_DocumentObject.Menu_AppendItem(mideast_item.DropDown, "Yemeni", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Yemen_20x20, 9217)

      'Far East
      GH_DocumentObject.Menu_AppendItem(far_east_item.DropDown, "Chinese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 2052)
      ' The Far East entries above the separator are the China-region ones.
      GH_DocumentObject.Menu_AppendItem(far_east_item.DropDown, "Lao", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1108)
      GH_DocumentObject.Menu_AppendItem(far_east_item.DropDown, "Uyghur", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1152)
      GH_DocumentObject.Menu_AppendItem(far_east_item.DropDown, "Yi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1144)
      GH_DocumentObject.Menu_AppendItem(far_east_item.DropDown, "Zhonghua", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 4)
      GH_DocumentObject.Menu_AppendItem(far_east_item.DropDown, "Hong Kong", AddressOf CultureClicked, My.Resources.Res_CultureFlags.HongKong_20x20, 3076)
      GH_DocumentObject.Menu_AppendItem(far_east_item.DropDown, "Macao", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Macao_20x20, 5124)
      GH_DocumentObject.Menu_AppendItem(far_east_item.DropDown, "Taiwanese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Taiwan_20x20, 1028)
      GH_DocumentObject.Menu_AppendItem(far_east_item.DropDown, "Tibetan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tibet_20x20, 1105)
      ' Separator before the rest of East and Southeast Asia.
      GH_DocumentObject.Menu_AppendSeparator(far_east_item.DropDown)
      GH_DocumentObject.Menu_AppendItem(far_east_item.DropDown, "Brunei Darussalam", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Brunei_20x20, 2110)
      GH_DocumentObject.Menu_AppendItem(far_east_item.DropDown, "Filipino", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Philippines_20x20, 1124)
      GH_DocumentObject.Menu_AppendItem(far_east_item.DropDown, "Indonesian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Indonesia_20x20, 1057)
      GH_DocumentObject.Menu_AppendItem(far_east_item.DropDown, "Japanese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Japan_20x20, 1041)
      GH_DocumentObject.Menu_AppendItem(far_east_item.DropDown, "Khmer", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Cambodia_20x20, 1107)
      GH_DocumentObject.Menu_AppendItem(far_east_item.DropDown, "Korean", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Korea_20x20, 1042)
      GH_DocumentObject.Menu_AppendItem(far_east_item.DropDown, "Malay", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Malaysia_20x20, 1086)
      GH_DocumentObject.Menu_AppendItem(far_east_item.DropDown, "Mongol", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mongolia_20x20, 1104)
      GH_DocumentObject.Menu_AppendItem(far_east_item.DropDown, "Mongɣol", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mongolia_20x20, 2128)
      GH_DocumentObject.Menu_AppendItem(far_east_item.DropDown, "Singapore", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Singapore_20x20, 18441)
      GH_DocumentObject.Menu_AppendItem(far_east_item.DropDown, "Thai", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Thailand_20x20, 1054)
      GH_DocumentObject.Menu_AppendItem(far_east_item.DropDown, "Vietnamese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Vietnam_20x20, 1066)

      'Central Asia
      GH_DocumentObject.Menu_AppendItem(asia_item.DropDown, "Armenian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Armenia_20x20, 1067)
      ' These entries are appended to Asia itself, so they appear as direct leaves below the three
      ' subregion headers.
      GH_DocumentObject.Menu_AppendItem(asia_item.DropDown, "Azeri", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Azerbaijan_20x20, 1068)
      GH_DocumentObject.Menu_AppendItem(asia_item.DropDown, "Bashkir", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bashkir_20x20, 1133)
      GH_DocumentObject.Menu_AppendItem(asia_item.DropDown, "Dari", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Afganistan_20x20, 1164)

      GH_DocumentObject.Menu_AppendItem(asia_item.DropDown, "Georgian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Georgia_20x20, 1079)
      GH_DocumentObject.Menu_AppendItem(asia_item.DropDown, "Kazakh", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kazakhstan_20x20, 1087)
      GH_DocumentObject.Menu_AppendItem(asia_item.DropDown, "Kyrgyz", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kyrgyzstan_20x20, 1088)
      GH_DocumentObject.Menu_AppendItem(asia_item.DropDown, "Pashtoon", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Afganistan_20x20, 1123)
      GH_DocumentObject.Menu_AppendItem(asia_item.DropDown, "Tajik", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tajikistan_20x20, 1064)
      GH_DocumentObject.Menu_AppendItem(asia_item.DropDown, "Tatar", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tatar_20x20, 1092)
      GH_DocumentObject.Menu_AppendItem(asia_item.DropDown, "Turkmen", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Turkmenistan_20x20, 1090)
      GH_DocumentObject.Menu_AppendItem(asia_item.DropDown, "Uzbek", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Uzbekistan_20x20, 1091)
      GH_DocumentObject.Menu_AppendItem(asia_item.DropDown, "Yakut", AddressOf CultureClicked, Nothing, 1157)

      'Australia
      GH_DocumentObject.Menu_AppendItem(oceania_item.DropDown, "Australian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Australia_20x20, 3081)
      ' New Zealand 5129 matches the entry in the English group of the linguistic tree.
      GH_DocumentObject.Menu_AppendItem(oceania_item.DropDown, "New Zealand", AddressOf CultureClicked, My.Resources.Res_CultureFlags.NewZealand_20x20, 5129)
      GH_DocumentObject.Menu_AppendItem(oceania_item.DropDown, "Maori", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Maori_20x20, 1153)

      'Eastern Europe
      GH_DocumentObject.Menu_AppendItem(eastern_item.DropDown, "Albanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Albanian_20x20, 1052)
      ' Eastern Europe leaves in one list.
      GH_DocumentObject.Menu_AppendItem(eastern_item.DropDown, "Belarusian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belarus_20x20, 1059)
      GH_DocumentObject.Menu_AppendItem(eastern_item.DropDown, "Bulgarian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bulgaria_20x20, 1026)
      GH_DocumentObject.Menu_AppendItem(eastern_item.DropDown, "Bosnian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bosnia_20x20, 5146)
      GH_DocumentObject.Menu_AppendItem(eastern_item.DropDown, "Czech", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Czech_20x20, 1029)
      GH_DocumentObject.Menu_AppendItem(eastern_item.DropDown, "Croatian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Croatia_20x20, 1050)
      GH_DocumentObject.Menu_AppendItem(northern_item.DropDown, "Estonian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Estonia_20x20, 1061)
      GH_DocumentObject.Menu_AppendItem(eastern_item.DropDown, "Hungarian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Hungary_20x20, 1038)

      GH_DocumentObject.Menu_AppendItem(eastern_item.DropDown, "Lithuanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lithuania_20x20, 1063)
      GH_DocumentObject.Menu_AppendItem(eastern_item.DropDown, "Latvian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Latvia_20x20, 1062)
      GH_DocumentObject.Menu_AppendItem(eastern_item.DropDown, "Macedonian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Macedonia_20x20, 1071)
      GH_DocumentObject.Menu_AppendItem(eastern_item.DropDown, "Montenegrin", AddressOf CultureClicked, My.Resources.Res_CultureFlags.MonteNegro_20x20, 6170)
      GH_DocumentObject.Menu_AppendItem(eastern_item.DropDown, "Polish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Poland_20x20, 1045)
      GH_DocumentObject.Menu_AppendItem(eastern_item.DropDown, "Romanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Romania_20x20, 1048)
      GH_DocumentObject.Menu_AppendItem(eastern_item.DropDown, "Russian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Russia_20x20, 1049)
      GH_DocumentObject.Menu_AppendItem(eastern_item.DropDown, "Serbian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Serbia_20x20, 2074)
      GH_DocumentObject.Menu_AppendItem(eastern_item.DropDown, "Slovak", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Slovakia_20x20, 1051)
      GH_DocumentObject.Menu_AppendItem(eastern_item.DropDown, "Slovenian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Slovenia_20x20, 1060)
      GH_DocumentObject.Menu_AppendItem(eastern_item.DropDown, "Sorbian (Lower)", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sorbia_20x20, 2094)
      GH_DocumentObject.Menu_AppendItem(eastern_item.DropDown, "Sorbian (Upper)", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sorbia_20x20, 1070)
      GH_DocumentObject.Menu_AppendItem(eastern_item.DropDown, "Ukrainian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ukraine_20x20, 1058)

      'Northern Europe
      GH_DocumentObject.Menu_AppendItem(northern_item.DropDown, "Danish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Denmark_20x20, 1030)
      ' Northern Europe: the Nordic entries, then a separator, then the Sami entries.
      GH_DocumentObject.Menu_AppendItem(northern_item.DropDown, "Finnish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Finland_20x20, 1035)
      GH_DocumentObject.Menu_AppendItem(northern_item.DropDown, "Finsk", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Finsk_20x20, 2077)
      GH_DocumentObject.Menu_AppendItem(northern_item.DropDown, "Faroese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.FaroeIslands_20x20, 1080)
      GH_DocumentObject.Menu_AppendItem(northern_item.DropDown, "Icelandic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iceland_20x20, 1039)
      GH_DocumentObject.Menu_AppendItem(northern_item.DropDown, "Norwegian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Norway_20x20, 1044)
      GH_DocumentObject.Menu_AppendItem(northern_item.DropDown, "Nynorsk", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Norway_20x20, 2068)
      GH_DocumentObject.Menu_AppendItem(northern_item.DropDown, "Swedish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sweden_20x20, 1053)

      ' Separator before the four Sami entries.
      GH_DocumentObject.Menu_AppendSeparator(northern_item.DropDown)
      GH_DocumentObject.Menu_AppendItem(northern_item.DropDown, "Sami", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 7227)
      GH_DocumentObject.Menu_AppendItem(northern_item.DropDown, "Lule", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 5179)
      GH_DocumentObject.Menu_AppendItem(northern_item.DropDown, "Inari", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 9275)
      GH_DocumentObject.Menu_AppendItem(northern_item.DropDown, "Skolt", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 8251)

      'Southern Europe
      GH_DocumentObject.Menu_AppendItem(southern_item.DropDown, "Basque", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Basque_20x20, 1069)
      ' Southern Europe leaves in a single list.
      GH_DocumentObject.Menu_AppendItem(southern_item.DropDown, "Catalan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Catalonia_20x20, 1027)
      GH_DocumentObject.Menu_AppendItem(southern_item.DropDown, "Corsican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Corsica_20x20, 1155)
      GH_DocumentObject.Menu_AppendItem(southern_item.DropDown, "Greek", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Greece_20x20, 1032)
      GH_DocumentObject.Menu_AppendItem(southern_item.DropDown, "Italian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Italy_20x20, 1040)
      GH_DocumentObject.Menu_AppendItem(southern_item.DropDown, "Portuguese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Portugal_20x20, 2070)

      GH_DocumentObject.Menu_AppendItem(southern_item.DropDown, "Romansh", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 1047)
      GH_DocumentObject.Menu_AppendItem(southern_item.DropDown, "Spanish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Spain_20x20, 3082)
      GH_DocumentObject.Menu_AppendItem(southern_item.DropDown, "Svizzera", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 2064)

      'Western Europe
      GH_DocumentObject.Menu_AppendItem(western_item.DropDown, "Austrian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Austria_20x20, 3079)
      ' First block of Western Europe; "British" here is 2057, the same identifier as "English" in
      ' the linguistic tree.
      GH_DocumentObject.Menu_AppendItem(western_item.DropDown, "Belgian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belgium_20x20, 2067)
      GH_DocumentObject.Menu_AppendItem(western_item.DropDown, "Breton", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Breton_20x20, 1150)  'Culture from 2010 list
      GH_DocumentObject.Menu_AppendItem(western_item.DropDown, "British", AddressOf CultureClicked, My.Resources.Res_CultureFlags.UK_20x20, 2057)
      GH_DocumentObject.Menu_AppendItem(western_item.DropDown, "Dutch", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Netherlands_20x20, 1043)
      GH_DocumentObject.Menu_AppendItem(western_item.DropDown, "Frisian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Fryslan_20x20, 1122)
      GH_DocumentObject.Menu_AppendItem(western_item.DropDown, "Gaelic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.IrishGaelic_20x20, 2108)

      GH_DocumentObject.Menu_AppendItem(western_item.DropDown, "German", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Germany_20x20, 1031)
      GH_DocumentObject.Menu_AppendItem(western_item.DropDown, "Irish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ireland_20x20, 6153)
      GH_DocumentObject.Menu_AppendItem(western_item.DropDown, "Liechtensteiner", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lichtenstein_20x20, 5127)
      GH_DocumentObject.Menu_AppendItem(western_item.DropDown, "Luxembourgish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 1134)
      GH_DocumentObject.Menu_AppendItem(western_item.DropDown, "Luxemburger", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 4103)
      GH_DocumentObject.Menu_AppendItem(western_item.DropDown, "Swiss", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 2055)
      GH_DocumentObject.Menu_AppendItem(western_item.DropDown, "Welsh", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Welsh_20x20, 1106)
      ' Separator before the French-language and remaining Western entries.
      GH_DocumentObject.Menu_AppendSeparator(western_item.DropDown)

      GH_DocumentObject.Menu_AppendItem(western_item.DropDown, "Alsatian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Alsace_20x20, 1156)
      GH_DocumentObject.Menu_AppendItem(western_item.DropDown, "Belges", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belgium_20x20, 2060)
      GH_DocumentObject.Menu_AppendItem(western_item.DropDown, "French", AddressOf CultureClicked, My.Resources.Res_CultureFlags.France_20x20, 1036)
      GH_DocumentObject.Menu_AppendItem(western_item.DropDown, "Galician", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Galicean_20x20, 1110)
      GH_DocumentObject.Menu_AppendItem(western_item.DropDown, "Luxembourgeois", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 5132)
      GH_DocumentObject.Menu_AppendItem(western_item.DropDown, "Maltese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Malta_20x20, 1082)
      GH_DocumentObject.Menu_AppendItem(western_item.DropDown, "Monaco", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Monaco_20x20, 6156)
      GH_DocumentObject.Menu_AppendItem(western_item.DropDown, "Occitan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.France_20x20, 1154)
      GH_DocumentObject.Menu_AppendItem(western_item.DropDown, "Suisses", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 4108)

      'North American
      GH_DocumentObject.Menu_AppendItem(north_american_item.DropDown, "American", AddressOf CultureClicked, My.Resources.Res_CultureFlags.USA_20x20, 1033)

      ' North America begins with American (1033), followed by the Canadian variants and the
      ' indigenous entries.
      GH_DocumentObject.Menu_AppendItem(north_american_item.DropDown, "Canadian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Canada_20x20, 4105)
      GH_DocumentObject.Menu_AppendItem(north_american_item.DropDown, "Canadiens", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Canada_20x20, 3084)
      GH_DocumentObject.Menu_AppendItem(north_american_item.DropDown, "Inuktitut", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Inuktitut_20x20, 2141)
      GH_DocumentObject.Menu_AppendItem(north_american_item.DropDown, "Mohawk", AddressOf CultureClicked, Nothing, 1148)
      ' Separator before the Central American and Caribbean entries.
      GH_DocumentObject.Menu_AppendSeparator(north_american_item.DropDown)

      GH_DocumentObject.Menu_AppendItem(north_american_item.DropDown, "Belize", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belize_20x20, 10249)
      ' An entry with no image; clicking it still stores culture 9225.
      GH_DocumentObject.Menu_AppendItem(north_american_item.DropDown, "Caribbean", AddressOf CultureClicked, Nothing, 9225)
      GH_DocumentObject.Menu_AppendItem(north_american_item.DropDown, "Costa Rican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.costaRica_20x20, 5130)
      GH_DocumentObject.Menu_AppendItem(north_american_item.DropDown, "Dominican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.DominicanRepublic_20x20, 7178)
      GH_DocumentObject.Menu_AppendItem(north_american_item.DropDown, "Greenlandic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Greenland_20x20, 1135)
      GH_DocumentObject.Menu_AppendItem(north_american_item.DropDown, "Guatemalan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Guatemala_20x20, 4106)
      GH_DocumentObject.Menu_AppendItem(north_american_item.DropDown, "Honduran", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Honduras_20x20, 18442)

      GH_DocumentObject.Menu_AppendItem(north_american_item.DropDown, "Jamaican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Jamaica_20x20, 8201)
      GH_DocumentObject.Menu_AppendItem(north_american_item.DropDown, "K'iche", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Guatemala_20x20, 1158)  'Culture from 2010 list
      GH_DocumentObject.Menu_AppendItem(north_american_item.DropDown, "Mexican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mexico_20x20, 2058)
      GH_DocumentObject.Menu_AppendItem(north_american_item.DropDown, "Nicaraguan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nicaragua_20x20, 19466)

      GH_DocumentObject.Menu_AppendItem(north_american_item.DropDown, "Panamanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Panama_20x20, 6154)
      GH_DocumentObject.Menu_AppendItem(north_american_item.DropDown, "Puerto Rican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.PuertoRico_20x20, 20490)
      GH_DocumentObject.Menu_AppendItem(north_american_item.DropDown, "Salvadoran", AddressOf CultureClicked, My.Resources.Res_CultureFlags.ElSalvador_20x20, 17418)

      'South America
      GH_DocumentObject.Menu_AppendItem(south_america_item.DropDown, "Argentinian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Argentina_20x20, 11274)
      ' South America leaves; Bolivian 16394 and Quechua 1131 share the Bolivia image.
      GH_DocumentObject.Menu_AppendItem(south_america_item.DropDown, "Bolivian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bolivia_20x20, 16394)

      GH_DocumentObject.Menu_AppendItem(south_america_item.DropDown, "Brazilian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Brazil_20x20, 1046)
      GH_DocumentObject.Menu_AppendItem(south_america_item.DropDown, "Chilean", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Chile_20x20, 13322)
      GH_DocumentObject.Menu_AppendItem(south_america_item.DropDown, "Colombian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Colombia_20x20, 9226)
      GH_DocumentObject.Menu_AppendItem(south_america_item.DropDown, "Equadorian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ecuador_20x20, 12298)
      GH_DocumentObject.Menu_AppendItem(south_america_item.DropDown, "Mapudungun", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mapudungun_20x20, 1146)  'Culture from 2010 list
      GH_DocumentObject.Menu_AppendItem(south_america_item.DropDown, "Paraguayan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Paraguay_20x20, 15370)
      GH_DocumentObject.Menu_AppendItem(south_america_item.DropDown, "Peruvian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Peru_20x20, 10250)
      GH_DocumentObject.Menu_AppendItem(south_america_item.DropDown, "Quechua", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bolivia_20x20, 1131)

      GH_DocumentObject.Menu_AppendItem(south_america_item.DropDown, "Tobago", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Trinidad_20x20, 11273)
      GH_DocumentObject.Menu_AppendItem(south_america_item.DropDown, "Uruguayan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Uruguay_20x20, 14346)
      GH_DocumentObject.Menu_AppendItem(south_america_item.DropDown, "Venezuelan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Venezuela_20x20, 8202)

      ' Walks the whole root menu again, so the geographic submenus, which did not exist when the
      ' linguistic walk ran, also get Closing handlers.
      AddMenuCloseHandlers(menu)

      ' Item handlers are attached per region; the subregions of Asia and Europe are reached by
      ' recursion.
      AddMenuItemHandlers(asia_item)
      AddMenuItemHandlers(africa_item)
      AddMenuItemHandlers(europe_item)
      AddMenuItemHandlers(oceania_item)
      AddMenuItemHandlers(north_american_item)
      AddMenuItemHandlers(south_america_item)

    End Sub

#End Region

#Region "Clicking a culture from menu"
    ''' <summary>
    ''' Handler for all picker leaves. The steps run in a fixed order: read the identifier, check
    ''' for no change, construct the CultureInfo, then record undo, clear, append and expire.
    ''' Anything that throws before the undo step leaves the data untouched.
    ''' </summary>
    Private Sub CultureClicked(ByVal sender As Object, ByVal e As EventArgs)

      Dim item = TryCast(sender, ToolStripMenuItem)
      ' Senders that are not menu items are ignored.
      If item Is Nothing Then Return

      Try

        ' DirectCast throws if Tag is not a boxed Integer; the exception is caught below.
        Dim language_number As Integer = DirectCast(item.Tag, Integer)

        ' For example, with one stored culture of LCID 1030, clicking "Danish" (1030) returns
        ' here; with two stored values the method proceeds.
        If HoldsOnlyCulture(language_number) Then Return

        ' An unsupported identifier makes this constructor throw; because it runs before
        ' RecordPersistentDataEvent and Clear, such a failure changes nothing.
        Dim culture As New System.Globalization.CultureInfo(language_number)
        ' The undo text is built from the label: "Set " & "Danish" gives "Set Danish".
        RecordPersistentDataEvent("Set " & item.Text)
        PersistentData.Clear()
        PersistentData.Append(New GH_Culture(culture))

        ' The solution expires only after the replacement value has been appended.
        ExpireSolution(True)

      Catch ex As Exception
      End Try
    End Sub
    ''' <summary>
    ''' Mouse-down on a leaf records whether the right button was used; the next item-click close
    ''' checks this value.
    ''' </summary>
    Private Sub CultureMouseDown(ByVal sender As Object, e As MouseEventArgs)

      ' Any button other than the right one resets the flag, so a left-press after a right-press
      ' lets the menu close again.
      If (e.Button = MouseButtons.Right) Then
        m_preventMenuClose = True
      Else
        m_preventMenuClose = False
      End If
    End Sub
    ''' <summary>
    ''' Subscribed by AddMenuCloseHandlers; it cancels only ItemClicked closes while the flag is set
    ''' and leaves other close reasons alone.
    ''' </summary>
    Private Sub CultureClosing(ByVal sender As Object, e As ToolStripDropDownClosingEventArgs)
      Select Case e.CloseReason
        Case ToolStripDropDownCloseReason.ItemClicked
          ' For example, a right-press on a leaf sets the flag, and an ItemClicked close that
          ' follows is cancelled, so the dropdown stays open.
          If (m_preventMenuClose) Then
            e.Cancel = True
          End If
      End Select
    End Sub

    ''' <summary>
    ''' Written by CultureMouseDown, read by CultureClosing and reset by both picker builders; it is
    ''' instance state shared across the whole menu.
    ''' </summary>
    Private m_preventMenuClose As Boolean = False

    ''' <summary>
    ''' Recursively subscribes CultureClosing on the given dropdown and on every descendant dropdown
    ''' that has items.
    ''' </summary>
    Private Sub AddMenuCloseHandlers(ByVal dropdown As ToolStripDropDown)

      ' Empty dropdowns get no subscription, so the leaves are skipped.
      If (dropdown.Items.Count > 0) Then
        AddHandler dropdown.Closing, AddressOf CultureClosing
      End If

      For Each item As ToolStripItem In dropdown.Items
        Dim menuitem = TryCast(item, ToolStripMenuItem)
        ' Separators are not ToolStripMenuItems and are passed over.
        If menuitem Is Nothing Then Continue For

        ' The recursion follows only submenus that have items.
        If (menuitem.DropDown.Items.Count > 0) Then
          AddMenuCloseHandlers(menuitem.DropDown)

        End If

      Next
    End Sub
    ''' <summary>
    ''' Recursively finds the leaves under the given item and attaches CultureMouseDown to them;
    ''' items with children are recursed into instead.
    ''' </summary>
    Private Sub AddMenuItemHandlers(ByVal item As ToolStripMenuItem)

      For Each subitem As ToolStripItem In item.DropDown.Items
        Dim menuitem = TryCast(subitem, ToolStripMenuItem)
        ' Separators are skipped.
        If menuitem Is Nothing Then Continue For

        ' An empty DropDown marks a culture leaf, so headers and groups never get the mouse
        ' handler.
        If (menuitem.DropDown.Items.Count = 0) Then
          AddHandler menuitem.MouseDown, AddressOf CultureMouseDown
        Else
          ' The depth follows the menu nesting, for example Romance, then Spanish Group, then
          ' Mexican.
          AddMenuItemHandlers(menuitem)
        End If

      Next
    End Sub
#End Region
  End Class
End Namespace
