Imports System.Drawing
Imports System.Windows.Forms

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
  ''' Represents a Param_Light parameter.
  ''' </summary>
  Public Class Param_Light
    Inherits GH_PersistentGeometryParam(Of GH_Light)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject


    ''' <summary>
    ''' Blank light wrapper the base class fills in, for example when reading stored values.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_Light
      Return New GH_Light()
    End Function

    ''' <summary>
    ''' Returning Nothing sends incoming data through the generic casting path.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_Light
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Light) As GH_GetterResult
      Dim go As New Rhino.Input.Custom.GetObject()
      go.SetCommandPrompt("Select light")
      ' The filter admits only light objects, the type the cast below targets.
      go.GeometryFilter = Rhino.DocObjects.ObjectType.Light
      ' Objects selected before the prompt are ignored, so the user picks anew.
      go.DisablePreSelect()
      go.SubObjectSelect = False

      ' Escape, an empty pick or any other result is reported as cancel.
      If go.Get() <> Input.GetResult.Object Then Return GH_GetterResult.cancel

      value = New GH_Light(TryCast(go.[Object](0).Geometry(), Light))

      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As System.Collections.Generic.List(Of GH_Light)) As GH_GetterResult
      Dim go As New Rhino.Input.Custom.GetObject()
      go.SetCommandPrompt("Select lights")
      go.GeometryFilter = Rhino.DocObjects.ObjectType.Light
      ' Clicking a grouped light brings in the whole group.
      go.GroupSelect = True
      go.SubObjectSelect = False
      go.DisablePreSelect()

      ' At least one light and no upper limit, since a maximum of 0 means unbounded.
      If go.GetMultiple(1, 0) <> Input.GetResult.Object Then Return GH_GetterResult.cancel

      ' One wrapper per picked object, in the order Objects returns them.
      values = go.Objects().Select(Function(objRef) New GH_Light(TryCast(objRef.Geometry(), Light))).ToList()

      Return GH_GetterResult.success
    End Function

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Light", "Light", "Contains a collection of lights", "Params", "Geometry"))
    End Sub

    ''' <summary>
    ''' Base items come first; the gradient entries are appended after them.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
      MyBase.Menu_AppendManageCollection(menu)

      ' Choosing a gradient in this menu calls CreateAttributesAndBake with it.
      Grasshopper.GUI.Gradient.GH_GradientControl.Append_GradientMenu(menu, New Action(Of Grasshopper.GUI.Gradient.GH_Gradient)(AddressOf CreateAttributesAndBake))
    End Sub

    Private Sub CreateAttributesAndBake(grad As Grasshopper.GUI.Gradient.GH_Gradient)
      Dim lights As New List(Of Light)()
      ' Only persistent data is recoloured; values arriving through wires are not part of this
      ' list.
      For Each light As GH_Light In PersistentData
        lights.Add(light.Value)
      Next

      Dim count = lights.Count
      ' An empty collection raises a runtime error and leaves every colour unchanged.
      If count < 1 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "No lights are selected")
        Return
      End If

      Dim t As Double = 0
      ' Spreads t evenly from 0 to 1 across the lights: 5 lights give dt 0.25 and t = 0, 0.25,
      ' 0.5, 0.75, 1.
      Dim dt As Double = 1.0 / (count - 1)
      For Each light As Light In lights
        ' The same sampled colour is used for the diffuse, specular and ambient channels.
        Dim col = grad.ColourAt(t)
        light.Diffuse = col
        light.Specular = col
        light.Ambient = col
        t += dt
      Next
      ' Recomputes the solution so the new colours reach previews and downstream objects.
      ExpireSolution(True)
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Saved files use this id to recreate the parameter, so it must stay fixed.
        Return New Guid("{8b7fc1e5-fbab-44e0-99e5-48e9804a1a80}")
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
        Return My.Resources.icon_par_light
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Return "<p>Here we go again!</p>"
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
