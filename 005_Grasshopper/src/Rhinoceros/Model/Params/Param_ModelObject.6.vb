' Grasshopper parameter that holds geometry objects of the active Rhino document and previews its
' solved data in the viewports. Values are set by picking objects in the Rhino viewports, either
' one at a time or several at once. Both prompts limit picking to the types in
' ModelObject.ObjectTypeMask, recheck each picked object's type, and store each accepted pick by
' its object Id.
Imports System.Drawing
Imports System.Collections.Generic
Imports System.Windows.Forms

Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Model
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Model.Params
  ''' <summary>
  ''' Represents a <see cref="ModelObject"/> parameter.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{d7071c97-bc7f-4966-beba-b7110064eebf}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{d7071c97-bc7f-4966-beba-b7110064eebf}")>
  Public NotInheritable Class Param_ModelObject : Inherits ModelContentParam(Of ModelObject)
    Implements IGH_PreviewObject

    ''' <summary>
    ''' Initializes a new instance of the <see cref="Param_ModelObject"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Object", "Object", "Contains a collection of model objects", "Params", "Rhino"))
    End Sub

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelObject_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{1C30CBCA-3907-4E28-9003-B06352F5459C}")
      End Get
    End Property

    Protected Overrides Function PreferredCast(ByVal data As Object) As ModelObject
      Return ModelObject.Cast(data)
    End Function

    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        ' Preview is offered only once volatile data exists.
        Return Not VolatileData.IsEmpty
      End Get
    End Property
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Try
        ' An identity model transform makes wires draw in world coordinates, and the Finally pop
        ' keeps the transform stack balanced even if drawing throws.
        args.Display.PushModelTransform(Transform.Identity)
        Preview_DrawWires(args)
      Finally
        args.Display.PopModelTransform()
      End Try
    End Sub
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub

    Protected Overrides Function Prompt_Singular(ByRef value As ModelObject) As GH_GetterResult
      Dim go As New Input.Custom.GetObject
      ' Reference objects and subobjects are excluded, so every pick is a whole object.
      go.ReferenceObjectSelect = False
      go.SubObjectSelect = False
      go.GeometryFilter = ModelObject.ObjectTypeMask

      Select Case go.Get()
        Case Input.GetResult.Object
          ' Using disposes the ObjRef once its Id has been read.
          Using objref = go.Object(0)
            ' The picked object's type is rechecked against the mask, and a type with bits outside
            ' the mask cancels instead of being stored.
            If Not ModelObject.ObjectTypeMask.HasFlag(objref.Object().ObjectType) Then Return GH_GetterResult.cancel
            value = New ModelObject(objref.ObjectId)
            Return GH_GetterResult.success
          End Using
        Case Else
          Return GH_GetterResult.cancel
      End Select
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelObject)) As GH_GetterResult
      Dim go As New Input.Custom.GetObject
      go.ReferenceObjectSelect = False
      go.SubObjectSelect = False
      go.GeometryFilter = ModelObject.ObjectTypeMask

      ' A minimum of 1 and a maximum of 0 ask for at least one object with no upper limit.
      Select Case go.GetMultiple(1, 0)
        Case Input.GetResult.Object
          values = New List(Of ModelObject)()
          For i = 0 To go.ObjectCount - 1
            Using objref = go.Object(i)
              ' A failing type is skipped rather than cancelling everything. For example, three
              ' picks with one failing give two values, and success is returned even if the list
              ' ends up empty.
              If Not ModelObject.ObjectTypeMask.HasFlag(objref.Object().ObjectType) Then Continue For
              values.Add(New ModelObject(objref.ObjectId))
            End Using
          Next
          Return GH_GetterResult.success
        Case Else
          Return GH_GetterResult.cancel
      End Select
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
      MyBase.Menu_AppendPromptOne(menu)
    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
      MyBase.Menu_AppendPromptMore(menu)
    End Sub
    ''' <summary>
    ''' This empty body means no collection-management item is added.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub
  End Class
End Namespace
