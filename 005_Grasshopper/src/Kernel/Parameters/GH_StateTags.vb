Imports System.Drawing
Imports My.Resources
Imports Grasshopper.GUI

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Tag shown when a parameter applies an expression to its data.
  ''' </summary>
  Public Class GH_StateTag_Expression
    Inherits GH_StateTag
    ''' <summary>
    ''' Stores the expression text as StateDescription, so the tag shows the expression in use
    ''' rather than a fixed text. GH_ExpressionParam creates this tag only when its expression is
    ''' non-empty.
    ''' </summary>
    Public Sub New(expression As String)
      StateDescription = expression
    End Sub
    Public Overrides ReadOnly Property Name As String
      Get
        Return "Expression"
      End Get
    End Property
    Public Overrides ReadOnly Property Description As String
      Get
        Return "An expression is applied to all data in this parameter."
      End Get
    End Property
    Public Overrides ReadOnly Property Icon As Bitmap
      Get
        ' This is the same icon GH_ExpressionParam puts on its Expression menu item, so the tag
        ' and the menu entry look alike.
        Return Res_ContextMenu.Modifier_Expression_16x16
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Tag shown when angles in a parameter are given in degrees.
  ''' </summary>
  Public Class GH_StateTag_Degrees
    Inherits GH_StateTag
    Public Overrides ReadOnly Property Name As String
      Get
        Return "Degrees"
      End Get
    End Property
    Public Overrides ReadOnly Property Description As String
      Get
        Return "Angles are specified in degrees rather than radians."
      End Get
    End Property
    Public Overrides ReadOnly Property Icon As Bitmap
      Get
        ' Each of these tags returns a fixed icon from the context menu resources. Only the
        ' reparameterize tag overrides Render to draw its own symbol.
        Return Res_ContextMenu.Modifier_Degrees_16x16
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Tag shown when a parameter inverts its data.
  ''' </summary>
  Public Class GH_StateTag_Invert
    Inherits GH_StateTag
    Public Overrides ReadOnly Property Name As String
      Get
        Return "Invert"
      End Get
    End Property
    Public Overrides ReadOnly Property Description As String
      Get
        Return "Data inside this parameter is inverted."
      End Get
    End Property
    Public Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Res_ContextMenu.Modifier_Invert_16x16
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Tag shown when a parameter keeps its data in step with an outside source.
  ''' </summary>
  Public Class GH_StateTag_Synchronize
    Inherits GH_StateTag
    Public Overrides ReadOnly Property Name As String
      Get
        Return "Synchronize"
      End Get
    End Property
    Public Overrides ReadOnly Property Description As String
      Get
        Return "Data inside this parameter is synchronised with its source."
      End Get
    End Property
    Public Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Res_ContextMenu.Modifier_Synchronize_16x16
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Tag shown when a parameter unitizes its vectors.
  ''' </summary>
  Public Class GH_StateTag_Unitize
    Inherits GH_StateTag
    Public Overrides ReadOnly Property Name As String
      Get
        Return "Unitize"
      End Get
    End Property
    Public Overrides ReadOnly Property Description As String
      Get
        Return "Data inside this parameter is unitized."
      End Get
    End Property
    Public Overrides ReadOnly Property Icon As Bitmap
      Get
        ' The unitize tag reuses the normalise icon.
        Return Res_ContextMenu.Modifier_Normalise_16x16
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Tag shown when a parameter reparameterizes its curves or surfaces to the unit domain.
  ''' </summary>
  Public Class GH_StateTag_Reparameterize
    Inherits GH_StateTag
    Public Overrides ReadOnly Property Name As String
      Get
        Return "Reparameterize"
      End Get
    End Property
    Public Overrides ReadOnly Property Description As String
      Get
        Return "Data inside this parameter is reparameterized to the unit domain."
      End Get
    End Property
    Public Overrides ReadOnly Property Icon As Bitmap
      Get
        ' Returns the empty icon. Render below draws the "0-1" symbol instead of showing a
        ' picture.
        Return Res_ContextMenu.Modifier_Empty_16x16
      End Get
    End Property
    Public Overrides Sub Render(graphics As Graphics)
      ' RenderSymbol is passed as the drawing callback. It receives the graphics and an alpha
      ' value from RenderTagBlankIcon.
      RenderTagBlankIcon(graphics, AddressOf RenderSymbol)
    End Sub
    Private Sub RenderSymbol(graphics As Graphics, alpha As Double)
      ' The alpha is scaled by 0.8 and rounded to an integer. For example, alpha 255 gives 204,
      ' alpha 7 gives 6 and alpha 6 gives 5.
      Dim a As Integer = Convert.ToInt32(alpha * 0.8)
      ' A scaled alpha under 5 returns before any font is made or text drawn. For example, alpha 5
      ' gives 4, so nothing is drawn.
      If a < 5 Then Return
      Dim font As Font = GH_FontServer.NewFont("Times New Roman", 7.0F, FontStyle.Bold)
      ' "0-1" is centred 7.5 right of and 8 below the Stage corner. It is drawn in mid grey (85,
      ' 85, 85) at the scaled alpha.
      GH_GraphicsUtil.RenderCenteredText(graphics, "0-1", font, Color.FromArgb(a, 85, 85, 85), New PointF(Stage.X + 7.5F, Stage.Y + 8.0F))
    End Sub
  End Class
End Namespace
