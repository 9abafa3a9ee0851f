' Defines a canvas colour theme as five groups of settings owned by one GH_Theme. The settings
' classes can only be created inside the assembly, and each GH_Theme allocates its own set once
' and exposes them through read-only properties, so callers change a theme by editing the returned
' objects in place. New themes start from DefaultTheme, which fills background, page, object and
' wire colours but leaves palette styles and the grid pattern unset. The copy constructor
' duplicates every value, cloning the grid pattern array and palette styles so two themes never
' share a pattern array or palette style object.
Imports System.Drawing.Drawing2D

Imports Grasshopper.GUI.Canvas

Imports GH_IO
Imports GH_IO.Serialization

Namespace Grasshopper.GUI.Theme

  Public Class GH_BackgroundSettings
    Public Property Style() As GH_BackgroundStyle
    Public Property Hatch() As HatchStyle
    Public Property Colour1() As Color
    Public Property Colour2() As Color

    ''' <summary>
    ''' Friend constructor: code outside this assembly gets these objects only from a GH_Theme.
    ''' </summary>
    Friend Sub New()
    End Sub
  End Class

  Public Class GH_PageSettings
    Public Property DrawPage() As Boolean
    Public Property DrawShadow() As Boolean
    Public Property DrawGrid() As Boolean
    Public Property EdgeColour() As Color
    Public Property FillColour() As Color
    Public Property ShadowColour() As Color
    Public Property ShadowSize() As Integer
    Public Property GridColour() As Color
    Public Property GridWidth() As Integer
    Public Property GridHeight() As Integer
    ''' <summary>
    ''' Optional dash pattern; Nothing unless set, and the copy constructor copies it only when
    ''' present.
    ''' </summary>
    Public Property GridPattern() As Single()

    Friend Sub New()
    End Sub
  End Class

  Public Class GH_WireSettings
    Public Property DefaultColour() As Color
    Public Property EmptyColour() As Color
    Public Property SelectedColour0() As Color
    Public Property SelectedColour1() As Color

    Friend Sub New()
    End Sub
  End Class

  Public Class GH_ObjectSettings
    Public Property GroupColour() As Color
    Public Property PanelColour() As Color
    Public Property ZuiFillColour() As Color
    Public Property ZuiEdgeColour() As Color

    Friend Sub New()
    End Sub
  End Class

  Public Class GH_PaletteSettings
    Public Property NormalStandard() As GH_PaletteStyle
    Public Property NormalSelected() As GH_PaletteStyle
    Public Property HiddenStandard() As GH_PaletteStyle
    Public Property HiddenSelected() As GH_PaletteStyle
    Public Property LockedStandard() As GH_PaletteStyle
    Public Property LockedSelected() As GH_PaletteStyle
    Public Property WarningStandard() As GH_PaletteStyle
    Public Property WarningSelected() As GH_PaletteStyle
    Public Property ErrorStandard() As GH_PaletteStyle
    Public Property ErrorSelected() As GH_PaletteStyle

    Friend Sub New()
    End Sub
  End Class

  Public Class GH_Theme
    Implements GH_ISerializable

    ''' <summary>
    ''' These RGB overloads return Color and go straight to Color.FromArgb, which throws
    ''' ArgumentException for any component outside 0 to 255.
    ''' </summary>
    Private Shared Function RGB(ByVal R As Integer, ByVal G As Integer, ByVal B As Integer) As Color
      Return Color.FromArgb(R, G, B)
    End Function

    Private Shared Function RGB(ByVal A As Integer, ByVal R As Integer, ByVal G As Integer, ByVal B As Integer) As Color
      Return Color.FromArgb(A, R, G, B)
    End Function

    ''' <summary>
    ''' Keeps the red, green and blue of color and replaces only its alpha; RGB(30, Color.Black)
    ''' gives ARGB (30, 0, 0, 0).
    ''' </summary>
    Private Shared Function RGB(ByVal A As Integer, ByVal color As Color) As Color
      Return Color.FromArgb(A, color)
    End Function

    ''' <summary>
    ''' Builds a fresh theme on each access, so callers may edit the result without affecting the
    ''' defaults. It uses the private constructor, because the public parameterless one calls back
    ''' into this property.
    ''' </summary>
    Public Shared ReadOnly Property DefaultTheme() As GH_Theme
      Get
        Dim rc As GH_Theme = New GH_Theme(True)

        rc.BackGround.Style = GH_BackgroundStyle.Hatch
        rc.BackGround.Hatch = HatchStyle.DarkUpwardDiagonal
        rc.BackGround.Colour1 = RGB(210, 210, 210)
        rc.BackGround.Colour2 = RGB(200, 200, 200)

        rc.Page.DrawPage = True
        rc.Page.DrawGrid = True
        rc.Page.DrawShadow = True
        ' Color is a structure, so the fill takes the grey 210 value now; changing Colour1 later
        ' does not move the page fill.
        rc.Page.FillColour = rc.BackGround.Colour1
        rc.Page.EdgeColour = Color.Black
        ' Grid and shadow reuse the edge colour at alpha 30 and 80, giving translucent black over
        ' the page.
        rc.Page.GridColour = RGB(30, rc.Page.EdgeColour)
        rc.Page.GridWidth = 150
        rc.Page.GridHeight = 50
        rc.Page.ShadowColour = RGB(80, rc.Page.EdgeColour)
        rc.Page.ShadowSize = 30

        rc.Objects.ZuiFillColour = Color.Black
        rc.Objects.ZuiEdgeColour = Color.White
        ' The four-argument overload takes alpha first: alpha 150 with red 170, green 135, blue
        ' 255.
        rc.Objects.GroupColour = RGB(150, 170, 135, 255)
        rc.Objects.PanelColour = RGB(255, 250, 90)

        rc.Wires.DefaultColour = RGB(150, Color.Black)
        ' Alpha 180 over red 255, green 60, blue 0.
        rc.Wires.EmptyColour = RGB(180, 255, 60, 0)
        rc.Wires.SelectedColour0 = RGB(125, 210, 40)
        rc.Wires.SelectedColour1 = RGB(200, Color.Black)

        Return rc
      End Get
    End Property

    Private ReadOnly m_background As GH_BackgroundSettings
    Private ReadOnly m_page As GH_PageSettings
    Private ReadOnly m_wires As GH_WireSettings
    Private ReadOnly m_objects As GH_ObjectSettings
    Private ReadOnly m_palettes As GH_PaletteSettings

    ''' <summary>
    ''' Only allocates empty settings; the flag just distinguishes this overload from the copy
    ''' constructor, leaving every value at its type default.
    ''' </summary>
    Private Sub New(ByVal blockInit As Boolean)
      m_background = New GH_BackgroundSettings()
      m_page = New GH_PageSettings()
      m_wires = New GH_WireSettings()
      m_objects = New GH_ObjectSettings()
      m_palettes = New GH_PaletteSettings()
    End Sub

    ''' <summary>
    ''' Copies a fresh DefaultTheme, so a new theme is independent of any other.
    ''' </summary>
    Public Sub New()
      Me.New(GH_Theme.DefaultTheme)
    End Sub

    Public Sub New(ByVal other As GH_Theme)
      m_background = New GH_BackgroundSettings()
      m_page = New GH_PageSettings()
      m_wires = New GH_WireSettings()
      m_objects = New GH_ObjectSettings()
      m_palettes = New GH_PaletteSettings()

      ' A Nothing argument raises ArgumentNullException before any value is read.
      If other Is Nothing Then Throw New ArgumentNullException("other")

      m_background.Style = other.m_background.Style
      m_background.Hatch = other.m_background.Hatch
      m_background.Colour1 = other.m_background.Colour1
      m_background.Colour2 = other.m_background.Colour2

      m_page.DrawPage = other.m_page.DrawPage
      m_page.DrawShadow = other.m_page.DrawShadow
      m_page.DrawGrid = other.m_page.DrawGrid
      m_page.EdgeColour = other.m_page.EdgeColour
      m_page.FillColour = other.m_page.FillColour
      m_page.ShadowColour = other.m_page.ShadowColour
      m_page.ShadowSize = other.m_page.ShadowSize
      m_page.GridColour = other.m_page.GridColour
      m_page.GridWidth = other.m_page.GridWidth
      m_page.GridHeight = other.m_page.GridHeight
      ' The array is cloned so editing one theme's pattern leaves the other's untouched; an unset
      ' pattern stays Nothing.
      If other.m_page.GridPattern IsNot Nothing Then m_page.GridPattern = CType(other.m_page.GridPattern.Clone(), Single())

      m_wires.DefaultColour = other.m_wires.DefaultColour
      m_wires.EmptyColour = other.m_wires.EmptyColour
      m_wires.SelectedColour0 = other.m_wires.SelectedColour0
      m_wires.SelectedColour1 = other.m_wires.SelectedColour1

      m_objects.GroupColour = other.m_objects.GroupColour
      m_objects.PanelColour = other.m_objects.PanelColour
      m_objects.ZuiFillColour = other.m_objects.ZuiFillColour
      m_objects.ZuiEdgeColour = other.m_objects.ZuiEdgeColour

      m_palettes.NormalStandard = CopyStyle(other.m_palettes.NormalStandard)
      m_palettes.NormalSelected = CopyStyle(other.m_palettes.NormalSelected)
      m_palettes.HiddenStandard = CopyStyle(other.m_palettes.HiddenStandard)
      m_palettes.HiddenSelected = CopyStyle(other.m_palettes.HiddenSelected)
      m_palettes.LockedStandard = CopyStyle(other.m_palettes.LockedStandard)
      m_palettes.LockedSelected = CopyStyle(other.m_palettes.LockedSelected)
      m_palettes.WarningStandard = CopyStyle(other.m_palettes.WarningStandard)
      m_palettes.WarningSelected = CopyStyle(other.m_palettes.WarningSelected)
      m_palettes.ErrorStandard = CopyStyle(other.m_palettes.ErrorStandard)
      m_palettes.ErrorSelected = CopyStyle(other.m_palettes.ErrorSelected)
    End Sub

    ''' <summary>
    ''' Palette styles are mutable, so the copy gets its own instances.
    ''' </summary>
    Private Shared Function CopyStyle(ByVal style As GH_PaletteStyle) As GH_PaletteStyle
      ' Unset styles stay Nothing in the copy; since DefaultTheme sets none, a theme built from it
      ' has no palette styles.
      If style Is Nothing Then Return Nothing
      Return New GH_PaletteStyle(style.Fill, style.Edge, style.Text)
    End Function

    ''' <summary>
    ''' Returns the owned instance, not a copy; assignments through it change this theme directly.
    ''' </summary>
    Public ReadOnly Property BackGround() As GH_BackgroundSettings
      Get
        Return m_background
      End Get
    End Property

    Public ReadOnly Property Page() As GH_PageSettings
      Get
        Return m_page
      End Get
    End Property

    Public ReadOnly Property Wires() As GH_WireSettings
      Get
        Return m_wires
      End Get
    End Property

    Public ReadOnly Property Objects() As GH_ObjectSettings
      Get
        Return m_objects
      End Get
    End Property

    Public ReadOnly Property Palettes() As GH_PaletteSettings
      Get
        Return m_palettes
      End Get
    End Property

    Public Sub LoadTheme()

    End Sub
    Public Sub SaveTheme()

    End Sub

    Public Function Write(ByVal writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
      Return True
    End Function

    Public Function Read(ByVal reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
      Return True
    End Function

  End Class
End Namespace
