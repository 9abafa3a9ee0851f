Imports System.Drawing
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' A single colour, shown as a swatch on the canvas and given to recipients.
  ''' </summary>
  Public Class GH_ColourSwatch
    Inherits GH_Param(Of GH_Colour)
    Implements IGH_PreviewObject

    ''' <summary>
    ''' The one stored colour, white by default. SwatchColour, Value, the menu, the output and the
    ''' file data all read or write this field.
    ''' </summary>
    Private m_colour As Color = Color.White
    ''' <summary>
    ''' Backs Hidden only; neither draw method reads it.
    ''' </summary>
    Private m_hidden As Boolean = False

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Colour Swatch", "Swatch", "Colour (palette) swatch", "Params", "Input"))
    End Sub

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ColourSwatchAttributes(Me)
    End Sub

    ''' <summary>
    ''' Gets or sets the colour of the swatch.
    ''' </summary>
    Public Property SwatchColour As Color
      Get
        Return m_colour
      End Get
      Set(value As Color)
        m_colour = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the colour of the swatch.
    ''' </summary>
    Public Property Value As Color
      Get
        ' Value is a second name for SwatchColour over the same field. Unlike the menu handler,
        ' neither setter calls ExpireSolution.
        Return m_colour
      End Get
      Set(value As Color)
        m_colour = value
      End Set
    End Property

    ''' <summary>
    ''' The menu offers the colour picker; the picked colour is the swatch's colour and output.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(menu As System.Windows.Forms.ToolStripDropDown)
      Menu_AppendItem(menu, "Colour")
      Menu_AppendColourPicker(menu, m_colour, AddressOf MenuColourChanged)
    End Sub
    Private Sub MenuColourChanged(sender As GUI.GH_ColourPicker, e As GUI.Base.GH_ColourPickerEventArgs)
      m_colour = e.Colour
      ' The picked colour is stored first, then ExpireSolution(True) recomputes, so recipients
      ' receive the new colour.
      ExpireSolution(True)
    End Sub

    Protected Overrides Sub CollectVolatileData_Custom()
      ' The tree is cleared before the append. Each collection therefore yields exactly one
      ' GH_Colour at path {0}, never an accumulation.
      m_data.Clear()
      m_data.Append(New GH_Colour(m_colour), New GH_Path(0))
    End Sub

    Public Overrides ReadOnly Property Kind As GH_ParamKind
      Get
        ' Floating: the swatch stands alone on the canvas rather than being an input or output of
        ' a component.
        Return GH_ParamKind.floating
      End Get
    End Property
    Public Overloads Overrides ReadOnly Property DataType As GH_ParamData
      Get
        Return GH_ParamData.local
      End Get
    End Property

#Region "preview"
    ''' <summary>
    ''' The swatch has no geometry; its hidden state only changes how it is drawn.
    ''' </summary>
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(value As Boolean)
        m_hidden = value
      End Set
    End Property
    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
    Public ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' An empty box means the swatch adds nothing to the preview bounds, since it has no
        ' geometry.
        Return Rhino.Geometry.BoundingBox.Empty
      End Get
    End Property
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
    End Sub
#End Region

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{9C53BAC0-BA66-40bd-8154-CE9829B9DB1A}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ColourSwatch_24x24
      End Get
    End Property

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' The colour is written under "SwatchColor" before the base class writes its own data.
      writer.SetDrawingColor("SwatchColor", m_colour)
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Dim colour As Color = Color.White
      ' When the key is absent, m_colour keeps its current value. The local white default is then
      ' discarded, not assigned.
      If reader.TryGetDrawingColor("SwatchColor", colour) Then m_colour = colour
      Return MyBase.Read(reader)
    End Function
  End Class
End Namespace
