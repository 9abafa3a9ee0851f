' A parameter that holds Rhino meshes wrapped as GH_Mesh values. A plain Mesh is converted by
' wrapping it, and the user can pick one or many meshes through GH_MeshGetter. The parameter draws
' its contents in the viewport: shaded meshes and wire edges depend on the document's preview mode
' and a global edge setting. It can also bake the stored meshes into a Rhino document.
Imports System.ComponentModel
Imports System.Drawing

Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types

Imports Rhino.Geometry
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Getters
Imports Grasshopper.Kernel.Parameters

Namespace Grasshopper.Kernel.Parameters


  ''' <summary>
  ''' Represents a Grasshopper Mesh Parameter.
  ''' </summary>
  Public Class Param_Mesh
      Inherits GH_PersistentGeometryParam(Of GH_Mesh)
      Implements IGH_PreviewObject, IGH_BakeAwareObject, IGH_RenderAwareObject

#Region "Construction"

      ''' <summary>
      ''' Initializes a new instance of the Param_Mesh class.
      ''' </summary>
      Public Sub New()
      MyBase.New(New GH_InstanceDescription("Mesh", "Mesh", "Contains a collection of polygon meshes", "Params", "Geometry"))
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Gives the generic base a blank GH_Mesh whenever it needs a new value of this parameter's
    ''' type.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_Mesh
      Return New GH_Mesh()
    End Function

    ''' <summary>
    ''' Only a Rhino Mesh is wrapped here. Any other object returns Nothing, which reports that this
    ''' method has no preferred conversion for it.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Mesh
      If TypeOf data Is Mesh Then Return New GH_Mesh(DirectCast(data, Mesh))

      Return Nothing
    End Function

    ''' <summary>
    ''' A Nothing result from the getter is read as the user cancelling the pick.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Mesh) As GH_GetterResult
      value = GH_MeshGetter.GetMesh()
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    ''' <summary>
    ''' A Nothing list and an empty list both count as cancel, so a successful prompt always yields
    ''' at least one mesh.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Mesh)) As GH_GetterResult
      values = GH_MeshGetter.GetMeshes()
      If values Is Nothing Then Return GH_GetterResult.cancel
      If values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

#End Region

#Region "Properties"

    ''' <summary>
    ''' A new Guid is built on every read, but it always parses from the same literal, so the
    ''' identifier for this parameter type never changes.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{1E936DF3-0EEA-4246-8549-514CB8862B7A}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.tertiary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Mesh_24x24
      End Get
    End Property

#End Region

#Region "Help"

    ''' <summary>
    ''' Builds the help page from a title, a description with an inline link, a contact address and
    ''' four remarks, then renders it to HTML.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)
      html.Title = "Mesh parameter"
      html.Description = "Represents a collection of <a/ href=""http://en.wikipedia.org/wiki/Polygon_mesh"" target=""_blank"">Mesh geometry</a>. " &
        "Meshes in Rhino consist solely of triangles and quads. " &
        "Meshes always contain a vertex array, a normal array (one for each vertex) and a face array. " &
        "Meshes can optionally contain vertex texture coordinates and colours as well."
      html.ContactURI = "https://forum.example/"

      html.AddRemark("Mesh data can either be inherited from other components inside the Grasshopper Network, " &
                     "or they can be referenced objects in the Rhino model. " &
                     "If you reference an existing Mesh, this Grasshopper Network becomes dependent to your current Rhino model.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Meshes are drawn like other objects, unless they have False-Color data set.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Mesh geometry can instantiate itself from other Meshes and Boxes. Other surface types are not yet auto-meshable.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function

#End Region

#Region "Preview"
    ''' <summary>
    ''' Defaults to False, so a new parameter shows its preview until the user hides it.
    ''' </summary>
    Public Property Hidden As Boolean = False Implements IGH_PreviewObject.Hidden

    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Recomputed from the current data on every read rather than cached.
    ''' </summary>
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    ''' <summary>
    ''' Shaded meshes are drawn only when the document is in Shaded mode and the display pipeline
    ''' can shade. Otherwise nothing is drawn here.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      If args.Document.PreviewMode = GH_PreviewMode.Shaded AndAlso args.Display.SupportsShading Then Preview_DrawMeshes(args)
    End Sub

    ''' <summary>
    ''' In Wireframe mode edges are always drawn. In Shaded mode they are drawn only when the global
    ''' mesh-edge setting is on. Any other mode draws no wires.
    ''' </summary>
    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe
          Preview_DrawWires(args)
        Case GH_PreviewMode.Shaded
          If CentralSettings.PreviewMeshEdges Then Preview_DrawWires(args)
      End Select
    End Sub

#End Region

#Region "Rendering"

    ''' <summary>
    ''' Nothing special is needed to render meshes.
    ''' </summary>
    <Obsolete, EditorBrowsable(EditorBrowsableState.Never)>
    Public Sub AppendRenderGeometry(ByVal args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry
    End Sub

#End Region

#Region "Baking"
    ''' <summary>
    ''' Baking is offered only while the parameter's data structure holds something.
    ''' </summary>
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        Return Not m_data.IsEmpty
      End Get
    End Property

    ''' <summary>
    ''' Forwards to the full overload with no object attributes.
    ''' </summary>
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    ''' <summary>
    ''' The bake utility is tied to the document that owns this parameter. Its ids are appended to
    ''' the caller's list, and existing entries in that list are kept.
    ''' </summary>
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      Dim B As New GH_BakeUtility(OnPingDocument())
      B.BakeObjects(m_data, att, doc)
      obj_ids.AddRange(B.BakedIds)
    End Sub

#End Region

  End Class
End Namespace
