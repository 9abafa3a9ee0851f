' Grasshopper parameter that stores Rhino document geometry objects by Id and previews its solved
' data in the viewports. It is filled by picking in the viewports, with a single pick or a
' multiple pick. Both are filtered to ModelObject.ObjectTypeMask and rechecked per object after
' picking. Wire drawing is wrapped in an identity model transform, and preview is offered only
' while volatile data exists. System.Windows.Forms and System.Drawing are not imported here, so
' those types are written fully qualified.
Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.Collections
Imports Rhino.Display
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.UI
Imports Rhino.PlugIns
Imports Rhino.Runtime
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports Eto.Drawing
Imports Eto.Forms

Imports Grasshopper.NullCoalescingOperator
Imports My.Resources
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Params
Imports Grasshopper.Rhinoceros.Model
Imports Grasshopper.Rhinoceros.Model.Params

Namespace Grasshopper.Rhinoceros.Model.Params
#Region "geometry"
  Public NotInheritable Class Param_ModelObject : Inherits ModelContentParam(Of ModelObject) : Implements IGH_PreviewObject

#Region "GH_Param"
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{1C30CBCA-3907-4E28-9003-B06352F5459C}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property
    ''' <summary>
    ''' Fully qualified because Eto.Drawing, imported above, has its own Bitmap type.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return Res_ObjectIcons.Param_ModelObject_24x24
      End Get
    End Property
#End Region

#Region "Constructors"
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Object", "Object", "Contains a collection of model objects", "Params", "Rhino"))
    End Sub
#End Region

#Region "Protected Methods"
    Protected Overrides Function PreferredCast(ByVal data As Object) As ModelObject
      Return ModelObject.Cast(data)
    End Function
#End Region

#Region "IRhinoObjectGoo"
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
#End Region

#Region "IGH_PreviewObject"
#Region "Properties"
    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        ' Preview is offered only when solved data exists, so an empty tree draws nothing.
        Return Not Me.VolatileData.IsEmpty
      End Get
    End Property
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Me.Preview_ComputeClippingBox
      End Get
    End Property
#End Region

#Region "Methods"
    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Try
        ' Pushing an identity transform draws wires in world coordinates, and the Finally pop
        ' restores the display stack even when drawing throws.
        args.Display.PushModelTransform(Rhino.Geometry.Transform.Identity)
        Me.Preview_DrawWires(args)
      Finally
        args.Display.PopModelTransform()
      End Try
    End Sub
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Me.Preview_DrawMeshes(args)
    End Sub
#End Region
#End Region

#Region "ModelContentParam"
    Protected Overrides Function Prompt_Singular(ByRef value As ModelObject) As GH_GetterResult
      ' Pick settings exclude reference objects and subobjects and restrict geometry to the mask.
      Dim gs As New GetObject With {
        .ReferenceObjectSelect = False,
        .SubObjectSelect = False,
        .GeometryFilter = ModelObject.ObjectTypeMask
      }
      Select Case gs.Get()
        Case GetResult.Object
          Using objref = gs.Object(0)
            ' A picked object whose type has bits outside the mask cancels the prompt rather than
            ' being stored.
            If Not ModelObject.ObjectTypeMask.HasFlag(objref.Object().ObjectType) Then Return GH_GetterResult.cancel
            value = New ModelObject(objref.ObjectId)
            Return GH_GetterResult.success
          End Using
        Case Else : Return GH_GetterResult.cancel
      End Select
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelObject)) As GH_GetterResult
      Dim gs As New GetObject With {
        .ReferenceObjectSelect = False,
        .SubObjectSelect = False,
        .GeometryFilter = ModelObject.ObjectTypeMask
      }
      ' A minimum of 1 and a maximum of 0 require at least one pick and set no upper limit.
      Select Case gs.GetMultiple(1, 0)
        Case GetResult.Object
          values = New List(Of ModelObject)
          For i As Integer = 0 To gs.ObjectCount - 1
            Using objref = gs.Object(i)
              ' Objects failing the mask are skipped. For example, three picks with one failing
              ' store two, and the result is still success even if none remain.
              If Not ModelObject.ObjectTypeMask.HasFlag(objref.Object().ObjectType) Then Continue For
              values.Add(New ModelObject(objref.ObjectId))
            End Using
          Next
          Return GH_GetterResult.success
        Case Else : Return GH_GetterResult.cancel
      End Select
    End Function
    ''' <summary>
    ''' The base prompt items for single and multiple picking are kept, and only collection
    ''' management is left out below.
    ''' </summary>
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      MyBase.Menu_AppendPromptOne(menu)
    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      MyBase.Menu_AppendPromptMore(menu)
    End Sub
    ''' <summary>
    ''' This empty body means no collection-management item is added.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As System.Windows.Forms.ToolStripDropDown)
    End Sub
#End Region

  End Class

#End Region

End Namespace
