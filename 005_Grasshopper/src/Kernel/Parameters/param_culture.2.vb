' Holds culture values (GH_Culture wrapping .NET CultureInfo) in a persistent parameter and builds
' the context-menu tools for setting them. A value arrives by casting a CultureInfo, from text
' that GH_Convert.ToCulture accepts, from the Invariant and Default shortcuts, or from a leaf in
' one of two picker trees whose leaves carry integer LCIDs. Each menu setter clears
' PersistentData, appends at most one GH_Culture and calls ExpireSolution(True). The shortcut and
' picker setters first return early when the single stored value already has the requested LCID. A
' shared flag, set by a right-button mouse-down on a leaf and read by dropdown Closing handlers,
' keeps the menu open after such clicks.
Imports System.Globalization
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a Scripting Param of type Culture.
  ''' </summary>
  Public Class Param_Culture
    Inherits GH_PersistentParam(Of GH_Culture)

    '''<summary>Create a new instance.</summary>
    Public Sub New()
      ' Passes the name and nickname 'Culture', the description, and the 'Params' / 'Primitive'
      ' category and subcategory to the base persistent parameter. There is no other per-instance
      ' setup, so the only instance field, m_preventMenuClose, starts at its declared False.
      MyBase.New(New GH_InstanceDescription("Culture", "Culture", "Contains a collection of culture specifiers", "Params", "Primitive"))
    End Sub

    '''<summary>Gets a new fresh data instance.</summary>
    Protected Overrides Function InstantiateT() As GH_Culture
      ' Supplies a GH_Culture built with the parameterless constructor whenever the base class
      ' needs a fresh data item. Whatever Value that constructor leaves is what callers see, so
      ' code here checks Value against Nothing before reading its LCID.
      Return New GH_Culture()
    End Function

    '''<summary>Tries to cast any custom data to Culture.</summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Culture

      'If the object is a CultureInfo instance...
      If Not TypeOf data Is CultureInfo Then
        'The object is definitely not a CultureInfo instance, so return nothing
        Return Nothing
      End If

      'Return the object
      Return New GH_Culture(DirectCast(data, CultureInfo))

    End Function

    ''' <summary>
    ''' Returns cancel without touching value, so asking this parameter to prompt for a single
    ''' culture never produces data. Single values are set through the menu text box and the pickers
    ''' built below.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Culture) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' The plural prompt behaves the same way: the list passed ByRef is left as given and cancel is
    ''' returned. Entering several values is left to the multiline text editor from
    ''' Menu_CustomMultiValueItem.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef value As List(Of GH_Culture)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function


    ''' <summary>
    ''' Also feeds the label of the single-value menu item. Menu_CustomSingleValueItem formats 'Set
    ''' {0}' with this, giving 'Set Culture', which is the string every Menu_MoveItem call in this
    ''' class passes. If this property is renamed, those literal strings no longer match the label.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Culture"
      End Get
    End Property

    ''' <summary>
    ''' Builds the extra context-menu entries in a fixed order: base items, the two shortcut items,
    ''' then the linguistic and geographic picker trees. Each new top-level item is moved relative
    ''' to the 'Set Culture' entry, so the culture tools stay together. Each picker attaches its own
    ''' mouse-down and closing handlers when it finishes building.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)

      ' Calling the base first keeps its entries, and anything they add, in place before this
      ' class appends and repositions its own items.
      MyBase.AppendAdditionalMenuItems(menu)

      ' The Boolean argument is SourceCount = 0, so this item's state follows whether any wires
      ' feed the parameter; with one or more sources the expression is False.
      Dim invCulture = Menu_AppendItem(menu, "Set Invariant Culture", AddressOf Menu_SetInvariantCulture, (Me.SourceCount = 0))
      ' Repositions the new item relative to the entry whose text is 'Set Culture' (the label
      ' built from TypeName) rather than leaving it at the end of the menu.
      Menu_MoveItem(invCulture, False, "Set Culture")

      ' Same pattern for the default culture: the click handler is Menu_SetDefaultCulture and the
      ' flag again comes from SourceCount = 0.
      Dim defCulture = Menu_AppendItem(menu, "Set Default Culture", AddressOf Menu_SetDefaultCulture, (Me.SourceCount = 0))
      Menu_MoveItem(defCulture, False, "Set Culture")

      ' Tooltips are set on the returned items after they have been moved; the texts describe the
      ' two cultures that Menu_SetInvariantCulture and Menu_SetDefaultCulture store.
      invCulture.ToolTipText = "The Invariant Culture is based on English but has no specific location."
      defCulture.ToolTipText = "The Default Culture of Rhino and Grasshopper is US-English."

      'Fugly
      Menu_AddLanguageFamilyPicker(menu)

      ' The geographic tree is built after the linguistic one. Both reset m_preventMenuClose and
      ' both hook Closing starting from the whole menu, so the second call walks dropdowns that
      ' the first call already subscribed.
      Menu_AddGeographicalPicker(menu)

    End Sub

    ''' <summary>
    ''' Replaces the stored data with one GH_Culture wrapping CultureInfo.InvariantCulture. Because
    ''' of the guard, a repeated click while that is already the only value records no event and
    ''' starts no new solution.
    ''' </summary>
    Private Sub Menu_SetInvariantCulture(ByVal sender As Object, ByVal e As EventArgs)
      ' Only a single stored item is tested. With zero or several values the data is always
      ' replaced, even if one of them is already invariant. Example: two stored values, one of
      ' them invariant, become a single invariant value.
      If (Me.PersistentDataCount = 1) Then
        Dim datum = Me.PersistentData.FirstItem
        If datum.Value IsNot Nothing AndAlso datum.Value.LCID = CultureInfo.InvariantCulture.LCID Then Return
      End If

      ' The event is recorded before Clear, so whatever it captures is taken while the old values
      ' are still in PersistentData.
      RecordPersistentDataEvent("Set Invariant Culture")
      Me.PersistentData.Clear()
      Me.PersistentData.Append(New GH_Culture(CultureInfo.InvariantCulture))
      ' ExpireSolution(True) expires the parameter and requests a recompute, so downstream objects
      ' receive the new culture.
      Me.ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Follows the same sequence as Menu_SetInvariantCulture, but with a culture built from LCID
    ''' 1033. The comparison is by LCID, so a value picked earlier from the USA or American picker
    ''' items (also 1033) counts as already set, and the click does nothing.
    ''' </summary>
    Private Sub Menu_SetDefaultCulture(ByVal sender As Object, ByVal e As EventArgs)
      ' A new CultureInfo is constructed on every click; only its LCID is compared, and this
      ' object is what gets wrapped and stored.
      Dim defaultCulture As New CultureInfo(1033) 'English (US)
      If (Me.PersistentDataCount = 1) Then
        Dim datum = Me.PersistentData.FirstItem
        If datum.Value IsNot Nothing AndAlso datum.Value.LCID = defaultCulture.LCID Then Return
      End If

      ' The label 'Set Default Culture' is recorded before the data is cleared, for the same
      ' ordering reason as in the invariant handler.
      RecordPersistentDataEvent("Set Default Culture")
      Me.PersistentData.Clear()
      Me.PersistentData.Append(New GH_Culture(defaultCulture))
      Me.ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Bit flags combined with Or: the value carries both secondary and dropdown, and each flag can
    ''' be tested on its own.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property

    ''' <summary>
    ''' Returns the 24x24 bitmap from the embedded object-icon resources through the generated
    ''' My.Resources accessor.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Culture_24x24
      End Get
    End Property

    ''' <summary>
    ''' A literal Guid, so every call returns the same identifier for this parameter type; changing
    ''' the string gives the type a different identity.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("7FA15783-70DA-485c-98C0-A099E6988C3E")
      End Get
    End Property

    ''' <summary>
    ''' Builds the 'Set Culture' item, whose dropdown holds a single-line text box. The box starts
    ''' with the current value's text when exactly one value is stored and is empty otherwise.
    ''' Typing is validated by MenuSingleCultureValueTextChanged and committed by
    ''' MenuSingleCultureValueKeyDown.
    ''' </summary>
    Protected Overrides Function Menu_CustomSingleValueItem() As ToolStripMenuItem
      'Edit Box
      Dim cultureString As String = String.Empty
      ' With zero or several stored values, cultureString stays String.Empty, so the editor opens
      ' blank instead of showing one arbitrary item.
      If (Me.PersistentDataCount = 1) Then
        Dim culture = Me.PersistentData.FirstItem
        If culture IsNot Nothing Then
          cultureString = culture.ToString()
        End If
      End If

      ' TypeName returns 'Culture', so the label is 'Set Culture', the same string that every
      ' Menu_MoveItem call in this class uses as its anchor.
      Dim item As New ToolStripMenuItem(String.Format("Set {0}", Me.TypeName))
      ' Places the text item in item.DropDown and attaches the key-down and text-changed handlers;
      ' the remaining arguments are passed unchanged to the base helper.
      Menu_AppendTextItem(
        item.DropDown,
        cultureString,
        AddressOf MenuSingleCultureValueKeyDown,
        AddressOf MenuSingleCultureValueTextChanged,
        True,
        200,
        True
      )

      Return item
    End Function

    ''' <summary>
    ''' Colours the text box as feedback only and never changes data. Empty or parsable input gets
    ''' the window-text colour; text that GH_Convert.ToCulture rejects turns red.
    ''' </summary>
    Private Sub MenuSingleCultureValueTextChanged(sender As GH_MenuTextBox, text As String)
      ' Empty text is treated as neutral rather than as an error: the parser is not called, and
      ' clearing the box does not turn it red.
      If (text.Length = 0) Then
        DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
        Return
      End If

      Dim value As CultureInfo = Nothing
      ' Parses at GH_Conversion.Secondary, the same level the Enter handler uses, so text shown in
      ' the normal colour is text that Enter will store. The parsed value is discarded here.
      If GH_Convert.ToCulture(text, value, GH_Conversion.Secondary) Then
        DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
        Return
      End If

      ' Red marks text that Enter would not turn into a culture; pressing Enter on it leaves the
      ' parameter with no value.
      DirectCast(sender.TextBoxItem, ToolStripControlHost).ForeColor = Color.Red
    End Sub

    ''' <summary>
    ''' Handles only Enter and Escape; every other key falls through the Select Case and is left to
    ''' the text box.
    ''' </summary>
    Private Sub MenuSingleCultureValueKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)

      Select Case e.KeyCode
        Case Keys.Enter
          Dim text = sender.Text
          ' Marks the key as handled, so the Enter press is not processed further after this
          ' handler.
          e.Handled = True
          ' The data is cleared before parsing, so a failed parse does not keep the previous
          ' value. Example: one value stored, the user types unparsable text and presses Enter;
          ' the result is zero values, and the solution is still expired.
          Me.PersistentData.Clear()
          Dim value As CultureInfo = Nothing
          ' On success exactly one GH_Culture is appended. No duplicate check is made on this
          ' path, so entering the same culture again still clears, re-adds and re-solves.
          If GH_Convert.ToCulture(text, value, GH_Conversion.Secondary) Then
            Dim cookie = New GH_Culture(value)
            Me.PersistentData.Append(cookie)
            ' Writing cookie.ToString() back replaces what the user typed with the text form of
            ' the stored value.
            sender.Text = cookie.ToString()
          End If
          ' Raised whether or not the parse succeeded, because the Clear above changed the data in
          ' both cases.
          Me.OnObjectChanged(GH_ObjectEventType.PersistentData)
          ' ModifierKeys is compared for equality, so only Shift alone or Control alone closes the
          ' menu. Example: holding Shift and Control gives Shift Or Control, which equals neither,
          ' so the menu stays open as after a plain Enter.
          If ModifierKeys = Keys.Shift OrElse ModifierKeys = Keys.Control Then
            sender.CloseEntireMenuStructure()
          End If
          ' Runs after the optional menu close, on both the success and the failure path.
          Me.ExpireSolution(True)
        ' Escape closes the whole menu structure without touching the stored data or the typed
        ' text.
        Case Keys.Escape
          sender.CloseEntireMenuStructure()
      End Select

    End Sub

    ''' <summary>
    ''' Editing several values uses the base multiline text editor, so parsing of multiple cultures
    ''' happens there and not in the handlers of this class.
    ''' </summary>
    Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
      Return Me.Menu_CreateMultilineTextEditItem()
    End Function

    ''' <summary>
    ''' Builds the 'By Linguistic Family' submenu: a row of family headers, then leaf items per
    ''' family, some inside nested group items. Each leaf is wired to CultureClicked with an image
    ''' and an integer. Handlers are attached only at the end, because both helper walks see just
    ''' the items that exist when they run.
    ''' </summary>
    Private Sub Menu_AddLanguageFamilyPicker(ByVal menu As ToolStripDropDown)
      ' Resets the shared flag each time the menu is built, so a True left over from a right-click
      ' in an earlier menu cannot cancel the closing of this one.
      m_preventMenuClose = False 'Reset
      ' The header has no click handler; it only hosts the family headers in its dropdown.
      Dim CultureOpt = Menu_AppendItem(menu, "By Linguistic Family")
      ' Moved relative to 'Set Culture' like the shortcut items, which keeps the picker beside the
      ' other culture tools.
      Menu_MoveItem(CultureOpt, False, "Set Culture")

      'Major Groupings
      Dim GermanicGrp = Menu_AppendItem(CultureOpt.DropDown, "Germanic")
      ' All family headers are created first, in display order, so the order in which they are
      ' filled below does not affect where they appear.
      Dim RomanceGrp = Menu_AppendItem(CultureOpt.DropDown, "Romance")
      Dim SlavicGrp = Menu_AppendItem(CultureOpt.DropDown, "Slavic")
      Dim IndoAryanGrp = Menu_AppendItem(CultureOpt.DropDown, "Indo-Aryan")
      Dim CentralIndicGrp = Menu_AppendItem(CultureOpt.DropDown, "Central Indic")
      Dim IranianGrp = Menu_AppendItem(CultureOpt.DropDown, "Iranian")
      Dim ArmenianGrp = Menu_AppendItem(CultureOpt.DropDown, "Armenian")
      Dim CelticGrp = Menu_AppendItem(CultureOpt.DropDown, "Celtic")
      Dim AlbanianGrp = Menu_AppendItem(CultureOpt.DropDown, "Albanian")
      Dim HellenicGrp = Menu_AppendItem(CultureOpt.DropDown, "Hellenic")
      Dim BalticGrp = Menu_AppendItem(CultureOpt.DropDown, "Baltic")

      ' Separators split the headers into bands. They are not ToolStripMenuItem instances, so both
      ' handler walks skip them through their TryCast checks.
      Menu_AppendSeparator(CultureOpt.DropDown)
      Dim SemiticGrp = Menu_AppendItem(CultureOpt.DropDown, "Semitic")
      Dim FennoUgricGrp = Menu_AppendItem(CultureOpt.DropDown, "Fenno-Ugric")
      Dim TurkicGrp = Menu_AppendItem(CultureOpt.DropDown, "Turkic")
      Dim SinoTibetanGrp = Menu_AppendItem(CultureOpt.DropDown, "Sino-Tibetan")
      Dim JaponicGrp = Menu_AppendItem(CultureOpt.DropDown, "Japonic")
      Dim KoreanicGrp = Menu_AppendItem(CultureOpt.DropDown, "Koreanic")
      Dim AustronesianGrp = Menu_AppendItem(CultureOpt.DropDown, "Malayo-Polynesian")
      Dim DravidianGrp = Menu_AppendItem(CultureOpt.DropDown, "Dravidian")
      Dim NigerCongoGrp = Menu_AppendItem(CultureOpt.DropDown, "Niger-Congo")

      ' Third band of headers. Each one is filled with at least one leaf further down, so every
      ' header opens a non-empty dropdown.
      Menu_AppendSeparator(CultureOpt.DropDown)
      Dim BasqueGrp = Menu_AppendItem(CultureOpt.DropDown, "Basque")
      Dim AfroAsiatic = Menu_AppendItem(CultureOpt.DropDown, "Afro-Asiatic")
      Dim KartvelianGrp = Menu_AppendItem(CultureOpt.DropDown, "Kartvelian")
      Dim MongolicGrp = Menu_AppendItem(CultureOpt.DropDown, "Mongolic")
      Dim TaiKadaiGrp = Menu_AppendItem(CultureOpt.DropDown, "Tai-Kadai")
      Dim VieticGrp = Menu_AppendItem(CultureOpt.DropDown, "Vietic")
      Dim KhmerGrp = Menu_AppendItem(CultureOpt.DropDown, "Khmer")
      Dim EskimoAleutGrp = Menu_AppendItem(CultureOpt.DropDown, "Eskimo-Aleut")
      Dim IroquoianGrp = Menu_AppendItem(CultureOpt.DropDown, "Iroquoian")
      Dim MayanGrp = Menu_AppendItem(CultureOpt.DropDown, "Mayan")
      Dim QuechuaGrp = Menu_AppendItem(CultureOpt.DropDown, "Quechua")
      Dim ArauconianGrp = Menu_AppendItem(CultureOpt.DropDown, "Arauconian")

      'Indo-Aryan
      Menu_AppendItem(IndoAryanGrp.DropDown, "Bengali", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bangladesh_20x20, 2117)
      ' Each leaf passes CultureClicked, a flag image and a trailing integer. CultureClicked casts
      ' the clicked item's Tag to Integer and builds the culture from it, so that integer is what
      ' the click depends on.
      Menu_AppendItem(IndoAryanGrp.DropDown, "Divehi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Maldives_20x20, 1125)
      Menu_AppendItem(IndoAryanGrp.DropDown, "Konkani", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1111)
      Menu_AppendItem(IndoAryanGrp.DropDown, "Marathi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1102)
      Menu_AppendItem(IndoAryanGrp.DropDown, "Oriya", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1096)
      Menu_AppendItem(IndoAryanGrp.DropDown, "Sanskrit", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1103)
      Menu_AppendItem(IndoAryanGrp.DropDown, "Sinhala", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SriLanka_20x20, 1115)

      ' The same culture can be listed under different headers in the two pickers; the stored
      ' result depends only on the integer, not on the menu path.
      Menu_AppendItem(CentralIndicGrp.DropDown, "Urdu", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Pakistan_20x20, 1056)
      Menu_AppendItem(CentralIndicGrp.DropDown, "Hindi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1081)
      Menu_AppendItem(CentralIndicGrp.DropDown, "Punjabi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1094)
      Menu_AppendItem(CentralIndicGrp.DropDown, "Gujarati", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1095)
      Menu_AppendItem(CentralIndicGrp.DropDown, "Nepali", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nepal_20x20, 1121)

      Menu_AppendItem(IranianGrp.DropDown, "Tajik", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tajikistan_20x20, 1064)
      Menu_AppendItem(IranianGrp.DropDown, "Persian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iran_20x20, 1065)
      Menu_AppendItem(IranianGrp.DropDown, "Pashto", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Afganistan_20x20, 1123)
      Menu_AppendItem(IranianGrp.DropDown, "Dari", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Afganistan_20x20, 1164)

      Menu_AppendItem(CelticGrp.DropDown, "Breton", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Breton_20x20, 1150)
      Menu_AppendItem(CelticGrp.DropDown, "Gaelic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.IrishGaelic_20x20, 2108)
      Menu_AppendItem(CelticGrp.DropDown, "Welsh", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Welsh_20x20, 1106)


      'French
      Menu_AppendItem(RomanceGrp.DropDown, "French", AddressOf CultureClicked, My.Resources.Res_CultureFlags.France_20x20, 1036)

      ' Group items host a further dropdown and get no handler themselves; AddMenuItemHandlers
      ' recurses into them because they have children.
      Dim FrenchGroup = Menu_AppendItem(RomanceGrp.DropDown, "French Group")
      ' Example: clicking 'Belges' gives CultureClicked the Tag 2060. CultureClicked compares it
      ' with the single stored LCID and, if they differ, records 'Set Belges' and stores New
      ' CultureInfo(2060).
      Menu_AppendItem(FrenchGroup.DropDown, "Belges", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belgium_20x20, 2060)
      Menu_AppendItem(FrenchGroup.DropDown, "Luxembourgeois", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 5132)
      Menu_AppendItem(FrenchGroup.DropDown, "Canadiens", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Canada_20x20, 3084)
      Menu_AppendItem(FrenchGroup.DropDown, "Monaco", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Monaco_20x20, 6156)
      Menu_AppendItem(FrenchGroup.DropDown, "Suisses", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 4108)

      'Spanish
      Menu_AppendSeparator(RomanceGrp.DropDown)
      ' Spanish sits directly in the Romance dropdown after a separator, while its regional
      ' variants go into the nested 'Spanish Group' created on the next line.
      Menu_AppendItem(RomanceGrp.DropDown, "Spanish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Spain_20x20, 3082)
      Dim SpanishGroup = Menu_AppendItem(RomanceGrp.DropDown, "Spanish Group")
      Menu_AppendItem(SpanishGroup.DropDown, "Argentinian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Argentina_20x20, 11274)
      Menu_AppendItem(SpanishGroup.DropDown, "Bolivian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bolivia_20x20, 16394)
      Menu_AppendItem(SpanishGroup.DropDown, "Chilean", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Chile_20x20, 13322)
      Menu_AppendItem(SpanishGroup.DropDown, "Colombian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Colombia_20x20, 9226)
      Menu_AppendItem(SpanishGroup.DropDown, "Equadorian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ecuador_20x20, 12298)
      Menu_AppendItem(SpanishGroup.DropDown, "Paraguayan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Paraguay_20x20, 15370)
      Menu_AppendItem(SpanishGroup.DropDown, "Peruvian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Peru_20x20, 10250)
      Menu_AppendItem(SpanishGroup.DropDown, "Uruguayan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Uruguay_20x20, 14346)
      Menu_AppendItem(SpanishGroup.DropDown, "Venezuelan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Venezuela_20x20, 8202)
      Menu_AppendItem(SpanishGroup.DropDown, "Mexican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mexico_20x20, 2058)
      Menu_AppendItem(SpanishGroup.DropDown, "Nicaraguan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nicaragua_20x20, 19466)
      Menu_AppendItem(SpanishGroup.DropDown, "Panamanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Panama_20x20, 6154)
      Menu_AppendItem(SpanishGroup.DropDown, "Puerto Rican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.PuertoRico_20x20, 20490)
      Menu_AppendItem(SpanishGroup.DropDown, "Salvadoran", AddressOf CultureClicked, My.Resources.Res_CultureFlags.ElSalvador_20x20, 17418)
      Menu_AppendItem(SpanishGroup.DropDown, "Costa Rican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.costaRica_20x20, 5130)
      Menu_AppendItem(SpanishGroup.DropDown, "Dominican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.DominicanRepublic_20x20, 7178)
      Menu_AppendItem(SpanishGroup.DropDown, "Guatemalan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Guatemala_20x20, 4106)
      Menu_AppendItem(SpanishGroup.DropDown, "Honduran", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Honduras_20x20, 18442)

      'Portuguese
      Menu_AppendSeparator(RomanceGrp.DropDown)
      ' Portuguese and Brazilian are direct leaves with no group item; the same holds for Italian
      ' and the other Romance entries below.
      Menu_AppendItem(RomanceGrp.DropDown, "Portuguese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Portugal_20x20, 2070)
      Menu_AppendItem(RomanceGrp.DropDown, "Brazilian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Brazil_20x20, 1046)

      'Italian
      Menu_AppendItem(RomanceGrp.DropDown, "Italian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Italy_20x20, 1040)
      Menu_AppendItem(RomanceGrp.DropDown, "Svizzera", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 2064)

      'Other Romance Languages
      Menu_AppendItem(RomanceGrp.DropDown, "Catalan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Catalonia_20x20, 1027)
      Menu_AppendItem(RomanceGrp.DropDown, "Romansh", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 1047)
      Menu_AppendItem(RomanceGrp.DropDown, "Romanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Romania_20x20, 1048)
      Menu_AppendItem(RomanceGrp.DropDown, "Galician", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Galicean_20x20, 1110)
      Menu_AppendItem(RomanceGrp.DropDown, "Occitan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.France_20x20, 1154)
      Menu_AppendItem(RomanceGrp.DropDown, "Corsican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Corsica_20x20, 1155)

      'Armenian
      Menu_AppendItem(ArmenianGrp.DropDown, "Armenian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Armenia_20x20, 1067)

      'West Germanic
      Menu_AppendItem(GermanicGrp.DropDown, "English", AddressOf CultureClicked, My.Resources.Res_CultureFlags.UK_20x20, 2057)
      Dim EnglishGroup = Menu_AppendItem(GermanicGrp.DropDown, "English Group")
      ' The USA entry uses 1033, the same LCID as Menu_SetDefaultCulture, so when that default is
      ' stored, a click here hits the duplicate check and returns.
      Menu_AppendItem(EnglishGroup.DropDown, "USA", AddressOf CultureClicked, My.Resources.Res_CultureFlags.USA_20x20, 1033)
      Menu_AppendItem(EnglishGroup.DropDown, "Irish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ireland_20x20, 6153)
      Menu_AppendItem(EnglishGroup.DropDown, "Australian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Australia_20x20, 3081)
      Menu_AppendItem(EnglishGroup.DropDown, "New Zealand", AddressOf CultureClicked, My.Resources.Res_CultureFlags.NewZealand_20x20, 5129)
      Menu_AppendItem(EnglishGroup.DropDown, "Canadian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Canada_20x20, 4105)
      Menu_AppendItem(EnglishGroup.DropDown, "Singapore", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Singapore_20x20, 18441)
      Menu_AppendItem(EnglishGroup.DropDown, "Belize", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belize_20x20, 10249)
      ' Nothing is passed as the image for this entry; it still carries its integer and acts like
      ' every other leaf when clicked.
      Menu_AppendItem(EnglishGroup.DropDown, "Caribbean", AddressOf CultureClicked, Nothing, 9225)
      Menu_AppendItem(EnglishGroup.DropDown, "Jamaican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Jamaica_20x20, 8201)
      Menu_AppendItem(EnglishGroup.DropDown, "Tobago", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Trinidad_20x20, 11273)
      Menu_AppendItem(EnglishGroup.DropDown, "Zimbabwean", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Zimbabwe_20x20, 12297)

      'North Germanic
      Menu_AppendSeparator(GermanicGrp.DropDown)
      ' Separators inside a family dropdown only group entries visually; the handler walks skip
      ' them.
      Menu_AppendItem(GermanicGrp.DropDown, "Norwegian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Norway_20x20, 1044)
      Menu_AppendItem(GermanicGrp.DropDown, "Nynorsk", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Norway_20x20, 2068)
      Menu_AppendItem(GermanicGrp.DropDown, "Danish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Denmark_20x20, 1030)
      Menu_AppendItem(GermanicGrp.DropDown, "Swedish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sweden_20x20, 1053)
      Menu_AppendItem(GermanicGrp.DropDown, "Icelandic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iceland_20x20, 1039)
      Menu_AppendItem(GermanicGrp.DropDown, "Faroese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.FaroeIslands_20x20, 1080)
      Menu_AppendItem(GermanicGrp.DropDown, "Finsk", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Finsk_20x20, 2077)

      'Central Germanic
      Menu_AppendSeparator(GermanicGrp.DropDown)
      Menu_AppendItem(GermanicGrp.DropDown, "German", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Germany_20x20, 1031)
      Menu_AppendItem(GermanicGrp.DropDown, "Austrian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Austria_20x20, 3079)
      Menu_AppendItem(GermanicGrp.DropDown, "Swiss", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 2055)
      Menu_AppendItem(GermanicGrp.DropDown, "Luxemburger", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 4103)
      Menu_AppendItem(GermanicGrp.DropDown, "Luxembourgish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 1134)
      Menu_AppendItem(GermanicGrp.DropDown, "Liechtensteiner", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lichtenstein_20x20, 5127)
      Menu_AppendItem(GermanicGrp.DropDown, "Alsatian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Alsace_20x20, 1156)

      'West Germanic
      Menu_AppendSeparator(GermanicGrp.DropDown)
      Menu_AppendItem(GermanicGrp.DropDown, "Dutch", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Netherlands_20x20, 1043)
      Menu_AppendItem(GermanicGrp.DropDown, "Frisian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Fryslan_20x20, 1122)
      Menu_AppendItem(GermanicGrp.DropDown, "Belgian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belgium_20x20, 2067)
      Menu_AppendItem(GermanicGrp.DropDown, "Afrikaans", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1078)

      'Greek
      Menu_AppendItem(HellenicGrp.DropDown, "Greek", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Greece_20x20, 1032)

      'Latvian/Lithuanian
      Menu_AppendItem(BalticGrp.DropDown, "Latvian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Latvia_20x20, 1062)
      Menu_AppendItem(BalticGrp.DropDown, "Lithuanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lithuania_20x20, 1063)

      'East and West Slavic
      Menu_AppendItem(SlavicGrp.DropDown, "Russian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Russia_20x20, 1049)
      Menu_AppendItem(SlavicGrp.DropDown, "Czech", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Czech_20x20, 1029)
      Menu_AppendItem(SlavicGrp.DropDown, "Slovak", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Slovakia_20x20, 1051)
      Menu_AppendItem(SlavicGrp.DropDown, "Polish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Poland_20x20, 1045)
      Menu_AppendItem(SlavicGrp.DropDown, "Ukrainian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ukraine_20x20, 1058)
      Menu_AppendItem(SlavicGrp.DropDown, "Belarusian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belarus_20x20, 1059)

      'South Slavic
      Menu_AppendItem(SlavicGrp.DropDown, "Bulgarian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bulgaria_20x20, 1026)
      Menu_AppendItem(SlavicGrp.DropDown, "Croatian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Croatia_20x20, 1050)
      Menu_AppendItem(SlavicGrp.DropDown, "Serbian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Serbia_20x20, 2074)
      Menu_AppendItem(SlavicGrp.DropDown, "Bosnian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bosnia_20x20, 5146)
      Menu_AppendItem(SlavicGrp.DropDown, "Montenegrin", AddressOf CultureClicked, My.Resources.Res_CultureFlags.MonteNegro_20x20, 6170)
      Menu_AppendItem(SlavicGrp.DropDown, "Macedonian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Macedonia_20x20, 1071)
      Menu_AppendItem(SlavicGrp.DropDown, "Slovenian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Slovenia_20x20, 1060)

      'West Slavic
      Menu_AppendItem(SlavicGrp.DropDown, "Sorbian (Lower)", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sorbia_20x20, 2094)
      Menu_AppendItem(SlavicGrp.DropDown, "Sorbian (Upper)", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sorbia_20x20, 1070)

      'Fino Ugric
      Menu_AppendItem(FennoUgricGrp.DropDown, "Hungarian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Hungary_20x20, 1038)

      'Balto Finnish
      Menu_AppendSeparator(FennoUgricGrp.DropDown)
      Menu_AppendItem(FennoUgricGrp.DropDown, "Estonian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Estonia_20x20, 1061)
      Menu_AppendItem(FennoUgricGrp.DropDown, "Finnish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Finland_20x20, 1035)
      Menu_AppendItem(FennoUgricGrp.DropDown, "Sami", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 7227)
      Menu_AppendItem(FennoUgricGrp.DropDown, "Lule", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 5179)
      Menu_AppendItem(FennoUgricGrp.DropDown, "Inari", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 9275)
      Menu_AppendItem(FennoUgricGrp.DropDown, "Skolt", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 8251)

      'Basque
      Menu_AppendItem(BasqueGrp.DropDown, "Basque", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Basque_20x20, 1069)

      'Albanian
      Menu_AppendItem(AlbanianGrp.DropDown, "Albanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Albanian_20x20, 1052)

      'Northwest African Hamito Semitic
      Menu_AppendItem(AfroAsiatic.DropDown, "Hausa", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nigeria_20x20, 1128)
      Menu_AppendItem(AfroAsiatic.DropDown, "Tamazight (Berber)", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tamazight_20x20, 2143)

      'Arabic
      Menu_AppendItem(SemiticGrp.DropDown, "Arabic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SaudiArabia_20x20, 1025)
      ' Arabic Group is a nested item like the French and Spanish groups; AddMenuItemHandlers
      ' reaches its leaves by recursion.
      Dim ArabicGroup = Menu_AppendItem(SemiticGrp.DropDown, "Arabic Group")
      Menu_AppendItem(ArabicGroup.DropDown, "Algerian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Algeria_20x20, 5121)
      Menu_AppendItem(ArabicGroup.DropDown, "Bahrani", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bahrain_20x20, 15361)
      Menu_AppendItem(ArabicGroup.DropDown, "Egyptian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Egypt_20x20, 3073)
      Menu_AppendItem(ArabicGroup.DropDown, "Emirati", AddressOf CultureClicked, My.Resources.Res_CultureFlags.UnitedArabEmirates_20x20, 14337)
      Menu_AppendItem(ArabicGroup.DropDown, "Iraqi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iraq_20x20, 2049)
      Menu_AppendItem(ArabicGroup.DropDown, "Jordanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Jordan_20x20, 11265)
      Menu_AppendItem(ArabicGroup.DropDown, "Kuwaiti", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kuwait_20x20, 13313)
      Menu_AppendItem(ArabicGroup.DropDown, "Lebanese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lebanon_20x20, 12289)
      Menu_AppendItem(ArabicGroup.DropDown, "Libyan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Libya_20x20, 4097)
      Menu_AppendItem(ArabicGroup.DropDown, "Moroccan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Marocco_20x20, 6145)
      Menu_AppendItem(ArabicGroup.DropDown, "Omani", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Oman_20x20, 8193)
      Menu_AppendItem(ArabicGroup.DropDown, "Qatar", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Qatar_20x20, 16385)
      Menu_AppendItem(ArabicGroup.DropDown, "Syrian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Syria_20x20, 10241)
      Menu_AppendItem(ArabicGroup.DropDown, "Tunis", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tunisia_20x20, 7169)
      Menu_AppendItem(ArabicGroup.DropDown, "Yemeni", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Yemen_20x20, 9217)

      'Hebrew
      Menu_AppendSeparator(SemiticGrp.DropDown)
      Menu_AppendItem(SemiticGrp.DropDown, "Hebrew", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Israel_20x20, 1037)

      'Maltese
      Menu_AppendItem(SemiticGrp.DropDown, "Maltese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Malta_20x20, 1082)

      'Syriac
      Menu_AppendItem(SemiticGrp.DropDown, "Syriac", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Syria_20x20, 1114)

      'Amharic
      Menu_AppendItem(SemiticGrp.DropDown, "Amharic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ethiopia_20x20, 1118)

      'Bantu Languages
      Menu_AppendItem(NigerCongoGrp.DropDown, "Setswana", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Setswana_20x20, 1074)
      Menu_AppendItem(NigerCongoGrp.DropDown, "isiXhosa ", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1076)
      Menu_AppendItem(NigerCongoGrp.DropDown, "isiZulu", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1077)
      Menu_AppendItem(NigerCongoGrp.DropDown, "Kiswahili", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kenya_20x20, 1089)
      Menu_AppendItem(NigerCongoGrp.DropDown, "Yoruba", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nigeria_20x20, 1130)
      Menu_AppendItem(NigerCongoGrp.DropDown, "Sesotho", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sesotho_20x20, 1132)
      Menu_AppendItem(NigerCongoGrp.DropDown, "Igbo", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Igbo_20x20, 1136)
      Menu_AppendItem(NigerCongoGrp.DropDown, "Kinyarwanda", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Rwanda_20x20, 1159)
      Menu_AppendItem(NigerCongoGrp.DropDown, "Wolof", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Senegal_20x20, 1160)

      'Turkic Languages
      Menu_AppendItem(TurkicGrp.DropDown, "Turkish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Turkey_20x20, 1055)
      Menu_AppendItem(TurkicGrp.DropDown, "Azeri", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Azerbaijan_20x20, 1068)
      Menu_AppendItem(TurkicGrp.DropDown, "Kazakh", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kazakhstan_20x20, 1087)
      Menu_AppendItem(TurkicGrp.DropDown, "Kyrgyz", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kyrgyzstan_20x20, 1088)
      Menu_AppendItem(TurkicGrp.DropDown, "Turkmen", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Turkmenistan_20x20, 1090)
      Menu_AppendItem(TurkicGrp.DropDown, "Uzbek", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Uzbekistan_20x20, 1091)
      Menu_AppendItem(TurkicGrp.DropDown, "Tatar", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tatar_20x20, 1092)
      Menu_AppendItem(TurkicGrp.DropDown, "Bashkir", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bashkir_20x20, 1133)
      Menu_AppendItem(TurkicGrp.DropDown, "Uyghur", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1152)
      Menu_AppendItem(TurkicGrp.DropDown, "Yakut", AddressOf CultureClicked, Nothing, 1157)

      'Kartvelian Languages
      Menu_AppendItem(KartvelianGrp.DropDown, "Georgian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Georgia_20x20, 1079)


      'Mongolic
      Menu_AppendItem(MongolicGrp.DropDown, "Mongol", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mongolia_20x20, 1104)
      Menu_AppendItem(MongolicGrp.DropDown, "Mongɣol", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mongolia_20x20, 2128)

      'Chinese
      Menu_AppendItem(SinoTibetanGrp.DropDown, "Chinese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 2052)
      Menu_AppendItem(SinoTibetanGrp.DropDown, "Yi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1144)
      Menu_AppendItem(SinoTibetanGrp.DropDown, "Zhonghua", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 4)
      Menu_AppendItem(SinoTibetanGrp.DropDown, "Hong Kong", AddressOf CultureClicked, My.Resources.Res_CultureFlags.HongKong_20x20, 3076)
      Menu_AppendItem(SinoTibetanGrp.DropDown, "Macao", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Macao_20x20, 5124)
      Menu_AppendItem(SinoTibetanGrp.DropDown, "Taiwanese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Taiwan_20x20, 1028)
      Menu_AppendItem(SinoTibetanGrp.DropDown, "Tibetan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tibet_20x20, 1105)

      'Japanese
      Menu_AppendItem(JaponicGrp.DropDown, "Japanese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Japan_20x20, 1041)

      'Korean
      Menu_AppendItem(KoreanicGrp.DropDown, "Korean", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Korea_20x20, 1042)

      'Thai
      Menu_AppendItem(TaiKadaiGrp.DropDown, "Thai", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Thailand_20x20, 1054)
      Menu_AppendItem(SinoTibetanGrp.DropDown, "Lao", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1108)

      'Vietnamese
      Menu_AppendItem(VieticGrp.DropDown, "Vietnamese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Vietnam_20x20, 1066)

      'Khmer
      Menu_AppendItem(KhmerGrp.DropDown, "Khmer", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Cambodia_20x20, 1107)

      'Dravidian
      Menu_AppendItem(DravidianGrp.DropDown, "Tamil", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1097)
      Menu_AppendItem(DravidianGrp.DropDown, "Telugu", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1098)
      Menu_AppendItem(DravidianGrp.DropDown, "Kannada", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1099)
      Menu_AppendItem(DravidianGrp.DropDown, "Malayalam", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1100)

      'Malayo Polynesian
      Menu_AppendItem(AustronesianGrp.DropDown, "Indonesian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Indonesia_20x20, 1057)
      Menu_AppendItem(AustronesianGrp.DropDown, "Malay", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Malaysia_20x20, 1086)
      Menu_AppendItem(AustronesianGrp.DropDown, "Brunei Darussalam", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Brunei_20x20, 2110)
      Menu_AppendItem(AustronesianGrp.DropDown, "Filipino", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Philippines_20x20, 1124)
      Menu_AppendItem(AustronesianGrp.DropDown, "Maori", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Maori_20x20, 1153)

      'Esk Aleut
      Menu_AppendItem(EskimoAleutGrp.DropDown, "Inuktitut", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Inuktitut_20x20, 2141)
      Menu_AppendItem(EskimoAleutGrp.DropDown, "Greenlandic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Greenland_20x20, 1135)

      'Iroquoian
      Menu_AppendItem(IroquoianGrp.DropDown, "Mohawk", AddressOf CultureClicked, Nothing, 1148)

      'Mayan
      Menu_AppendItem(MayanGrp.DropDown, "K'iche", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Guatemala_20x20, 1158)

      'Quechua
      Menu_AppendItem(QuechuaGrp.DropDown, "Quechua", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bolivia_20x20, 1131)

      'Arauconian
      Menu_AppendItem(ArauconianGrp.DropDown, "Mapudungun", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mapudungun_20x20, 1146)

      ' Wires right-button tracking to every leaf under the linguistic header. It must run after
      ' all the items above exist, because the walk only sees current children.
      AddMenuItemHandlers(CultureOpt)
      ' Subscribes CultureClosing on the root menu and, recursively, on every dropdown that
      ' already has items, including all the family and group dropdowns just built.
      AddMenuCloseHandlers(menu)

    End Sub

    ''' <summary>
    ''' Builds the 'By Geographic Location' submenu from the same kind of leaf items, arranged by
    ''' continent and region. Asia and Europe nest region items, and Asia also takes direct leaves
    ''' after its region items.
    ''' </summary>
    Private Sub Menu_AddGeographicalPicker(ByVal menu As ToolStripDropDown)
      ' Same reset as in the linguistic picker, so the flag is False whenever this tree starts
      ' building.
      m_preventMenuClose = False 'Reset
      'Geographical Location
      Dim GeographicAreaGrp = Menu_AppendItem(menu, "By Geographic Location")
      Menu_MoveItem(GeographicAreaGrp, False, "Set Culture")

      Dim AfricanAreaCultures = Menu_AppendItem(GeographicAreaGrp.DropDown, "Africa")
      Dim AsianAreaCultures = Menu_AppendItem(GeographicAreaGrp.DropDown, "Asia")
      ' Region items are appended to the Asia dropdown before any leaves, so they appear above the
      ' Central Asia entries added later.
      Dim IndianSubContinentCultures = Menu_AppendItem(AsianAreaCultures.DropDown, "Indian Subcontinent")
      Dim MiddleEastCultures = Menu_AppendItem(AsianAreaCultures.DropDown, "Middle East")
      Dim FarEastCultures = Menu_AppendItem(AsianAreaCultures.DropDown, "Far East")
      Dim AustraliaCultures = Menu_AppendItem(GeographicAreaGrp.DropDown, "Australia")

      Dim EuropeanAreaCultures = Menu_AppendItem(GeographicAreaGrp.DropDown, "Europe")
      Dim EasternEuropeCultures = Menu_AppendItem(EuropeanAreaCultures.DropDown, "Eastern")
      Dim NorthernEuropeCultures = Menu_AppendItem(EuropeanAreaCultures.DropDown, "Northern")
      Dim SouthernEuropeCultures = Menu_AppendItem(EuropeanAreaCultures.DropDown, "Southern")
      Dim WesternEuropeCultures = Menu_AppendItem(EuropeanAreaCultures.DropDown, "Western")

      Dim NorthAmericaCultures = Menu_AppendItem(GeographicAreaGrp.DropDown, "North America")
      Dim SouthAmericaCultures = Menu_AppendItem(GeographicAreaGrp.DropDown, "South America")

      'Africa
      Menu_AppendItem(AfricanAreaCultures.DropDown, "Afrikaans", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1078)
      Menu_AppendItem(AfricanAreaCultures.DropDown, "isiXhosa ", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1076)
      Menu_AppendItem(AfricanAreaCultures.DropDown, "isiZulu", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SouthAfrica_20x20, 1077)
      Menu_AppendSeparator(AfricanAreaCultures.DropDown)
      Menu_AppendItem(AfricanAreaCultures.DropDown, "Algerian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Algeria_20x20, 5121)
      Menu_AppendItem(AfricanAreaCultures.DropDown, "Egyptian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Egypt_20x20, 3073)
      Menu_AppendItem(AfricanAreaCultures.DropDown, "Libyan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Libya_20x20, 4097)
      Menu_AppendItem(AfricanAreaCultures.DropDown, "Moroccan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Marocco_20x20, 6145)
      Menu_AppendItem(AfricanAreaCultures.DropDown, "Tunis", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tunisia_20x20, 7169)
      Menu_AppendSeparator(AfricanAreaCultures.DropDown)
      Menu_AppendItem(AfricanAreaCultures.DropDown, "Amharic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ethiopia_20x20, 1118)
      Menu_AppendItem(AfricanAreaCultures.DropDown, "Hausa", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nigeria_20x20, 1128)
      Menu_AppendItem(AfricanAreaCultures.DropDown, "Igbo", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Igbo_20x20, 1136)
      Menu_AppendItem(AfricanAreaCultures.DropDown, "Kiswahili", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kenya_20x20, 1089)
      Menu_AppendItem(AfricanAreaCultures.DropDown, "Kinyarwanda", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Rwanda_20x20, 1159)
      Menu_AppendItem(AfricanAreaCultures.DropDown, "Sesotho", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sesotho_20x20, 1132)
      Menu_AppendItem(AfricanAreaCultures.DropDown, "Setswana", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Setswana_20x20, 1074)
      Menu_AppendItem(AfricanAreaCultures.DropDown, "Tamazight", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tamazight_20x20, 2143)
      Menu_AppendItem(AfricanAreaCultures.DropDown, "Wolof", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Senegal_20x20, 1160)
      Menu_AppendItem(AfricanAreaCultures.DropDown, "Yoruba", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nigeria_20x20, 1130)
      Menu_AppendItem(AfricanAreaCultures.DropDown, "Zimbabwean", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Zimbabwe_20x20, 12297)

      'Asia
      'Indian Subcontinent
      Menu_AppendItem(IndianSubContinentCultures.DropDown, "Bengali", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bangladesh_20x20, 2117)
      Menu_AppendItem(IndianSubContinentCultures.DropDown, "Divehi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Maldives_20x20, 1125)
      Menu_AppendItem(IndianSubContinentCultures.DropDown, "Nepali", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nepal_20x20, 1121)
      Menu_AppendItem(IndianSubContinentCultures.DropDown, "Urdu", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Pakistan_20x20, 1056)
      Menu_AppendItem(IndianSubContinentCultures.DropDown, "Sinhala", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SriLanka_20x20, 1115)
      Menu_AppendSeparator(IndianSubContinentCultures.DropDown)
      Menu_AppendItem(IndianSubContinentCultures.DropDown, "Gujarati", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1095)
      Menu_AppendItem(IndianSubContinentCultures.DropDown, "Hindi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1081)
      Menu_AppendItem(IndianSubContinentCultures.DropDown, "Kannada", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1099)
      Menu_AppendItem(IndianSubContinentCultures.DropDown, "Konkani", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1111)
      Menu_AppendItem(IndianSubContinentCultures.DropDown, "Malayalam", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1100)
      Menu_AppendItem(IndianSubContinentCultures.DropDown, "Marathi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1102)
      Menu_AppendItem(IndianSubContinentCultures.DropDown, "Oriya", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1096)
      Menu_AppendItem(IndianSubContinentCultures.DropDown, "Punjabi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1094)
      Menu_AppendItem(IndianSubContinentCultures.DropDown, "Sanskrit", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1103)
      Menu_AppendItem(IndianSubContinentCultures.DropDown, "Tamil", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1097)
      Menu_AppendItem(IndianSubContinentCultures.DropDown, "Telugu", AddressOf CultureClicked, My.Resources.Res_CultureFlags.India_20x20, 1098)

      'Middle East
      Menu_AppendItem(MiddleEastCultures.DropDown, "Arabic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.SaudiArabia_20x20, 1025)
      Menu_AppendItem(MiddleEastCultures.DropDown, "Bahrani", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bahrain_20x20, 15361)
      Menu_AppendItem(MiddleEastCultures.DropDown, "Emirati", AddressOf CultureClicked, My.Resources.Res_CultureFlags.UnitedArabEmirates_20x20, 14337)
      Menu_AppendItem(MiddleEastCultures.DropDown, "Hebrew", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Israel_20x20, 1037)
      Menu_AppendItem(MiddleEastCultures.DropDown, "Iraqi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iraq_20x20, 2049)
      Menu_AppendItem(MiddleEastCultures.DropDown, "Jordanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Jordan_20x20, 11265)
      Menu_AppendItem(MiddleEastCultures.DropDown, "Kuwaiti", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kuwait_20x20, 13313)
      Menu_AppendItem(MiddleEastCultures.DropDown, "Lebanese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lebanon_20x20, 12289)
      Menu_AppendItem(MiddleEastCultures.DropDown, "Omani", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Oman_20x20, 8193)
      Menu_AppendItem(MiddleEastCultures.DropDown, "Persian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iran_20x20, 1065)
      Menu_AppendItem(MiddleEastCultures.DropDown, "Qatar", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Qatar_20x20, 16385)
      Menu_AppendItem(MiddleEastCultures.DropDown, "Syriac", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Syria_20x20, 1114)
      Menu_AppendItem(MiddleEastCultures.DropDown, "Syrian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Syria_20x20, 10241)
      Menu_AppendItem(MiddleEastCultures.DropDown, "Turkish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Turkey_20x20, 1055)
      Menu_AppendItem(MiddleEastCultures.DropDown, "Yemeni", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Yemen_20x20, 9217)

      'Far East
      Menu_AppendItem(FarEastCultures.DropDown, "Chinese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 2052)
      Menu_AppendItem(FarEastCultures.DropDown, "Lao", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1108)
      Menu_AppendItem(FarEastCultures.DropDown, "Uyghur", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1152)
      Menu_AppendItem(FarEastCultures.DropDown, "Yi", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 1144)
      Menu_AppendItem(FarEastCultures.DropDown, "Zhonghua", AddressOf CultureClicked, My.Resources.Res_CultureFlags.China_20x20, 4)
      Menu_AppendItem(FarEastCultures.DropDown, "Hong Kong", AddressOf CultureClicked, My.Resources.Res_CultureFlags.HongKong_20x20, 3076)
      Menu_AppendItem(FarEastCultures.DropDown, "Macao", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Macao_20x20, 5124)
      Menu_AppendItem(FarEastCultures.DropDown, "Taiwanese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Taiwan_20x20, 1028)
      Menu_AppendItem(FarEastCultures.DropDown, "Tibetan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tibet_20x20, 1105)
      Menu_AppendSeparator(FarEastCultures.DropDown)
      Menu_AppendItem(FarEastCultures.DropDown, "Brunei Darussalam", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Brunei_20x20, 2110)
      Menu_AppendItem(FarEastCultures.DropDown, "Filipino", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Philippines_20x20, 1124)
      Menu_AppendItem(FarEastCultures.DropDown, "Indonesian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Indonesia_20x20, 1057)
      Menu_AppendItem(FarEastCultures.DropDown, "Japanese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Japan_20x20, 1041)
      Menu_AppendItem(FarEastCultures.DropDown, "Khmer", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Cambodia_20x20, 1107)
      Menu_AppendItem(FarEastCultures.DropDown, "Korean", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Korea_20x20, 1042)
      Menu_AppendItem(FarEastCultures.DropDown, "Malay", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Malaysia_20x20, 1086)
      Menu_AppendItem(FarEastCultures.DropDown, "Mongol", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mongolia_20x20, 1104)
      Menu_AppendItem(FarEastCultures.DropDown, "Mongɣol", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mongolia_20x20, 2128)
      Menu_AppendItem(FarEastCultures.DropDown, "Singapore", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Singapore_20x20, 18441)
      Menu_AppendItem(FarEastCultures.DropDown, "Thai", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Thailand_20x20, 1054)
      Menu_AppendItem(FarEastCultures.DropDown, "Vietnamese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Vietnam_20x20, 1066)

      'Central Asia
      Menu_AppendItem(AsianAreaCultures.DropDown, "Armenian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Armenia_20x20, 1067)
      ' Central Asia has no region item. These leaves go straight into the Asia dropdown beside
      ' the region items, and AddMenuItemHandlers tells the two kinds apart by whether an item's
      ' own dropdown has children.
      Menu_AppendItem(AsianAreaCultures.DropDown, "Azeri", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Azerbaijan_20x20, 1068)
      Menu_AppendItem(AsianAreaCultures.DropDown, "Bashkir", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bashkir_20x20, 1133)
      Menu_AppendItem(AsianAreaCultures.DropDown, "Dari", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Afganistan_20x20, 1164)
      Menu_AppendItem(AsianAreaCultures.DropDown, "Georgian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Georgia_20x20, 1079)
      Menu_AppendItem(AsianAreaCultures.DropDown, "Kazakh", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kazakhstan_20x20, 1087)
      Menu_AppendItem(AsianAreaCultures.DropDown, "Kyrgyz", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Kyrgyzstan_20x20, 1088)
      Menu_AppendItem(AsianAreaCultures.DropDown, "Pashtoon", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Afganistan_20x20, 1123)
      Menu_AppendItem(AsianAreaCultures.DropDown, "Tajik", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tajikistan_20x20, 1064)
      Menu_AppendItem(AsianAreaCultures.DropDown, "Tatar", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Tatar_20x20, 1092)
      Menu_AppendItem(AsianAreaCultures.DropDown, "Turkmen", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Turkmenistan_20x20, 1090)
      Menu_AppendItem(AsianAreaCultures.DropDown, "Uzbek", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Uzbekistan_20x20, 1091)
      Menu_AppendItem(AsianAreaCultures.DropDown, "Yakut", AddressOf CultureClicked, Nothing, 1157)

      'Australia
      Menu_AppendItem(AustraliaCultures.DropDown, "Australian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Australia_20x20, 3081)
      Menu_AppendItem(AustraliaCultures.DropDown, "New Zealand", AddressOf CultureClicked, My.Resources.Res_CultureFlags.NewZealand_20x20, 5129)
      Menu_AppendItem(AustraliaCultures.DropDown, "Maori", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Maori_20x20, 1153)

      'Europe
      'Eastern Europe
      Menu_AppendItem(EasternEuropeCultures.DropDown, "Albanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Albanian_20x20, 1052)
      Menu_AppendItem(EasternEuropeCultures.DropDown, "Belarusian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belarus_20x20, 1059)
      Menu_AppendItem(EasternEuropeCultures.DropDown, "Bulgarian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bulgaria_20x20, 1026)
      Menu_AppendItem(EasternEuropeCultures.DropDown, "Bosnian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bosnia_20x20, 5146)
      Menu_AppendItem(EasternEuropeCultures.DropDown, "Czech", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Czech_20x20, 1029)
      Menu_AppendItem(EasternEuropeCultures.DropDown, "Croatian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Croatia_20x20, 1050)
      Menu_AppendItem(NorthernEuropeCultures.DropDown, "Estonian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Estonia_20x20, 1061)
      Menu_AppendItem(EasternEuropeCultures.DropDown, "Hungarian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Hungary_20x20, 1038)
      Menu_AppendItem(EasternEuropeCultures.DropDown, "Lithuanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lithuania_20x20, 1063)
      Menu_AppendItem(EasternEuropeCultures.DropDown, "Latvian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Latvia_20x20, 1062)
      Menu_AppendItem(EasternEuropeCultures.DropDown, "Macedonian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Macedonia_20x20, 1071)
      Menu_AppendItem(EasternEuropeCultures.DropDown, "Montenegrin", AddressOf CultureClicked, My.Resources.Res_CultureFlags.MonteNegro_20x20, 6170)
      Menu_AppendItem(EasternEuropeCultures.DropDown, "Polish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Poland_20x20, 1045)
      Menu_AppendItem(EasternEuropeCultures.DropDown, "Romanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Romania_20x20, 1048)
      Menu_AppendItem(EasternEuropeCultures.DropDown, "Russian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Russia_20x20, 1049)
      Menu_AppendItem(EasternEuropeCultures.DropDown, "Serbian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Serbia_20x20, 2074)
      Menu_AppendItem(EasternEuropeCultures.DropDown, "Slovak", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Slovakia_20x20, 1051)
      Menu_AppendItem(EasternEuropeCultures.DropDown, "Slovenian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Slovenia_20x20, 1060)
      Menu_AppendItem(EasternEuropeCultures.DropDown, "Sorbian (Lower)", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sorbia_20x20, 2094)
      Menu_AppendItem(EasternEuropeCultures.DropDown, "Sorbian (Upper)", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sorbia_20x20, 1070)
      Menu_AppendItem(EasternEuropeCultures.DropDown, "Ukrainian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ukraine_20x20, 1058)
      'Northern Europe
      Menu_AppendItem(NorthernEuropeCultures.DropDown, "Danish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Denmark_20x20, 1030)
      Menu_AppendItem(NorthernEuropeCultures.DropDown, "Finnish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Finland_20x20, 1035)
      Menu_AppendItem(NorthernEuropeCultures.DropDown, "Finsk", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Finsk_20x20, 2077)
      Menu_AppendItem(NorthernEuropeCultures.DropDown, "Faroese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.FaroeIslands_20x20, 1080)
      Menu_AppendItem(NorthernEuropeCultures.DropDown, "Icelandic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Iceland_20x20, 1039)
      Menu_AppendItem(NorthernEuropeCultures.DropDown, "Norwegian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Norway_20x20, 1044)
      Menu_AppendItem(NorthernEuropeCultures.DropDown, "Nynorsk", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Norway_20x20, 2068)
      Menu_AppendItem(NorthernEuropeCultures.DropDown, "Swedish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sweden_20x20, 1053)
      Menu_AppendSeparator(NorthernEuropeCultures.DropDown)
      Menu_AppendItem(NorthernEuropeCultures.DropDown, "Sami", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 7227)
      Menu_AppendItem(NorthernEuropeCultures.DropDown, "Lule", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 5179)
      Menu_AppendItem(NorthernEuropeCultures.DropDown, "Inari", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 9275)
      Menu_AppendItem(NorthernEuropeCultures.DropDown, "Skolt", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Sami_20x20, 8251)
      'Southern Europe 
      Menu_AppendItem(SouthernEuropeCultures.DropDown, "Basque", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Basque_20x20, 1069)
      Menu_AppendItem(SouthernEuropeCultures.DropDown, "Catalan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Catalonia_20x20, 1027)
      Menu_AppendItem(SouthernEuropeCultures.DropDown, "Corsican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Corsica_20x20, 1155)
      Menu_AppendItem(SouthernEuropeCultures.DropDown, "Greek", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Greece_20x20, 1032)
      Menu_AppendItem(SouthernEuropeCultures.DropDown, "Italian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Italy_20x20, 1040)
      Menu_AppendItem(SouthernEuropeCultures.DropDown, "Portuguese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Portugal_20x20, 2070)
      Menu_AppendItem(SouthernEuropeCultures.DropDown, "Romansh", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 1047)
      Menu_AppendItem(SouthernEuropeCultures.DropDown, "Spanish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Spain_20x20, 3082)
      Menu_AppendItem(SouthernEuropeCultures.DropDown, "Svizzera", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 2064)
      'Western Europe
      Menu_AppendItem(WesternEuropeCultures.DropDown, "Austrian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Austria_20x20, 3079)
      Menu_AppendItem(WesternEuropeCultures.DropDown, "Belgian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belgium_20x20, 2067)
      Menu_AppendItem(WesternEuropeCultures.DropDown, "Breton", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Breton_20x20, 1150)
      Menu_AppendItem(WesternEuropeCultures.DropDown, "British", AddressOf CultureClicked, My.Resources.Res_CultureFlags.UK_20x20, 2057)
      Menu_AppendItem(WesternEuropeCultures.DropDown, "Dutch", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Netherlands_20x20, 1043)
      Menu_AppendItem(WesternEuropeCultures.DropDown, "Frisian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Fryslan_20x20, 1122)
      Menu_AppendItem(WesternEuropeCultures.DropDown, "Gaelic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.IrishGaelic_20x20, 2108)
      Menu_AppendItem(WesternEuropeCultures.DropDown, "German", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Germany_20x20, 1031)
      Menu_AppendItem(WesternEuropeCultures.DropDown, "Irish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ireland_20x20, 6153)
      Menu_AppendItem(WesternEuropeCultures.DropDown, "Liechtensteiner", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Lichtenstein_20x20, 5127)
      Menu_AppendItem(WesternEuropeCultures.DropDown, "Luxembourgish", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 1134)
      Menu_AppendItem(WesternEuropeCultures.DropDown, "Luxemburger", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 4103)
      Menu_AppendItem(WesternEuropeCultures.DropDown, "Swiss", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 2055)
      Menu_AppendItem(WesternEuropeCultures.DropDown, "Welsh", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Welsh_20x20, 1106)
      Menu_AppendSeparator(WesternEuropeCultures.DropDown)
      Menu_AppendItem(WesternEuropeCultures.DropDown, "Alsatian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Alsace_20x20, 1156)
      Menu_AppendItem(WesternEuropeCultures.DropDown, "Belges", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belgium_20x20, 2060)
      Menu_AppendItem(WesternEuropeCultures.DropDown, "French", AddressOf CultureClicked, My.Resources.Res_CultureFlags.France_20x20, 1036)
      Menu_AppendItem(WesternEuropeCultures.DropDown, "Galician", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Galicean_20x20, 1110)
      Menu_AppendItem(WesternEuropeCultures.DropDown, "Luxembourgeois", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Luxembourg_20x20, 5132)
      Menu_AppendItem(WesternEuropeCultures.DropDown, "Maltese", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Malta_20x20, 1082)
      Menu_AppendItem(WesternEuropeCultures.DropDown, "Monaco", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Monaco_20x20, 6156)
      Menu_AppendItem(WesternEuropeCultures.DropDown, "Occitan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.France_20x20, 1154)
      Menu_AppendItem(WesternEuropeCultures.DropDown, "Suisses", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Switzerland_20x20, 4108)
      'North America
      Menu_AppendItem(NorthAmericaCultures.DropDown, "American", AddressOf CultureClicked, My.Resources.Res_CultureFlags.USA_20x20, 1033)
      Menu_AppendItem(NorthAmericaCultures.DropDown, "Canadian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Canada_20x20, 4105)
      Menu_AppendItem(NorthAmericaCultures.DropDown, "Canadiens", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Canada_20x20, 3084)
      Menu_AppendItem(NorthAmericaCultures.DropDown, "Inuktitut", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Inuktitut_20x20, 2141)
      Menu_AppendItem(NorthAmericaCultures.DropDown, "Mohawk", AddressOf CultureClicked, Nothing, 1148)
      Menu_AppendSeparator(NorthAmericaCultures.DropDown)
      Menu_AppendItem(NorthAmericaCultures.DropDown, "Belize", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Belize_20x20, 10249)
      Menu_AppendItem(NorthAmericaCultures.DropDown, "Caribbean", AddressOf CultureClicked, Nothing, 9225)
      Menu_AppendItem(NorthAmericaCultures.DropDown, "Costa Rican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.costaRica_20x20, 5130)
      Menu_AppendItem(NorthAmericaCultures.DropDown, "Dominican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.DominicanRepublic_20x20, 7178)
      Menu_AppendItem(NorthAmericaCultures.DropDown, "Greenlandic", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Greenland_20x20, 1135)
      Menu_AppendItem(NorthAmericaCultures.DropDown, "Guatemalan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Guatemala_20x20, 4106)
      Menu_AppendItem(NorthAmericaCultures.DropDown, "Honduran", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Honduras_20x20, 18442)
      Menu_AppendItem(NorthAmericaCultures.DropDown, "Jamaican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Jamaica_20x20, 8201)
      Menu_AppendItem(NorthAmericaCultures.DropDown, "K'iche", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Guatemala_20x20, 1158)
      Menu_AppendItem(NorthAmericaCultures.DropDown, "Mexican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mexico_20x20, 2058)
      Menu_AppendItem(NorthAmericaCultures.DropDown, "Nicaraguan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Nicaragua_20x20, 19466)
      Menu_AppendItem(NorthAmericaCultures.DropDown, "Panamanian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Panama_20x20, 6154)
      Menu_AppendItem(NorthAmericaCultures.DropDown, "Puerto Rican", AddressOf CultureClicked, My.Resources.Res_CultureFlags.PuertoRico_20x20, 20490)
      Menu_AppendItem(NorthAmericaCultures.DropDown, "Salvadoran", AddressOf CultureClicked, My.Resources.Res_CultureFlags.ElSalvador_20x20, 17418)
      'South America
      Menu_AppendItem(SouthAmericaCultures.DropDown, "Argentinian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Argentina_20x20, 11274)
      Menu_AppendItem(SouthAmericaCultures.DropDown, "Bolivian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bolivia_20x20, 16394)
      Menu_AppendItem(SouthAmericaCultures.DropDown, "Brazilian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Brazil_20x20, 1046)
      Menu_AppendItem(SouthAmericaCultures.DropDown, "Chilean", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Chile_20x20, 13322)
      Menu_AppendItem(SouthAmericaCultures.DropDown, "Colombian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Colombia_20x20, 9226)
      Menu_AppendItem(SouthAmericaCultures.DropDown, "Equadorian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Ecuador_20x20, 12298)
      Menu_AppendItem(SouthAmericaCultures.DropDown, "Mapudungun", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Mapudungun_20x20, 1146)
      Menu_AppendItem(SouthAmericaCultures.DropDown, "Paraguayan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Paraguay_20x20, 15370)
      Menu_AppendItem(SouthAmericaCultures.DropDown, "Peruvian", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Peru_20x20, 10250)
      Menu_AppendItem(SouthAmericaCultures.DropDown, "Quechua", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Bolivia_20x20, 1131)
      Menu_AppendItem(SouthAmericaCultures.DropDown, "Tobago", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Trinidad_20x20, 11273)
      Menu_AppendItem(SouthAmericaCultures.DropDown, "Uruguayan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Uruguay_20x20, 14346)
      Menu_AppendItem(SouthAmericaCultures.DropDown, "Venezuelan", AddressOf CultureClicked, My.Resources.Res_CultureFlags.Venezuela_20x20, 8202)

      ' Here close handlers are added before item handlers. The order does not matter, because the
      ' two walks touch different events. The walk restarts at the root menu, so dropdowns already
      ' subscribed by the linguistic picker are subscribed again. That has no further effect,
      ' since CultureClosing only ever sets Cancel to True.
      AddMenuCloseHandlers(menu)
      ' Each continent item is walked separately because GeographicAreaGrp itself is not passed.
      ' Asia and Europe recurse into their region items, whose leaves then get the mouse-down
      ' handler.
      AddMenuItemHandlers(AsianAreaCultures)
      AddMenuItemHandlers(AfricanAreaCultures)
      AddMenuItemHandlers(EuropeanAreaCultures)
      AddMenuItemHandlers(AustraliaCultures)
      AddMenuItemHandlers(NorthAmericaCultures)
      AddMenuItemHandlers(SouthAmericaCultures)

    End Sub

    ''' <summary>
    ''' Shared between CultureMouseDown, which writes it on each mouse-down over a leaf, and
    ''' CultureClosing, which reads it. It is an instance field, so both picker trees share it, and
    ''' a value persists until the next picker build resets it.
    ''' </summary>
    Private m_preventMenuClose As Boolean = False

    ''' <summary>
    ''' Click handler for every leaf in both pickers. It turns the item's Tag into a CultureInfo and
    ''' makes it the single persistent value, unless it already is. Example: the stored LCID is 1031
    ''' (the 'German' item) and the user clicks 'Swiss' (2055); 'Set Swiss' is recorded,
    ''' CultureInfo(2055) is stored and the solution expires. Clicking 'German' instead returns
    ''' early, recording no event.
    ''' </summary>
    Private Sub CultureClicked(ByVal sender As Object, ByVal e As EventArgs)
      Dim item = TryCast(sender, ToolStripMenuItem)
      ' A sender that is not a ToolStripMenuItem is ignored.
      If (item Is Nothing) Then Return

      Try
        ' DirectCast unboxes the Tag. A missing or non-Integer Tag throws here and ends in the
        ' Catch, leaving the data untouched.
        Dim LCID = DirectCast(item.Tag, Integer)
        'Make sure we do not already have this culture.
        If (Me.PersistentDataCount = 1) Then
          Dim datum = Me.PersistentData.FirstItem
          ' Both the datum and its Value are checked for Nothing before LCID is read. With zero or
          ' several stored values this check is skipped and the data is replaced.
          If datum IsNot Nothing AndAlso datum.Value IsNot Nothing AndAlso datum.Value.LCID = LCID Then
            Return
          End If
        End If

        ' The CultureInfo is built before anything is recorded or cleared, so an integer the
        ' constructor rejects throws into the Catch while the old data is still intact.
        Dim culture As New CultureInfo(LCID)
        ' The event label uses the item's visible text, so the same culture chosen from different
        ' entries is recorded under different names, e.g. 'Set USA' versus 'Set American' for
        ' 1033.
        RecordPersistentDataEvent(String.Format("Set {0}", item.Text))
        Me.PersistentData.Clear()
        Me.PersistentData.Append(New GH_Culture(culture))
        ' A recompute is requested only on the path that actually changed the data.
        Me.ExpireSolution(True)
      Catch ex As Exception
      End Try
    End Sub

    ''' <summary>
    ''' Attached only to leaf items. A right-button press sets the flag and any other button clears
    ''' it, so the flag reflects the most recent mouse-down on a leaf unless a build has reset it
    ''' since.
    ''' </summary>
    Private Sub CultureMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
      If (e.Button = MouseButtons.Right) Then
        m_preventMenuClose = True
      Else
        m_preventMenuClose = False
      End If
    End Sub

    ''' <summary>
    ''' Subscribed to the root menu and to the dropdowns in both trees. Only closes caused by an
    ''' item click are cancelled, and only while the flag is True; closes for any other reason go
    ''' ahead.
    ''' </summary>
    Private Sub CultureClosing(ByVal sender As Object, ByVal e As ToolStripDropDownClosingEventArgs)
      ' Example: a right-click on 'Danish' sets the flag, and the click-driven close arrives with
      ' reason ItemClicked and is cancelled, so the menu stays open. A later left-click sets the
      ' flag back to False, and the menu closes normally.
      If (e.CloseReason = ToolStripDropDownCloseReason.ItemClicked) Then
        If (m_preventMenuClose) Then
          e.Cancel = True
        End If
      End If
    End Sub

    ''' <summary>
    ''' Recursive: subscribes CultureClosing on the given dropdown if it has items, then descends
    ''' into each ToolStripMenuItem child whose own dropdown has items. Leaves have empty dropdowns,
    ''' so the recursion stops at them.
    ''' </summary>
    Private Sub AddMenuCloseHandlers(ByVal dropdown As ToolStripDropDown)
      ' An empty dropdown is not subscribed; it also has no children, so the loop below does
      ' nothing for it.
      If (dropdown.Items.Count > 0) Then
        AddHandler dropdown.Closing, AddressOf CultureClosing
      End If

      For Each o As Object In dropdown.Items
        Dim item = TryCast(o, ToolStripMenuItem)
        ' Separators and other items that are not ToolStripMenuItem are skipped.
        If (item Is Nothing) Then Continue For

        If (item.DropDown.Items.Count > 0) Then
          AddMenuCloseHandlers(item.DropDown)
        End If
      Next

    End Sub

    ''' <summary>
    ''' Recursive walk that gives each leaf under item the CultureMouseDown handler. Items with
    ''' children are descended into instead and do not get the handler themselves. The walk has no
    ''' depth limit, e.g. Asia &gt; Far East &gt; Chinese.
    ''' </summary>
    Private Sub AddMenuItemHandlers(ByVal item As ToolStripMenuItem)
      For Each o As Object In item.DropDown.Items
        Dim subItem = TryCast(o, ToolStripMenuItem)
        If (subItem Is Nothing) Then Continue For

        ' A child whose dropdown is empty counts as a leaf; this test separates culture entries
        ' from group items such as 'English Group' or 'Indian Subcontinent'.
        If subItem.DropDown.Items.Count = 0 Then
          AddHandler subItem.MouseDown, AddressOf CultureMouseDown
        Else
          AddMenuItemHandlers(subItem)
        End If
      Next
    End Sub

  End Class
End Namespace
