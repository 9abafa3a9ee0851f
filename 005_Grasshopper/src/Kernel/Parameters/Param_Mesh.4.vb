' Parameter that holds polygon meshes and takes part in viewport preview, rendering and baking.
' Raw Mesh objects are wrapped on cast, and interactive prompts go through the mesh getter, which
' counts a null or empty result as cancelled. Preview draws shaded meshes only in shaded mode on a
' display that supports shading. It draws wires in wireframe mode, and in shaded mode only when
' mesh edges are switched on. Rendering hands off to the base class, and baking adds each stored
' item to the Rhino document with given or default attributes.
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.HTML
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Grasshopper.Getters

Namespace Grasshopper.Kernel.Parameters
  '''<summary>
  ''' Grasshopper parameter type for Mesh structures.
  '''</summary>
  Public Class Param_Mesh
    Inherits GH_PersistentGeometryParam(Of GH_Mesh)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject
    Implements IGH_RenderAwareObject

    ''' <summary>
    ''' Arguments are name, nickname, description, category and subcategory.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Mesh", "Mesh", "Contains a collection of polygon meshes", "Params", "Geometry"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_Mesh
      Return New GH_Mesh()
    End Function

    ''' <summary>
    ''' Only a Rhino Mesh is wrapped here; every other input type yields Nothing from this method.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Mesh
      If (TypeOf data Is Mesh) Then Return New GH_Mesh(DirectCast(data, Mesh))
      Return Nothing
    End Function
    ''' <summary>
    ''' A null mesh from the getter means the user backed out, reported as cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Mesh) As GH_GetterResult
      value = GH_MeshGetter.GetMesh()
      If (value Is Nothing) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
    ''' <summary>
    ''' An empty selection is also reported as cancel, so the parameter never receives an empty
    ''' prompt result.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Mesh)) As GH_GetterResult
      values = GH_MeshGetter.GetMeshes()
      If (values Is Nothing OrElse values.Count = 0) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.tertiary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Mesh_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)
      html.Title = "Mesh parameter"
      html.Description = "Represents a collection of <a/ href=""http://en.wikipedia.org/wiki/Polygon_mesh"" target=""_blank"">Mesh geometry</a>. Meshes in Rhino consist solely of triangles and quads. Meshes always contain a vertex array, a normal array (one for each vertex) and a face array. Meshes can optionally contain vertex texture coordinates and colours as well." 'About
      html.ContactURI = "support@plugin-vendor.example"
      html.AddRemark("Mesh data can either be inherited from other components inside the Grasshopper Network, or they can be referenced objects in the Rhino model. If you reference an existing Mesh, this Grasshopper Network becomes dependent to your current Rhino model.") ' remark
      html.AddRemark("Meshes are drawn like other objects, unless they have False-Color data set.") ' remark
      html.AddRemark("Mesh geometry can instantiate itself from other Meshes and Boxes. Other surface types are not yet auto-meshable.") ' remark
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion") ' remark
      Return html.HtmlFormat
    End Function

#Region "Preview"
    ''' <summary>
    ''' Backing field for Hidden; this class only stores it.
    ''' </summary>
    Private m_hidden As Boolean = False
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(ByVal value As Boolean)
        m_hidden = value
      End Set
    End Property
    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' The clipping box is computed by the base helper from the current data, so viewports can
        ' include the meshes in their depth range.
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    ''' <summary>
    ''' Shaded meshes are drawn only when the document preview is shaded and the display pipeline
    ''' supports shading; in wireframe mode this pass draws nothing.
    ''' </summary>
    Public Overloads Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      If args.Document.PreviewMode = GH_PreviewMode.Shaded AndAlso args.Display.SupportsShading Then
        Me.Preview_DrawMeshes(args)
      End If
    End Sub
    Public Overloads Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Wireframe mode always draws edges; shaded mode draws them only when the central
      ' PreviewMeshEdges setting is on; any other mode draws no wires.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe
          Me.Preview_DrawWires(args)
        Case GH_PreviewMode.Shaded
          If CentralSettings.PreviewMeshEdges Then Me.Preview_DrawWires(args)
      End Select
    End Sub
#End Region
#Region "Render"
    ''' <summary>
    ''' Adds <see cref="Mesh"/> structures to the rendering engine.
    ''' </summary>
    Public Sub AppendRenderGeometry(args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry
      ' Rendering is handled entirely by the base-class helper.
      Me.Render_AppendGeometry(args)
    End Sub
#End Region
#Region "Bake"
    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered only while the parameter holds data.
        Return Not m_data.IsEmpty
      End Get
    End Property
    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Passing Nothing for attributes makes the three-argument overload use the document's
      ' default attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If att Is Nothing Then att = doc.CreateDefaultAttributes()
      ' The id is reused each iteration and added to obj_ids only when that item reports a
      ' successful bake.
      Dim id As Guid
      For Each inst As IGH_BakeAwareData In m_data
        ' Null entries in the data are skipped rather than baked.
        If inst Is Nothing Then Continue For
        If inst.BakeGeometry(doc, att, id) Then obj_ids.Add(id)
      Next
    End Sub
#End Region

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' Constant identifier returned for every instance of this parameter type.
        Return New Guid("{1E936DF3-0EEA-4246-8549-514CB8862B7A}")
      End Get
    End Property
  End Class
End Namespace
