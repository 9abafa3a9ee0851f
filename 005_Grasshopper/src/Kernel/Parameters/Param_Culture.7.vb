' Defines a persistent Grasshopper parameter that stores GH_Culture values and lets the user set
' its stored value from the right-click menu. Both prompt overrides cancel, so there is no other
' interactive getter. The quick commands, the validated text box and the two flag pickers all
' change data the same way: they clear PersistentData, append at most one GH_Culture and expire
' the solution, and the quick commands and picker clicks record an undo step first. The pickers
' build nested ToolStrip submenus whose childless leaves route to CultureClicked, which turns the
' integer in the clicked item's Tag into a CultureInfo. The field m_preventMenuClose ties
' CultureMouseDown, which notes the button pressed on a leaf, to CultureClosing, which cancels
' item-click closes after a right-button press.
Imports System.Drawing
Imports System.Globalization
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Component parameter which can manage collections of <see cref="GH_Culture"/> data.
  ''' This component has no internal conversion routines. It can only manage GH_Culture data as input.
  ''' </summary>
  Public Class Param_Culture
    Inherits GH_PersistentParam(Of GH_Culture)
    ''' <summary>
    ''' Constructs a new instance of a culture parameter.
    ''' </summary>
    Sub New()
      ' Every instance gets the same five fixed descriptive strings; the constructor takes no
      ' arguments, so nothing about the description varies per instance.
      MyBase.New(New GH_InstanceDescription("Culture", "Culture", "Contains a collection of culture specifiers", "Params", "Primitive"))
    End Sub
    ''' <summary>
    ''' Provides an Icon for the component.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        ' The bitmap is taken from the embedded object-icon resources on each read of the property
        ' rather than being cached in a field here.
        Return My.Resources.Res_ObjectIcons.Param_Culture_24x24
      End Get
    End Property
    ''' <summary>
    ''' Gets the unique ID for this parameter.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' A new Guid is parsed on every read, but the literal is constant, so the value never
        ' varies; Grasshopper identifies the parameter type by this value rather than by the class
        ' name, so the literal must not change.
        Return New Guid("{7FA15783-70DA-485C-98C0-A099E6988C3E}")
      End Get
    End Property

    ''' <summary>
    ''' Factory the base class uses when it needs a blank instance of the stored type; what that
    ''' blank GH_Culture contains is decided by GH_Culture's own default constructor.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_Culture
      Return New GH_Culture()
    End Function
    ''' <summary>
    ''' Conversion hook for incoming data: a raw CultureInfo object is wrapped in a new GH_Culture
    ''' so it can be stored like any other value of this parameter.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_Culture
      If TypeOf data Is CultureInfo Then
        Return New GH_Culture(DirectCast(data, CultureInfo))
      End If
      ' Any other input, Nothing included, fails the TypeOf test and gets Nothing back, which
      ' means this override offers no preferred conversion for it.
      Return Nothing
    End Function

    ''' <summary>
    ''' Returning cancel means no interactive pick exists for a single value; values are set through
    ''' the menu entries built further down instead.
    ''' </summary>
    Protected Overloads Overrides Function Prompt_Singular(ByRef value As GH_Culture) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
    ''' <summary>
    ''' The plural prompt also cancels and leaves the ByRef list argument as it was, so nothing is
    ''' gathered interactively here either.
    ''' </summary>
    Protected Overloads Overrides Function Prompt_Plural(ByRef value As List(Of GH_Culture)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Display name of the stored type; Menu_CustomSingleValueItem also formats it into the title
    ''' of the single-value text entry.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Culture"
      End Get
    End Property

    ''' <summary>
    ''' Builds the extra menu in a fixed order: base items first, then the invariant and default
    ''' commands, then the linguistic and geographic pickers, each handed to Menu_MoveItem with "Set
    ''' Culture" as its reference text.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)

      ' The last argument is the Boolean SourceCount = 0: with no sources it is True, and with one
      ' or more connected sources it is False, so the command's state follows whether anything is
      ' wired into the parameter.
      Dim _set_invariant = GH_DocumentObject.Menu_AppendItem(menu, "Set Invariant Culture", AddressOf Menu_SetInvariantCulture, SourceCount = 0)
      ' The item is moved right after it is appended, with False and the anchor "Set Culture"; the
      ' default-culture item and both picker roots use the same anchor text.
      GH_DocumentObject.Menu_MoveItem(_set_invariant, False, New String() {"Set Culture"})

      Dim _set_default = GH_DocumentObject.Menu_AppendItem(menu, "Set Default Culture", AddressOf Menu_SetDefaultCulture, SourceCount = 0)
      GH_DocumentObject.Menu_MoveItem(_set_default, False, New String() {"Set Culture"})

      ' Tooltips are assigned through the returned references after appending and moving, so where
      ' Menu_MoveItem placed the items does not matter for them.
      _set_invariant.ToolTipText = "The Invariant Culture is based on English but has no specific location."
      _set_default.ToolTipText = "The Default Culture of Rhino and Grasshopper is US-English."

      ' Both pickers append into the same menu and each resets m_preventMenuClose; the linguistic
      ' root is appended first and the geographic root second.
      Menu_AddLanguageFamilyPicker(menu)
      Menu_AddGeographicalPicker(menu)
    End Sub
    ''' <summary>
    ''' Replaces the stored data with the invariant culture unless it already holds exactly that one
    ''' culture. The early exit avoids an undo step and a recomputation that would change nothing.
    ''' </summary>
    Private Sub Menu_SetInvariantCulture(ByVal sender As Object, ByVal e As EventArgs)
      ' Only the single-item case can return early: with zero items, or with two items even if
      ' both are invariant, the method proceeds and the data ends as one invariant item.
      If PersistentDataCount = 1 Then
        ' The stored value is compared by LCID, so any stored CultureInfo carrying the invariant
        ' identifier counts as a match, however it was created.
        Dim item = PersistentData.FirstItem(False)
        If item.Value IsNot Nothing Then
          If item.Value.LCID = CultureInfo.InvariantCulture.LCID Then Return
        End If
      End If
      ' The undo record is taken before Clear, while the previous values are still present;
      ' swapping these two lines would record the already emptied state.
      RecordPersistentDataEvent("Set Invariant Culture")
      PersistentData.Clear()
      PersistentData.Append(New GH_Culture(CultureInfo.InvariantCulture))
      ' Expiring the solution makes downstream objects recompute with the new culture; without it
      ' the stored value would change while outputs kept the old result.
      ExpireSolution(True)
    End Sub
    ''' <summary>
    ''' Mirrors the invariant command with a fixed identifier. The "USA" and "American" picker
    ''' entries carry the same 1033, so once this command has run, clicking those entries hits
    ''' CultureClicked's early exit.
    ''' </summary>
    Private Sub Menu_SetDefaultCulture(ByVal sender As Object, ByVal e As EventArgs)
      ' A new CultureInfo is constructed on every invocation, even when the single-item check
      ' below then returns without using it.
      Dim ci As New CultureInfo(1033) ' American English
      If PersistentDataCount = 1 Then
        Dim item = PersistentData.FirstItem(False)
        If item.Value IsNot Nothing Then
          If item.Value.LCID = ci.LCID Then Return
        End If
      End If
      ' This undo label differs from the invariant command's label, so the two commands can be
      ' told apart in the undo list.
      RecordPersistentDataEvent("Set Default Culture")
      PersistentData.Clear()
      PersistentData.Append(New GH_Culture(ci))
      ExpireSolution(True)
    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Two GH_Exposure flags are combined with Or, so the result carries both bits rather than
        ' picking one of them.
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property

    ''' <summary>
    ''' Fill the extra menu in the right-click menu.
    ''' Normally this is used to configure culture option.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      ' Starts empty, so the text box opens blank whenever the stored data is not a single item,
      ' for example with zero items or a list of three cultures.
      Dim persistent_value As String = String.Empty
      If PersistentDataCount = 1 Then
        ' Here the FirstItem result is typed as GH_Culture and only checked for Nothing before
        ' ToString is called on it.
        Dim item As GH_Culture = PersistentData.FirstItem(False)
        If item IsNot Nothing Then
          persistent_value = item.ToString()
        End If
      End If

      ' With TypeName "Culture" the title becomes "Set Culture", the same text the other menu
      ' items pass to Menu_MoveItem as their anchor.
      Dim item_set As New ToolStripMenuItem(String.Format("Set {0}", TypeName))
      ' The text box is seeded with the current single value; key presses go to
      ' MenuSingleCultureValueKeyDown and each edit of the text goes to
      ' MenuSingleCultureValueTextChanged.
      GH_DocumentObject.Menu_AppendTextItem(item_set.DropDown, persistent_value, AddressOf MenuSingleCultureValueKeyDown, AddressOf MenuSingleCultureValueTextChanged, True, 200, True)

      Return item_set
    End Function
    ''' <summary>
    ''' Live validation only: this handler recolours the text while the user types and never writes
    ''' PersistentData, which changes only when Return is pressed in the key handler.
    ''' </summary>
    Private Sub MenuSingleCultureValueTextChanged(sender As GH_MenuTextBox, text As String)
      ' An empty box is treated as neutral rather than invalid, so clearing all text restores the
      ' normal colour instead of showing red.
      If text.Length = 0 Then
        DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
        Return
      End If

      Dim iStrValue As String = text
      Dim iCulture As CultureInfo = Nothing

      ' ToCulture runs in GH_Conversion.Secondary mode, the same call the Return handler makes, so
      ' red text here predicts that Return will leave the parameter with no stored value.
      Dim null = GH_Convert.ToCulture(iStrValue, iCulture, GH_Conversion.Secondary)

      ' The variable null holds ToCulture's Boolean success; the parsed culture in iCulture is
      ' discarded because this handler only sets the colour.
      If null Then
        DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
      Else
        ' Text that ToCulture rejects is shown in red.
        DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = Color.Red
      End If
    End Sub
    ''' <summary>
    ''' Return commits the typed text and Escape closes the whole menu tree; other keys fall through
    ''' with no effect in this handler.
    ''' </summary>
    Private Sub MenuSingleCultureValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      Select Case e.KeyCode

        Case Keys.[Return]
          Dim iStrValue As String = sender.Text
          e.Handled = True

          ' PersistentData is cleared before parsing, so text that cannot be converted leaves the
          ' parameter with no persistent values instead of keeping the previous one.
          PersistentData.Clear()
          Dim iCulture As CultureInfo = Nothing

          ' On success exactly one GH_Culture is appended; on failure nothing is appended and
          ' iCulture stays Nothing.
          If GH_Convert.ToCulture(iStrValue, iCulture, GH_Conversion.Secondary) Then
            Dim iValue As GH_Culture = New GH_Culture(iCulture)
            PersistentData.Append(iValue)
            ' The box is rewritten with the stored value's ToString form, so the user sees how the
            ' culture was actually stored rather than what was typed.
            sender.Text = iValue.ToString()
          End If

          ' Listeners are told about the persistent-data change in both outcomes, because Clear
          ' ran either way.
          OnObjectChanged(GH_ObjectEventType.PersistentData)

          ' ModifierKeys is compared for equality, so only Shift alone or Control alone closes the
          ' menu. Shift+Control gives Keys.Shift Or Keys.Control, which equals neither value, so
          ' the menu stays open.
          If Control.ModifierKeys = Keys.Shift OrElse Control.ModifierKeys = Keys.Control Then
            sender.CloseEntireMenuStructure()
          End If

          ' The solution is expired whether or not parsing succeeded, since the data changed
          ' either to the new value or to empty.
          ExpireSolution(True)
        Case Keys.Escape
          ' Escape only closes the menus; PersistentData keeps the value committed last.
          sender.CloseEntireMenuStructure()
      End Select
    End Sub
    ''' <summary>
    ''' The multi-value entry is delegated entirely to the base class's multiline text editor, so it
    ''' gets none of the red-text validation used for the single value.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Menu_CreateMultilineTextEditItem()
    End Function

#Region "Language picker"

    ''' <summary>
    ''' State shared between the two picker handlers: CultureMouseDown writes it on each leaf press
    ''' and CultureClosing reads it on each dropdown close. It lives on the instance, so it keeps
    ''' its value until the next press or the next picker build.
    ''' </summary>
    Private m_preventMenuClose As Boolean = False
    ''' <summary>
    ''' Builds the linguistic-family tree. It creates the root item first, then every family header
    ''' in display order, then the leaves inside those headers, and finally the handler walks.
    ''' Because all headers exist before any leaf is added, the leaf sections can be written in any
    ''' order without moving the headers on screen.
    ''' </summary>
    Private Sub Menu_AddLanguageFamilyPicker(ByVal menu As ToolStripDropDown)
      ' Reset so that a right-button press left over from an earlier menu session cannot cancel
      ' closing of the menu built now.
      m_preventMenuClose = False
      ' The root item gets no click handler; it only hosts the family headers in its DropDown.
      Dim view_menu As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "By Linguistic Family")
      GH_DocumentObject.Menu_MoveItem(view_menu, False, New String() {"Set Culture"})

      ' Family headers are created without handlers or tags. They become submenus once leaves are
      ' appended to their DropDown, and AddMenuItemHandlers recurses into them instead of
      ' attaching MouseDown.
      Dim root_germanic = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Germanic")
      Dim root_romance = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Romance")
      Dim root_slavic = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Slavic")
      Dim root_indoaryan = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Indo-Aryan")
      Dim root_central_indic = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Central Indic")
      Dim root_iranian = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Iranian")
      Dim root_armenian = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Armenian")
      Dim root_celtic = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Celtic")
      Dim root_albanian = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Albanian")
      Dim root_hellenic = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Hellenic")
      Dim root_baltic = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Baltic")
      ' Separators fail the TryCast to ToolStripMenuItem in both handler walks, so they receive no
      ' handlers and are not descended into.
      GH_DocumentObject.Menu_AppendSeparator(view_menu.DropDown)
      Dim root_semitic = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Semitic")
      Dim root_fennougric = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Fenno-Ugric")
      Dim root_turkic = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Turkic")
      Dim root_sinotibetian = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Sino-Tibetan")
      Dim root_japonic = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Japonic")
      Dim root_koreanic = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Koreanic")
      Dim root_malayopolynesian = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Malayo-Polynesian")
      Dim root_dravidian = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Dravidian")
      Dim root_niger = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Niger-Congo")
      ' A second separator among the headers; headers appear in the order these lines append them,
      ' so reordering the lines reorders the menu.
      GH_DocumentObject.Menu_AppendSeparator(view_menu.DropDown)
      Dim root_basque = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Basque")
      Dim root_afroasiatic = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Afro-Asiatic")
      Dim root_karvelian = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Kartvelian")
      Dim root_mongolic = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Mongolic")
      Dim root_taikadai = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Tai-Kadai")
      Dim root_vietic = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Vietic")
      Dim root_khmer = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Khmer")
      Dim root_eskioaleut = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Eskimo-Aleut")
      Dim root_iroquoian = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Iroquoian")
      Dim root_mayan = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Mayan")
      Dim root_quechua = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Quechua")
      Dim root_arunconian = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Arauconian")

      ' Each leaf pairs a label and a flag image with an integer, and CultureClicked reads that
      ' integer back from the clicked item's Tag. Clicking "Bengali" therefore becomes
      ' CultureInfo(2117) with the undo text "Set Bengali".
      GH_DocumentObject.Menu_AppendItem(root_indoaryan.DropDown, "Bengali", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bangladesh_20x20, 2117)
      GH_DocumentObject.Menu_AppendItem(root_indoaryan.DropDown, "Divehi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Maldives_20x20, 1125)
      GH_DocumentObject.Menu_AppendItem(root_indoaryan.DropDown, "Konkani", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1111)
      GH_DocumentObject.Menu_AppendItem(root_indoaryan.DropDown, "Marathi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1102)
      GH_DocumentObject.Menu_AppendItem(root_indoaryan.DropDown, "Oriya", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1096)
      GH_DocumentObject.Menu_AppendItem(root_indoaryan.DropDown, "Sanskrit", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1103)
      GH_DocumentObject.Menu_AppendItem(root_indoaryan.DropDown, "Sinhala", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SriLanka_20x20, 1115)

      ' Several entries share India_20x20, so the identifier alone tells them apart: "Hindi"
      ' yields CultureInfo(1081) and "Punjabi" yields CultureInfo(1094).
      GH_DocumentObject.Menu_AppendItem(root_central_indic.DropDown, "Urdu", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Pakistan_20x20, 1056)
      GH_DocumentObject.Menu_AppendItem(root_central_indic.DropDown, "Hindi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1081)
      GH_DocumentObject.Menu_AppendItem(root_central_indic.DropDown, "Punjabi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1094)
      GH_DocumentObject.Menu_AppendItem(root_central_indic.DropDown, "Gujarati", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1095)
      GH_DocumentObject.Menu_AppendItem(root_central_indic.DropDown, "Nepali", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nepal_20x20, 1121)

      ' Pashto and Dari share the same flag image but carry different identifiers, 1123 and 1164,
      ' so they store different cultures.
      GH_DocumentObject.Menu_AppendItem(root_iranian.DropDown, "Tajik", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tajikistan_20x20, 1064)
      GH_DocumentObject.Menu_AppendItem(root_iranian.DropDown, "Persian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iran_20x20, 1065)
      GH_DocumentObject.Menu_AppendItem(root_iranian.DropDown, "Pashto", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Afganistan_20x20, 1123)
      GH_DocumentObject.Menu_AppendItem(root_iranian.DropDown, "Dari", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Afganistan_20x20, 1164)

      ' The Celtic header is filled here even though it was created eighth; appending into an
      ' existing header's DropDown does not change where that header sits.
      GH_DocumentObject.Menu_AppendItem(root_celtic.DropDown, "Breton", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Breton_20x20, 1150)
      GH_DocumentObject.Menu_AppendItem(root_celtic.DropDown, "Gaelic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.IrishGaelic_20x20, 2108)
      GH_DocumentObject.Menu_AppendItem(root_celtic.DropDown, "Welsh", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Welsh_20x20, 1106)

      ' Romance leaves are appended after the Celtic ones, but the Romance header keeps its second
      ' position because all headers were created earlier.
      GH_DocumentObject.Menu_AppendItem(root_romance.DropDown, "French", AddressOf CultureClicked, My.Resources.Res_CultureFlags.France_20x20, 1036)
      ' A nested group item created without a click handler or tag, so only its children ever
      ' reach CultureClicked.
      Dim c_french_group = GH_DocumentObject.Menu_AppendItem(root_romance.DropDown, "French Group")
      GH_DocumentObject.Menu_AppendItem(c_french_group.DropDown, "Belges", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belgium_20x20, 2060)
      GH_DocumentObject.Menu_AppendItem(c_french_group.DropDown, "Luxembourgeois", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 5132)
      GH_DocumentObject.Menu_AppendItem(c_french_group.DropDown, "Canadiens", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Canada_20x20, 3084)
      GH_DocumentObject.Menu_AppendItem(c_french_group.DropDown, "Monaco", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Monaco_20x20, 6156)
      GH_DocumentObject.Menu_AppendItem(c_french_group.DropDown, "Suisses", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 4108)
      GH_DocumentObject.Menu_AppendSeparator(root_romance.DropDown)
      ' The separator above divides the French block from the Spanish block; images repeat across
      ' blocks, for example Switzerland under the French group and again for Svizzera and Romansh.
      GH_DocumentObject.Menu_AppendItem(root_romance.DropDown, "Spanish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Spain_20x20, 3082)
      ' The Spanish variants sit in their own group so the Romance list stays short; each carries
      ' a distinct identifier, from 2058 for Mexican up to 20490 for Puerto Rican.
      Dim c_spanish_group = GH_DocumentObject.Menu_AppendItem(root_romance.DropDown, "Spanish Group")
      GH_DocumentObject.Menu_AppendItem(c_spanish_group.DropDown, "Argentinian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Argentina_20x20, 11274)
      GH_DocumentObject.Menu_AppendItem(c_spanish_group.DropDown, "Bolivian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bolivia_20x20, 16394)
      GH_DocumentObject.Menu_AppendItem(c_spanish_group.DropDown, "Chilean", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Chile_20x20, 13322)
      GH_DocumentObject.Menu_AppendItem(c_spanish_group.DropDown, "Colombian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Colombia_20x20, 9226)
      GH_DocumentObject.Menu_AppendItem(c_spanish_group.DropDown, "Equadorian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ecuador_20x20, 12298)
      GH_DocumentObject.Menu_AppendItem(c_spanish_group.DropDown, "Paraguayan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Paraguay_20x20, 15370)
      GH_DocumentObject.Menu_AppendItem(c_spanish_group.DropDown, "Peruvian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Peru_20x20, 10250)
      GH_DocumentObject.Menu_AppendItem(c_spanish_group.DropDown, "Uruguayan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Uruguay_20x20, 14346)
      GH_DocumentObject.Menu_AppendItem(c_spanish_group.DropDown, "Venezuelan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Venezuela_20x20, 8202)
      GH_DocumentObject.Menu_AppendItem(c_spanish_group.DropDown, "Mexican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mexico_20x20, 2058)
      GH_DocumentObject.Menu_AppendItem(c_spanish_group.DropDown, "Nicaraguan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nicaragua_20x20, 19466)
      GH_DocumentObject.Menu_AppendItem(c_spanish_group.DropDown, "Panamanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Panama_20x20, 6154)
      GH_DocumentObject.Menu_AppendItem(c_spanish_group.DropDown, "Puerto Rican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.PuertoRico_20x20, 20490)
      GH_DocumentObject.Menu_AppendItem(c_spanish_group.DropDown, "Salvadoran", AddressOf CultureClicked, My.Resources.Res_CultureFlags.ElSalvador_20x20, 17418)
      GH_DocumentObject.Menu_AppendItem(c_spanish_group.DropDown, "Costa Rican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.costaRica_20x20, 5130)
      GH_DocumentObject.Menu_AppendItem(c_spanish_group.DropDown, "Dominican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.DominicanRepublic_20x20, 7178)
      GH_DocumentObject.Menu_AppendItem(c_spanish_group.DropDown, "Guatemalan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Guatemala_20x20, 4106)
      GH_DocumentObject.Menu_AppendItem(c_spanish_group.DropDown, "Honduran", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Honduras_20x20, 18442)
      ' Separator between the Spanish block and the remaining Romance leaves.
      GH_DocumentObject.Menu_AppendSeparator(root_romance.DropDown)
      ' Portuguese (2070) and Brazilian (1046) are sibling leaves. Choosing one after the other
      ' replaces the stored culture rather than adding to it, because CultureClicked clears before
      ' appending.
      GH_DocumentObject.Menu_AppendItem(root_romance.DropDown, "Portuguese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Portugal_20x20, 2070)
      GH_DocumentObject.Menu_AppendItem(root_romance.DropDown, "Brazilian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Brazil_20x20, 1046)
      GH_DocumentObject.Menu_AppendItem(root_romance.DropDown, "Italian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Italy_20x20, 1040)
      GH_DocumentObject.Menu_AppendItem(root_romance.DropDown, "Svizzera", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 2064)
      GH_DocumentObject.Menu_AppendItem(root_romance.DropDown, "Catalan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Catalonia_20x20, 1027)
      GH_DocumentObject.Menu_AppendItem(root_romance.DropDown, "Romansh", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 1047)
      GH_DocumentObject.Menu_AppendItem(root_romance.DropDown, "Romanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Romania_20x20, 1048)
      GH_DocumentObject.Menu_AppendItem(root_romance.DropDown, "Galician", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Galicean_20x20, 1110)
      GH_DocumentObject.Menu_AppendItem(root_romance.DropDown, "Occitan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.France_20x20, 1154)
      GH_DocumentObject.Menu_AppendItem(root_romance.DropDown, "Corsican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Corsica_20x20, 1155)

      ' A family with a single leaf still becomes a submenu, so the user opens the Armenian header
      ' to reach the one Armenian entry.
      GH_DocumentObject.Menu_AppendItem(root_armenian.DropDown, "Armenian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Armenia_20x20, 1067)

      ' The "English" leaf carries 2057, the same identifier as "British" in the geographic tree.
      ' Picking either one stores the same culture, and picking the other one afterwards hits
      ' CultureClicked's early exit.
      GH_DocumentObject.Menu_AppendItem(root_germanic.DropDown, "English", AddressOf CultureClicked, My.Resources.Res_CultureFlags.UK_20x20, 2057)
      ' The English group is created between leaves, so it appears directly after "English" in the
      ' Germanic submenu.
      Dim c_english_group = GH_DocumentObject.Menu_AppendItem(root_germanic.DropDown, "English Group")
      ' The 1033 here equals the identifier that Menu_SetDefaultCulture uses.
      GH_DocumentObject.Menu_AppendItem(c_english_group.DropDown, "USA", AddressOf CultureClicked, My.Resources.Res_CultureFlags.USA_20x20, 1033)
      GH_DocumentObject.Menu_AppendItem(c_english_group.DropDown, "Irish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ireland_20x20, 6153)
      GH_DocumentObject.Menu_AppendItem(c_english_group.DropDown, "Australian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Australia_20x20, 3081)
      GH_DocumentObject.Menu_AppendItem(c_english_group.DropDown, "New Zealand", AddressOf CultureClicked, My.Resources.Res_CultureFlags.NewZealand_20x20, 5129)
      GH_DocumentObject.Menu_AppendItem(c_english_group.DropDown, "Canadian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Canada_20x20, 4105)
      GH_DocumentObject.Menu_AppendItem(c_english_group.DropDown, "Singapore", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Singapore_20x20, 18441)
      GH_DocumentObject.Menu_AppendItem(c_english_group.DropDown, "Belize", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belize_20x20, 10249)
      ' Nothing is passed as the image, so this entry shows no flag; the click path is unaffected
      ' because CultureClicked reads only the Tag and Text.
      GH_DocumentObject.Menu_AppendItem(c_english_group.DropDown, "Caribbean", AddressOf CultureClicked, Nothing, 9225)
      GH_DocumentObject.Menu_AppendItem(c_english_group.DropDown, "Jamaican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Jamaica_20x20, 8201)
      GH_DocumentObject.Menu_AppendItem(c_english_group.DropDown, "Tobago", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Trinidad_20x20, 11273)
      GH_DocumentObject.Menu_AppendItem(c_english_group.DropDown, "Zimbabwean", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Zimbabwe_20x20, 12297)

      ' Separators split the Germanic submenu into blocks in append order: English, then the
      ' Nordic entries, then German variants, then Dutch and related entries.
      GH_DocumentObject.Menu_AppendSeparator(root_germanic.DropDown)
      GH_DocumentObject.Menu_AppendItem(root_germanic.DropDown, "Norwegian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Norway_20x20, 1044)
      GH_DocumentObject.Menu_AppendItem(root_germanic.DropDown, "Nynorsk", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Norway_20x20, 2068)
      GH_DocumentObject.Menu_AppendItem(root_germanic.DropDown, "Danish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Denmark_20x20, 1030)
      GH_DocumentObject.Menu_AppendItem(root_germanic.DropDown, "Swedish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sweden_20x20, 1053)
      GH_DocumentObject.Menu_AppendItem(root_germanic.DropDown, "Icelandic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iceland_20x20, 1039)
      GH_DocumentObject.Menu_AppendItem(root_germanic.DropDown, "Faroese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.FaroeIslands_20x20, 1080)
      GH_DocumentObject.Menu_AppendItem(root_germanic.DropDown, "Finsk", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Finsk_20x20, 2077)
      GH_DocumentObject.Menu_AppendSeparator(root_germanic.DropDown)

      ' German and its regional variants use 1031, 3079, 2055, 4103, 5127, 1134 and 1156, so each
      ' produces its own CultureInfo even where two entries share a flag.
      GH_DocumentObject.Menu_AppendItem(root_germanic.DropDown, "German", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Germany_20x20, 1031)
      GH_DocumentObject.Menu_AppendItem(root_germanic.DropDown, "Austrian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Austria_20x20, 3079)
      GH_DocumentObject.Menu_AppendItem(root_germanic.DropDown, "Swiss", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 2055)
      ' Luxemburger (4103) and Luxembourgish (1134) share the Luxembourg image but differ in
      ' identifier, so they store different cultures.
      GH_DocumentObject.Menu_AppendItem(root_germanic.DropDown, "Luxemburger", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 4103)
      GH_DocumentObject.Menu_AppendItem(root_germanic.DropDown, "Luxembourgish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 1134)
      GH_DocumentObject.Menu_AppendItem(root_germanic.DropDown, "Liechtensteiner", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lichtenstein_20x20, 5127)
      GH_DocumentObject.Menu_AppendItem(root_germanic.DropDown, "Alsatian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Alsace_20x20, 1156)
      GH_DocumentObject.Menu_AppendSeparator(root_germanic.DropDown)

      ' The last Germanic block; Afrikaans ends it with the South Africa image, which two
      ' Niger-Congo entries also use.
      GH_DocumentObject.Menu_AppendItem(root_germanic.DropDown, "Dutch", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Netherlands_20x20, 1043)
      GH_DocumentObject.Menu_AppendItem(root_germanic.DropDown, "Frisian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Fryslan_20x20, 1122)
      GH_DocumentObject.Menu_AppendItem(root_germanic.DropDown, "Belgian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belgium_20x20, 2067)
      GH_DocumentObject.Menu_AppendItem(root_germanic.DropDown, "Afrikaans", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1078)

      ' Single-leaf families such as Hellenic still require the user to open a submenu.
      GH_DocumentObject.Menu_AppendItem(root_hellenic.DropDown, "Greek", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Greece_20x20, 1032)

      ' The Baltic header gets two leaves, 1062 and 1063.
      GH_DocumentObject.Menu_AppendItem(root_baltic.DropDown, "Latvian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Latvia_20x20, 1062)
      GH_DocumentObject.Menu_AppendItem(root_baltic.DropDown, "Lithuanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lithuania_20x20, 1063)

      ' The Slavic leaves form one flat list without separators or groups, so their order on
      ' screen is the order of these lines.
      GH_DocumentObject.Menu_AppendItem(root_slavic.DropDown, "Russian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Russia_20x20, 1049)
      GH_DocumentObject.Menu_AppendItem(root_slavic.DropDown, "Czech", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Czech_20x20, 1029)
      GH_DocumentObject.Menu_AppendItem(root_slavic.DropDown, "Slovak", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Slovakia_20x20, 1051)
      GH_DocumentObject.Menu_AppendItem(root_slavic.DropDown, "Polish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Poland_20x20, 1045)
      GH_DocumentObject.Menu_AppendItem(root_slavic.DropDown, "Ukrainian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ukraine_20x20, 1058)
      GH_DocumentObject.Menu_AppendItem(root_slavic.DropDown, "Belarusian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belarus_20x20, 1059)
      GH_DocumentObject.Menu_AppendItem(root_slavic.DropDown, "Bulgarian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bulgaria_20x20, 1026)
      GH_DocumentObject.Menu_AppendItem(root_slavic.DropDown, "Croatian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Croatia_20x20, 1050)
      GH_DocumentObject.Menu_AppendItem(root_slavic.DropDown, "Serbian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Serbia_20x20, 2074)
      GH_DocumentObject.Menu_AppendItem(root_slavic.DropDown, "Bosnian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bosnia_20x20, 5146)
      GH_DocumentObject.Menu_AppendItem(root_slavic.DropDown, "Montenegrin", AddressOf CultureClicked, My.Resources.Res_CultureFlags.MonteNegro_20x20, 6170)
      GH_DocumentObject.Menu_AppendItem(root_slavic.DropDown, "Macedonian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Macedonia_20x20, 1071)
      GH_DocumentObject.Menu_AppendItem(root_slavic.DropDown, "Slovenian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Slovenia_20x20, 1060)
      ' Lower and Upper Sorbian share one image; only their identifiers, 2094 and 1070, tell them
      ' apart.
      GH_DocumentObject.Menu_AppendItem(root_slavic.DropDown, "Sorbian (Lower)", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sorbia_20x20, 2094)
      GH_DocumentObject.Menu_AppendItem(root_slavic.DropDown, "Sorbian (Upper)", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sorbia_20x20, 1070)

      ' Hungarian is placed above a separator, apart from the other Fenno-Ugric entries that
      ' follow.
      GH_DocumentObject.Menu_AppendItem(root_fennougric.DropDown, "Hungarian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Hungary_20x20, 1038)
      GH_DocumentObject.Menu_AppendSeparator(root_fennougric.DropDown)
      GH_DocumentObject.Menu_AppendItem(root_fennougric.DropDown, "Estonian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Estonia_20x20, 1061)
      GH_DocumentObject.Menu_AppendItem(root_fennougric.DropDown, "Finnish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Finland_20x20, 1035)
      ' Four entries share the Sami image and differ only by identifier: 7227, 5179, 9275 and
      ' 8251.
      GH_DocumentObject.Menu_AppendItem(root_fennougric.DropDown, "Sami", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 7227)
      GH_DocumentObject.Menu_AppendItem(root_fennougric.DropDown, "Lule", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 5179)
      GH_DocumentObject.Menu_AppendItem(root_fennougric.DropDown, "Inari", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 9275)
      GH_DocumentObject.Menu_AppendItem(root_fennougric.DropDown, "Skolt", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 8251)


      ' Basque and Albanian are further single-leaf families, each header holding one entry.
      GH_DocumentObject.Menu_AppendItem(root_basque.DropDown, "Basque", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Basque_20x20, 1069)

      GH_DocumentObject.Menu_AppendItem(root_albanian.DropDown, "Albanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Albanian_20x20, 1052)

      ' Hausa reuses the Nigeria image that Yoruba uses under Niger-Congo; the identifiers 1128
      ' and 1130 keep them apart.
      GH_DocumentObject.Menu_AppendItem(root_afroasiatic.DropDown, "Hausa", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nigeria_20x20, 1128)
      GH_DocumentObject.Menu_AppendItem(root_afroasiatic.DropDown, "Tamazight (Berber)", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tamazight_20x20, 2143)

      ' Arabic (1025) sits directly under Semitic, and its national variants go into a group
      ' created on the next line.
      GH_DocumentObject.Menu_AppendItem(root_semitic.DropDown, "Arabic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SaudiArabia_20x20, 1025)
      ' The Arabic group holds the national variants, each a separate identifier, from Algerian
      ' 5121 through Yemeni 9217.
      Dim c_arabic_group = GH_DocumentObject.Menu_AppendItem(root_semitic.DropDown, "Arabic Group")
      GH_DocumentObject.Menu_AppendItem(c_arabic_group.DropDown, "Algerian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Algeria_20x20, 5121)
      GH_DocumentObject.Menu_AppendItem(c_arabic_group.DropDown, "Bahrani", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bahrain_20x20, 15361)
      GH_DocumentObject.Menu_AppendItem(c_arabic_group.DropDown, "Egyptian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Egypt_20x20, 3073)
      GH_DocumentObject.Menu_AppendItem(c_arabic_group.DropDown, "Emirati", AddressOf CultureClicked, My.Resources.Res_CultureFlags.UnitedArabEmirates_20x20, 14337)
      GH_DocumentObject.Menu_AppendItem(c_arabic_group.DropDown, "Iraqi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iraq_20x20, 2049)
      GH_DocumentObject.Menu_AppendItem(c_arabic_group.DropDown, "Jordanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Jordan_20x20, 11265)
      GH_DocumentObject.Menu_AppendItem(c_arabic_group.DropDown, "Kuwaiti", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kuwait_20x20, 13313)
      GH_DocumentObject.Menu_AppendItem(c_arabic_group.DropDown, "Lebanese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lebanon_20x20, 12289)
      GH_DocumentObject.Menu_AppendItem(c_arabic_group.DropDown, "Libyan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Libya_20x20, 4097)
      GH_DocumentObject.Menu_AppendItem(c_arabic_group.DropDown, "Moroccan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Marocco_20x20, 6145)
      GH_DocumentObject.Menu_AppendItem(c_arabic_group.DropDown, "Omani", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Oman_20x20, 8193)
      GH_DocumentObject.Menu_AppendItem(c_arabic_group.DropDown, "Qatar", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Qatar_20x20, 16385)
      GH_DocumentObject.Menu_AppendItem(c_arabic_group.DropDown, "Syrian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Syria_20x20, 10241)
      GH_DocumentObject.Menu_AppendItem(c_arabic_group.DropDown, "Tunis", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tunisia_20x20, 7169)
      GH_DocumentObject.Menu_AppendItem(c_arabic_group.DropDown, "Yemeni", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Yemen_20x20, 9217)

      GH_DocumentObject.Menu_AppendSeparator(root_semitic.DropDown)
      ' After the separator come the Semitic entries outside the group; Syriac shares the Syria
      ' image with the Syrian entry above but uses 1114.
      GH_DocumentObject.Menu_AppendItem(root_semitic.DropDown, "Hebrew", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Israel_20x20, 1037)
      GH_DocumentObject.Menu_AppendItem(root_semitic.DropDown, "Maltese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Malta_20x20, 1082)
      GH_DocumentObject.Menu_AppendItem(root_semitic.DropDown, "Syriac", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Syria_20x20, 1114)
      GH_DocumentObject.Menu_AppendItem(root_semitic.DropDown, "Amharic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ethiopia_20x20, 1118)

      ' Niger-Congo leaves; several reuse the South Africa or Nigeria images also used in other
      ' families.
      GH_DocumentObject.Menu_AppendItem(root_niger.DropDown, "Setswana", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Setswana_20x20, 1074)
      GH_DocumentObject.Menu_AppendItem(root_niger.DropDown, "isiXhosa ", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1076)
      GH_DocumentObject.Menu_AppendItem(root_niger.DropDown, "isiZulu", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1077)
      GH_DocumentObject.Menu_AppendItem(root_niger.DropDown, "Kiswahili", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kenya_20x20, 1089)
      GH_DocumentObject.Menu_AppendItem(root_niger.DropDown, "Yoruba", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nigeria_20x20, 1130)
      GH_DocumentObject.Menu_AppendItem(root_niger.DropDown, "Sesotho", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sesotho_20x20, 1132)
      GH_DocumentObject.Menu_AppendItem(root_niger.DropDown, "Igbo", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Igbo_20x20, 1136)
      GH_DocumentObject.Menu_AppendItem(root_niger.DropDown, "Kinyarwanda", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Rwanda_20x20, 1159)
      GH_DocumentObject.Menu_AppendItem(root_niger.DropDown, "Wolof", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Senegal_20x20, 1160)


      ' Turkic leaves; the same identifiers appear again in the geographic tree under Asia and
      ' Middle East.
      GH_DocumentObject.Menu_AppendItem(root_turkic.DropDown, "Turkish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Turkey_20x20, 1055)
      GH_DocumentObject.Menu_AppendItem(root_turkic.DropDown, "Azeri", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Azerbaijan_20x20, 1068)
      GH_DocumentObject.Menu_AppendItem(root_turkic.DropDown, "Kazakh", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kazakhstan_20x20, 1087)
      GH_DocumentObject.Menu_AppendItem(root_turkic.DropDown, "Kyrgyz", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kyrgyzstan_20x20, 1088)
      GH_DocumentObject.Menu_AppendItem(root_turkic.DropDown, "Turkmen", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Turkmenistan_20x20, 1090)
      GH_DocumentObject.Menu_AppendItem(root_turkic.DropDown, "Uzbek", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Uzbekistan_20x20, 1091)

      GH_DocumentObject.Menu_AppendItem(root_turkic.DropDown, "Tatar", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tatar_20x20, 1092)
      GH_DocumentObject.Menu_AppendItem(root_turkic.DropDown, "Bashkir", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bashkir_20x20, 1133)
      GH_DocumentObject.Menu_AppendItem(root_turkic.DropDown, "Uyghur", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1152)
      ' Yakut is appended with Nothing as its image, so it shows no flag, and the same holds for
      ' its entry in the geographic tree.
      GH_DocumentObject.Menu_AppendItem(root_turkic.DropDown, "Yakut", AddressOf CultureClicked, Nothing, 1157)

      ' The Kartvelian and Mongolic headers are filled here; the two Mongol entries differ by
      ' identifier, 1104 and 2128.
      GH_DocumentObject.Menu_AppendItem(root_karvelian.DropDown, "Georgian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Georgia_20x20, 1079)
      GH_DocumentObject.Menu_AppendItem(root_mongolic.DropDown, "Mongol", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mongolia_20x20, 1104)
      GH_DocumentObject.Menu_AppendItem(root_mongolic.DropDown, "Mongɣol", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mongolia_20x20, 2128)


      ' Most Sino-Tibetan entries use China_20x20, while Hong Kong, Macao, Taiwanese and Tibetan
      ' have their own images.
      GH_DocumentObject.Menu_AppendItem(root_sinotibetian.DropDown, "Chinese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 2052)
      GH_DocumentObject.Menu_AppendItem(root_sinotibetian.DropDown, "Yi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1144)
      GH_DocumentObject.Menu_AppendItem(root_sinotibetian.DropDown, "Zhonghua", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 4)
      GH_DocumentObject.Menu_AppendItem(root_sinotibetian.DropDown, "Hong Kong", AddressOf CultureClicked, My.Resources.Res_CultureFlags.HongKong_20x20, 3076)
      GH_DocumentObject.Menu_AppendItem(root_sinotibetian.DropDown, "Macao", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Macao_20x20, 5124)
      GH_DocumentObject.Menu_AppendItem(root_sinotibetian.DropDown, "Taiwanese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Taiwan_20x20, 1028)
      GH_DocumentObject.Menu_AppendItem(root_sinotibetian.DropDown, "Tibetan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tibet_20x20, 1105)
      ' The Japanese, Korean and Thai entries each fill a single-leaf family header.
      GH_DocumentObject.Menu_AppendItem(root_japonic.DropDown, "Japanese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Japan_20x20, 1041)
      GH_DocumentObject.Menu_AppendItem(root_koreanic.DropDown, "Korean", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Korea_20x20, 1042)
      GH_DocumentObject.Menu_AppendItem(root_taikadai.DropDown, "Thai", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Thailand_20x20, 1054)
      GH_DocumentObject.Menu_AppendItem(root_sinotibetian.DropDown, "Lao", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1108)
      ' The Vietic and Khmer headers each receive one leaf.
      GH_DocumentObject.Menu_AppendItem(root_vietic.DropDown, "Vietnamese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Vietnam_20x20, 1066)
      GH_DocumentObject.Menu_AppendItem(root_khmer.DropDown, "Khmer", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Cambodia_20x20, 1107)

      ' All four Dravidian entries use India_20x20 and the identifiers 1097 to 1100.
      GH_DocumentObject.Menu_AppendItem(root_dravidian.DropDown, "Tamil", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1097)
      GH_DocumentObject.Menu_AppendItem(root_dravidian.DropDown, "Telugu", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1098)
      GH_DocumentObject.Menu_AppendItem(root_dravidian.DropDown, "Kannada", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1099)
      GH_DocumentObject.Menu_AppendItem(root_dravidian.DropDown, "Malayalam", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1100)

      ' Malayo-Polynesian leaves; Maori appears again in the geographic tree under Australia with
      ' the same 1153.
      GH_DocumentObject.Menu_AppendItem(root_malayopolynesian.DropDown, "Indonesian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Indonesia_20x20, 1057)
      GH_DocumentObject.Menu_AppendItem(root_malayopolynesian.DropDown, "Malay", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Malaysia_20x20, 1086)
      GH_DocumentObject.Menu_AppendItem(root_malayopolynesian.DropDown, "Brunei Darussalam", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Brunei_20x20, 2110)
      GH_DocumentObject.Menu_AppendItem(root_malayopolynesian.DropDown, "Filipino", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Philippines_20x20, 1124)
      GH_DocumentObject.Menu_AppendItem(root_malayopolynesian.DropDown, "Maori", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Maori_20x20, 1153)

      ' The last families, Eskimo-Aleut, Iroquoian, Mayan, Quechua and Arauconian, each get one or
      ' two leaves; Mohawk has no image.
      GH_DocumentObject.Menu_AppendItem(root_eskioaleut.DropDown, "Inuktitut", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Inuktitut_20x20, 2141)
      GH_DocumentObject.Menu_AppendItem(root_eskioaleut.DropDown, "Greenlandic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Greenland_20x20, 1135)
      GH_DocumentObject.Menu_AppendItem(root_iroquoian.DropDown, "Mohawk", AddressOf CultureClicked, Nothing, 1148)
      GH_DocumentObject.Menu_AppendItem(root_mayan.DropDown, "K'iche", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Guatemala_20x20, 1158)
      GH_DocumentObject.Menu_AppendItem(root_quechua.DropDown, "Quechua", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bolivia_20x20, 1131)
      GH_DocumentObject.Menu_AppendItem(root_arunconian.DropDown, "Mapudungun", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mapudungun_20x20, 1146)


      ' Attaches CultureMouseDown to every childless menu item under the linguistic root. It must
      ' run after every leaf has been appended, because the walk sees only the items that exist at
      ' call time.
      AddMenuItemHandlers(view_menu)
      ' Hooks Closing on the root menu and on each non-empty submenu, so a right-button press on a
      ' leaf can cancel closing at whatever nesting level it happened.
      AddMenuCloseHandlers(menu)
    End Sub
    ''' <summary>
    ''' Builds the geographic tree the same way: regions and subregions first, then leaves, then the
    ''' handler walks. Many leaves repeat linguistic entries with the same label, image and
    ''' identifier.
    ''' </summary>
    Private Sub Menu_AddGeographicalPicker(ByVal menu As ToolStripDropDown)
      ' The same reset as in the linguistic picker, so the flag starts False whichever picker was
      ' built last.
      m_preventMenuClose = False
      ' Root of the geographic tree; it gets no handler and is anchored with the same "Set
      ' Culture" text as the other items this class adds.
      Dim view_menu As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "By Geographic Location")
      GH_DocumentObject.Menu_MoveItem(view_menu, False, New String() {"Set Culture"})

      ' Top-level regions are appended in this order: Africa, Asia, Australia, Europe, North
      ' America and South America.
      Dim root_africa = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Africa")
      Dim root_asia = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Asia")
      ' Asia gets its three subregion headers first, so the direct Asian leaves appended later,
      ' from Armenian onward, appear below them.
      Dim c_asia_indian = GH_DocumentObject.Menu_AppendItem(root_asia.DropDown, "Indian Subcontinent")
      Dim c_asia_middleeast = GH_DocumentObject.Menu_AppendItem(root_asia.DropDown, "Middle East")
      Dim c_asia_fareast = GH_DocumentObject.Menu_AppendItem(root_asia.DropDown, "Far East")

      Dim root_australia = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Australia")
      Dim root_europe = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "Europe")
      ' Europe is split into four subregion headers, and no leaves are appended directly to Europe
      ' itself.
      Dim c_eu_eastern = GH_DocumentObject.Menu_AppendItem(root_europe.DropDown, "Eastern")
      Dim c_eu_northern = GH_DocumentObject.Menu_AppendItem(root_europe.DropDown, "Northern")
      Dim c_eu_southern = GH_DocumentObject.Menu_AppendItem(root_europe.DropDown, "Southern")
      Dim c_eu_western = GH_DocumentObject.Menu_AppendItem(root_europe.DropDown, "Western")
      Dim root_north_america = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "North America")
      Dim root_south_america = GH_DocumentObject.Menu_AppendItem(view_menu.DropDown, "South America")

      ' Africa is one flat list split by separators into three blocks: entries with the South
      ' Africa image, the North African Arabic variants, and then the rest.
      GH_DocumentObject.Menu_AppendItem(root_africa.DropDown, "Afrikaans", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1078)
      GH_DocumentObject.Menu_AppendItem(root_africa.DropDown, "isiXhosa ", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1076)
      GH_DocumentObject.Menu_AppendItem(root_africa.DropDown, "isiZulu", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1077)

      ' Separator before the North African Arabic variants, which reuse the identifiers from the
      ' Arabic group in the other tree.
      GH_DocumentObject.Menu_AppendSeparator(root_africa.DropDown)
      GH_DocumentObject.Menu_AppendItem(root_africa.DropDown, "Algerian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Algeria_20x20, 5121)
      GH_DocumentObject.Menu_AppendItem(root_africa.DropDown, "Egyptian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Egypt_20x20, 3073)
      GH_DocumentObject.Menu_AppendItem(root_africa.DropDown, "Libyan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Libya_20x20, 4097)
      GH_DocumentObject.Menu_AppendItem(root_africa.DropDown, "Moroccan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Marocco_20x20, 6145)

      GH_DocumentObject.Menu_AppendItem(root_africa.DropDown, "Tunis", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tunisia_20x20, 7169)
      GH_DocumentObject.Menu_AppendSeparator(root_africa.DropDown)

      ' Amharic opens the third African block; the remaining entries follow one after another
      ' without groups.
      GH_DocumentObject.Menu_AppendItem(root_africa.DropDown, "Amharic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ethiopia_20x20, 1118)

      GH_DocumentObject.Menu_AppendItem(root_africa.DropDown, "Hausa", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nigeria_20x20, 1128)
      GH_DocumentObject.Menu_AppendItem(root_africa.DropDown, "Igbo", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Igbo_20x20, 1136)
      GH_DocumentObject.Menu_AppendItem(root_africa.DropDown, "Kiswahili", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kenya_20x20, 1089)
      GH_DocumentObject.Menu_AppendItem(root_africa.DropDown, "Kinyarwanda", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Rwanda_20x20, 1159)
      GH_DocumentObject.Menu_AppendItem(root_africa.DropDown, "Sesotho", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sesotho_20x20, 1132)
      GH_DocumentObject.Menu_AppendItem(root_africa.DropDown, "Setswana", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Setswana_20x20, 1074)
      GH_DocumentObject.Menu_AppendItem(root_africa.DropDown, "Tamazight", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tamazight_20x20, 2143)
      GH_DocumentObject.Menu_AppendItem(root_africa.DropDown, "Wolof", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Senegal_20x20, 1160)
      GH_DocumentObject.Menu_AppendItem(root_africa.DropDown, "Yoruba", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nigeria_20x20, 1130)
      GH_DocumentObject.Menu_AppendItem(root_africa.DropDown, "Zimbabwean", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Zimbabwe_20x20, 12297)

      ' The Indian subcontinent lists entries with other images first, then a separator, then the
      ' India_20x20 entries.
      GH_DocumentObject.Menu_AppendItem(c_asia_indian.DropDown, "Bengali", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bangladesh_20x20, 2117)
      GH_DocumentObject.Menu_AppendItem(c_asia_indian.DropDown, "Divehi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Maldives_20x20, 1125)
      GH_DocumentObject.Menu_AppendItem(c_asia_indian.DropDown, "Nepali", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nepal_20x20, 1121)
      GH_DocumentObject.Menu_AppendItem(c_asia_indian.DropDown, "Urdu", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Pakistan_20x20, 1056)
      GH_DocumentObject.Menu_AppendItem(c_asia_indian.DropDown, "Sinhala", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SriLanka_20x20, 1115)
      GH_DocumentObject.Menu_AppendSeparator(c_asia_indian.DropDown)
      GH_DocumentObject.Menu_AppendItem(c_asia_indian.DropDown, "Gujarati", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1095)
      GH_DocumentObject.Menu_AppendItem(c_asia_indian.DropDown, "Hindi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1081)
      GH_DocumentObject.Menu_AppendItem(c_asia_indian.DropDown, "Kannada", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1099)
      GH_DocumentObject.Menu_AppendItem(c_asia_indian.DropDown, "Konkani", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1111)
      GH_DocumentObject.Menu_AppendItem(c_asia_indian.DropDown, "Malayalam", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1100)
      GH_DocumentObject.Menu_AppendItem(c_asia_indian.DropDown, "Marathi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1102)
      GH_DocumentObject.Menu_AppendItem(c_asia_indian.DropDown, "Oriya", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1096)
      GH_DocumentObject.Menu_AppendItem(c_asia_indian.DropDown, "Punjabi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1094)
      GH_DocumentObject.Menu_AppendItem(c_asia_indian.DropDown, "Sanskrit", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1103)
      GH_DocumentObject.Menu_AppendItem(c_asia_indian.DropDown, "Tamil", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1097)
      GH_DocumentObject.Menu_AppendItem(c_asia_indian.DropDown, "Telugu", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1098)


      ' Middle East mixes Arabic variants with Hebrew, Persian, Syriac and Turkish in one list;
      ' each identifier matches its entry in the linguistic tree.
      GH_DocumentObject.Menu_AppendItem(c_asia_middleeast.DropDown, "Arabic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SaudiArabia_20x20, 1025)
      GH_DocumentObject.Menu_AppendItem(c_asia_middleeast.DropDown, "Bahrani", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bahrain_20x20, 15361)
      GH_DocumentObject.Menu_AppendItem(c_asia_middleeast.DropDown, "Emirati", AddressOf CultureClicked, My.Resources.Res_CultureFlags.UnitedArabEmirates_20x20, 14337)

      GH_DocumentObject.Menu_AppendItem(c_asia_middleeast.DropDown, "Hebrew", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Israel_20x20, 1037)
      GH_DocumentObject.Menu_AppendItem(c_asia_middleeast.DropDown, "Iraqi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iraq_20x20, 2049)
      GH_DocumentObject.Menu_AppendItem(c_asia_middleeast.DropDown, "Jordanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Jordan_20x20, 11265)
      GH_DocumentObject.Menu_AppendItem(c_asia_middleeast.DropDown, "Kuwaiti", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kuwait_20x20, 13313)
      GH_DocumentObject.Menu_AppendItem(c_asia_middleeast.DropDown, "Lebanese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lebanon_20x20, 12289)
      GH_DocumentObject.Menu_AppendItem(c_asia_middleeast.DropDown, "Omani", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Oman_20x20, 8193)
      GH_DocumentObject.Menu_AppendItem(c_asia_middleeast.DropDown, "Persian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iran_20x20, 1065)
      GH_DocumentObject.Menu_AppendItem(c_asia_middleeast.DropDown, "Qatar", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Qatar_20x20, 16385)
      GH_DocumentObject.Menu_AppendItem(c_asia_middleeast.DropDown, "Syriac", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Syria_20x20, 1114)
      GH_DocumentObject.Menu_AppendItem(c_asia_middleeast.DropDown, "Syrian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Syria_20x20, 10241)
      GH_DocumentObject.Menu_AppendItem(c_asia_middleeast.DropDown, "Turkish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Turkey_20x20, 1055)
      GH_DocumentObject.Menu_AppendItem(c_asia_middleeast.DropDown, "Yemeni", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Yemen_20x20, 9217)


      ' Far East entries above the separator are the China-region ones, mostly sharing
      ' China_20x20.
      GH_DocumentObject.Menu_AppendItem(c_asia_fareast.DropDown, "Chinese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 2052)
      GH_DocumentObject.Menu_AppendItem(c_asia_fareast.DropDown, "Lao", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1108)
      GH_DocumentObject.Menu_AppendItem(c_asia_fareast.DropDown, "Uyghur", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1152)
      GH_DocumentObject.Menu_AppendItem(c_asia_fareast.DropDown, "Yi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1144)
      GH_DocumentObject.Menu_AppendItem(c_asia_fareast.DropDown, "Zhonghua", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 4)
      GH_DocumentObject.Menu_AppendItem(c_asia_fareast.DropDown, "Hong Kong", AddressOf CultureClicked, My.Resources.Res_CultureFlags.HongKong_20x20, 3076)
      GH_DocumentObject.Menu_AppendItem(c_asia_fareast.DropDown, "Macao", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Macao_20x20, 5124)
      GH_DocumentObject.Menu_AppendItem(c_asia_fareast.DropDown, "Taiwanese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Taiwan_20x20, 1028)
      GH_DocumentObject.Menu_AppendItem(c_asia_fareast.DropDown, "Tibetan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tibet_20x20, 1105)

      ' Separator before the remaining East and Southeast Asian entries.
      GH_DocumentObject.Menu_AppendSeparator(c_asia_fareast.DropDown)
      GH_DocumentObject.Menu_AppendItem(c_asia_fareast.DropDown, "Brunei Darussalam", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Brunei_20x20, 2110)
      GH_DocumentObject.Menu_AppendItem(c_asia_fareast.DropDown, "Filipino", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Philippines_20x20, 1124)
      GH_DocumentObject.Menu_AppendItem(c_asia_fareast.DropDown, "Indonesian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Indonesia_20x20, 1057)
      GH_DocumentObject.Menu_AppendItem(c_asia_fareast.DropDown, "Japanese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Japan_20x20, 1041)
      GH_DocumentObject.Menu_AppendItem(c_asia_fareast.DropDown, "Khmer", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Cambodia_20x20, 1107)
      GH_DocumentObject.Menu_AppendItem(c_asia_fareast.DropDown, "Korean", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Korea_20x20, 1042)
      GH_DocumentObject.Menu_AppendItem(c_asia_fareast.DropDown, "Malay", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Malaysia_20x20, 1086)
      GH_DocumentObject.Menu_AppendItem(c_asia_fareast.DropDown, "Mongol", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mongolia_20x20, 1104)
      GH_DocumentObject.Menu_AppendItem(c_asia_fareast.DropDown, "Mongɣol", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mongolia_20x20, 2128)
      GH_DocumentObject.Menu_AppendItem(c_asia_fareast.DropDown, "Singapore", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Singapore_20x20, 18441)
      GH_DocumentObject.Menu_AppendItem(c_asia_fareast.DropDown, "Thai", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Thailand_20x20, 1054)
      GH_DocumentObject.Menu_AppendItem(c_asia_fareast.DropDown, "Vietnamese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Vietnam_20x20, 1066)

      ' These leaves are appended to Asia's own DropDown after the three subregion headers, so
      ' they appear as direct entries beneath those headers.
      GH_DocumentObject.Menu_AppendItem(root_asia.DropDown, "Armenian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Armenia_20x20, 1067)
      GH_DocumentObject.Menu_AppendItem(root_asia.DropDown, "Azeri", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Azerbaijan_20x20, 1068)
      GH_DocumentObject.Menu_AppendItem(root_asia.DropDown, "Bashkir", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bashkir_20x20, 1133)
      GH_DocumentObject.Menu_AppendItem(root_asia.DropDown, "Dari", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Afganistan_20x20, 1164)
      GH_DocumentObject.Menu_AppendItem(root_asia.DropDown, "Georgian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Georgia_20x20, 1079)
      GH_DocumentObject.Menu_AppendItem(root_asia.DropDown, "Kazakh", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kazakhstan_20x20, 1087)
      GH_DocumentObject.Menu_AppendItem(root_asia.DropDown, "Kyrgyz", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kyrgyzstan_20x20, 1088)
      GH_DocumentObject.Menu_AppendItem(root_asia.DropDown, "Pashtoon", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Afganistan_20x20, 1123)
      GH_DocumentObject.Menu_AppendItem(root_asia.DropDown, "Tajik", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tajikistan_20x20, 1064)
      GH_DocumentObject.Menu_AppendItem(root_asia.DropDown, "Tatar", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tatar_20x20, 1092)
      GH_DocumentObject.Menu_AppendItem(root_asia.DropDown, "Turkmen", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Turkmenistan_20x20, 1090)
      GH_DocumentObject.Menu_AppendItem(root_asia.DropDown, "Uzbek", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Uzbekistan_20x20, 1091)
      GH_DocumentObject.Menu_AppendItem(root_asia.DropDown, "Yakut", AddressOf CultureClicked, Nothing, 1157)

      ' The Australia region holds three leaves; Australian 3081 and New Zealand 5129 match the
      ' English group entries in the linguistic tree.
      GH_DocumentObject.Menu_AppendItem(root_australia.DropDown, "Australian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Australia_20x20, 3081)
      GH_DocumentObject.Menu_AppendItem(root_australia.DropDown, "New Zealand", AddressOf CultureClicked, My.Resources.Res_CultureFlags.NewZealand_20x20, 5129)
      GH_DocumentObject.Menu_AppendItem(root_australia.DropDown, "Maori", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Maori_20x20, 1153)

      ' Eastern Europe leaves in one list without separators, each identifier becoming its own
      ' culture.
      GH_DocumentObject.Menu_AppendItem(c_eu_eastern.DropDown, "Albanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Albanian_20x20, 1052)
      GH_DocumentObject.Menu_AppendItem(c_eu_eastern.DropDown, "Belarusian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belarus_20x20, 1059)
      GH_DocumentObject.Menu_AppendItem(c_eu_eastern.DropDown, "Bulgarian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bulgaria_20x20, 1026)
      GH_DocumentObject.Menu_AppendItem(c_eu_eastern.DropDown, "Bosnian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bosnia_20x20, 5146)
      GH_DocumentObject.Menu_AppendItem(c_eu_eastern.DropDown, "Czech", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Czech_20x20, 1029)
      GH_DocumentObject.Menu_AppendItem(c_eu_eastern.DropDown, "Croatian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Croatia_20x20, 1050)
      GH_DocumentObject.Menu_AppendItem(c_eu_northern.DropDown, "Estonian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Estonia_20x20, 1061)
      GH_DocumentObject.Menu_AppendItem(c_eu_eastern.DropDown, "Hungarian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Hungary_20x20, 1038)
      GH_DocumentObject.Menu_AppendItem(c_eu_eastern.DropDown, "Lithuanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lithuania_20x20, 1063)
      GH_DocumentObject.Menu_AppendItem(c_eu_eastern.DropDown, "Latvian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Latvia_20x20, 1062)
      GH_DocumentObject.Menu_AppendItem(c_eu_eastern.DropDown, "Macedonian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Macedonia_20x20, 1071)
      GH_DocumentObject.Menu_AppendItem(c_eu_eastern.DropDown, "Montenegrin", AddressOf CultureClicked, My.Resources.Res_CultureFlags.MonteNegro_20x20, 6170)
      GH_DocumentObject.Menu_AppendItem(c_eu_eastern.DropDown, "Polish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Poland_20x20, 1045)
      GH_DocumentObject.Menu_AppendItem(c_eu_eastern.DropDown, "Romanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Romania_20x20, 1048)
      GH_DocumentObject.Menu_AppendItem(c_eu_eastern.DropDown, "Russian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Russia_20x20, 1049)
      GH_DocumentObject.Menu_AppendItem(c_eu_eastern.DropDown, "Serbian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Serbia_20x20, 2074)
      GH_DocumentObject.Menu_AppendItem(c_eu_eastern.DropDown, "Slovak", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Slovakia_20x20, 1051)
      GH_DocumentObject.Menu_AppendItem(c_eu_eastern.DropDown, "Slovenian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Slovenia_20x20, 1060)
      GH_DocumentObject.Menu_AppendItem(c_eu_eastern.DropDown, "Sorbian (Lower)", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sorbia_20x20, 2094)
      GH_DocumentObject.Menu_AppendItem(c_eu_eastern.DropDown, "Sorbian (Upper)", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sorbia_20x20, 1070)
      GH_DocumentObject.Menu_AppendItem(c_eu_eastern.DropDown, "Ukrainian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ukraine_20x20, 1058)

      ' Northern Europe starts with the Nordic entries; a separator then sets off the Sami
      ' entries.
      GH_DocumentObject.Menu_AppendItem(c_eu_northern.DropDown, "Danish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Denmark_20x20, 1030)
      GH_DocumentObject.Menu_AppendItem(c_eu_northern.DropDown, "Finnish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Finland_20x20, 1035)
      GH_DocumentObject.Menu_AppendItem(c_eu_northern.DropDown, "Finsk", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Finsk_20x20, 2077)
      GH_DocumentObject.Menu_AppendItem(c_eu_northern.DropDown, "Faroese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.FaroeIslands_20x20, 1080)
      GH_DocumentObject.Menu_AppendItem(c_eu_northern.DropDown, "Icelandic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iceland_20x20, 1039)
      GH_DocumentObject.Menu_AppendItem(c_eu_northern.DropDown, "Norwegian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Norway_20x20, 1044)
      GH_DocumentObject.Menu_AppendItem(c_eu_northern.DropDown, "Nynorsk", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Norway_20x20, 2068)
      GH_DocumentObject.Menu_AppendItem(c_eu_northern.DropDown, "Swedish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sweden_20x20, 1053)
      GH_DocumentObject.Menu_AppendSeparator(c_eu_northern.DropDown)
      ' Four Sami entries with one shared image, using the same four identifiers as in the
      ' Fenno-Ugric submenu.
      GH_DocumentObject.Menu_AppendItem(c_eu_northern.DropDown, "Sami", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 7227)
      GH_DocumentObject.Menu_AppendItem(c_eu_northern.DropDown, "Lule", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 5179)
      GH_DocumentObject.Menu_AppendItem(c_eu_northern.DropDown, "Inari", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 9275)
      GH_DocumentObject.Menu_AppendItem(c_eu_northern.DropDown, "Skolt", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 8251)

      ' Southern Europe leaves in a single list.
      GH_DocumentObject.Menu_AppendItem(c_eu_southern.DropDown, "Basque", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Basque_20x20, 1069)
      GH_DocumentObject.Menu_AppendItem(c_eu_southern.DropDown, "Catalan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Catalonia_20x20, 1027)
      GH_DocumentObject.Menu_AppendItem(c_eu_southern.DropDown, "Corsican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Corsica_20x20, 1155)
      GH_DocumentObject.Menu_AppendItem(c_eu_southern.DropDown, "Greek", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Greece_20x20, 1032)
      GH_DocumentObject.Menu_AppendItem(c_eu_southern.DropDown, "Italian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Italy_20x20, 1040)
      GH_DocumentObject.Menu_AppendItem(c_eu_southern.DropDown, "Portuguese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Portugal_20x20, 2070)
      GH_DocumentObject.Menu_AppendItem(c_eu_southern.DropDown, "Romansh", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 1047)
      GH_DocumentObject.Menu_AppendItem(c_eu_southern.DropDown, "Spanish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Spain_20x20, 3082)
      GH_DocumentObject.Menu_AppendItem(c_eu_southern.DropDown, "Svizzera", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 2064)

      ' Western Europe has two blocks around a separator; "British" here carries 2057, the same
      ' identifier as "English" in the linguistic tree.
      GH_DocumentObject.Menu_AppendItem(c_eu_western.DropDown, "Austrian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Austria_20x20, 3079)
      GH_DocumentObject.Menu_AppendItem(c_eu_western.DropDown, "Belgian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belgium_20x20, 2067)
      GH_DocumentObject.Menu_AppendItem(c_eu_western.DropDown, "Breton", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Breton_20x20, 1150)
      GH_DocumentObject.Menu_AppendItem(c_eu_western.DropDown, "British", AddressOf CultureClicked, My.Resources.Res_CultureFlags.UK_20x20, 2057)
      GH_DocumentObject.Menu_AppendItem(c_eu_western.DropDown, "Dutch", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Netherlands_20x20, 1043)
      GH_DocumentObject.Menu_AppendItem(c_eu_western.DropDown, "Frisian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Fryslan_20x20, 1122)
      GH_DocumentObject.Menu_AppendItem(c_eu_western.DropDown, "Gaelic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.IrishGaelic_20x20, 2108)
      GH_DocumentObject.Menu_AppendItem(c_eu_western.DropDown, "German", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Germany_20x20, 1031)
      GH_DocumentObject.Menu_AppendItem(c_eu_western.DropDown, "Irish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ireland_20x20, 6153)
      GH_DocumentObject.Menu_AppendItem(c_eu_western.DropDown, "Liechtensteiner", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lichtenstein_20x20, 5127)
      GH_DocumentObject.Menu_AppendItem(c_eu_western.DropDown, "Luxembourgish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 1134)
      GH_DocumentObject.Menu_AppendItem(c_eu_western.DropDown, "Luxemburger", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 4103)
      GH_DocumentObject.Menu_AppendItem(c_eu_western.DropDown, "Swiss", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 2055)
      GH_DocumentObject.Menu_AppendItem(c_eu_western.DropDown, "Welsh", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Welsh_20x20, 1106)
      ' Separator before the French-language and remaining Western entries.
      GH_DocumentObject.Menu_AppendSeparator(c_eu_western.DropDown)
      GH_DocumentObject.Menu_AppendItem(c_eu_western.DropDown, "Alsatian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Alsace_20x20, 1156)
      GH_DocumentObject.Menu_AppendItem(c_eu_western.DropDown, "Belges", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belgium_20x20, 2060)
      GH_DocumentObject.Menu_AppendItem(c_eu_western.DropDown, "French", AddressOf CultureClicked, My.Resources.Res_CultureFlags.France_20x20, 1036)
      GH_DocumentObject.Menu_AppendItem(c_eu_western.DropDown, "Galician", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Galicean_20x20, 1110)
      GH_DocumentObject.Menu_AppendItem(c_eu_western.DropDown, "Luxembourgeois", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 5132)
      GH_DocumentObject.Menu_AppendItem(c_eu_western.DropDown, "Maltese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Malta_20x20, 1082)
      GH_DocumentObject.Menu_AppendItem(c_eu_western.DropDown, "Monaco", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Monaco_20x20, 6156)
      GH_DocumentObject.Menu_AppendItem(c_eu_western.DropDown, "Occitan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.France_20x20, 1154)
      GH_DocumentObject.Menu_AppendItem(c_eu_western.DropDown, "Suisses", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 4108)


      ' "American" carries 1033, matching Menu_SetDefaultCulture and the linguistic "USA" entry.
      GH_DocumentObject.Menu_AppendItem(root_north_america.DropDown, "American", AddressOf CultureClicked, My.Resources.Res_CultureFlags.USA_20x20, 1033)

      GH_DocumentObject.Menu_AppendItem(root_north_america.DropDown, "Canadian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Canada_20x20, 4105)
      GH_DocumentObject.Menu_AppendItem(root_north_america.DropDown, "Canadiens", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Canada_20x20, 3084)
      GH_DocumentObject.Menu_AppendItem(root_north_america.DropDown, "Inuktitut", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Inuktitut_20x20, 2141)
      GH_DocumentObject.Menu_AppendItem(root_north_america.DropDown, "Mohawk", AddressOf CultureClicked, Nothing, 1148)

      ' Separator between the Canadian and indigenous entries above and the Central American and
      ' Caribbean entries below.
      GH_DocumentObject.Menu_AppendSeparator(root_north_america.DropDown)
      GH_DocumentObject.Menu_AppendItem(root_north_america.DropDown, "Belize", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belize_20x20, 10249)
      ' Another entry with no image; clicking it still stores culture 9225.
      GH_DocumentObject.Menu_AppendItem(root_north_america.DropDown, "Caribbean", AddressOf CultureClicked, Nothing, 9225)
      GH_DocumentObject.Menu_AppendItem(root_north_america.DropDown, "Costa Rican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.costaRica_20x20, 5130)
      GH_DocumentObject.Menu_AppendItem(root_north_america.DropDown, "Dominican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.DominicanRepublic_20x20, 7178)
      GH_DocumentObject.Menu_AppendItem(root_north_america.DropDown, "Greenlandic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Greenland_20x20, 1135)
      GH_DocumentObject.Menu_AppendItem(root_north_america.DropDown, "Guatemalan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Guatemala_20x20, 4106)
      GH_DocumentObject.Menu_AppendItem(root_north_america.DropDown, "Honduran", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Honduras_20x20, 18442)
      GH_DocumentObject.Menu_AppendItem(root_north_america.DropDown, "Jamaican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Jamaica_20x20, 8201)
      GH_DocumentObject.Menu_AppendItem(root_north_america.DropDown, "K'iche", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Guatemala_20x20, 1158)
      GH_DocumentObject.Menu_AppendItem(root_north_america.DropDown, "Mexican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mexico_20x20, 2058)
      GH_DocumentObject.Menu_AppendItem(root_north_america.DropDown, "Nicaraguan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nicaragua_20x20, 19466)
      GH_DocumentObject.Menu_AppendItem(root_north_america.DropDown, "Panamanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Panama_20x20, 6154)
      GH_DocumentObject.Menu_AppendItem(root_north_america.DropDown, "Puerto Rican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.PuertoRico_20x20, 20490)
      GH_DocumentObject.Menu_AppendItem(root_north_america.DropDown, "Salvadoran", AddressOf CultureClicked, My.Resources.Res_CultureFlags.ElSalvador_20x20, 17418)

      ' South America leaves; Bolivian and Quechua share the Bolivia image but carry 16394 and
      ' 1131.
      GH_DocumentObject.Menu_AppendItem(root_south_america.DropDown, "Argentinian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Argentina_20x20, 11274)
      GH_DocumentObject.Menu_AppendItem(root_south_america.DropDown, "Bolivian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bolivia_20x20, 16394)
      GH_DocumentObject.Menu_AppendItem(root_south_america.DropDown, "Brazilian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Brazil_20x20, 1046)
      GH_DocumentObject.Menu_AppendItem(root_south_america.DropDown, "Chilean", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Chile_20x20, 13322)
      GH_DocumentObject.Menu_AppendItem(root_south_america.DropDown, "Colombian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Colombia_20x20, 9226)
      GH_DocumentObject.Menu_AppendItem(root_south_america.DropDown, "Equadorian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ecuador_20x20, 12298)
      GH_DocumentObject.Menu_AppendItem(root_south_america.DropDown, "Mapudungun", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mapudungun_20x20, 1146)
      GH_DocumentObject.Menu_AppendItem(root_south_america.DropDown, "Paraguayan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Paraguay_20x20, 15370)
      GH_DocumentObject.Menu_AppendItem(root_south_america.DropDown, "Peruvian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Peru_20x20, 10250)
      GH_DocumentObject.Menu_AppendItem(root_south_america.DropDown, "Quechua", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bolivia_20x20, 1131)
      GH_DocumentObject.Menu_AppendItem(root_south_america.DropDown, "Tobago", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Trinidad_20x20, 11273)
      GH_DocumentObject.Menu_AppendItem(root_south_america.DropDown, "Uruguayan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Uruguay_20x20, 14346)
      GH_DocumentObject.Menu_AppendItem(root_south_america.DropDown, "Venezuelan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Venezuela_20x20, 8202)



      ' Walks the whole root menu again now that the geographic items exist, so the new submenus
      ' also get the Closing handler.
      AddMenuCloseHandlers(menu)
      ' Item handlers are attached per region rather than on the geographic root; the six calls
      ' cover all regions, and the Asian and European subregions are reached by recursion.
      AddMenuItemHandlers(root_asia)
      AddMenuItemHandlers(root_africa)
      AddMenuItemHandlers(root_europe)
      AddMenuItemHandlers(root_australia)
      AddMenuItemHandlers(root_north_america)
      AddMenuItemHandlers(root_south_america)
    End Sub
    ''' <summary>
    ''' Shared click handler for all picker leaves. It reads the identifier from Tag, skips the
    ''' update if that culture is already the only stored value, and otherwise records undo,
    ''' replaces the data with that single culture and expires the solution.
    ''' </summary>
    Private Sub CultureClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' A sender that is not a ToolStripMenuItem is ignored and nothing changes.
      Dim item As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
      If item IsNot Nothing Then
        Try
          ' DirectCast throws if Tag is not a boxed Integer; the Catch below swallows that, so
          ' such an item does nothing when clicked.
          Dim iId As Integer = DirectCast(item.Tag, Integer)

          ' Early exit when exactly one value is stored and its LCID equals the clicked
          ' identifier; clicking "Danish" (1030) twice records only one undo step.
          If PersistentDataCount = 1 Then
            Dim value = PersistentData.FirstItem(False)
            If value IsNot Nothing AndAlso value.Value IsNot Nothing Then
              If value.Value.LCID = iId Then Return
            End If
          End If

          ' The CultureInfo is constructed before the undo record and Clear. If the identifier is
          ' unsupported the constructor throws, the Catch swallows it, and both the stored data
          ' and the undo history stay as they were.
          Dim ci_value = New CultureInfo(iId)
          ' The undo text is built from the item label, so "Danish" is recorded as "Set Danish".
          RecordPersistentDataEvent(String.Format("Set {0}", item.Text))
          PersistentData.Clear()
          PersistentData.Append(New GH_Culture(ci_value))
          ' The solution is expired only after the new value is in place.
          ExpireSolution(True)
        Catch ex As Exception
        End Try
      End If
    End Sub
    ''' <summary>
    ''' Runs on mouse-down of a culture leaf: a right-button press sets the flag and any other
    ''' button clears it, so the flag reflects the most recent press.
    ''' </summary>
    Private Sub CultureMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)

      If e.Button = Windows.Forms.MouseButtons.Right Then
        m_preventMenuClose = True
      Else
        m_preventMenuClose = False
      End If
    End Sub
    ''' <summary>
    ''' Closing handler for the root menu and its non-empty submenus. It cancels only closes whose
    ''' reason is ItemClicked while the flag is set, so other close reasons still close the menu.
    ''' </summary>
    Private Sub CultureClosing(ByVal sender As Object, ByVal e As ToolStripDropDownClosingEventArgs)
      Select Case e.CloseReason
        Case ToolStripDropDownCloseReason.ItemClicked
          ' For example, a right-press on "Danish" sets the flag, and an item-click close after it
          ' is cancelled so the dropdown stays open; a later left-press clears the flag and the
          ' next item click closes normally.
          If m_preventMenuClose Then
            e.Cancel = True
          End If
      End Select
    End Sub
    ''' <summary>
    ''' Recursive walk: it subscribes Closing on this dropdown if it has items, then descends into
    ''' each menu item whose own DropDown has items.
    ''' </summary>
    Private Sub AddMenuCloseHandlers(ByVal dropdown As ToolStripDropDown)
      ' Empty dropdowns get no subscription, which leaves out the unused DropDowns of the leaf
      ' items.
      If dropdown.Items.Count > 0 Then
        AddHandler dropdown.Closing, AddressOf CultureClosing
      End If
      ' Separators and other non-menu items fail the TryCast and are not descended into.
      For Each child As ToolStripItem In dropdown.Items
        Dim toolb = TryCast(child, ToolStripMenuItem)
        If toolb IsNot Nothing AndAlso toolb.DropDown.Items.Count > 0 Then
          AddMenuCloseHandlers(toolb.DropDown)
        End If
      Next
    End Sub
    ''' <summary>
    ''' Counterpart walk for leaves: childless menu items get the MouseDown handler and items with
    ''' children are recursed into, while separators are skipped.
    ''' </summary>
    Private Sub AddMenuItemHandlers(ByVal item As ToolStripMenuItem)
      For Each child As ToolStripItem In item.DropDown.Items
        Dim toolb = TryCast(child, ToolStripMenuItem)
        If toolb Is Nothing Then Continue For
        ' An empty DropDown marks a culture leaf, so header and group items never receive
        ' CultureMouseDown.
        If toolb.DropDown.Items.Count = 0 Then
          AddHandler toolb.MouseDown, AddressOf CultureMouseDown
        Else
          ' Recursion follows the menu nesting, for example Romance, then French Group, then
          ' Belges.
          AddMenuItemHandlers(toolb)
        End If
      Next
    End Sub

#End Region

  End Class


End Namespace
