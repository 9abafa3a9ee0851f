Namespace Grasshopper

  ''' <summary>
  ''' Represents a class in charge of persistent settings of Grasshopper core.
  ''' All settings are automatically loaded when Grasshopper loads, and saved when Grasshopper quits.
  ''' </summary>
  Public NotInheritable Class CentralSettings

    ''' <summary>
    ''' The private constructor together with NotInheritable means the class is used only through
    ''' its shared members.
    ''' </summary>
    Private Sub New()
      ' There should be no instances of this class.
    End Sub

    ''' <summary>
    ''' Every shared field initialiser reads Instances.Settings when the type is first used.
    ''' Instances.Settings must therefore be ready before any member of this class is touched. A
    ''' failure at that point surfaces as a TypeInitializationException.
    ''' </summary>
    Private Shared m_showTutorials As Boolean = Instances.Settings.GetValue("Tutorials:Show", True)

    ' #------------------ GENERAL SETTINGS ------------------------------------------------------------------------------

#Region "General Settings"

#Region "Invalid geometry"

    ''' <summary>
    ''' Gets or sets a value that determines whether or not
    ''' we should ask the user each time we are baking invalid geometry.
    ''' </summary>
    Public Shared Property InvalidBakeAsk As Boolean = True

    ''' <summary>
    ''' Gets or sets a value that determines whether or not
    ''' to allow the user to bake invalid geometry.
    ''' </summary>
    Public Shared Property InvalidBakeAllow As Boolean = True

    ''' <summary>
    ''' Poses a modal dialog asking the user whether or not
    ''' to bake invalid objects.
    ''' </summary>
    Public Shared Function UserOkayWithBakingInvalidObject(Optional ByVal objectType As String = "object") As Boolean
      ' When asking is off, no dialog is shown and the last stored answer is returned as it is.
      If (InvalidBakeAsk) Then

        Dim msg As String = "You are about to bake an invalid " & objectType & "."
        Dim options As New System.Collections.Generic.List(Of String)
        options.Add("Bake invalid object.")
        options.Add("Bake invalid objects and stop asking.")
        options.Add("Do not bake invalid object.")
        options.Add("Do not bake invalid objects and stop asking.")
        ' The highlighted choice follows the current InvalidBakeAllow. When baking is allowed,
        ' option 0 is preselected. Otherwise option 2 ("Do not bake") is.
        Dim default_option As String = options(2)
        If (InvalidBakeAllow) Then default_option = options(0)

        ' ShowListBox returns the chosen item from the options list, or Nothing if the dialog is
        ' cancelled.
        Dim reply As String = TryCast(Rhino.UI.Dialogs.ShowListBox("Invalid geometry", msg, options, default_option), String)
        ' Cancelling refuses this bake and leaves both settings unchanged, so the user is asked
        ' again next time.
        If (reply Is Nothing) Then
          Return False
        End If

        ' The reply is classified by substring. The option texts above must keep the phrases "Do
        ' not bake" and "stop asking", or these two flags will be set wrongly.
        InvalidBakeAllow = Not reply.Contains("Do not bake")
        InvalidBakeAsk = Not reply.Contains("stop asking")

      End If

      ' InvalidBakeAsk and InvalidBakeAllow are not read from or written to Instances.Settings, so
      ' both start as True in each session.
      Return InvalidBakeAllow
    End Function

#End Region

#End Region

    ' #------------------ AUTHOR DETAILS --------------------------------------------------------------------------------

#Region "Author Details"

    Private Shared m_authorName As String = Instances.Settings.GetValue("Author:Name", String.Empty)
    Private Shared m_authorCompany As String = Instances.Settings.GetValue("Author:Company", String.Empty)
    Private Shared m_authorCopyright As String = Instances.Settings.GetValue("Author:Copyright", String.Empty)
    Private Shared m_authorAddress As String = Instances.Settings.GetValue("Author:Address", String.Empty)
    Private Shared m_authorWebsite As String = Instances.Settings.GetValue("Author:Website", String.Empty)
    Private Shared m_authorEMail As String = Instances.Settings.GetValue("Author:EMail", String.Empty)
    Private Shared m_authorPhone As String = Instances.Settings.GetValue("Author:Phone", String.Empty)

    ''' <summary>
    ''' Fired whenever the author name changes.
    ''' </summary>
    Public Shared Event AuthorNameChanged()

    ''' <summary>
    ''' Fired whenever the author company changes.
    ''' </summary>
    Public Shared Event AuthorCompanyChanged()

    ''' <summary>
    ''' Fired whenever the author copyright changes.
    ''' </summary>
    Public Shared Event AuthorCopyrightChanged()

    ''' <summary>
    ''' Fired whenever the author address changes.
    ''' </summary>
    Public Shared Event AuthorAddressChanged()

    ''' <summary>
    ''' Fired whenever the author website changes.
    ''' </summary>
    Public Shared Event AuthorWebsiteChanged()

    ''' <summary>
    ''' Fired whenever the author e-mail changes.
    ''' </summary>
    Public Shared Event AuthorEMailChanged()

    ''' <summary>
    ''' Fired whenever the author phone number changes.
    ''' </summary>
    Public Shared Event AuthorPhoneChanged()

    ''' <summary>
    ''' Gets or sets the name of the author. This name is used for GHX and IO.
    ''' </summary>
    Public Shared Property AuthorName() As String
      Get
        Return m_authorName
      End Get
      Set
        ' String.Equals is ordinal and case-sensitive, so an edit that only changes letter case is
        ' stored and still raises the event.
        If m_authorName.Equals(Value) Then Return
        m_authorName = Value

        Instances.Settings.SetValue("Author:Name", Value)
        RaiseEvent AuthorNameChanged()
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the company of the author. This info is used for GHX and IO.
    ''' </summary>
    Public Shared Property AuthorCompany() As String
      Get
        Return m_authorCompany
      End Get
      Set
        If m_authorCompany.Equals(Value) Then Return
        m_authorCompany = Value

        Instances.Settings.SetValue("Author:Company", Value)
        RaiseEvent AuthorCompanyChanged()
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the copyright of the author. This is used for GHX and IO.
    ''' </summary>
    Public Shared Property AuthorCopyright() As String
      Get
        Return m_authorCopyright
      End Get
      Set
        If m_authorCopyright.Equals(Value) Then Return
        m_authorCopyright = Value

        Instances.Settings.SetValue("Author:Copyright", Value)
        RaiseEvent AuthorCopyrightChanged()
      End Set
    End Property
    Public Shared ReadOnly Property AuthorCopyrightFormatted() As String
      Get
        ' Only the exact spellings listed are replaced. For example "(Tm)" or "<yEAR>" stays as
        ' written. The year is taken at the moment of reading, so "(c) <year>" becomes "©"
        ' followed by the current year.
        Return AuthorCopyright.Replace("(c)", "©"). _
                               Replace("(C)", "©"). _
                               Replace("(r)", "®"). _
                               Replace("(R)", "®"). _
                               Replace("(tm)", "™"). _
                               Replace("(TM)", "™"). _
                               Replace("<year>", DateTime.Now.Year.ToString()). _
                               Replace("<YEAR>", DateTime.Now.Year.ToString()). _
                               Replace("<Year>", DateTime.Now.Year.ToString())
      End Get
    End Property

    ''' <summary>
    ''' Gets or sets the address of the author. This is used for GHX and IO.
    ''' </summary>
    Public Shared Property AuthorAddress() As String
      Get
        Return m_authorAddress
      End Get
      Set
        If m_authorAddress.Equals(Value) Then Return
        m_authorAddress = Value

        Instances.Settings.SetValue("Author:Address", Value)
        RaiseEvent AuthorAddressChanged()
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the website of the author. This is used for GHX and IO.
    ''' </summary>
    Public Shared Property AuthorWebsite() As String
      Get
        Return m_authorWebsite
      End Get
      Set
        If m_authorWebsite.Equals(Value) Then Return
        m_authorWebsite = Value

        Instances.Settings.SetValue("Author:Website", Value)
        RaiseEvent AuthorWebsiteChanged()
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the e-mail of the author. This is used for GHX and IO.
    ''' </summary>
    Public Shared Property AuthorEMail() As String
      Get
        Return m_authorEMail
      End Get
      Set
        If m_authorEMail.Equals(Value) Then Return
        m_authorEMail = Value

        Instances.Settings.SetValue("Author:EMail", Value)
        RaiseEvent AuthorEMailChanged()
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the phone number of the author. This is used for GHX and IO.
    ''' </summary>
    Public Shared Property AuthorPhone() As String
      Get
        Return m_authorPhone
      End Get
      Set
        If m_authorPhone.Equals(Value) Then Return
        m_authorPhone = Value

        Instances.Settings.SetValue("Author:Phone", Value)
        RaiseEvent AuthorPhoneChanged()
      End Set
    End Property

    ''' <summary>
    ''' Gets the complete author details.
    ''' </summary>
    Public Shared ReadOnly Property AuthorDetails As Kernel.IGH_Author
      Get
        Return New Kernel.GH_Author With {
            .Name = AuthorName,
            .Company = AuthorCompany,
            .Copyright = AuthorCopyrightFormatted,
            .Address = AuthorAddress,
            .Website = AuthorWebsite,
            .EMail = AuthorEMail,
            .Phone = AuthorPhone
        }
      End Get
    End Property

#End Region

    ' #------------------ FORMATTING SETTINGS ---------------------------------------------------------------------------

    ''' <summary>
    ''' Event fired whenever number formatting changes.
    ''' </summary>
    Public Shared Event FormattingChanged()

#Region "Number Formatting"

#Region "E-Notation"

    Private Shared m_formatENotationUpperLimit As Integer = Instances.Settings.GetValue("Format:ENotationUpperLimit", 6)
    Private Shared m_formatENotationLowerLimit As Integer = Instances.Settings.GetValue("Format:ENotationLowerLimit", -5)
    Private Shared m_formatScientificDigits As Integer = Instances.Settings.GetValue("Format:ScientificDigits", 4)

    ''' <summary>
    ''' Get or set the order of magnitude that triggers e-Notation.
    ''' </summary>
    Public Shared Property FormatENotationUpperLimit As Integer
      Get
        Return m_formatENotationUpperLimit
      End Get
      Set(value As Integer)
        ' The value is clamped to 1..12 before the equality check. A write that clamps to the
        ' current value is therefore ignored and raises no event. Values loaded at startup do not
        ' pass through this clamp.
        value = Math.Max(value, 1)
        value = Math.Min(value, 12)
        If (m_formatENotationUpperLimit = value) Then Return
        m_formatENotationUpperLimit = value
        Instances.Settings.SetValue("Format:ENotationUpperLimit", value)
        RaiseEvent FormattingChanged()
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the order of magnitude that triggers e-Notation.
    ''' </summary>
    Public Shared Property FormatENotationLowerLimit As Integer
      Get
        Return m_formatENotationLowerLimit
      End Get
      Set(value As Integer)
        ' Clamped to -12..-1, so the lower limit always stays below zero.
        value = Math.Max(value, -12)
        value = Math.Min(value, -1)
        If (m_formatENotationLowerLimit = value) Then Return
        m_formatENotationLowerLimit = value
        Instances.Settings.SetValue("Format:ENotationLowerLimit", value)
        RaiseEvent FormattingChanged()
      End Set
    End Property

    ''' <summary>
    ''' Gets the order of magnitude that triggers e-Notation.
    ''' </summary>
    Public Shared ReadOnly Property FormatENotationUpperThreshold As Double
      Get
        ' With the default limit 6 this gives 1,000,000 (10^6). The Visual Basic ^ operator always
        ' yields a Double.
        Return 10 ^ FormatENotationUpperLimit
      End Get
    End Property

    ''' <summary>
    ''' Gets the order of magnitude that triggers e-Notation.
    ''' </summary>
    Public Shared ReadOnly Property FormatENotationLowerThreshold As Double
      Get
        ' With the default limit -5 this gives 0.00001 (10^-5).
        Return 10 ^ FormatENotationLowerLimit
      End Get
    End Property

    ''' <summary>
    ''' Get or set the display precision of e-Notation.
    ''' </summary>
    Public Shared Property FormatENotationDigits As Integer
      Get
        Return m_formatScientificDigits
      End Get
      Set(value As Integer)
        ' Clamped to 1..12, the same range as FormatDecimalDigits.
        value = Math.Min(value, 12)
        value = Math.Max(value, 1)
        If (m_formatScientificDigits = value) Then Return
        m_formatScientificDigits = value
        Instances.Settings.SetValue("Format:ScientificDigits", value)
        RaiseEvent FormattingChanged()
      End Set
    End Property

#End Region

#Region "Decimal"

    Private Shared m_formatDecimalDigits As Integer = Instances.Settings.GetValue("Format:DecimalDigits", 6)

    Public Shared Property FormatDecimalDigits As Integer
      Get
        Return m_formatDecimalDigits
      End Get
      Set(value As Integer)
        value = Math.Min(value, 12)
        value = Math.Max(value, 1)
        If (m_formatDecimalDigits = value) Then Return
        m_formatDecimalDigits = value
        Instances.Settings.SetValue("Format:DecimalDigits", value)
        RaiseEvent FormattingChanged()
      End Set
    End Property

#End Region

#Region "Special Cases"

    Private Shared m_formatAssumeIntegers As Boolean = Instances.Settings.GetValue("Format:AssumeIntegers", True)
    Private Shared m_formatSpecialCasePi As Boolean = Instances.Settings.GetValue("Format:MultiplesOfPi", True)

    ''' <summary>
    ''' Gets or sets a value that determines whether multiples of 1 are to be considered integers.
    ''' </summary>
    Public Shared Property FormatMultiplesOfOne As Boolean
      Get
        Return m_formatAssumeIntegers
      End Get
      Set(value As Boolean)
        If (m_formatAssumeIntegers = value) Then Return
        m_formatAssumeIntegers = value
        Instances.Settings.SetValue("Format:AssumeIntegers", value)
        RaiseEvent FormattingChanged()
      End Set
    End Property
    ''' <summary>
    ''' Gets or sets a value that determines whether special case for multiples of PI is enabled.
    ''' </summary>
    Public Shared Property FormatMultiplesOfPi As Boolean
      Get
        Return m_formatSpecialCasePi
      End Get
      Set(value As Boolean)
        If (m_formatSpecialCasePi = value) Then Return
        m_formatSpecialCasePi = value
        Instances.Settings.SetValue("Format:MultiplesOfPi", value)
        RaiseEvent FormattingChanged()
      End Set
    End Property

#End Region

#End Region

    ' #------------------ RIBBON SETTINGS -------------------------------------------------------------------------------

#Region "Ribbon Settings"

    Private Shared m_ribbonVisible As Boolean = Instances.Settings.GetValue("Ribbon:Show", True)
    Private Shared m_ribbonSeparators As Boolean = Instances.Settings.GetValue("Ribbon:DrawSeparators", True)
    Private Shared m_ribbonShowObscure As Boolean = Instances.Settings.GetValue("Ribbon:ShowObscure", False)
    Private Shared m_ribbonDrawTabIcons As Boolean = Instances.Settings.GetValue("Ribbon:DrawTabIcons", False)

    ''' <summary>
    ''' Fired whenever the ribbon visibility toggles.
    ''' </summary>
    Public Shared Event RibbonVisibleChanged()

    ''' <summary>
    ''' Fired whenever the "Show Obscure" flag toggles.
    ''' </summary>
    Public Shared Event RibbonAllIconsChanged()

    ''' <summary>
    ''' Fired whenever the "Draw Separators" flag toggles.
    ''' </summary>
    Public Shared Event RibbonSeparatorsChanged()

    ''' <summary>
    ''' Fired whenever the "Draw Tab Icons" flag toggles.
    ''' </summary>
    Public Shared Event RibbonDrawTabIconsChanged()

    ''' <summary>
    ''' Fired whenever the interface scale changes.
    ''' </summary>
    Public Shared Event UiScaleChanged()

    ''' <summary>
    ''' Gets or sets a value indicating whether the ribbon is visible.
    ''' </summary>
    Public Shared Property RibbonVisible As Boolean
      Get
        Return m_ribbonVisible
      End Get
      Set(value As Boolean)
        If (m_ribbonVisible = value) Then Return
        m_ribbonVisible = value

        Instances.Settings.SetValue("Ribbon:Show", value)
        RaiseEvent RibbonVisibleChanged()
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether obscure objects are shown in the ribbon.
    ''' </summary>
    Public Shared Property RibbonShowObscure As Boolean
      Get
        Return m_ribbonShowObscure
      End Get
      Set(value As Boolean)
        If (m_ribbonShowObscure = value) Then Return
        m_ribbonShowObscure = value

        Instances.Settings.SetValue("Ribbon:ShowObscure", value)
        RaiseEvent RibbonAllIconsChanged()
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether the ribbon draws separators.
    ''' </summary>
    Public Shared Property RibbonSeparators As Boolean
      Get
        Return m_ribbonSeparators
      End Get
      Set(value As Boolean)
        If (m_ribbonSeparators = value) Then Return
        m_ribbonSeparators = value

        Instances.Settings.SetValue("Ribbon:DrawSeparators", value)
        RaiseEvent RibbonSeparatorsChanged()
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether the ribbon draws tab icons.
    ''' </summary>
    Public Shared Property RibbonDrawTabIcons As Boolean
      Get
        Return m_ribbonDrawTabIcons
      End Get
      Set(value As Boolean)
        If (m_ribbonDrawTabIcons = value) Then Return
        m_ribbonDrawTabIcons = value

        Instances.Settings.SetValue("Ribbon:DrawTabIcons", value)
        RaiseEvent RibbonDrawTabIconsChanged()
      End Set
    End Property

#End Region

    ' #------------------ TEMPLATE SETTINGS -----------------------------------------------------------------------------

#Region "Grasshopper definition templates"

    Private Shared m_templateFile As String = Instances.Settings.GetValue("TemplateFile", String.Empty)

    ''' <summary>
    ''' Fired whenever the template file has been changed.
    ''' </summary>
    Public Shared Event TemplateFileChanged()

    ''' <summary>
    ''' Gets or sets the location of the template file.
    ''' This file will be opened every time a new empty document is created.
    ''' </summary>
    Public Shared Property TemplateFile() As String
      Get
        Return m_templateFile
      End Get
      Set(ByVal value As String)
        ' Nothing and whitespace-only paths are both stored as the empty string, which
        ' IsTemplateFile treats as "no template".
        If (String.IsNullOrWhiteSpace(value)) Then
          value = String.Empty
        End If

        ' The comparison ignores case, so a path that differs from the stored one only in letter
        ' case is not saved and raises no event.
        If Not (m_templateFile.Equals(value, StringComparison.OrdinalIgnoreCase)) Then
          m_templateFile = value
          Instances.Settings.SetValue("TemplateFile", value)
          RaiseEvent TemplateFileChanged()
        End If
      End Set
    End Property

    ''' <summary>
    ''' Gets a value indicating whether the template file is set and exists.
    ''' </summary>
    Public Shared ReadOnly Property IsTemplateFile() As Boolean
      Get
        If (String.IsNullOrWhiteSpace(m_templateFile)) Then Return False
        ' File.Exists returns False for malformed paths. The catch also turns any exception into
        ' False, so this property never throws.
        Try
          Return IO.File.Exists(TemplateFile)
        Catch ex As Exception
          Return False
        End Try
      End Get
    End Property

#End Region

    ' #------------------ TUTORIAL SETTINGS -----------------------------------------------------------------------------

#Region "Tutorials"

    ''' <summary>
    ''' Gets or sets a value indicating whether tutorials are shown.
    ''' </summary>
    Public Shared Property ShowTutorials As Boolean
      Get
        Return m_showTutorials
      End Get
      Set(value As Boolean)
        ' This setter only stores the value and raises no event, so readers must query the
        ' property again to see a change.
        If (m_showTutorials = value) Then Return

        m_showTutorials = value

        Instances.Settings.SetValue("Tutorials:Show", value)
      End Set
    End Property

#End Region

    ' #------------------ CANVAS SETTINGS -------------------------------------------------------------------------------

#Region "Canvas Settings"

    Private Shared m_canvasToolbar As Boolean = Instances.Settings.GetValue("Canvas:Toolbar", True)
    Private Shared m_canvasFancyWires As Boolean = Instances.Settings.GetValue("Canvas:FancyWires", True)
    Private Shared m_canvasObjectIcons As Boolean = Instances.Settings.GetValue("Canvas:DrawIcons", False)
    Private Shared m_canvasRadialMenu As Boolean = Instances.Settings.GetValue("Canvas:RadialMenu", True)
    Private Shared m_canvasFullNames As Boolean = Instances.Settings.GetValue("Canvas:FullNames", False)
    Private Shared m_canvasObsoleteTags As Boolean = Instances.Settings.GetValue("Canvas:ObsoleteTags", True)
    Private Shared m_canvasZuiZoomLevel As Double = Instances.Settings.GetValue("Canvas:ZuiZoomLevel", 3.0)
    Private Shared m_canvasSpaceIsRadial As Boolean = Instances.Settings.GetValue("Canvas:SpaceIsRadial", False)
    Private Shared m_canvasSearchResults As Integer = Instances.Settings.GetValue("Canvas:SearchResults", 12)
    Private Shared m_canvasSearchMessage As Integer = Instances.Settings.GetValue("Canvas:SearchMessage", 0)

    ''' <summary>
    ''' Fired whenever the "Show Toolbar" flag toggles.
    ''' </summary>
    Public Shared Event CanvasToolbarChanged()

    ''' <summary>
    ''' Fired whenever the "Fancy Wires" flag toggles.
    ''' </summary>
    Public Shared Event CanvasFancyWiresChanged()

    ''' <summary>
    ''' Fired whenever the "Draw Icons" flag toggles.
    ''' </summary>
    Public Shared Event CanvasObjectIconsChanged()

    ''' <summary>
    ''' Fired whenever the "Radial Menu on Right-Click" flag toggles.
    ''' </summary>
    Public Shared Event CanvasRadialMenuChanged()

    ''' <summary>
    ''' Fired whenever the "Show Full Names" flag toggles.
    ''' </summary>
    Public Shared Event CanvasFullNamesChanged()

    ''' <summary>
    ''' Fired whenever the "Show Obsolete Tags" flag toggles.
    ''' </summary>
    Public Shared Event CanvasObsoleteTagsChanged()

    ''' <summary>
    ''' Fired whenever the Zoom-Under-Mouse zoom level changes.
    ''' </summary>
    Public Shared Event CanvasZuiZoomLevelChanged()

    ''' <summary>
    ''' Gets or sets a value indicating whether the GH_Canvas should show its toolbar.
    ''' </summary>
    Public Shared Property CanvasToolbar As Boolean
      Get
        Return m_canvasToolbar
      End Get
      Set(value As Boolean)
        If (m_canvasToolbar = value) Then Return
        m_canvasToolbar = value

        ' m_canvasToolbar already holds the new value here, so writing the field is the same as
        ' writing value.
        Instances.Settings.SetValue("Canvas:Toolbar", m_canvasToolbar)
        RaiseEvent CanvasToolbarChanged()
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether Canvas should draw Grip beziers.
    ''' </summary>
    Public Shared Property CanvasFancyWires As Boolean
      Get
        Return m_canvasFancyWires
      End Get
      Set(value As Boolean)
        If (m_canvasFancyWires = value) Then Return
        m_canvasFancyWires = value

        Instances.Settings.SetValue("Canvas:FancyWires", m_canvasFancyWires)
        RaiseEvent CanvasFancyWiresChanged()
      End Set
    End Property
    Public Shared Property CanvasObjectIcons As Boolean
      Get
        Return m_canvasObjectIcons
      End Get
      Set(value As Boolean)
        If (m_canvasObjectIcons = value) Then Return
        m_canvasObjectIcons = value

        Instances.Settings.SetValue("Canvas:DrawIcons", value)
        RaiseEvent CanvasObjectIconsChanged()
      End Set
    End Property
    Public Shared Property CanvasRadialMenu As Boolean
      Get
        Return m_canvasRadialMenu
      End Get
      Set(value As Boolean)
        If (m_canvasRadialMenu = value) Then Return
        m_canvasRadialMenu = value

        Instances.Settings.SetValue("Canvas:RadialMenu", value)
        RaiseEvent CanvasRadialMenuChanged()
      End Set
    End Property
    Public Shared Property CanvasFullNames As Boolean
      Get
        Return m_canvasFullNames
      End Get
      Set(value As Boolean)
        If (m_canvasFullNames = value) Then Return
        m_canvasFullNames = value

        Instances.Settings.SetValue("Canvas:FullNames", value)
        RaiseEvent CanvasFullNamesChanged()
      End Set
    End Property
    Public Shared Property CanvasObsoleteTags As Boolean
      Get
        Return m_canvasObsoleteTags
      End Get
      Set(value As Boolean)
        If (m_canvasObsoleteTags = value) Then Return
        m_canvasObsoleteTags = value

        Instances.Settings.SetValue("Canvas:ObsoleteTags", value)
        RaiseEvent CanvasObsoleteTagsChanged()
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the current Zoom Under Mouse level.
    ''' </summary>
    Public Shared Property CanvasZuiZoomLevel As Single
      Get
        ' The value is kept as a Double so it matches the Double stored in Instances.Settings, and
        ' is narrowed to Single only on read.
        Return Convert.ToSingle(m_canvasZuiZoomLevel)
      End Get
      Set(value As Single)
        ' The Single value is widened to Double for the comparison. A Double loaded from settings
        ' that cannot be represented exactly as a Single will never compare equal here.
        If (m_canvasZuiZoomLevel = value) Then Return
        m_canvasZuiZoomLevel = value

        Instances.Settings.SetValue("Canvas:ZuiZoomLevel", CDbl(value))
        RaiseEvent CanvasZuiZoomLevelChanged()
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value that determines whether space is radial menu.
    ''' </summary>
    Public Shared Property CanvasSpaceIsRadialMenu As Boolean
      Get
        Return m_canvasSpaceIsRadial
      End Get
      Set(value As Boolean)
        If (m_canvasSpaceIsRadial = value) Then Return
        m_canvasSpaceIsRadial = value

        Instances.Settings.SetValue("Canvas:SpaceIsRadial", value)
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the maximum number of search results in radial menus.
    ''' </summary>
    Public Shared Property CanvasMaxSearchResults As Integer
      Get
        Return m_canvasSearchResults
      End Get
      Set(value As Integer)
        If (m_canvasSearchResults = value) Then Return
        m_canvasSearchResults = value

        Instances.Settings.SetValue("Canvas:SearchResults", value)
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets an index of the current Space Radial Menu message.
    ''' </summary>
    Public Shared Property CanvasSpaceSearchRadialMessage As Integer
      Get
        Return m_canvasSearchMessage
      End Get
      Set(value As Integer)
        If (m_canvasSearchMessage = value) Then Return
        m_canvasSearchMessage = value

        Instances.Settings.SetValue("Canvas:SearchMessage", value)
      End Set
    End Property

#End Region

    ' #------------------ CAPSULE SETTINGS ------------------------------------------------------------------------------

#Region "Capsule Settings"

    Private Shared m_capsuleHighlight As Boolean = Instances.Settings.GetValue("Capsule:Highlight", True)
    Private Shared m_capsuleShine As Boolean = Instances.Settings.GetValue("Capsule:Shine", True)

    ''' <summary>
    ''' Gets or sets a value indicating whether Capsules drop a shadow during selection.
    ''' </summary>
    Public Shared Property CapsuleHighlight As Boolean
      Get
        Return m_capsuleHighlight
      End Get
      Set(value As Boolean)
        If (m_capsuleHighlight = value) Then Return
        m_capsuleHighlight = value

        Instances.Settings.SetValue("Capsule:Highlight", value)
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether capsules should draw additional shine.
    ''' </summary>
    Public Shared Property CapsuleShine As Boolean
      Get
        Return m_capsuleShine
      End Get
      Set(value As Boolean)
        If (m_capsuleShine = value) Then Return
        m_capsuleShine = value

        Instances.Settings.SetValue("Capsule:Shine", value)
      End Set
    End Property

#End Region

    ' #------------------ TOOLTIP SETTINGS ------------------------------------------------------------------------------

#Region "Tooltip Settings"

    Private Shared m_tooltipWiggleRadius As Integer = Instances.Settings.GetValue("Tooltip:WiggleRadius", 0)
    Private Shared m_tooltipVisible As Boolean = Instances.Settings.GetValue("Tooltip:Visible", True)

    ''' <summary>
    ''' Gets or sets a value indicating whether tooltips are enabled at all.
    ''' </summary>
    Public Shared Property TooltipVisible As Boolean
      Get
        Return m_tooltipVisible
      End Get
      Set(value As Boolean)
        If (m_tooltipVisible = value) Then Return
        m_tooltipVisible = value

        Instances.Settings.SetValue("Tooltip:Visible", value)
      End Set
    End Property

    ''' <summary>
    ''' Fired whenever the mouse wiggle radius changes.
    ''' </summary>
    Public Shared Event TooltipWiggleRadiusChanged()

    ''' <summary>
    ''' Gets or sets the maximum mouse movement until the mouse is considered "moved".
    ''' </summary>
    Public Shared Property TooltipWiggleRadius As Integer
      Get
        Return m_tooltipWiggleRadius
      End Get
      Set(value As Integer)
        ' Negative radii are clamped to 0 before the equality check.
        value = Math.Max(value, 0)
        If (m_tooltipWiggleRadius = value) Then Return
        m_tooltipWiggleRadius = value

        Instances.Settings.SetValue("Tooltip:WiggleRadius", value)
        RaiseEvent TooltipWiggleRadiusChanged()
      End Set
    End Property

#End Region

    ' #------------------ PREVIEW SETTINGS ------------------------------------------------------------------------------

#Region "Preview Settings"

    Private Shared m_previewBumpZBuffer As Boolean = Instances.Settings.GetValue("Preview:BumpDepthBuffer", False)
    Private Shared m_previewMeshEdges As Boolean = Instances.Settings.GetValue("Preview:DrawMeshWires", False)
    Private Shared m_previewPlaneRadius As Double = Instances.Settings.GetValue("Preview:PlaneRadius", 4.0)
    ''' <summary>
    ''' The enum is stored as its integer value and cast back without a range check.
    ''' </summary>
    Private Shared m_previewPointStyle As Rhino.Display.PointStyle = CType(Instances.Settings.GetValue("Preview:PointStyle", 3), Rhino.Display.PointStyle)
    Private Shared m_previewGumballs As Boolean = Instances.Settings.GetValue("Preview:Gumballs", True)
    Private Shared m_previewSelectionThickening As Integer = Instances.Settings.GetValue("Preview:SelectionThickening", 1)

    ''' <summary>
    ''' Fired whenever the mesh wire rendering changes.
    ''' </summary>
    Public Shared Event PreviewMeshEdgesChanged()

    ''' <summary>
    ''' Fired whenever the preview plane radius changes.
    ''' </summary>
    Public Shared Event PreviewPlaneRadiusChanged()

    ''' <summary>
    ''' Fired whenever the preview point size changes.
    ''' </summary>
    Public Shared Event PreviewPointStyleChanged()

    ''' <summary>
    ''' Fired whenever the bump z buffer switch changes.
    ''' </summary>
    Public Shared Event PreviewBumpZBufferChanged()

    ''' <summary>
    ''' Fired whenever the gumballs switch changes.
    ''' </summary>
    Public Shared Event PreviewGumballsChanged()

    ''' <summary>
    ''' Gets or sets a value indicating whether Grasshopper should bump the z buffer artificially.
    ''' </summary>
    Public Shared Property PreviewBumpZBuffer As Boolean
      Get
        Return m_previewBumpZBuffer
      End Get
      Set(value As Boolean)
        If (m_previewBumpZBuffer = value) Then Return
        m_previewBumpZBuffer = value

        Instances.Settings.SetValue("Preview:BumpDepthBuffer", value)
        RaiseEvent PreviewBumpZBufferChanged()
        ' The event is raised before the redraw, so listeners update first and viewports then draw
        ' with the new value.
        Instances.RedrawAllDocumentsViewports(False)
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether meshes should draw their wires also.
    ''' </summary>
    Public Shared Property PreviewMeshEdges As Boolean
      Get
        Return m_previewMeshEdges
      End Get
      Set(value As Boolean)
        If (m_previewMeshEdges = value) Then Return
        m_previewMeshEdges = value

        Instances.Settings.SetValue("Preview:DrawMeshWires", value)
        RaiseEvent PreviewMeshEdgesChanged()
        Instances.RedrawAllDocumentsViewports(False)
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the default radius for preview planes in terms of 2D points.
    ''' </summary>
    Public Shared Property PreviewPlaneRadius As Double
      Get
        Return m_previewPlaneRadius
      End Get
      Set(value As Double)
        If (m_previewPlaneRadius = value) Then Return
        m_previewPlaneRadius = value

        Instances.Settings.SetValue("Preview:PlaneRadius", value)
        RaiseEvent PreviewPlaneRadiusChanged()
        Instances.RedrawAllDocumentsViewports(False)
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value representing the style of points preview.
    ''' </summary>
    Public Shared Property PreviewPointStyle As Rhino.Display.PointStyle
      Get
        Return m_previewPointStyle
      End Get
      Set(value As Rhino.Display.PointStyle)
        If (m_previewPointStyle = value) Then Return
        m_previewPointStyle = value

        Instances.Settings.SetValue("Preview:PointStyle", CInt(value))
        RaiseEvent PreviewPointStyleChanged()
        Instances.RedrawAllDocumentsViewports(False)
      End Set
    End Property

    ''' <summary>
    ''' Gets the preview point radius based on PointStyle.
    ''' </summary>
    Public Shared ReadOnly Property PreviewPointRadius As Integer
      Get
        ' RoundSimple points use a radius of 3, and every other style uses 5.
        If (PreviewPointStyle = Rhino.Display.PointStyle.RoundSimple) Then Return 3
        Return 5
      End Get
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether gumballs should be previewed wherever possible.
    ''' </summary>
    Public Shared Property PreviewGumballs As Boolean
      Get
        Return m_previewGumballs
      End Get
      Set(value As Boolean)
        If (m_previewGumballs = value) Then Return
        m_previewGumballs = value

        Instances.Settings.SetValue("Preview:Gumballs", value)
        RaiseEvent PreviewGumballsChanged()
        Instances.RedrawAllDocumentsViewports(False)
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the disjunct size (in screen pixels) during preview selection culling.
    ''' </summary>
    Public Shared Property PreviewSelectionThickening As Integer
      Get
        Return m_previewSelectionThickening
      End Get
      Set(value As Integer)
        ' Negative values are clamped to 0. This setter raises no event and only redraws the
        ' viewports.
        value = Math.Max(0, value)
        If (m_previewSelectionThickening = value) Then Return
        m_previewSelectionThickening = value

        Instances.Settings.SetValue("Preview:SelectionThickening", value)
        Instances.RedrawAllDocumentsViewports(False)
      End Set
    End Property

#End Region

    ' #------------------ COMPONENT SETTINGS ----------------------------------------------------------------------------

#Region "Component Settings"

    Private Shared m_componentCascadeMenus As Boolean = Instances.Settings.GetValue("Component:CascadeMenus", False)

    ''' <summary>
    ''' Fired whenever the "Cascading SubMenus" flag toggles.
    ''' </summary>
    Public Shared Event ComponentCascadeMenusChanged()

    ''' <summary>
    ''' Gets or sets a value that indicates whether component menus cascade into submenus.
    ''' </summary>
    Public Shared Property ComponentCascadeMenus As Boolean
      Get
        Return m_componentCascadeMenus
      End Get
      Set(value As Boolean)
        If (m_componentCascadeMenus = value) Then Return
        m_componentCascadeMenus = value

        Instances.Settings.SetValue("Component:CascadeMenus", value)
        RaiseEvent ComponentCascadeMenusChanged()
      End Set
    End Property

#End Region

    ' #------------------ PANEL SETTINGS --------------------------------------------------------------------------------

#Region "Panel Settings"

    Private Shared m_panelDefaultFontFamily As String = Instances.Settings.GetValue("Panel:DefaultFontFamily", String.Empty)
    ''' <summary>
    ''' The default of -1 follows the rule that zero or negative means "use the default panel font
    ''' size".
    ''' </summary>
    Private Shared m_panelDefaultFontSize As Double = Instances.Settings.GetValue("Panel:DefaultFontSize", -1.0)

    ''' <summary>
    ''' Fired whenever the font to draw panels with changes.
    ''' </summary>
    Public Shared Event PanelDefaultFontChanged()

    ''' <summary>
    ''' Gets or sets the default font family used by panels. 
    ''' To revert, use the empty string.
    ''' </summary>
    Public Shared Property PanelDefaultFontFamily As String
      Get
        Return m_panelDefaultFontFamily
      End Get
      Set(value As String)
        ' The static String.Equals accepts Nothing on either side. Per the summary, setting the
        ' empty string reverts to the default font.
        If (String.Equals(m_panelDefaultFontFamily, value)) Then Return
        m_panelDefaultFontFamily = value

        Instances.Settings.SetValue("Panel:DefaultFontFamily", value)
        RaiseEvent PanelDefaultFontChanged()
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the default font size used by panels.
    ''' To revert, use negative or zero size.
    ''' </summary>
    Public Shared Property PanelDefaultFontSize As Single
      Get
        ' The default -1 means no size is set. Per the summary, zero or negative sizes revert to
        ' the default.
        Return CSng(m_panelDefaultFontSize)
      End Get
      Set(value As Single)
        ' The Single value is widened to Double to compare it with the stored field.
        If (m_panelDefaultFontSize = value) Then Return
        m_panelDefaultFontSize = value

        Instances.Settings.SetValue("Panel:DefaultFontSize", CDbl(value))
        RaiseEvent PanelDefaultFontChanged()
      End Set
    End Property

#End Region

    ' #------------------ SOLUTION SETTINGS -----------------------------------------------------------------------------

#Region "Solution Settings"

    Private Shared m_solutionUndoRecord As Boolean = Instances.Settings.GetValue("Solution:UndoRecord", True)

    ''' <summary>
    ''' Fired whenever the setting to Create or not create a Solution Undo Record changes.
    ''' </summary>
    Public Shared Event CreateSolutionUndoRecordChanged()

    ''' <summary>
    ''' Gets or sets a value that determines whether an Undo Record is created at the end of a solution.
    ''' </summary>
    Public Shared Property CreateSolutionUndoRecord As Boolean
      Get
        Return m_solutionUndoRecord
      End Get
      Set(value As Boolean)
        If (m_solutionUndoRecord = value) Then Return
        m_solutionUndoRecord = value

        Instances.Settings.SetValue("Solution:UndoRecord", value)
        RaiseEvent CreateSolutionUndoRecordChanged()
      End Set
    End Property

#End Region

    ' #------------------ IMPORT/EXPORT SETTINGS ------------------------------------------------------------------------

#Region "Import/Export Protection"

    Private Shared m_pruderyLevel As Integer = Instances.Settings.GetValue("PruderyLevel", 1)

    ''' <summary>
    ''' Fired whenever the prudery level is changed.
    ''' </summary>
    Public Shared Event PruderyLevelChanged()

    ''' <summary>
    ''' Gets or sets the content filter mode.
    ''' </summary>
    Public Shared Property PruderyLevel As GUI.GH_PruderyFilter
      Get
        ' Only stored values 0 to 4 are mapped. Any other integer, including one written by the
        ' setter, reads back as Unset.
        Dim ret As GUI.GH_PruderyFilter = GUI.GH_PruderyFilter.Unset
        Select Case m_pruderyLevel
          Case 4
            ret = GUI.GH_PruderyFilter.Total
            Exit Select
          Case 3
            ret = GUI.GH_PruderyFilter.High
            Exit Select
          Case 2
            ret = GUI.GH_PruderyFilter.Medium
            Exit Select
          Case 1
            ret = GUI.GH_PruderyFilter.Low
            Exit Select
          Case 0
            ret = GUI.GH_PruderyFilter.None
            Exit Select
        End Select
        Return ret
      End Get
      Set(value As GUI.GH_PruderyFilter)
        ' The enum's integer value is stored directly. Reading it back depends on the getter's
        ' mapping of 0 to 4.
        If (m_pruderyLevel = CInt(value)) Then Return
        m_pruderyLevel = CInt(value)

        Instances.Settings.SetValue("PruderyLevel", CInt(value))
        RaiseEvent PruderyLevelChanged()
      End Set
    End Property

#End Region

    ' #------------------ FILESERVER SETTINGS ---------------------------------------------------------------------------

#Region "FileServer Settings"

#Region "Protected Libraries"

    ''' <summary>
    ''' Null until ReadLoadProtection first runs. IsLoadProtected and SetLoadProtected both call it
    ''' before touching the list.
    ''' </summary>
    Private Shared m_loadProtection As List(Of String)

    ''' <summary>
    ''' Fired event whenever file is added or removed from the load protection list.
    ''' </summary>
    Public Shared Event LoadProtectionChanged(pluginName As String)

    ''' <summary>
    ''' Checks whether a certain plugin is load protected.
    ''' </summary>
    ''' <param name="pluginName">Name of the plugin to check.</param>
    Public Shared Function IsLoadProtected(pluginName As String) As Boolean
      ReadLoadProtection()
      ' List.Contains uses default string equality, so the match is ordinal and case-sensitive.
      Return m_loadProtection.Contains(pluginName)
    End Function

    ''' <summary>
    ''' Sets load protection for a certain plugin.
    ''' </summary>
    ''' <param name="pluginName">Name of the plugin to set load protection for.</param>
    ''' <param name="loadProtect">If true, the plugin will be protected.</param>
    Public Shared Sub SetLoadProtected(pluginName As String, loadProtect As Boolean)
      ReadLoadProtection()
      ' IndexOf finds only the first match. Entries are added only when absent, so the list holds
      ' each name once unless the stored string already had duplicates.
      Dim index As Integer = m_loadProtection.IndexOf(pluginName)

      If (loadProtect) Then

        If (index < 0) Then 'Not protected
          m_loadProtection.Add(pluginName)
          WriteLoadProtection()
          RaiseEvent LoadProtectionChanged(pluginName)
        End If

      Else

        If (index >= 0) Then 'We're protected!
          m_loadProtection.RemoveAt(index)
          WriteLoadProtection()
          RaiseEvent LoadProtectionChanged(pluginName)
        End If

      End If
    End Sub

    ''' <summary>
    ''' Reads currently load protected GHAs from Settings and 
    ''' updates the internal cache.
    ''' </summary>
    Private Shared Sub ReadLoadProtection()
      ' Loaded once and then cached, like the load mechanism list. The stored value is a
      ' '|'-separated list of plugin names, so a name containing '|' is read back as two names.
      If (m_loadProtection Is Nothing) Then
        m_loadProtection = New List(Of String)
        Dim input As String = Instances.Settings.GetValue("Load:Protection", String.Empty)

        If (Not String.IsNullOrWhiteSpace(input)) Then
          ' An input made only of separators gives no chunks and leaves the cache empty.
          Dim chunks As String() = input.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
          If (chunks Is Nothing) Then Return
          If (0 = chunks.Length) Then Return

          For Each chunk In chunks
            m_loadProtection.Add(chunk)
          Next

        End If

      End If
    End Sub

    ''' <summary>
    ''' Persists the Load Protection list to Instances.Settings.
    ''' </summary>
    Private Shared Sub WriteLoadProtection()
      ' Null means the list was never read, and then nothing is written. An empty list deletes the
      ' key instead of storing an empty string, so the next read starts from the default.
      If (m_loadProtection Is Nothing) Then
        'Soft error.
        Return
      ElseIf (m_loadProtection.Count = 0) Then
        'Delete value instead
        Instances.Settings.DeleteValue("Load:Protection")
      Else
        'Update value
        Instances.Settings.SetValue("Load:Protection", String.Join("|", m_loadProtection))
      End If
    End Sub

#End Region

#Region "Try Download"

    Private Shared m_tryGetUnknownObjects As Boolean = Instances.Settings.GetValue("ObjectServer:TryDownloadMissingPlugins", True)

    ''' <summary>
    ''' Gets or sets a value that determines whether Grasshopper should search the FileServer for unknown objects.
    ''' </summary>
    Public Shared Property TryDownloadMissingPlugins As Boolean
      Get
        Return m_tryGetUnknownObjects
      End Get
      Set(value As Boolean)
        If (m_tryGetUnknownObjects = value) Then Return
        m_tryGetUnknownObjects = value

        Instances.Settings.SetValue("ObjectServer:TryDownloadMissingPlugins", value)
      End Set
    End Property

#End Region

#Region "TrackPluginLoading"

    Private Shared m_loadTracker As Boolean = Instances.Settings.GetValue("ObjectServer:TrackPluginLoading", False)

    ''' <summary>
    ''' Gets or sets a value that determines whether Grasshopper should Track newly loaded plugins.
    ''' </summary>
    Public Shared Property TrackPluginLoading As Boolean
      Get
        Return m_loadTracker
      End Get
      Set(value As Boolean)
        If (m_loadTracker = value) Then Return
        m_loadTracker = value

        Instances.Settings.SetValue("ObjectServer:TrackPluginLoading", value)
      End Set
    End Property

#End Region

#Region "CheckPluginCompatibility"

    Private Shared m_checkPluginCompatibility As Boolean = Instances.Settings.GetValue("ObjectServer:CheckPluginCompatibility", False)

    ''' <summary>
    ''' Gets or sets a value that determines whether Grasshopper should check plugin compatibility with rhino.
    ''' </summary>
    Public Shared Property CheckPluginCompatibility As Boolean
      Get
        Return m_checkPluginCompatibility
      End Get
      Set(value As Boolean)
        If (m_checkPluginCompatibility = value) Then Return
        m_checkPluginCompatibility = value

        Instances.Settings.SetValue("ObjectServer:CheckPluginCompatibility", value)
      End Set
    End Property

#End Region

#Region "FileStamps"

    Private Shared m_trackTimeStamps As Boolean = Instances.Settings.GetValue("FileServer:TrackTimeStamps", True)

    ''' <summary>
    ''' Gets or sets a value that determines whether Grasshopper should track time stamps.
    ''' </summary>
    Public Shared Property TrackFileStamps As Boolean
      Get
        Return m_trackTimeStamps
      End Get
      Set(value As Boolean)
        If (m_trackTimeStamps = value) Then Return
        m_trackTimeStamps = value

        Instances.Settings.SetValue("FileServer:TrackTimeStamps", value)
      End Set
    End Property

#End Region

#Region "Loading Mechanism"

    ''' <summary>
    ''' Null until ReadLoadMechanism first runs. Every public member calls that first, so code here
    ''' can assume it is non-null afterwards.
    ''' </summary>
    Private Shared m_loadMechanism As SortedList(Of String, Kernel.GH_LoadingDemand)

    ''' <summary>
    ''' Fired whenever a specific plugin has been changed.
    ''' </summary>
    Public Shared Event LoadMechanismChanged(pluginName As String)

    ''' <summary>
    ''' Gets the LoadingDemand protocol that has been set for a specific plugin.
    ''' </summary>
    Public Shared Function GetLoadMechanism(pluginName As String) As Kernel.GH_LoadingDemand
      ReadLoadMechanism()
      ' A plugin with no entry reports None, which matches how SetLoadMechanism stores None.
      If (Not m_loadMechanism.ContainsKey(pluginName)) Then
        Return Kernel.GH_LoadingDemand.None
      Else
        Return m_loadMechanism(pluginName)
      End If
    End Function

    ''' <summary>
    ''' Sets the LoadingDemand protocol for a specific plugin.
    ''' </summary>
    ''' <param name="pluginName">Name of the plugin to change</param>
    ''' <param name="mechanism">New demand for the plugin.</param>
    Public Shared Sub SetLoadMechanism(pluginName As String, mechanism As Kernel.GH_LoadingDemand)
      ReadLoadMechanism()

      ' Each non-None demand follows the same steps. If the plugin already has that demand,
      ' nothing happens. If it has a different demand, the old entry is removed and the new one is
      ' added. In every case that changes the list, it is written back and LoadMechanismChanged is
      ' raised. Demand values not listed in these cases are ignored silently.
      Select Case mechanism
        Case Kernel.GH_LoadingDemand.None
          ' None is stored by removing the entry, since GetLoadMechanism reports None for any
          ' plugin that is not in the list.
          If (m_loadMechanism.ContainsKey(pluginName)) Then
            m_loadMechanism.Remove(pluginName)
            WriteLoadMechanism()
            RaiseEvent LoadMechanismChanged(pluginName)
          End If

        Case Kernel.GH_LoadingDemand.Default
          If (m_loadMechanism.ContainsKey(pluginName)) Then 'It's already in the list
            If (m_loadMechanism(pluginName) = Kernel.GH_LoadingDemand.Default) Then
              Return 'Nothing to change
            Else
              ' SortedList.Add throws on an existing key, so the old entry must be removed before
              ' the new demand is added below.
              m_loadMechanism.Remove(pluginName)
            End If
          End If

          ' Reached only when the plugin had no entry or its old entry was just removed, so Add
          ' cannot hit a duplicate key here.
          m_loadMechanism.Add(pluginName, mechanism)
          WriteLoadMechanism()
          RaiseEvent LoadMechanismChanged(pluginName)

        Case Kernel.GH_LoadingDemand.ForceDirect
          If (m_loadMechanism.ContainsKey(pluginName)) Then 'It's already in the list
            If (m_loadMechanism(pluginName) = Kernel.GH_LoadingDemand.ForceDirect) Then
              Return 'Nothing to change
            Else
              m_loadMechanism.Remove(pluginName)
            End If
          End If

          m_loadMechanism.Add(pluginName, mechanism)
          WriteLoadMechanism()
          RaiseEvent LoadMechanismChanged(pluginName)

        Case Kernel.GH_LoadingDemand.ForceCOFF
          If (m_loadMechanism.ContainsKey(pluginName)) Then 'It's already in the list
            If (m_loadMechanism(pluginName) = Kernel.GH_LoadingDemand.ForceCOFF) Then
              Return 'Nothing to change
            Else
              m_loadMechanism.Remove(pluginName)
            End If
          End If

          m_loadMechanism.Add(pluginName, mechanism)
          WriteLoadMechanism()
          RaiseEvent LoadMechanismChanged(pluginName)

      End Select
    End Sub

    Private Shared Sub ReadLoadMechanism()
      ' The list is built from Instances.Settings only on first use. Later calls reuse the cached
      ' list, so changes made to "Load:Mechanism" outside this class are not seen again.
      If (m_loadMechanism Is Nothing) Then
        m_loadMechanism = New SortedList(Of String, Kernel.GH_LoadingDemand)
        Dim input As String = Instances.Settings.GetValue("Load:Mechanism", String.Empty)

        If (Not String.IsNullOrWhiteSpace(input)) Then
          Dim chunks As String() = input.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
          If (chunks Is Nothing) Then Return
          ' Input made only of separators, e.g. "||", gives no chunks. The cache then stays empty
          ' but non-null, so the stored value is not read again.
          If (0 = chunks.Length) Then Return

          For Each chunk In chunks
            ' Plugin names must not contain ':' or '|'. A chunk that does not split into exactly
            ' two non-empty parts is dropped below. Because empty entries are removed, "A::1"
            ' still reads as name "A" and value "1".
            Dim pairs As String() = chunk.Split(New Char() {":"c}, StringSplitOptions.RemoveEmptyEntries)
            If (pairs.Length <> 2) Then Continue For

            ' A non-numeric value, or a name that appears twice in the stored string, throws here.
            ' That one chunk is skipped and the remaining chunks are still read.
            Try
              Dim key As String = pairs(0)
              ' Integer.Parse does not check the enum, so any integer is accepted and cast to
              ' GH_LoadingDemand as it is.
              Dim value As Kernel.GH_LoadingDemand = CType(Integer.Parse(pairs(1)), Kernel.GH_LoadingDemand)
              m_loadMechanism.Add(key, value)
            Catch ex As Exception
              'Failed
              Tracing.Assert(New Guid("{25004279-AAF8-4567-899D-3EAFC9A2D174}"), "GHA Loading Mechanism settings deserialization failed")
            End Try
          Next
        End If

      End If
    End Sub

    Private Shared Sub WriteLoadMechanism()
      If (m_loadMechanism Is Nothing) Then
        'Soft error
        Return
      ElseIf (m_loadMechanism.Count = 0) Then
        'Flush value
        Instances.Settings.DeleteValue("Load:Mechanism")
      Else
        'Set value
        Dim pairs As New List(Of String)
        ' A SortedList enumerates in key order, so the stored string is ordered by plugin name,
        ' not by the order the demands were set.
        For Each kv As KeyValuePair(Of String, Kernel.GH_LoadingDemand) In m_loadMechanism
          ' None entries are never written. A plugin left at None reads back as having no entry,
          ' which GetLoadMechanism also reports as None.
          If (kv.Value = Kernel.GH_LoadingDemand.None) Then Continue For
          ' Each entry becomes "name:number", with the demand written as its integer value.
          ' Entries are joined with '|', e.g. "A:1|B:2". ReadLoadMechanism parses this exact
          ' format back.
          pairs.Add(String.Format("{0}:{1}", kv.Key, Convert.ToInt32(kv.Value)))
        Next
        Instances.Settings.SetValue("Load:Mechanism", String.Join("|", pairs))
      End If
    End Sub

#End Region

#End Region

  End Class

End Namespace
