Imports System.Drawing
Imports Grasshopper.GUI.Canvas
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a Param_ClippingPlane parameter.
  ''' </summary>
  Public Class Param_ClippingPlane
    Inherits GH_PersistentGeometryParam(Of GH_ClippingPlane)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject

    ''' <summary>
    ''' Blank instance the base class fills in, for example when reading stored values back.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_ClippingPlane
      Return New GH_ClippingPlane()
    End Function

    ''' <summary>
    ''' No shortcut conversion; returning Nothing leaves incoming data to the generic casting path.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_ClippingPlane
      Return Nothing
    End Function

    ''' <summary>
    ''' Picking from the model is not offered; this getter always reports cancel and value stays
    ''' unset.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ClippingPlane) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' The plural getter also always reports cancel, leaving values untouched.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As System.Collections.Generic.List(Of GH_ClippingPlane)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Public Sub New()
      ' Listed under Params, Util rather than under Geometry like the annotation parameters.
      MyBase.New(New GH_InstanceDescription("Clipping plane", "ClipP", "Contains a collection of clipping planes", "Params", "Util"))
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Saved files use this id to recreate the parameter, so it must stay fixed.
        Return New Guid("{CC19BE53-50BC-42E7-8DBB-D3B44DF73598}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Secondary ribbon section only, without the obscure flag the annotation parameters carry.
        Return GH_Exposure.secondary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.icon_par_clippingplane
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Return "<p>Represents a set of clipping planes</p>"
    End Function


#Region "IGH_PreviewObject Members"
    ''' <summary>
    ''' Determines whether the preview of this object is hidden.
    ''' </summary>
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden

    ''' <summary>
    ''' Determines whether this object is previewed.
    ''' </summary>
    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        ' Always previewable; Hidden alone decides whether anything is drawn.
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Clipping box that wraps this Object.
    ''' If this object is non-spatial, this property will return an invalid box.
    ''' </summary>
    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Box around the previewed items; invalid when nothing spatial is held.
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    ''' <summary>
    ''' Render the preview meshes via Rhino's DisplayPipeline class.
    ''' </summary>
    ''' <param name="args">Preview arguments for current viewport.</param>
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub

    ''' <summary>
    ''' Render the preview wires via Rhino's DisplayPipeline class.
    ''' </summary>
    ''' <param name="args">Preview arguments for current viewport.</param>
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub
#End Region

#Region "IGH_BakeAwareObject members"
    ''' <summary>
    ''' Determines whether this component can be used during a bake operation.
    ''' </summary>
    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Bake is offered only when computed data exists.
        Return Not VolatileData.IsEmpty
      End Get
    End Property

    ''' <summary>
    ''' Bake this geometry into a Rhino document using default attributes.
    ''' </summary>
    ''' <param name="doc">Document to bake into.</param>
    ''' <param name="obj_ids">List of identifiers of created objects.</param>
    Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Forwards with no attributes to the three-argument overload.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    ''' <summary>
    ''' Bake this geometry into a Rhino document using the specified Object Attributes.
    ''' </summary>
    ''' <param name="doc">Document to bake into.</param>
    ''' <param name="att">Attributes to bake with.</param>
    ''' <param name="obj_ids">List of identifiers of created objects.</param>
    Public Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry

    End Sub
#End Region

  End Class
End Namespace
