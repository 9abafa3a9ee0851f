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
  ''' Represents a Param_Centermark parameter.
  ''' </summary>
  Public Class Param_Centermark
    Inherits GH_PersistentGeometryParam(Of GH_Centermark)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject

    ''' <summary>
    ''' Blank instance the base class fills in, for example when reading stored values back.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_Centermark
      Return New GH_Centermark()
    End Function

    ''' <summary>
    ''' No shortcut conversion here; returning Nothing leaves incoming data to the generic casting
    ''' path.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_Centermark
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Centermark) As GH_GetterResult
      Dim rc As New GH_Centermark
      Dim go As New Rhino.Input.Custom.GetObject()
      go.SetCommandPrompt("Select centermark")
      ' The annotation filter also admits dimensions, leaders and text, so the cast below can give
      ' Nothing.
      go.GeometryFilter = Rhino.DocObjects.ObjectType.Annotation
      ' Objects selected before the prompt are ignored, so the user always picks anew.
      go.DisablePreSelect()
      ' Clicking part of an object yields the whole object, not a sub-part.
      go.SubObjectSelect = False

      ' Anything other than a picked object, such as Escape or an empty pick, counts as cancel.
      If go.Get() <> Input.GetResult.Object Then Return GH_GetterResult.cancel


      ' Nothing when the picked annotation is not a centermark; such a pick counts as cancel.
      Dim mark As Centermark = TryCast(go.Object(0).Geometry(), Centermark)
      If mark Is Nothing Then Return GH_GetterResult.cancel
      rc.Value = mark
      value = rc

      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As System.Collections.Generic.List(Of GH_Centermark)) As GH_GetterResult
      Dim go As New Rhino.Input.Custom.GetObject()
      go.SetCommandPrompt("Select centermark")
      go.GeometryFilter = Rhino.DocObjects.ObjectType.Annotation
      ' Clicking a grouped object brings in every member of the group.
      go.GroupSelect = True
      go.SubObjectSelect = False
      go.DisablePreSelect()

      ' At least one object and no upper limit, since a maximum of 0 means unbounded.
      If go.GetMultiple(1, 0) <> Input.GetResult.Object Then Return GH_GetterResult.cancel

      ' Picks that are not centermarks cast to Nothing and are dropped, so values can gain fewer
      ' items than were picked, or none.
      Dim marks = go.Objects().Select(Function(objRef) TryCast(objRef.Geometry(), Centermark)).Where(Function(mark) mark IsNot Nothing).Select(Function(mark As Centermark) As GH_Centermark
                                                                                                                                              Return New GH_Centermark(mark)
                                                                                                                                            End Function).ToList()

      values.AddRange(marks)

      Return GH_GetterResult.success
    End Function

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Centermark", "Cen", "Contains a collection of centermarks", "Params", "Geometry"))
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Saved files use this id to recreate the parameter, so it must stay fixed.
        Return New Guid("{C026A2D9-C4D0-4B81-8BFC-D9FC69DA4A1E}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Bit flags: placed in the secondary ribbon section and marked obscure.
        Return GH_Exposure.secondary Or GH_Exposure.obscure
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.icon_par_centermark
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Return "<p>A centermark is composed of two coincident extension lines that mark the center of a circle or arc.</p>" _
           & "<p>Centermarks can use the Diameter, Arc Length, or Radius measurement types.</p>"
    End Function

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
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    ''' <summary>
    ''' Bake this geometry into a Rhino document using the specified Object Attributes.
    ''' If Object Attributes are not given, the document's default attributes are used.
    ''' </summary>
    ''' <param name="doc">Document to bake into.</param>
    ''' <param name="att">Attributes to bake with.</param>
    ''' <param name="obj_ids">List of identifiers of created objects.</param>
    Public Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry

      If att Is Nothing Then
        ' One default attribute set serves every item unless the caller supplies its own.
        att = doc.CreateDefaultAttributes()
      End If

      ' True skips null entries across all branches, so only present items reach the document.
      For Each item As GH_Centermark In Me.VolatileData.AllData(True)
        ' Each added object gets its own attribute copy instead of sharing the caller's instance.
        Dim myAtt = att.Duplicate()
        Dim id As Guid = doc.Objects.AddCentermark(item.Value, myAtt)
        'BUG 3042: Return baked GUIDs, if [possibly] asked to.
        If id <> Guid.Empty AndAlso obj_ids IsNot Nothing Then
          obj_ids.Add(id)
        End If
      Next
    End Sub
  End Class
End Namespace
