' Defines the Grasshopper parameter that holds polygon mesh data as GH_Mesh items. Its persistent
' records can be picked from the Rhino model through GH_MeshGetter, and raw RhinoCommon Mesh
' objects are wrapped by the preferred cast. The same m_data tree feeds the preview clipping box,
' the two draw passes and the bake routine that writes each item into a Rhino document. Whether a
' preview pass draws anything depends on the document's preview mode, so shaded and wireframe
' display are handled by separate methods.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Imports Rhino.Geometry
Imports Rhino.DocObjects

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Gradient
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Getters
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Mesh : Inherits GH_PersistentGeometryParam(Of GH_Mesh)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject

#Region "Constructor"
    ''' <summary>
    ''' Initializes a new instance of the Mesh parameter class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Mesh", "Mesh", "Represents a collection of 3D Polygon Meshes", "Params", "Geometry"))
    End Sub
#End Region

#Region "Casting"
    Protected Overrides Function InstantiateT() As GH_Mesh
      Return New GH_Mesh()
    End Function

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Mesh
      ' Only an actual Rhino.Geometry.Mesh is wrapped here; any other object, including Nothing,
      ' yields Nothing from this method.
      If TypeOf data Is Mesh Then Return New GH_Mesh(DirectCast(data, Mesh))
      Return Nothing
    End Function
#End Region

#Region "Pickboxes"
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Mesh) As Grasshopper.Kernel.GH_GetterResult
      value = GH_MeshGetter.GetMesh
      ' The getter reports a cancelled pick as Nothing, so that result maps to cancel rather than
      ' success.
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As System.Collections.Generic.List(Of GH_Mesh)) As Grasshopper.Kernel.GH_GetterResult
      values = GH_MeshGetter.GetMeshes
      ' An empty selection is also treated as cancel, so success always means at least one mesh
      ' was picked.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.tertiary
      End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Mesh_24x24
      End Get
    End Property
#End Region

#Region "HTML help"
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)
      html.Title = "Mesh parameter"
      html.Description = "Represents a collection of <a/ href=""http://en.wikipedia.org/wiki/Polygon_mesh"" target=""_blank"">Mesh geometry</a>. Meshes in Rhino consist solely of triangles and quads. Meshes always contain a vertex array, a normal array (one for each vertex) and a face array. Meshes can optionally contain vertex texture coordinates and colours as well."
      html.ContactURI = "developer@mail.example"
      html.AddRemark("Mesh data can either be inherited from other components inside the Grasshopper Network, or they can be referenced objects in the Rhino model. If you reference an existing Mesh, this Grasshopper Network becomes dependent to your current Rhino model.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Meshes are drawn like other objects, unless they have False-Color data set.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Mesh geometry can instantiate itself from other Meshes and Boxes. Other surface types are not yet auto-meshable.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat
    End Function
#End Region

#Region "IGH_PreviewObject implementation"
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
    Public ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    Public Sub DrawViewportMeshes(ByVal args As Grasshopper.Kernel.IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      ' Shaded meshes are drawn only when the document is in shaded preview mode and the display
      ' pipeline reports shading support. In wireframe mode this pass draws nothing.
      If args.Document.PreviewMode = GH_PreviewMode.shaded Then
        If (args.Display.SupportsShading) Then Preview_DrawMeshes(args)
      End If
    End Sub
    Public Sub DrawViewportWires(ByVal args As Grasshopper.Kernel.IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires

      ' Wireframe mode always draws mesh wires. Shaded mode adds them only when the shared
      ' GH_Mesh.AlwaysDrawMeshWires flag is set, which overlays wires on the shaded faces. Any
      ' other mode draws nothing here.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.wireframe
          Preview_DrawWires(args)
        Case GH_PreviewMode.shaded
          If (GH_Mesh.AlwaysDrawMeshWires) Then Preview_DrawWires(args)
      End Select
    End Sub
#End Region

#Region "IGH_BakeAwareObject implementation"

    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered whenever the data tree holds any item, even if every item later turns
        ' out to be Nothing or fails to bake.
        Return Not m_data.IsEmpty
      End Get
    End Property
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Passing Nothing makes the full overload fall back to the document's default attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Callers may omit attributes. In that case the document's defaults are applied to every
      ' object baked in this call.
      If att Is Nothing Then att = doc.CreateDefaultAttributes

      Dim id As Guid

      ' Each item in m_data is treated as IGH_BakeAwareData and null entries are skipped. An id is
      ' appended to obj_ids only when that item's BakeGeometry reports success, so obj_ids can end
      ' up shorter than the item count. The same id variable is reused for every item.
      For Each bakeobject As IGH_BakeAwareData In m_data
        If bakeobject Is Nothing Then
          Continue For
        Else
          If (bakeobject.BakeGeometry(doc, att, id)) Then
            obj_ids.Add(id)
          End If
        End If
      Next

    End Sub
#End Region

#Region "IGH_Goo Identity Methods"
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{1E936DF3-0EEA-4246-8549-514CB8862B7A}")
      End Get
    End Property
#End Region
  End Class
End Namespace
