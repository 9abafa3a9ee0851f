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
  ''' Represents a Param_TextEntity parameter.
  ''' </summary>
  Public Class Param_TextEntity
    Inherits GH_PersistentGeometryParam(Of GH_TextEntity)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject


    ''' <summary>
    ''' Blank text wrapper the base class fills in, for example when reading stored values.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_TextEntity
      Return New GH_TextEntity()
    End Function

    ''' <summary>
    ''' Returning Nothing sends incoming data through the generic casting path.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_TextEntity
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_TextEntity) As GH_GetterResult
      Dim go As New Rhino.Input.Custom.GetObject()
      go.SetCommandPrompt("Select text entity")
      ' The annotation filter also admits dimensions and leaders, so the cast below can give
      ' Nothing.
      go.GeometryFilter = Rhino.DocObjects.ObjectType.Annotation
      ' Objects selected before the prompt are ignored, so the user picks anew.
      go.DisablePreSelect()
      ' Clicking part of an object yields the whole text.
      go.SubObjectSelect = False

      ' Escape, an empty pick or any other result is reported as cancel.
      If go.Get() <> Input.GetResult.Object Then Return GH_GetterResult.cancel

      ' A non-text annotation is reported as cancel.
      Dim te As TextEntity = TryCast(go.[Object](0).Geometry(), TextEntity)
      If te Is Nothing Then Return GH_GetterResult.cancel
      value = New GH_TextEntity(te)

      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As System.Collections.Generic.List(Of GH_TextEntity)) As GH_GetterResult
      Dim go As New Rhino.Input.Custom.GetObject()
      go.SetCommandPrompt("Select text entities")
      go.GeometryFilter = Rhino.DocObjects.ObjectType.Annotation
      ' Clicking a grouped object brings in every member of the group.
      go.GroupSelect = True
      go.SubObjectSelect = False
      go.DisablePreSelect()

      ' At least one object and no upper limit, since a maximum of 0 means unbounded.
      If go.GetMultiple(1, 0) <> Input.GetResult.Object Then Return GH_GetterResult.cancel

      ' Every pick yields a wrapper, including picks that are not text entities and cast to
      ' Nothing.
      values.AddRange(go.Objects().Select(Function(objRef) New GH_TextEntity(TryCast(objRef.Geometry(), TextEntity))))

      Return GH_GetterResult.success
    End Function

    Public Sub New()
      ' Listed under Params, Geometry in the ribbon.
      MyBase.New(New GH_InstanceDescription("Text entity", "Text", "Contains a collection of text entities", "Params", "Geometry"))
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Saved files use this id to recreate the parameter, so it must stay fixed.
        Return New Guid("{9815D04F-DA72-4C95-971F-D562B1708D44}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Bit flags: secondary ribbon section, marked obscure.
        Return GH_Exposure.secondary Or GH_Exposure.obscure
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.icon_par_textentity
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Return "<p>A text is a planar curve that consists of several fonts.</p>" _
           & "<p>A text can take another plane from the plane on which it was created, an also a text height.</p>"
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
        ' Box around the previewed text; invalid when nothing spatial is held.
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
