' Defines a hidden persistent parameter for GH_TextEntity items that supports preview and baking.
' The volatile data feeds all of it: IsPreviewCapable and ClippingBox scan every item, the draw
' methods use both as guards and then draw per branch, and baking sends each bake-aware item into
' the Rhino document and records the returned ids. Input must already be a GH_TextEntity, and only
' a single value can be prompted for.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Annotations.Params
  Public Class Param_TextEntity
    Inherits GH_PersistentGeometryParam(Of GH_TextEntity)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

#Region "Object Identity"
    ''' <summary>
    ''' Identifier for this parameter type, parsed from the same literal on each call.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{F431E561-A139-4206-B760-6A6AB7D89B7F}")
      End Get
    End Property
    ''' <summary>
    ''' hidden keeps the parameter off the toolbar panels.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.annodim_text_24
      End Get
    End Property
    ''' <summary>
    ''' Supplies an empty GH_TextEntity whenever the generic base needs a new item.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_TextEntity
      Return New GH_TextEntity()
    End Function
#End Region

#Region "Input management"
    ''' <summary>
    ''' GH_TextEntity input is returned as is; every other input, Nothing included, becomes Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_TextEntity
      Select Case True
        Case TypeOf data Is GH_TextEntity : Return DirectCast(data, GH_TextEntity)
        Case Else : Return Nothing
      End Select
    End Function
#End Region

#Region "Attributes"
#End Region

#Region "Menu append"
    ''' <summary>
    ''' A missing value is replaced with a blank text entity. Because value is ByRef, the caller
    ''' keeps it even if the prompt is cancelled.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_TextEntity) As GH_GetterResult
      If value Is Nothing Then value = New GH_TextEntity()
      Return value.NickNamePrompt()
    End Function
    ''' <summary>
    ''' Always cancel, so several values cannot be prompted for.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_TextEntity)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function
#End Region

#Region "Grasshopper help"
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Return MyBase.HtmlHelp_Source()
    End Function
#End Region

#Region "Persistance"
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return MyBase.Read(reader)
    End Function
#End Region

#Region "Parameter Preview"
    ''' <summary>
    ''' Preview switch tested first by both draw methods. It defaults to False, so text previews
    ''' show.
    ''' </summary>
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden

    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        ' No data, no preview. Otherwise the first item holding text returns True, so [set] is
        ' True and [empty] is False.
        If VolatileDataCount = 0 Then Return False
        For Each obj As GH_TextEntity In VolatileData.AllData(True)
          If obj Is Nothing OrElse obj.Value Is Nothing Then Continue For
          Return True
        Next
        Return False
      End Get
    End Property

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        If VolatileDataCount = 0 Then Return BoundingBox.Empty
        ' Starts Unset and unions each item's box, so text boxed at x 0..3 and x 2..8 gives x
        ' 0..8. Empty data gives Empty, but data with only empty items gives Unset.
        Dim box As BoundingBox = BoundingBox.Unset
        For Each obj As GH_TextEntity In VolatileData.AllData(True)
          If obj Is Nothing OrElse obj.Value Is Nothing Then Continue For
          box.Union(obj.ClippingBox)
        Next
        Return box
      End Get
    End Property

    ''' <summary>
    ''' Skips drawing when hidden, when no item is previewable, when args has no viewport, or when
    ''' the combined box is off screen. args must be non-null, and each check scans all items again.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      'Is drawing meshes enabled?
      If Me.Hidden OrElse Not Me.IsPreviewCapable OrElse args.Viewport Is Nothing OrElse Not args.Viewport.IsVisible(ClippingBox) Then Return

      ' Visits every branch and item, leaving out those without text. A fresh mesh-args object per
      ' item wraps the viewport, display, shade material and meshing parameters.
      For Each volatileList As List(Of GH_TextEntity) In VolatileData.Branches
        For Each [Dim] As GH_TextEntity In volatileList
          Dim graph As GH_TextEntity = [Dim]
          If graph Is Nothing OrElse graph.Value Is Nothing Then Continue For
          graph.DrawViewportMeshes(New GH_PreviewMeshArgs(args.Viewport, args.Display, args.ShadeMaterial, args.MeshingParameters))
        Next
      Next
    End Sub

    ''' <summary>
    ''' Same guards as the mesh pass.
    ''' </summary>
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      If Me.Hidden OrElse Not Me.IsPreviewCapable OrElse args.Viewport Is Nothing OrElse Not args.Viewport.IsVisible(ClippingBox) Then Return

      For Each volatileList In VolatileData.Branches
        For Each [Dim] As GH_TextEntity In volatileList
          Dim graph As GH_TextEntity = [Dim]
          If graph Is Nothing OrElse graph.Value Is Nothing Then Continue For
          ' Each item gets its own wire-args object with the wire colour and default curve
          ' thickness.
          graph.DrawViewportWires(New GH_PreviewWireArgs(args.Viewport, args.Display, args.WireColour, args.DefaultCurveThickness))
        Next
      Next
    End Sub

#End Region

#Region "Parameter Baking"
    ''' <summary>
    ''' True whenever volatile data exists, even if no item holds text.
    ''' </summary>
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        Return Not Me.VolatileData.IsEmpty
      End Get
    End Property

    ''' <summary>
    ''' Delegates with Nothing for the attributes.
    ''' </summary>
    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If Not Me.IsBakeCapable Then Return

      ' Only bake-aware items that succeed contribute an id, so obj_ids may gain fewer entries
      ' than there are items. The list must be non-null and is only appended to.
      For Each item As IGH_Goo In Me.VolatileData.AllData(True)
        Dim baked As Guid = Guid.Empty
        Dim bakeable As IGH_BakeAwareData = TryCast(item, IGH_BakeAwareData)
        If bakeable IsNot Nothing AndAlso bakeable.BakeGeometry(doc, att, baked) Then
          obj_ids.Add(baked)
        End If
      Next
    End Sub
#End Region

  End Class
End Namespace
