' Defines the Mesh parameter, which holds GH_Mesh values, lets the user pick meshes in Rhino
' through GH_MeshGetter, previews them and bakes them into a Rhino document. The drawing methods
' choose what to draw from the document's preview mode. Shaded faces appear only in shaded mode on
' a display that supports shading. Edges appear in wireframe mode, and also in shaded mode when
' the PreviewMeshEdges setting is on. The clipping box and the drawing itself are delegated to the
' geometry-parameter base class, while baking walks m_data directly.
Imports Grasshopper.Getters
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI.Base
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters.Hints
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports System

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Mesh
    Inherits GH_PersistentGeometryParam(Of GH_Mesh)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

#Region "Basic information"

    Public Sub New()
      MyBase.New( _
          New GH_InstanceDescription( _
              "Mesh", _
              "Mesh", _
              "Contains a collection of polygon meshes", _
              "Params", _
              "Geometry" _
          ) _
      )
      ' The preview starts visible; Hidden exposes this field.
      m_hidden = False
    End Sub

    Protected Overrides Function InstantiateT() As GH_Mesh
      Return New GH_Mesh()
    End Function
    ''' <summary>
    ''' Only a Rhino Mesh is wrapped directly; anything else returns Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_Mesh
      If (TypeOf data Is Mesh) Then
        Return New GH_Mesh(CType(data, Mesh))
      End If
      Return Nothing
    End Function

#End Region

#Region "Prompting"

    ''' <summary>
    ''' GH_MeshGetter returns Nothing when the user aborts, and that is reported as cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Mesh) As GH_GetterResult
      value = GH_MeshGetter.GetMesh()
      If (value Is Nothing) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
    ''' <summary>
    ''' Replaces the list with the getter's result; Nothing or an empty selection counts as cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Mesh)) As GH_GetterResult
      values = GH_MeshGetter.GetMeshes()
      If (values IsNot Nothing) Then
        If (values.Count = 0) Then Return GH_GetterResult.cancel
        Return GH_GetterResult.success
      End If
      Return GH_GetterResult.cancel
    End Function

#End Region

#Region "Visuals"

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.tertiary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Mesh_24x24
      End Get
    End Property

#End Region

#Region "Documentation"

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)
      html.Title = "Mesh parameter"
      html.Description = "Represents a collection of <a/ href=""http://en.wikipedia.org/wiki/Polygon_mesh"" target=""_blank"">Mesh geometry</a>. Meshes in Rhino consist solely " & _
                         "of triangles and quads. Meshes always contain a vertex array, a normal array (one for each vertex) and a face array. Meshes can optionally contain vertex texture " & _
                         "coordinates and colours as well."
      html.ContactURI = "contact@developer.example"

      html.AddRemark("Mesh data can either be inherited from other components inside the Grasshopper Network, or they can be referenced objects in the Rhino model. " & _
                     "If you reference an existing Mesh, this Grasshopper Network becomes dependent to your current Rhino model.")
      html.AddRemark("Meshes are drawn like other objects, unless they have False-Color data set.")
      html.AddRemark("Mesh geometry can instantiate itself from other Meshes and Boxes. Other surface types are not yet auto-meshable.")
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion")

      Return html.HtmlFormat()
    End Function

#End Region

#Region "IGH_PreviewObject interface"

    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return Me.m_hidden
      End Get
      Set(value As Boolean)
        Me.m_hidden = value
      End Set
    End Property
    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
    ''' <summary>
    ''' Computed by the geometry-parameter base class instead of being merged here item by item as
    ''' Param_Line does.
    ''' </summary>
    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      ' Faces are drawn only in shaded preview mode on a display that can shade; wireframe mode
      ' draws no faces.
      If (args.Document.PreviewMode = GH_PreviewMode.Shaded) AndAlso (args.Display.SupportsShading = True) Then
        Preview_DrawMeshes(args)
      End If
    End Sub
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Wireframe mode always draws edges, and shaded mode draws them only when the
      ' PreviewMeshEdges setting is on. Any other preview mode draws none.
      Select Case args.Document.PreviewMode
        Case GH_PreviewMode.Wireframe
          Preview_DrawWires(args)
        Case GH_PreviewMode.Shaded
          If (CentralSettings.PreviewMeshEdges) Then
            Preview_DrawWires(args)
          End If
      End Select
    End Sub

#End Region

#Region "IGH_BakeAwareObject interface"

    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' True as soon as the data holds any entry, even if every entry is null; BakeGeometry
        ' skips the nulls.
        Return (Not m_data.IsEmpty)
      End Get
    End Property
    Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Delegates with no attributes, so the document's default attributes apply.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If (att Is Nothing) Then att = doc.CreateDefaultAttributes
      ' id is shared across iterations, but it is recorded only after a bake that returns True.
      ' Each added id therefore comes from that item's own bake.
      Dim id As Guid
      For Each item As IGH_BakeAwareData In m_data
        If (item IsNot Nothing AndAlso item.BakeGeometry(doc, att, id) = True) Then obj_ids.Add(id)
      Next item
    End Sub

#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' This fixed value identifies the parameter type, so it must stay constant.
        Return New Guid("{1E936DF3-0EEA-4246-8549-514CB8862B7A}")
      End Get
    End Property

  End Class
End Namespace
