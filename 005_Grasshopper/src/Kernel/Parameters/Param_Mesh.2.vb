' Provides the mesh parameter: it casts data to GH_Mesh while refusing curves and surfaces, lets
' the user pick meshes from the Rhino document through RhinoGet, and previews and bakes them
' through base-class helpers. Each picked mesh is wrapped in a new GH_Mesh and passed to
' RelativeTo before it is stored, so the singular and plural picks treat their results the same
' way.
Imports System.ComponentModel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Input
Imports System.Windows.Forms

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Class that describes a Param_Mesh Parameter.
  ''' </summary>
  Public Class Param_Mesh
    Inherits GH_PersistentGeometryParam(Of GH_Mesh)
    Implements IGH_PreviewObject, IGH_BakeAwareObject, IGH_RenderAwareObject


#Region "Name and Category"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Mesh", "M", "Contains a collection of polygon meshes", "Params", "Geometry"))
    End Sub

#End Region

#Region "Description"

    Protected Overrides Function InstantiateT() As GH_Mesh
      Return New GH_Mesh()
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_Mesh
      If data Is Nothing Then Return Nothing
      ' Curves and surfaces are refused with Nothing. Other non-null data is cast into a new
      ' GH_Mesh, or gives Nothing when the cast fails.
      If TypeOf data Is GH_Curve OrElse TypeOf data Is GH_Surface Then Return Nothing
      Dim cast As New GH_Mesh()
      If cast.CastFrom(data) Then Return cast
      Return Nothing
    End Function
    ''' <summary>
    ''' Captures input from the user for the current parameter
    ''' </summary>
    ''' <returns>Success</returns>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Mesh) As GH_GetterResult

      Dim ref As ObjRef = Nothing
      ' Only Result.Failure or a missing ObjRef counts as cancel here; a reference that yields no
      ' mesh is caught by the next check.
      Dim rc As Rhino.Commands.Result = RhinoGet.GetOneObject("Select single object", False, ObjectType.Mesh, ref)
      If rc = Rhino.Commands.Result.Failure OrElse ref Is Nothing Then Return GH_GetterResult.cancel

      Dim selectedMesh As Mesh = ref.Mesh()
      If selectedMesh Is Nothing Then Return GH_GetterResult.cancel

      ' The picked mesh is wrapped in a new GH_Mesh, and RelativeTo is applied to that wrapper
      ' before it replaces value.
      Dim edit As New GH_Mesh(selectedMesh)

      RelativeTo(edit)
      value = edit

      ClearRuntimeMessages()
      value.ClearCaches()

      Return GH_GetterResult.success

    End Function
    ''' <summary>
    ''' Captures input from the user for the for the current parameter
    ''' </summary>
    ''' <returns>Success</returns>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Mesh)) As GH_GetterResult

      Dim rec As ObjRef() = Nothing
      Dim rc As Rhino.Commands.Result = RhinoGet.GetMultipleObjects("Select mesh objects", False, ObjectType.Mesh, rec)
      ' Any result other than Success, or a null array, cancels and leaves values untouched.
      If rc <> Rhino.Commands.Result.Success OrElse rec Is Nothing Then Return GH_GetterResult.cancel

      ' values is replaced by a new list sized to the selection, so whatever list the caller
      ' passed in is dropped rather than cleared.
      values = New List(Of GH_Mesh)(rec.Length)

      ' Meshes are added in the order the selection array returns them.
      For i As Integer = 0 To rec.Length - 1

        Dim msh As New GH_Mesh(rec(i).Mesh)

        RelativeTo(msh)
        values.Add(msh)

      Next i

      ClearRuntimeMessages()

      Return GH_GetterResult.success

    End Function

#End Region

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{9F8EBDD3-5B82-4db2-AA64-816DCE3FD227}")
      End Get
    End Property

#Region "Input and Output"

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.param_mesh
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Return My.Resources.GH_HtmlHelp_Param_Mesh
    End Function

#End Region

#Region "Preview"

    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden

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
    ''' <summary>
    ''' Shaded meshes and wires are both drawn by the base helpers over this parameter's data.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements Kernel.IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements Kernel.IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

    ''' <summary>
    ''' Marked obsolete and hidden from editors; the body adds no render geometry.
    ''' </summary>
    <Obsolete, EditorBrowsable(EditorBrowsableState.Never)>
    Public Sub AppendRenderGeometry(args As GH_RenderArgs) Implements Kernel.IGH_RenderAwareObject.AppendRenderGeometry

    End Sub
#End Region

#Region "Bake"

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        Return True
      End Get
    End Property
    ''' <summary>
    ''' Both bake overloads forward to Preview_DoBake, the second also passing the caller's
    ''' ObjectAttributes.
    ''' </summary>
    Public Overloads Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements Kernel.IGH_BakeAwareObject.BakeGeometry
      Preview_DoBake(doc, obj_ids)
    End Sub
    Public Overloads Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      Preview_DoBake(doc, att, obj_ids)
    End Sub

#End Region

  End Class
End Namespace
