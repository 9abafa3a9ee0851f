' Lets a Grasshopper parameter hold objects of the Rhino model and draw them in the viewport
' through IGH_PreviewObject. Values are picked interactively with Rhino's object getter, filtered
' by GH_ModelObject.ObjectTypeMask. When the parameter has no wires, its referenced items are
' registered by content Id so the document can link Rhino objects back to this parameter.
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Model.Params
Imports Grasshopper.Rhinoceros.Params
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Input.Custom

Namespace Grasshopper.Rhinoceros.Model.Params
  Public Class Param_ModelObject
    Inherits GH_ModelContentParam(Of GH_ModelObject)
    Implements IGH_PreviewObject

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{1C30CBCA-3907-4E28-9003-B06352F5459C}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.octonary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelGeometry_24x24
      End Get
    End Property

    Sub New()
      MyBase.New(New GH_InstanceDescription("Model Object", "Object", "Contains a collection of model objects", "Rhino", "Objects"))
    End Sub

    Protected Overrides Function PreferredCast(data As Object) As GH_ModelObject
      Return GH_ModelObject.PreferredCast(data)
    End Function

    ''' <summary>
    ''' Auto-property backing the preview interface's hidden flag. It is a separate member from any
    ''' base Hidden, hence Overloads.
    ''' </summary>
    Public Overloads Property Hidden As Boolean Implements IGH_PreviewObject.Hidden

    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        ' Preview is only offered once the solution has produced data.
        Return Not VolatileData.IsEmpty
      End Get
    End Property

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Overloads Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

    Public Overloads Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub

    Public Overrides Sub RegisterRemoteIDs(table As GH_GuidTable)

      ' Registration only applies to locally stored values. Wired data comes from upstream and is
      ' skipped.
      If SourceCount > 0 Then Return

      Dim doc = Instances.ActiveRhinoDoc
      If doc Is Nothing Then Return

      For Each item As GH_ModelObject In PersistentData
        If item IsNot Nothing AndAlso GH_ReferencedData.IsReferencedData(item) Then
          ' Items whose reference points into another document are skipped, so the table only
          ' holds Ids from the active document.
          If doc.Equals(item.Reference.Document) Then table.Add(item.Reference.ContentId, Me)
        End If
      Next

    End Sub

    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelObject) As GH_GetterResult
      Dim go As New Input.Custom.GetObject()
      ' Reference (worksession) objects and sub-objects cannot be picked, so every pick is a whole
      ' object in the active model.
      go.ReferenceObjectSelect = False
      go.SubObjectSelect = False
      go.GeometryFilter = GH_ModelObject.ObjectTypeMask

      Select Case go.Get()
        Case Input.GetResult.Object
          Using objref = go.Object(0)
            ' The object type is checked against the mask a second time after the getter's filter.
            ' A mismatch cancels the whole prompt.
            If Not GH_ModelObject.ObjectTypeMask.HasFlag(objref.Object().ObjectType) Then Return GH_GetterResult.cancel
            value = CType(objref.Object(), GH_ModelObject)
            Return GH_GetterResult.success
          End Using
        Case Else
          Return GH_GetterResult.cancel
      End Select
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelObject)) As GH_GetterResult
      Dim go As New Input.Custom.GetObject()
      go.ReferenceObjectSelect = False
      go.SubObjectSelect = False
      go.GeometryFilter = GH_ModelObject.ObjectTypeMask

      ' A minimum of 1 and a maximum of 0 means at least one object and no upper limit.
      Select Case go.GetMultiple(1, 0)
        Case Input.GetResult.Object
          values = New List(Of GH_ModelObject)()
          For index As Integer = 0 To go.ObjectCount - 1
            Using objref = go.Object(index)
              ' Mismatched objects are dropped one by one instead of cancelling. The result is
              ' success even if every picked object was skipped and the list ends up empty.
              If Not GH_ModelObject.ObjectTypeMask.HasFlag(objref.Object().ObjectType) Then Continue For
              values.Add(CType(objref.Object(), GH_ModelObject))
            End Using
          Next
          Return GH_GetterResult.success
        Case Else
          Return GH_GetterResult.cancel
      End Select
    End Function

    Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
      MyBase.Menu_AppendPromptOne(menu)
    End Sub

    Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
      MyBase.Menu_AppendPromptMore(menu)
    End Sub

    ''' <summary>
    ''' Empty override, so nothing is appended for managing the collection.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
    End Sub

  End Class
End Namespace
