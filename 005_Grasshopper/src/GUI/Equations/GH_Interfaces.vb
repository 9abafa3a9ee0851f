Option Strict On

Imports System.ComponentModel
Imports System.Runtime.InteropServices

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Undo

Imports GH_IO.Serialization

#Region "GUI"
Namespace Grasshopper.GUI.Equations
  Public Interface IGH_EquationFragment
    Property Pivot As PointF
    ReadOnly Property Size As SizeF
    ReadOnly Property Bounds As RectangleF
    ReadOnly Property Icon As Bitmap
    ReadOnly Property Name As String
    ReadOnly Property Description As String

    Function Layout(ByVal font As Font) As Boolean
    Function Position(ByVal location As PointF) As Boolean
    Function ToExpression() As String
    Sub Render(ByVal graphics As Graphics, ByVal font As Font, ByVal colour As Color)
  End Interface 'IGH_EquationFragment
End Namespace

Namespace Grasshopper.GUI.Gradient
  Public Enum GH_GripSide
    Both = 0
    Left = 1
    Right = 2
  End Enum 'GH_GripSide
  Public Enum GH_GripType
    Continuous = 0
    Discontinuous = 1
  End Enum 'GH_GripType
End Namespace

Namespace Grasshopper.GUI.HTML
  Public Enum GH_HtmlFormatterPalette
    Black = 0
    Gray = 1
    White = 2
    Red = 3
    Green = 4
    Blue = 5
    Yellow = 6
    Cyan = 7
    Magenta = 8
  End Enum 'GH_HtmlFormatterPalette
  Public Enum GH_HtmlListType
    None = 0
    Unordered = 1
    Ordered = 2
  End Enum 'GH_HtmlListType
  ''' <summary>
  ''' Each value is a single bit, so properties combine. For example, Strong Or Emphasis = 3, and
  ''' None (0) means plain text.
  ''' </summary>
  <Flags()> Public Enum GH_HtmlTextProperties
    None = 0
    Strong = 1
    Emphasis = 2
    SuperScript = 4
    SubScript = 8
    Code = 16
  End Enum 'GH_HtmlTextProperties
End Namespace

Namespace Grasshopper.GUI.IconEditor
  Public Interface IGH_IconObject
    Inherits GH_IO.GH_ISerializable

    Function Contains(ByVal pt As PointF) As Boolean
    Sub Resize(ByVal newSize As Size)
    Function Grips() As List(Of IGH_IconObjectGrip)
    Sub RenderObject(ByVal G As Graphics)
  End Interface 'IGH_IconObject
  Public Interface IGH_IconObjectGrip
    ''' <summary>
    ''' Owner is read-only, so a grip stays bound to the icon object that created it.
    ''' </summary>
    ReadOnly Property Owner As IGH_IconObject
    Property Tag As Object
    ReadOnly Property Index As Integer
    Property Position As PointF
    Property Selected As Boolean
    Sub RenderGrip(ByVal G As Graphics)
  End Interface 'IGH_IconObjectGrip
End Namespace

Namespace Grasshopper.GUI.MRU
  Public Enum GH_FileResolveState
    Unresolved = 0
    Invalid = 1
    Valid = 2
  End Enum 'GH_FileResolveState
End Namespace

Namespace Grasshopper.GUI.RemotePanel
  Public Interface IRcpItem
    Property Bounds As Rectangle
    Sub OnDelete()
    Sub Render(ByVal graphics As Graphics)
    Function MouseDoubleClick(ByVal e As System.Windows.Forms.MouseEventArgs) As Canvas.GH_ObjectResponse
    Function MouseClick(ByVal e As System.Windows.Forms.MouseEventArgs) As Canvas.GH_ObjectResponse
    Function MouseDown(ByVal e As System.Windows.Forms.MouseEventArgs) As Canvas.GH_ObjectResponse
    Function MouseMove(ByVal e As System.Windows.Forms.MouseEventArgs) As Canvas.GH_ObjectResponse
    Function MouseUp(ByVal e As System.Windows.Forms.MouseEventArgs) As Canvas.GH_ObjectResponse
  End Interface 'IRcpItem
  Public Enum RcpLayoutKind
    None = 0
    Generic = 1
    ItemAdded = 2
    ItemRemoved = 3
    ItemMoved = 4
    ItemChanged = 5

    GroupAdded = 6
    GroupRemoved = 7
    GroupMoved = 8
  End Enum 'RcpLayoutKind
End Namespace

Namespace Grasshopper.GUI.Ribbon
  ''' <summary>
  ''' Defines the event-handled result of a mouse event.
  ''' </summary>
  Public Enum GH_RibbonMouseEvent
    ''' <summary>
    ''' Unset is 0, so a result that was never assigned reads as Unset and not as Ignored.
    ''' </summary>
    Unset = 0
    Ignored = 1
    Handled = 2
    Handled_Redraw = 3
  End Enum 'GH_RibbonMouseEvent

  ''' <summary>
  ''' Defines how a tab should be displayed.
  ''' </summary>
  Public Enum GH_TabDisplay
    None = 0
    FullName = 1
    ShortName = 2
    Symbol = 3
    Icon = 4
  End Enum 'GH_TabDisplay

  Public Interface IGH_RibbonInteractiveObject
#Region "Interface "
    ''' <summary>
    ''' Is fired whenever a mouse-down action was detected and the Mouse is located over the Object's BoundingBox.
    ''' </summary>
    ''' <param name="e">Event values.</param>
    ''' <param name="sender">Ribbon instance that triggered this callback.</param>
    ''' <returns>Result instructions for the Ribbon management framework.</returns>
    Function MouseDown(ByVal sender As GH_Ribbon, ByVal e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent

    ''' <summary>
    ''' Is fired whenever the Mouse is moving over the Object's BoundingBox.
    ''' </summary>
    ''' <param name="e">Event values.</param>
    ''' <param name="sender">Ribbon instance that triggered this callback.</param>
    ''' <returns>Result instructions for the Ribbon management framework.</returns>
    Function MouseMove(ByVal sender As GH_Ribbon, ByVal e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent

    ''' <summary>
    ''' Is fired whenever a mouse-up action was detected and the Mouse is located over the Object's BoundingBox.
    ''' </summary>
    ''' <param name="e">Event values.</param>
    ''' <param name="sender">Ribbon instance that triggered this callback.</param>
    ''' <returns>Result instructions for the Ribbon management framework.</returns>
    Function MouseUp(ByVal sender As GH_Ribbon, ByVal e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent

    ''' <summary>
    ''' Is fired whenever a mouse-click action was detected and the Mouse is located over the Object's BoundingBox.
    ''' </summary>
    ''' <param name="e">Event values.</param>
    ''' <param name="sender">Ribbon instance that triggered this callback.</param>
    ''' <returns>Result instructions for the Ribbon management framework.</returns>
    Function MouseClick(ByVal sender As GH_Ribbon, ByVal e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent

    ''' <summary>
    ''' Is fired whenever a mouse-double-click action was detected and the Mouse is located over the Object's BoundingBox.
    ''' </summary>
    ''' <param name="e">Event values.</param>
    ''' <param name="sender">Ribbon instance that triggered this callback.</param>
    ''' <returns>Result instructions for the Ribbon management framework.</returns>
    Function MouseDoubleClick(ByVal sender As GH_Ribbon, ByVal e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent

    ''' <summary>
    ''' Is called when the Tooltip is shown on Screen and wants to display some meaningful content.
    ''' </summary>
    ''' <param name="e">Event values.</param>
    Sub DisplayTooltip(ByVal e As GH_TooltipDisplayEventArgs)
#End Region 'Interface
  End Interface 'IGH_RibbonInteractiveObject
End Namespace

Namespace Grasshopper.GUI.Script
  Public Enum GH_ScriptLanguage
    None = 0
    VB = 1
    CS = 2
  End Enum 'GH_ScriptLanguage

  ''' <summary>
  ''' Friend, so only code inside this assembly can implement or call this editor contract.
  ''' </summary>
  Friend Interface IGH_ScriptEditor
#Region "Public properties"
    ''' <summary>
    ''' Gets or sets the Font used to edit code.
    ''' </summary>
    Property EditorFont As Font
    Property Visible As Boolean
#End Region 'Public properties
#Region "Events"
    ''' <summary>
    ''' Triggers whenever the editor needs to flag a continuous edit. 
    ''' </summary>
    Event TextChanged As Action
    Event SourceCodeChanged As Action
    Event EditorClosed As Action
#End Region 'Events
#Region "Public methods"
    ''' <summary>
    ''' Initialize receives the host editor, the script language and the owning document object.
    ''' </summary>
    Sub Initialize(ByVal editor As GH_ScriptEditor, ByVal language As GH_ScriptLanguage, ByVal owner As Kernel.IGH_DocumentObject)
    ''' <summary>
    ''' Makes sure that there is a default set of assembly references and namespace imports available.
    ''' </summary>
    ''' <param name="customReferences">Collection of input references.</param>
    Sub RegisterAssemblies(Optional ByVal customReferences As List(Of GH_CustomReference) = Nothing)
    ''' <summary>
    ''' Retrieves the code that is currently in the editor.
    ''' </summary>
    Function GetSourceCodeAsync() As Task(Of GH_CodeBlocks)
    ''' <summary>
    ''' Instructs the editor to replace its contents with the given code.
    ''' </summary>
    ''' <param name="code">Code to load into the editor.</param>
    Sub SetSourceCode(ByVal code As GH_CodeBlocks)
    ''' <summary>
    ''' Appends the given lines; this differs from SetSourceCode, which replaces the contents.
    ''' </summary>
    Sub AppendSourceCode(ByVal code As List(Of String))
    ''' <summary>
    ''' Allows to add arbitrary items into the editor.
    ''' </summary>
    ''' <param name="button"></param>
    Sub AddButton(ByVal button As GH_ScriptEditorButton)
    ''' <summary>
    ''' CurrentPosition is read-only, so it changes only through SetCurrentPosition.
    ''' </summary>
    ReadOnly Property CurrentPosition As Point
    Sub SetCurrentPosition(ByVal position As Point)
    Sub CenterFormOnCursor(ByVal limitToScreen As Boolean)
    Sub Show(ByVal owner As Object)
    Sub FocusOnSource()
    ''' <summary>
    ''' Closes the editor.
    ''' </summary>
    Sub Close()
#End Region 'Public methods
  End Interface 'IGH_ScriptEditor
End Namespace

Namespace Grasshopper.GUI.Stacks
  ''' <summary>
  ''' No member has the value 0, so an unassigned variable of this type matches neither linear nor
  ''' cubic.
  ''' </summary>
  Public Enum GH_Interpolation
    linear = 1
    cubic = 2
  End Enum 'GH_Interpolation
End Namespace

Namespace Grasshopper.GUI.StringDisplay
  Public Interface IGH_ListItem
    Function ComputeSize(ByVal layoutWidth As Integer) As Size
    Property BoundingBox As Rectangle
    Sub RenderItem(ByVal G As Graphics, ByVal destination As Rectangle)
  End Interface 'IGH_ListItem
End Namespace

Namespace Grasshopper.GUI.Theme
  Public Enum GH_BackgroundStyle As Byte
    Solid = 0
    Hatch = 1
    ''' <summary>
    ''' Gradient styles start at 10, leaving 2 to 9 unassigned. The Byte base type limits values to
    ''' 0 to 255.
    ''' </summary>
    GradientLeftRight = 10
    GradientTopBottom = 11
  End Enum 'GH_BackgroundStyle
End Namespace

Namespace Grasshopper.GUI.Widgets
  Public Enum GH_MarkovWidgetDock
    TopLeft = 0
    BottomLeft = 1
    TopRight = 2
    BottomRight = 3
  End Enum 'GH_MarkovWidgetDock

  Public Interface IGH_Widget
    Inherits IGH_ResponsiveObject, IGH_TooltipAwareObject

#Region " Widget properties"
    ''' <summary>
    ''' Owner is writable, so a widget can be attached to a different canvas after construction.
    ''' </summary>
    Property Owner() As GH_Canvas
    ''' <summary>Visibility state of this widget.</summary>
    Property Visible() As Boolean

    ''' <summary>Display name of this widget.</summary>
    ReadOnly Property Name As String

    ''' <summary>Short description of what this widget does.</summary>
    ReadOnly Property Description() As String

    ''' <summary>Text to be displayed when the mouse hovers over this widget.</summary>
    ReadOnly Property TooltipText As String

    ReadOnly Property Icon_24x24() As Bitmap
#End Region 'Widget properties

    Sub Render(ByVal Canvas As GH_Canvas)

    ''' <summary>
    ''' Contains receives the same point in two spaces, control pixels and canvas units, so a widget
    ''' can hit-test in whichever space it draws in.
    ''' </summary>
    Function Contains(ByVal pt_control As Point, ByVal pt_canvas As PointF) As Boolean

#Region " Methods required for MenuWidget"
    Sub AppendToMenu(ByVal menu As ToolStripDropDownMenu)
#End Region 'Methods required for MenuWidget

  End Interface 'IGH_Widget
End Namespace
#End Region 'GUI

#Region "Kernel"
Namespace Grasshopper.Kernel

#Region " Enumerations "
  Public Enum GH_Arrange
    MoveToFront = 0
    MoveForwards = 1
    MoveToBack = 2
    MoveBackwards = 3
  End Enum 'GH_Arrange

  Public Enum GH_AutoSaveTrigger
    undefined = 0
    doc_unload = 1
    object_added = 2
    object_removed = 3
    wire_event = 4
    data_matching_event = 5
    data_modification_event = 6
    object_generic = 7
  End Enum 'GH_AutoSaveTrigger

  <Flags()> Public Enum GH_BitmapChannel
    A = 1
    R = 2
    G = 4
    B = 8
    ''' <summary>
    ''' R (2) Or G (4) Or B (8) = 14. ARGB adds A (1) to give 15.
    ''' </summary>
    RGB = 14
    ARGB = 15
  End Enum 'GH_BitmapChannel

  Public Enum GH_ClipboardType
    System = 0
    Local = 1
    ''' <summary>
    ''' Global is a reserved word in Visual Basic, so the member name must be bracketed wherever it
    ''' is written.
    ''' </summary>
    [Global] = 2
  End Enum 'GH_ClipboardType

  Public Enum GH_ComponentPaletteStyle
    Alphabetical = 0
    TabPanel = 1
    Hue = 2
  End Enum 'GH_ComponentPaletteStyle

  ''' <summary>
  ''' This enum is stored in a Byte, so values must stay within 0 to 255.
  ''' </summary>
  Public Enum GH_Conversion As Byte
    Primary = 0
    Secondary = 1
    Both = 2
  End Enum 'GH_Conversion

  ''' <summary>
  ''' This enum is stored in a Byte, so values must stay within 0 to 255.
  ''' </summary>
  Public Enum GH_DataComparison As Byte
    ShortestList = 0
    LongestList = 1
    CrossReference = 2
  End Enum 'GH_DataComparison

  Public Enum GH_DataMapping
    None = 0
    Flatten = 1
    Graft = 2
  End Enum 'GH_DataMapping

  Public Enum GH_DocumentContext
    Unknown = 0
    None = 1
    Open = 2
    Close = 3
    Loaded = 4
    Unloaded = 5
    Lock = 6
    Unlock = 7
    Sticky = 8
    SwitchToSingleDocumentMode = 9
    UnloadServer = 10
  End Enum 'GH_DocumentContext

  Public Enum GH_DocumentRank
    ''' <summary>
    ''' Unset is 0, so a rank that was never assigned is neither TopLevel nor Subsidiary.
    ''' </summary>
    Unset = 0
    TopLevel = 1
    Subsidiary = 2
  End Enum 'GH_DocumentRank

  Public Enum GH_DocumentSettings
    Preview = 0
    Properties = 1
  End Enum 'GH_DocumentSettings

  <Flags()> Public Enum GH_Exposure
    ''' <summary>
    ''' -1 has every bit set, so a bitwise test such as (value And primary) &lt;&gt; 0 is also true
    ''' for hidden. Check for hidden by equality before testing any other tier.
    ''' </summary>
    [hidden] = -1
    ''' <summary>
    ''' The tiers are single bits starting at 2, so several can be combined in one value. Bit 1 is
    ''' not assigned.
    ''' </summary>
    primary = 2
    secondary = 4
    tertiary = 8
    quarternary = 16
    quinary = 32
    senary = 64
    septenary = 128
    octonary = 256
    ''' <summary>
    ''' last is an alias of octonary (256). ToString and Enum parsing can report either name for
    ''' that value.
    ''' </summary>
    last = 256
    ''' <summary>
    ''' Shares 65536 with obscure, so both names mean the same flag. It is kept so older code still
    ''' compiles, and it is hidden from member lists.
    ''' </summary>
    <Obsolete("Dropdown is an obsolete flag. You need to use the Obscure flag instead"), EditorBrowsable(EditorBrowsableState.Never)> dropdown = 65536
    obscure = 65536
  End Enum 'GH_Exposure

  Public Enum GH_ExternalFileType
    Unknown = 0
    Assembly = 1
    UserObject = 2
    Cluster = 3
  End Enum 'GH_ExternalFileType

  <Flags()> Public Enum GH_FileWatcherEvents
    None = 0
    Changed = 1
    Renamed = 2
    Created = 4
    Deleted = 8
    ''' <summary>
    ''' Changed+Renamed+Created+Deleted = 1+2+4+8 = 15.
    ''' </summary>
    All = 15
  End Enum 'GH_FileWatcherEvents

  Public Enum GH_Filter
    DontCare = 0
    Include = 1
    Exclude = 2
  End Enum 'GH_Filter

  Public Enum GH_GetterResult
    accept = 0
    success = 1
    cancel = 2
  End Enum 'GH_GetterResult

  Public Enum GH_GuidConflictSolution
    Unset = 0
    Replace = 1
    ReplaceAll = 2
    Skip = 3
    SkipAll = 4
  End Enum 'GH_GuidConflictSolution

  Public Enum GH_IconDisplayMode
    application = 0
    icon = 1
    name = 2
  End Enum 'GH_IconDisplayMode

  Public Enum GH_LibraryLicense
    unset = 0
    expired = 1
    alpha = 2
    beta = 3
    free = 4
    opensource = 5
    trial = 6
    commercial = 7
    educational = 8
    developer = 9
    reseller = 10
    other = 11
    wip = 12
  End Enum 'GH_LibraryLicense

  Public Enum GH_LineParserAction
    Include = 0
    Ignore = 1
    Abort = 2
  End Enum 'GH_LineParserAction

  ''' <summary>
  ''' Default is 0, so an uninitialised field reads as Default rather than None (-1). Default is a
  ''' reserved word, so its name is bracketed.
  ''' </summary>
  Public Enum GH_LoadingDemand
    None = -1
    [Default] = 0
    ''' <summary>
    ''' ForceCOFF and ForceDirect use the same numbers as COFF (1) and Direct (2) in
    ''' GH_LoadingMechanism.
    ''' </summary>
    ForceCOFF = 1
    ForceDirect = 2
  End Enum 'GH_LoadingDemand

#Region "migration"
  Public Enum GH_LoadingInstruction
    Proceed = 0
    Abort = 1
  End Enum 'GH_LoadingInstruction
#End Region 'migration

  ''' <summary>
  ''' No member has the value 0. An uninitialised variable of this type is neither Unknown (-1) nor
  ''' a named mechanism.
  ''' </summary>
  Public Enum GH_LoadingMechanism
    Unknown = -1
    COFF = 1
    Direct = 2
  End Enum 'GH_LoadingMechanism

  ''' <summary>
  ''' This enum is stored in a Byte, so the highest further single flag is 128 and no combination
  ''' can exceed 255.
  ''' </summary>
  <Flags()> Public Enum GH_MatchLevel As Byte
    None = 0
    Exact = 1
    Start = 2
    WordExact = 4
    WordStart = 8
    Contains = 16
    Fuzzy = 32
    ''' <summary>
    ''' AllClean = Exact+Start+WordExact+WordStart+Contains = 1+2+4+8+16 = 31, which leaves out
    ''' Fuzzy. All = 63 adds Fuzzy (32).
    ''' </summary>
    AllClean = 31
    All = 63
  End Enum 'GH_MatchLevel

  ''' <summary>
  ''' Four members share 100 and two share 10, so a weight value does not map back to one name.
  ''' Compare weights as numbers, not by name.
  ''' </summary>
  Public Enum GH_MatchWeight
    Exact = 100
    Start = 100
    WordExact = 100
    WordStart = 100
    Contains = 10
    Fuzzy = 10
  End Enum 'GH_MatchWeight

  Public Enum GH_ObjectEventType
    Unset = 0
    NickName = 1
    NickNameAccepted = 2
    Icon = 3
    IconDisplayMode = 4
    Layout = 5
    Sources = 6
    Selected = 7
    Enabled = 8
    Preview = 9
    PersistentData = 10
    DataMatching = 11
    DataMapping = 12
    Options = 13
    CloseChain = 14
    ''' <summary>
    ''' Integer.MaxValue keeps Custom clear of any numbered event type added after Options.
    ''' </summary>
    Custom = 2147483647
  End Enum 'GH_ObjectEventType

  ''' <summary>
  ''' Values 2, 4 and 8 are unassigned. doc_object is 1, and parameter starts at 16.
  ''' </summary>
  <Flags()> Public Enum GH_ObjectSpecies As UInteger
    none = 0UI
    doc_object = 1UI
    parameter = 16UI
    component = 32UI
    group = 64UI
    wire = 128UI
    grip_in = 256UI
    grip_out = 512UI
    ''' <summary>
    ''' grip_in (256) Or grip_out (512) = 768, so a bitwise test against grip matches either side.
    ''' </summary>
    grip = 768UI
    balloon = 1024UI
    ''' <summary>
    ''' All 32 bits are set (UInteger.MaxValue), so any matches every species, including
    ''' combinations not named here.
    ''' </summary>
    any = 4294967295UI
  End Enum 'GH_ObjectSpecies

  Public Enum GH_ObjectType
    None = 0
    CompiledObject = 1
    UserObject = 2
  End Enum 'GH_ObjectType

#Region "parameter"
  Public Enum GH_ParamAccess
    item = 0
    list = 1
    tree = 2
  End Enum 'GH_ParamAccess

  Public Enum GH_ParamData
    unknown = 0
    [void] = 1
    [local] = 2
    remote = 3
  End Enum 'GH_ParamData

  <Flags()> Public Enum GH_ParamHashFields
    None = 0
    Input = 1
    Output = 2
    ''' <summary>
    ''' Input (1) Or Output (2) = 3.
    ''' </summary>
    InputAndOutput = 3
    InstanceId = 4
    NickName = 8
    Access = 16
    TypeId = 32
    PersistentData = 64
    Expression = 128
    TypeHint = 256
    Sources = 65536
    Recipients = 131072
    ''' <summary>
    ''' Sources (65536) Or Recipients (131072) = 196608.
    ''' </summary>
    SourcesAndRecipients = 196608
    SerialData = 16777216
    ''' <summary>
    ''' All is the sum of every single bit above it: 1+2+4+...+256 = 511, plus 65536 + 131072 +
    ''' 16777216, giving 16974335. A new field needs its bit added here too, or All will not include
    ''' it.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)> All = 16974335
  End Enum 'GH_ParamHashFields

  Public Enum GH_ParamKind
    unknown = 0
    floating = 1
    input = 2
    output = 3
  End Enum 'GH_ParamKind

  Public Enum GH_ParamWireDisplay
    [default] = 0
    faint = 1
    hidden = 2
  End Enum 'GH_ParamWireDisplay

  Public Enum GH_ParameterSide
    Input = 0
    Output = 1
  End Enum 'GH_ParameterSide
#End Region 'parameter

  Public Enum GH_PickBox
    Window = 0
    Crossing = 1
  End Enum 'GH_PickBox

  Public Enum GH_PluginFolderType
    Core = 0
    [Default] = 1
    RhiFolder = 2
    UserFolder = 3
  End Enum 'GH_PluginFolderType

  Public Enum GH_PreviewFilter
    None = 0
    Selected = 1
  End Enum 'GH_PreviewFilter

  Public Enum GH_PreviewMesh
    None = 0
    LowQuality = 1
    HighQuality = 2
    Document = 3
    Custom = 4
  End Enum 'GH_PreviewMesh

  Public Enum GH_PreviewMode
    Disabled = 0
    Wireframe = 1
    Shaded = 2
  End Enum 'GH_PreviewMode

  Public Enum GH_PrincipalState
    CannotBePrincipal = 0
    IsPrincipal = 1
    IsNotPrincipal = 2
  End Enum 'GH_PrincipalState

  Public Enum GH_ProcessStep
    PreProcess = 0
    Process = 1
    PostProcess = 2
    Aborted = 3
  End Enum 'GH_ProcessStep

  Public Enum GH_ProfilerMode As Byte
    None = 0
    Processor = 1
    Memory = 2
  End Enum 'GH_ProfilerMode

  <Flags()> Public Enum GH_RelevantObjectFilter
    None = 0
    Groups = 1
    InputGrips = 2
    OutputGrips = 4
    ''' <summary>
    ''' InputGrips (2) Or OutputGrips (4) = 6.
    ''' </summary>
    Grips = 6
    Attributes = 8
    Wires = 1024
    ''' <summary>
    ''' Integer.MaxValue sets every bit except the sign bit, so All covers every flag defined here.
    ''' </summary>
    All = 2147483647
  End Enum 'GH_RelevantObjectFilter

#Region "Remote id's"
  ''' <summary>
  ''' Defines the kind of changes that can occur to Remote Ids.
  ''' </summary>
  <EditorBrowsable(EditorBrowsableState.Never)>
  <Flags> _
  Public Enum GH_RemoteIdChange
    ''' <summary>
    ''' The specified object was removed or deleted.
    ''' </summary>
    Deleted = -1
    ''' <summary>
    ''' The Attributes (name, layer, color, etc.) of the remote object changed.
    ''' </summary>
    Attributes = 2
    ''' <summary>
    ''' Geometry associated with the remote object changed.
    ''' </summary>
    Geometry = 4
  End Enum 'GH_RemoteIdChange
#End Region 'Remote id's

  ''' <summary>
  ''' Flags can be combined, for example SortByTransparency Or SortByDepth = 384. This enum is
  ''' Friend, so only this assembly can use it.
  ''' </summary>
  <Flags()> Friend Enum GH_RenderFlags
    None = 0
    Empty = 1
    Hidden = 2
    Selected = 4
    ViewportDependent = 8
    ViewDependent = 16
    EngineDependent = 32
    SkipTransparent = 64
    SortByTransparency = 128
    SortByDepth = 256
  End Enum 'GH_RenderFlags

  ''' <summary>
  ''' This enum is stored in a Byte, so values range from 0 to 255, and Remark already uses the top
  ''' value.
  ''' </summary>
  Public Enum GH_RuntimeMessageLevel As Byte
    Blank = 0
    ''' <summary>
    ''' Numeric order does not follow severity. Remark (255) compares greater than Error (20) and
    ''' Warning (10), so rank levels by explicit checks rather than by value.
    ''' </summary>
    Remark = 255
    Warning = 10
    ''' <summary>
    ''' Error is a reserved word in Visual Basic, so the member name is bracketed.
    ''' </summary>
    [Error] = 20
  End Enum 'GH_RuntimeMessageLevel

  Public Enum GH_SelectionState
    Changed = 0
    Unchanged = 1
  End Enum 'GH_SelectionState

  Public Enum GH_SelectionTopology
    None = 0
    Convex = 1
    Concave = 2
  End Enum 'GH_SelectionTopology

  Public Enum GH_SettingsType
    ''' <summary>
    ''' _unknown is -1, so an uninitialised value reads as _null (0) and not as _unknown.
    ''' </summary>
    _unknown = -1
    _null = 0
    _boolean = 1
    _byte = 2
    _integer = 3
    _double = 4
    ''' <summary>
    ''' No member has the value 5. _string is 6.
    ''' </summary>
    _string = 6
    _date = 7
    _color = 8
    _point = 9
    _size = 10
    _rectangle = 11
  End Enum 'GH_SettingsType

  Public Enum GH_SolutionMode
    [Default] = 0
    CommandLine = 1
    Silent = 2
  End Enum 'GH_SolutionMode

  ''' <summary>
  ''' This enum is stored in a Byte, so every phase must stay within 0 to 255.
  ''' </summary>
  Public Enum GH_SolutionPhase As Byte
    Blank = 0
    Collecting = 1
    Collected = 2
    Computing = 3
    Computed = 4
    ''' <summary>
    ''' Failed is 10 rather than 5, leaving 5 to 9 unassigned. A range test such as phase &gt;=
    ''' Computed also matches Failed.
    ''' </summary>
    Failed = 10
  End Enum 'GH_SolutionPhase

  Public Enum GH_StateTagLayoutDirection
    Left = 0
    Right = 1
  End Enum 'GH_StateTagLayoutDirection

  Public Enum GH_TimeKind
    ''' <summary>
    ''' Unset is 0, so an unassigned variable reads as Unset.
    ''' </summary>
    Unset = 0
    Mixed = 1
    PureTime = 2
    PureDate = 3
    DateAndTime = 4
  End Enum 'GH_TimeKind

#Region " Undo extensions "
  Public Enum GH_UndoOperation
    ClearUndoStack = 0
    ClearRedoStack = 1
    RecordAdded = 2
    RecordRemoved = 3
    Undo = 4
    Redo = 5
  End Enum 'GH_UndoOperation
#End Region 'Undo extensions

  ''' <summary>
  ''' Mirrors GH_ParameterSide value for value: Input is 0 and Output is 1. It is hidden from member
  ''' lists.
  ''' </summary>
  <EditorBrowsable(EditorBrowsableState.Never)> _
  Public Enum GH_VarParamSide
    Input = 0
    Output = 1
  End Enum 'GH_VarParamSide
#End Region 'Enumerations

#Region " Core Interfaces "
  ''' <summary>
  ''' Active objects add data collection, computation and runtime messages on top of
  ''' IGH_DocumentObject.
  ''' </summary>
  Public Interface IGH_ActiveObject
    Inherits IGH_DocumentObject

    Sub ClearData()
    Sub CollectData()
    Sub ComputeData()
    Function SDKCompliancy(ByVal exeVersion As Integer, ByVal exeServiceRelease As Integer) As Boolean
    Function DependsOn(ByVal PotentialSource As IGH_ActiveObject) As Boolean
    Sub RegisterRemoteIDs(ByVal id_list As GH_GuidTable)
    Sub ClearRuntimeMessages()
    Sub AddRuntimeMessage(ByVal Type As GH_RuntimeMessageLevel, ByVal Message As String)
    Function RuntimeMessages(ByVal level As GH_RuntimeMessageLevel) As IList(Of String)
    Property Locked() As Boolean
    Property Phase() As GH_SolutionPhase
    Property MutableNickName() As Boolean
    ReadOnly Property RuntimeMessageLevel() As GH_RuntimeMessageLevel
    ReadOnly Property IsPreviewCapable() As Boolean
    Property PreviewGeometry() As Boolean
  End Interface 'IGH_ActiveObject

#Region " Attributes "
  Public Interface IGH_Attributes
    Inherits GH_IO.GH_ISerializable, IGH_ResponsiveObject, IGH_TooltipAwareObject

    ''' <summary>
    ''' Tests if a point in canvas space is contained within this object.
    ''' </summary>
    ''' <param name="point">Point to check.</param>
    ''' <returns>True if the point lies within this object, False otherwise.</returns>
    ''' <summary>The document object these attributes belong to.</summary>
    ReadOnly Property DocObject() As IGH_DocumentObject
    Function IsPickRegion(ByVal point As PointF) As Boolean
    ''' <summary>
    ''' Overload for box selection. method chooses between Window and Crossing picking for the
    ''' rectangle.
    ''' </summary>
    Function IsPickRegion(ByVal box As RectangleF, ByVal method As GH_PickBox) As Boolean

    ''' <summary>
    ''' Tests if a point in canvas space is contained within this object's menu region.
    ''' </summary>
    ''' <param name="point">Point to check.</param>
    ''' <returns>True if the point lies within this object's menu region, False otherwise.</returns>
    Function IsMenuRegion(ByVal point As PointF) As Boolean

    ''' <summary>
    ''' Use this method to signal that something has changed in the layout of an object.
    ''' </summary>
    Sub ExpireLayout()

    ''' <summary>
    ''' Use this method to recalculate the layout of an object
    ''' </summary>
    Sub PerformLayout()

    ''' <summary>
    ''' Render this object into the current canvas.
    ''' </summary>
    ''' <param name="canvas">Canvas to render on.</param>
    ''' <param name="channel">Layer to render.</param>
    Sub RenderToCanvas(ByVal canvas As GH_Canvas, ByVal channel As GH_CanvasChannel)

    Function InvalidateCanvas(ByVal canvas As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As Boolean

    Sub AppendToAttributeTree(ByVal attributes As List(Of IGH_Attributes))
    ''' <summary>
    ''' Assigns a new instance Guid to the parent object.
    ''' </summary>
    Sub NewInstanceGuid()
    ''' <summary>
    ''' Overload that assigns the given Guid instead of generating a new one.
    ''' </summary>
    Sub NewInstanceGuid(ByVal newID As Guid)

    ReadOnly Property HasInputGrip() As Boolean
    ReadOnly Property HasOutputGrip() As Boolean
    ReadOnly Property InputGrip() As PointF
    ReadOnly Property OutputGrip() As PointF
    Property Pivot() As PointF
    Property ContentBox() As RectangleF
    Property Bounds() As RectangleF
    ReadOnly Property BalloonBox() As Rectangle
    Function IsPickPoint(pt As PointF) As Boolean
    Function IsPickPoint(rec As RectangleF, method As GH_PickBox) As Boolean
    Function IsMenuPoint(pt As PointF) As Boolean
    ''' <summary>Gets whether runtime messages of the owner may show as a balloon.</summary>
    ReadOnly Property AllowMessageBalloon As Boolean
    Function IsTtipPoint(pt As PointF) As Boolean
    Function TooltipSetup(tooltip As IGH_Tooltip, canvas_location As PointF) As Boolean
    ReadOnly Property IsTopLevel As Boolean
    ReadOnly Property GetTopLevel As IGH_Attributes
    Property Parent() As IGH_Attributes
    ReadOnly Property PathName() As String
    ReadOnly Property InstanceGuid() As System.Guid
    Property Selected() As Boolean
    Sub Render(iCanvas As GH_Canvas, iChannel As GH_CanvasChannel)
  End Interface 'IGH_Attributes

  ''' <summary>
  ''' Friend, so gumball display is only reachable from inside this assembly.
  ''' </summary>
  Friend Interface IGH_GumballAwareAttributes
    Inherits IGH_Attributes
    Sub ShowGumballs(ByVal show As Boolean)
    ReadOnly Property GumballCount() As Integer
    Sub HideAllGumballs()
    Sub ShowAllGumballs()
  End Interface 'IGH_GumballAwareAttributes
#End Region 'Attributes

  Public Interface IGH_Author
#Region "Fields"
    ReadOnly Property Name As String
    ReadOnly Property Email As String
    ReadOnly Property Phone As String
    ReadOnly Property Company As String
    ReadOnly Property Address As String
    ReadOnly Property Website As String
    ReadOnly Property Copyright As String
    ReadOnly Property IsEmpty As Boolean
#End Region 'Fields
  End Interface 'IGH_Author

  ''' <summary>
  ''' Friend, so only this assembly can receive the SourceWireConnected callback.
  ''' </summary>
  Friend Interface IGH_AutocompleteAwareParam
    Inherits IGH_Param
    Sub SourceWireConnected(ByVal source As IGH_Param)
  End Interface 'IGH_AutocompleteAwareParam

  Public Interface IGH_BakeAwareData
    ''' <summary>
    ''' The Out attribute marks obj_guid as output only, so C# callers see it as an out parameter
    ''' rather than ref. The Boolean result reports whether baking succeeded.
    ''' </summary>
    Function BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, <Out()> ByRef obj_guid As Guid) As Boolean
  End Interface 'IGH_BakeAwareData

  Public Interface IGH_BakeAwareObject
    Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of Guid))
    ''' <summary>
    ''' Overload that also takes the object attributes to bake with. Ids of baked objects are added
    ''' to obj_ids.
    ''' </summary>
    Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As List(Of Guid))
    ReadOnly Property IsBakeCapable() As Boolean
  End Interface 'IGH_BakeAwareObject

  ''' <summary>
  ''' A component combines active, preview and bake behaviour through the three inherited
  ''' interfaces.
  ''' </summary>
  Public Interface IGH_Component
    Inherits IGH_ActiveObject, IGH_PreviewObject, IGH_BakeAwareObject

    ''' <summary>
    ''' Gets or sets the index of the master parameter.
    ''' </summary>
    Property MasterParameterIndex() As Integer
    ''' <summary>The short text shown under the component, or Nothing.</summary>
    Property Message() As String
    ReadOnly Property Params() As GH_ComponentParamServer
    ReadOnly Property InConstructor() As Boolean
    Property DataComparison() As GH_DataComparison

    ''' <summary>
    ''' Gets whether the current index identifies a valid master parameter.
    ''' </summary>
    ReadOnly Property IsValidMasterParameterIndex() As Boolean

  End Interface 'IGH_Component

#Region " Component Interfaces "
  ''' <summary>
  ''' Provides contextual data to a component when it is created by 
  ''' right-clicking on a wire.
  ''' </summary>
  Public Interface IGH_ContextualComponent
    ReadOnly Property Archive() As GH_Archive
  End Interface 'IGH_ContextualComponent

  ''' <summary>
  ''' Provides a mechanism for adding contextual data to a parameter when it is created by 
  ''' right-clicking on a wire.
  ''' </summary>
  Public Interface IGH_ContextualParameter
    ''' <summary>
    ''' Gets the message prompt for getting the parameter input.
    ''' </summary>
    ReadOnly Property Prompt() As String

    ''' <summary>
    ''' Gets the minimum number of objects to request.
    ''' </summary>
    ReadOnly Property AtLeast() As Integer

    ''' <summary>
    ''' Gets the maximum number of objects to request.
    ''' </summary>
    ReadOnly Property AtMost() As Integer

    ReadOnly Property Immediate() As Boolean

    ''' <summary>
    ''' Gets the data that was acquired from the context.
    ''' </summary>
    ReadOnly Property ContextualData() As IEnumerable(Of Object)

    ''' <summary>
    ''' Populates the parameter with the given data collection.
    ''' </summary>
    Sub AssignContextualData(ByVal data As System.Collections.IEnumerable)

    ''' <summary>
    ''' If no contextual data was provided, this method is called and it can provide
    ''' a default data set to use.
    ''' </summary>
    ''' <param name="context">The parameter context describes under which circumstances the parameter is being created.</param>
    Function AutoAssignContextualData(ByVal context As GH_ParameterContext) As Boolean

  End Interface 'IGH_ContextualParameter

  ''' <summary>
  ''' Extends IGH_ContextualParameter with a single clean-up step.
  ''' </summary>
  Public Interface IGH_ContextualParameter2
    Inherits IGH_ContextualParameter

    ''' <summary>
    ''' Allows for clean-up before contextual data is assigned to the parameter.
    ''' </summary>
    Sub ClearContextualData()

  End Interface 'IGH_ContextualParameter2

#Region "Custom preview"
  ''' <summary>
  ''' Friend, so custom preview rendering is only driven from inside this assembly.
  ''' </summary>
  Friend Interface IGH_CustomPreviewObject
    ReadOnly Property IsRenderPreviewCapable As Boolean
    Function GetRenderFlags(ByVal context As GH_RenderContext) As GH_RenderFlags
    Function GetRenderHash() As Integer
    Sub Render(ByVal pipeline As GH_RenderPipeline)
    ReadOnly Property DisplayItems As IEnumerable(Of Components.GH_CustomPreviewItem)
    Property IncludeInRender() As Boolean
    Sub AppendCustomGeometry(args As GH_RenderArgs)
  End Interface 'IGH_CustomPreviewObject
#End Region 'Custom preview
#End Region 'Component Interfaces

  Public Interface IGH_DebugDescription
    Sub AppendToDebugLog(ByVal writer As GH_DebugDescriptionWriter)
  End Interface 'IGH_DebugDescription

  Public Interface IGH_DocumentObject
    Inherits IGH_InstanceDescription

#Region " Public Methods "
    ''' <summary>
    ''' Marks a Solution as not current.
    ''' </summary>
    ''' <param name="recompute"></param>
    Sub OnSolutionExpired(ByVal recompute As Boolean)

    ''' <summary>
    ''' Marks the object's owner document's solution as not current.
    ''' </summary>
    ''' <param name="recompute">If true, the framework will try to schedule a new solution.</param>
    Sub ExpireSolution(ByVal recompute As Boolean)

    Sub OnDisplayExpired(ByVal redraw As Boolean)

    Sub OnPreviewExpired(ByVal redraw As Boolean)

    ''' <summary>
    ''' Expires all preview information.
    ''' </summary>
    ''' <param name="redraw">When true, triggers a regeneration of the preview layer.</param>
    Sub ExpirePreview(ByVal redraw As Boolean)

    ''' <summary>
    ''' Triggers an object changed event of the given type.
    ''' </summary>
    Sub OnObjectChanged(ByVal eventType As GH_ObjectEventType)

    ''' <summary>
    ''' Triggers an object changed event with a custom event name.
    ''' </summary>
    Sub OnObjectChanged(ByVal customEvent As String)

    ''' <summary>
    ''' These overloads pass an extra tag object along with the event type or custom event name.
    ''' </summary>
    Sub OnObjectChanged(ByVal eventType As GH_ObjectEventType, ByVal tag As Object)
    Sub OnObjectChanged(ByVal customEvent As String, ByVal tag As Object)
    Sub OnObjectChanged(ByVal e As GH_ObjectChangedEventArgs)

    Sub OnAttributesChanged()

    ''' <summary>
    ''' Gets the owner document of this IGH_DocumentObject.
    ''' </summary>
    Function OnPingDocument() As GH_Document

    Sub TriggerAutoSave()
    Sub TriggerAutoSave(ByVal trigger As GH_AutoSaveTrigger)
    ''' <summary>
    ''' Overloads accept a trigger kind, an object id, or both, to describe what caused the
    ''' autosave.
    ''' </summary>
    Sub TriggerAutoSave(ByVal id As Guid)
    Sub TriggerAutoSave(ByVal trigger As GH_AutoSaveTrigger, ByVal id As Guid)
    ''' <summary>
    ''' Records an undo event with the given name.
    ''' </summary>
    ''' <param name="undoName">Name of the undo record.</param>
    ''' <returns>ID of the undo record.</returns>
    Function RecordUndoEvent(ByVal undoName As String) As Guid
    ''' <summary>
    ''' Variant that stores an undo action with the named record. Like the overload above, it
    ''' returns the record id.
    ''' </summary>
    Function RecordUndoEvent(ByVal undoName As String, ByVal action As IGH_UndoAction) As Guid
    ''' <summary>
    ''' Records a prepared GH_UndoRecord. As a Sub, it returns no id.
    ''' </summary>
    Sub RecordUndoEvent(ByVal record As GH_UndoRecord)
#End Region 'Public Methods

    ''' <summary>
    ''' Adds an object to the document.
    ''' </summary>
    ''' <param name="document">Document that the object is being added to.</param>
    Sub AddedToDocument(ByVal document As GH_Document)

    ''' <summary>
    ''' Removes an object from the document.
    ''' </summary>
    ''' <param name="document">Document that the object is being removed from.</param>
    Sub RemovedFromDocument(ByVal document As GH_Document)

    ''' <summary>
    ''' Moves an object between two documents.
    ''' </summary>
    ''' <param name="oldDocument">Document that the object is being moved from.</param>
    ''' <param name="newDocument">Document that the object is being moved to.</param>
    Sub MovedBetweenDocuments(ByVal oldDocument As GH_Document, ByVal newDocument As GH_Document)

    ''' <summary>
    ''' This method is called whenever the document context changes.
    ''' </summary>
    ''' <param name="document">Document that owns the object.</param>
    ''' <param name="context">Document context.</param>
    Sub DocumentContextChanged(ByVal document As GH_Document, ByVal context As GH_DocumentContext)

    ''' <summary>
    ''' Adds the items of this object to a menu.
    ''' </summary>
    ''' <param name="menu">Top-level strip with options.</param>
    Function AppendMenuItems(ByVal menu As ToolStripDropDown) As Boolean

    ''' <summary>
    ''' Creates the attributes for this IGH_DocumentObject.
    ''' </summary>
    Sub CreateAttributes()

    Sub IsolateObject()

    Property Attributes As IGH_Attributes
    ReadOnly Property ComponentGuid As Guid
    ReadOnly Property Exposure As GH_Exposure
    ReadOnly Property Obsolete As Boolean
    ReadOnly Property Icon_24x24 As Bitmap
    ReadOnly Property Icon_24x24_Locked As Bitmap
    Property IconDisplayMode As GH_IconDisplayMode

    Event ObjectChanged As ObjectChangedEventHandler
    Event AttributesChanged As AttributesChangedEventHandler
    Event SolutionExpired As SolutionExpiredEventHandler
    Event DisplayExpired As DisplayExpiredEventHandler
    Event PreviewExpired As PreviewExpiredEventHandler
    Event PingDocument As PingDocumentEventHandler

#Region " Events "
    ''' <summary>
    ''' These delegates are nested in the interface, so their full names include it, e.g.
    ''' IGH_DocumentObject.ObjectChangedEventHandler.
    ''' </summary>
    Delegate Sub AttributesChangedEventHandler(ByVal sender As IGH_DocumentObject, ByVal e As GH_AttributesChangedEventArgs)
    Delegate Sub DisplayExpiredEventHandler(ByVal sender As IGH_DocumentObject, ByVal e As GH_DisplayExpiredEventArgs)
    Delegate Sub ObjectChangedEventHandler(ByVal sender As IGH_DocumentObject, ByVal e As GH_ObjectChangedEventArgs)
    Delegate Sub PingDocumentEventHandler(ByVal sender As IGH_DocumentObject, ByVal e As GH_PingDocumentEventArgs)
    Delegate Sub PreviewExpiredEventHandler(ByVal sender As IGH_DocumentObject, ByVal e As GH_PreviewExpiredEventArgs)
    Delegate Sub SolutionExpiredEventHandler(ByVal sender As IGH_DocumentObject, ByVal e As GH_SolutionExpiredEventArgs)
#End Region 'Events

  End Interface 'IGH_DocumentObject

  Public Interface IGH_DocumentOwner
    Sub DocumentModified(ByVal document As GH_Document)
    Sub DocumentClosed(ByVal document As GH_Document)
    Function OwnerDocument() As GH_Document
  End Interface 'IGH_DocumentOwner

  Public Interface IGH_EventConsumer
    Function IsRelevantEvent(ByVal obj As Rhino.DocObjects.RhinoObject) As Boolean
    Sub PartialExpiration(ByVal server As GH_CustomEventServer)
    Sub TotalExpiration(ByVal server As GH_CustomEventServer)
  End Interface 'IGH_EventConsumer

  Public Interface IGH_InitCodeAware
    Sub SetInitCode(ByVal code As String)
  End Interface 'IGH_InitCodeAware

  Public Interface IGH_InstanceDescription
    Inherits GH_IO.GH_ISerializable

    Sub NewInstanceGuid()
    ''' <summary>
    ''' Overload that assigns the given Guid instead of generating a new one.
    ''' </summary>
    Sub NewInstanceGuid(ByVal UUID As Guid)
    Property Name As String
    Property NickName As String
    Property Description As String
    Property Category As String
    Property SubCategory As String
    ReadOnly Property InstanceGuid As Guid
    ReadOnly Property HasCategory As Boolean
    ReadOnly Property HasSubCategory As Boolean
    ReadOnly Property InstanceDescription As String
    ReadOnly Property Keywords As IEnumerable(Of String)
  End Interface 'IGH_InstanceDescription

  ''' <summary>
  ''' Friend, so the extended description and diagram are only read inside this assembly.
  ''' </summary>
  Friend Interface IGH_InstanceExtendedDescription
    ReadOnly Property ExtendedDescription As String
    ReadOnly Property Diagram As Bitmap
  End Interface 'IGH_InstanceExtendedDescription

  Public Interface IGH_InstanceGuidDependent
    Sub InstanceGuidsChanged(ByVal map As SortedDictionary(Of Guid, Guid))
  End Interface 'IGH_InstanceGuidDependent

  Public Interface IGH_ObjectProxy
    ''' <summary>
    ''' All proxy members except Exposure are read-only.
    ''' </summary>
    ReadOnly Property Location As String
    ReadOnly Property LibraryGuid As System.Guid
    ReadOnly Property SDKCompliant As Boolean
    ReadOnly Property Obsolete As Boolean
    ReadOnly Property [Type] As System.Type
    ReadOnly Property Kind As GH_ObjectType
    ReadOnly Property Guid As System.Guid
    ReadOnly Property Icon As Bitmap
    ReadOnly Property Desc As IGH_InstanceDescription
    ''' <summary>
    ''' Exposure is the only writable property of a proxy; every other member is read-only.
    ''' </summary>
    Property Exposure As GH_Exposure
    Function DuplicateProxy() As IGH_ObjectProxy
    Function CreateInstance() As IGH_DocumentObject
  End Interface 'IGH_ObjectProxy

  Public Interface IGH_ParamNameConstructor
    Sub Reset()
    ''' <summary>
    ''' Next is a reserved word in Visual Basic, so the method name is bracketed.
    ''' </summary>
    Function [Next]() As String
    Function Current() As String
  End Interface 'IGH_ParamNameConstructor

  ''' <summary>
  ''' Hidden from member lists but still public, so implementations outside this assembly remain
  ''' possible.
  ''' </summary>
  <EditorBrowsable(EditorBrowsableState.Never)> _
  Public Interface IGH_ParamWithPostProcess
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Sub PostProcessData()
  End Interface 'IGH_ParamWithPostProcess

  Public Interface IGH_PreviewArgs
    ReadOnly Property DefaultCurveThickness As Integer
    ReadOnly Property WireColour As Color
    ReadOnly Property WireColour_Selected As Color
    ReadOnly Property ShadeMaterial As Rhino.Display.DisplayMaterial
    ReadOnly Property ShadeMaterial_Selected As Rhino.Display.DisplayMaterial
    ReadOnly Property Viewport As Rhino.Display.RhinoViewport
    ReadOnly Property Display As Rhino.Display.DisplayPipeline
    ReadOnly Property Document As GH_Document
    ReadOnly Property MeshingParameters As Rhino.Geometry.MeshingParameters
  End Interface 'IGH_PreviewArgs

  Public Interface IGH_PreviewData
    Sub DrawViewportWires(ByVal args As GH_PreviewWireArgs)
    Sub DrawViewportMeshes(ByVal args As GH_PreviewMeshArgs)
    ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox
  End Interface 'IGH_PreviewData

  Public Interface IGH_PreviewMeshData
    Function GetPreviewMeshes() As Rhino.Geometry.Mesh()
    Sub DestroyPreviewMeshes()
  End Interface 'IGH_PreviewMeshData

  Public Interface IGH_PreviewObject
    Sub DrawViewportWires(ByVal args As IGH_PreviewArgs)
    Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs)
    Property Hidden() As Boolean
    ReadOnly Property IsPreviewCapable() As Boolean
    ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox
  End Interface 'IGH_PreviewObject

  ''' <summary>
  ''' Friend and hidden, so only this assembly can implement or call RemoteIdExpired.
  ''' </summary>
  <EditorBrowsable(EditorBrowsableState.Never)> _
  Friend Interface IGH_RemoteIDsAwareObject
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Function RemoteIdExpired(ByVal document As Rhino.RhinoDoc, ByVal id As Guid, ByVal change As GH_RemoteIdChange) As Boolean
  End Interface 'IGH_RemoteIDsAwareObject

  Public Interface IGH_RenderAwareData
    ''' <summary>
    ''' Unlike the obsolete IGH_RenderAwareObject overload, this one also receives the
    ''' RenderMaterial to apply.
    ''' </summary>
    Sub AppendRenderGeometry(ByVal args As GH_RenderArgs, ByVal material As Rhino.Render.RenderMaterial)
    
  End Interface 'IGH_RenderAwareData

  ''' <summary>
  ''' Obsolete and hidden from member lists, but still public so existing implementers keep
  ''' compiling.
  ''' </summary>
  <Obsolete(), EditorBrowsable(EditorBrowsableState.Never)> _
  Public Interface IGH_RenderAwareObject
    Sub AppendRenderGeometry(ByVal args As GH_RenderArgs)
  End Interface 'IGH_RenderAwareObject

  Public Interface IGH_ScriptInstance
    Inherits IGH_PreviewObject

    Sub BeforeRunScript()
    Sub AfterRunScript()
    Sub InvokeRunScript(ByVal owner As IGH_Component, ByVal rhinoDocument As Object, ByVal iteration As Integer, ByVal inputs As List(Of Object), ByVal DA As IGH_DataAccess)
  End Interface 'IGH_ScriptInstance

  Public Interface IGH_StateAwareObject
    Function SaveState() As String
    Sub LoadState(ByVal state As String)
  End Interface 'IGH_StateAwareObject

  Public Interface IGH_StateTag
    ReadOnly Property Icon As Bitmap
    ReadOnly Property Name As String
    ReadOnly Property Description As String
    Property StateDescription As String
    Property Stage As Rectangle
    Sub Render(ByVal graphics As Graphics)
  End Interface 'IGH_StateTag

  ''' <summary>
  ''' Adds only a cancellation request on top of IGH_Component.
  ''' </summary>
  Public Interface IGH_TaskCapableComponent
    Inherits IGH_Component

    Sub RequestTaskCancellation()
    ''' <summary>Gets or sets whether the component solves its iterations as parallel tasks.</summary>
    Property UseTasks As Boolean
  End Interface 'IGH_TaskCapableComponent

  ''' <summary>
  ''' Components can have upgrade routines that replace an older kind of component
  ''' with a newer one.
  ''' </summary>
  Public Interface IGH_UpgradeObject

    ''' <summary>
    ''' Gets the date of this upgrade.
    ''' </summary>
    ReadOnly Property Version() As DateTime

    ''' <summary>
    ''' Gets the ID of the source component. This component will be replaced by the destination component.
    ''' </summary>
    ReadOnly Property UpgradeFrom() As Guid

    ''' <summary>
    ''' Gets the ID of the target component. The previous component will be replaced by this component.
    ''' </summary>
    ReadOnly Property UpgradeTo() As Guid

    ''' <summary>
    ''' Upgrades the target component.
    ''' </summary>
    ''' <param name="target">Target component. Should be an instance of the Upgrade From class.</param>
    ''' <param name="document">Owner document.</param>
    ''' <returns>An equivalent instance of the Upgrade To class.</returns>
    Function Upgrade(ByVal target As IGH_DocumentObject, ByVal document As GH_Document) As IGH_DocumentObject

  End Interface 'IGH_UpgradeObject

  Public Interface IGH_UserPromptAware
    Function PromptMenuSingleItem() As ToolStripMenuItem
    Function PromptMenuMultipleItems() As ToolStripMenuItem
    Function PromptSingleItem() As IGH_Goo
    Function PromptMultipleItems() As IGH_Structure
  End Interface 'IGH_UserPromptAware
#End Region 'Core Interfaces

End Namespace
#End Region 'Kernel
