Imports System.Drawing
Imports System.Windows.Forms

Imports Rhino

Imports Rhino.DocObjects
Imports Rhino.Display
Imports Rhino.Geometry

Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Geometry.Voronoi
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Special

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a Linear dimensions parameter.
  ''' </summary>
  Public Class Param_LinearDimension
    Inherits GH_PersistentGeometryParam(Of GH_LinearDimension)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    ''' <summary>
    ''' Initializes a new instance of the <see cref="Param_LinearDimension"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("线性标注", "Linear Dimension", "包含一组线性尺寸标注", "参数", "几何"))
    End Sub

    ''' <summary>
    ''' Create an instance of the items that this param is supposed to contain.
    ''' </summary>
    ''' <returns>A new instance of <see cref="GH_LinearDimension"/>.</returns>
    Protected Overrides Function InstantiateT() As GH_LinearDimension
      Return New GH_LinearDimension()
    End Function

    ''' <summary>
    ''' Implementation of <see cref="IGH_PreferredCastSource.PreferredCast"/>.
    ''' </summary>
    ''' <returns>A <see cref="GH_LinearDimension"/> if the cast was successful; or Nothing on failure.</returns>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_LinearDimension
      If (TypeOf data Is Rhino.Geometry.LinearDimension) Then Return New GH_LinearDimension(DirectCast(data, Rhino.Geometry.LinearDimension))
      Return Nothing
    End Function

    ''' <summary>
    ''' Default implementation of prompt singular.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As Types.GH_LinearDimension) As GH_GetterResult
      value = Getters.GH_LinearDimensionGetter.GetLinearDimension()
      If (value Is Nothing) Then Return GH_GetterResult.cancel

      Return GH_GetterResult.success
    End Function

    ''' <summary>
    ''' Default implementation of prompt plural.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of Types.GH_LinearDimension)) As Kernel.GH_GetterResult
      values = Getters.GH_LinearDimensionGetter.GetLinearDimensions()
      If (values Is Nothing OrElse values.Count = 0) Then Return GH_GetterResult.cancel

      Return GH_GetterResult.success
    End Function

    ''' <summary>
    ''' Disables the item from the menu because it cannot BE a source.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub

    ''' <summary>
    ''' Gets the unique ID for this parameter.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{BA477838-8571-4bfe-8E3c-CD71BD946D7D}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.quarternary Or GH_Exposure.dropdown
      End Get
    End Property

    ''' <summary>
    ''' Gets an image that represents this object.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Dimension_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GUI.HTML.GH_HtmlFormatter(Me) With {
        .Title = "线性标注 参数",
        .Description = "代表一组线性尺寸标注。",
        .ContactURI = "https://forum.example/"
      }

      Return html.HtmlFormat()
    End Function

    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function

#Region "preview"
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return _hidden
      End Get
      Set(ByVal value As Boolean)
        _hidden = value
      End Set
    End Property
    Private _hidden As Boolean = False

    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      ''no render meshes
    End Sub

    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe
          Preview_DrawWires(args)
        Case GH_PreviewMode.Shaded
          Preview_DrawWires(args)
      End Select
    End Sub
#End Region

#Region "IGH_BakeAwareObject Members"
    ''' <summary>
    ''' Gets a value indicating if this object has a valid geometry to Bake
    ''' </summary>
    ''' <returns>True if there is at least one item available, false otherwise</returns>
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        Return Not m_data.IsEmpty
      End Get
    End Property
    ''' <summary>
    ''' Bake all geometry in this parameter into the Rhino document
    ''' </summary>
    ''' <param name="doc"></param>
    ''' <param name="obj_ids"></param>
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    ''' <summary>
    ''' Bake all geometry in this parameter using custom object attributes
    ''' </summary>
    ''' <param name="doc"></param>
    ''' <param name="att"></param>
    ''' <param name="obj_ids"></param>
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If (m_data Is Nothing) Then Return

      Dim counter = 0
      For Each obj In m_data
        If obj Is Nothing Then Continue For
        Dim goo = DirectCast(obj, GH_LinearDimension)
        Dim id As Guid = Guid.Empty
        If (goo IsNot Nothing) Then
          goo.BakeGeometry(doc, att, id)
          obj_ids.Add(id)
          counter = counter + 1
        End If
      Next
    End Sub
#End Region
  End Class
End Namespace
