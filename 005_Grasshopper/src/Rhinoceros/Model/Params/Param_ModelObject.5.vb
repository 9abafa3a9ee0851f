' Holds model objects as parameter data, previews them through the base class preview helpers and
' lets the user pick document objects in Rhino. Picked objects are stored by object id only, and
' reference objects and sub-object picks are excluded. When the parameter has no wired sources,
' each referenced item in its persistent data is registered in the guid table under its id.
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Model.Params
  Public Class Param_ModelObject : Inherits GH_ModelContentParam(Of GH_ModelObject) : Implements IGH_PreviewObject

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Model Object", "Object", "Contains a collection of model objects", "Params", "Objects"))
    End Sub

#Region " Component Properties "
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{1C30CBCA-3907-4E28-9003-B06352F5459C}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ModelGeometry_24x24
      End Get
    End Property
#End Region

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_ModelObject
      Return TryCast(data, GH_ModelObject.Attributes)
    End Function

#Region "Preview features"
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
    Public Overloads ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        ' The parameter can preview whenever there is any volatile data to draw.
        Return Me.VolatileData.IsEmpty = False
      End Get
    End Property
    Public Overloads ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Me.Preview_ComputeClippingBox()
      End Get
    End Property

    Public Overloads Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Me.Preview_DrawWires(args)
    End Sub

    Public Overloads Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Me.Preview_DrawMeshes(args)
    End Sub
#End Region

    Public Overrides Sub RegisterRemoteIDs(ByVal table As GH_GuidTable)

      ' A wired parameter takes its data from its sources, so only stand-alone persistent data
      ' registers ids.
      If SourceCount > 0 Then Return

      ' Null entries and items not referenced to a document object are skipped.
      For Each goo As IGH_GeometricGoo In PersistentData
        If goo Is Nothing Then Continue For

        If goo.IsReferencedGeometry Then
          table.Add(goo.ReferenceID, Me)
        End If
      Next
    End Sub

#Region " IO "
#End Region

#Region " Prompting "
    Protected Overrides Function Prompt_Singular(ByRef value As GH_ModelObject) As GH_GetterResult

      Dim go As New Rhino.Input.Custom.GetObject()
      With go
        ' Reference objects and sub-object picks are rejected, so each result is a whole,
        ' non-reference object.
        .ReferenceObjectSelect = False
        .SubObjectSelect = False

      End With

      Dim rc As Rhino.Input.GetResult = go.Get

      If rc = Rhino.Input.GetResult.Object Then

        Dim obj As Rhino.DocObjects.ObjRef = go.Object(0)
        ' Only the picked object's id is kept.
        value = New GH_ModelObject(obj.ObjectId)
        Return GH_GetterResult.success
      Else
        Return GH_GetterResult.cancel
      End If
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_ModelObject)) As GH_GetterResult
      Dim go As New Rhino.Input.Custom.GetObject()
      With go
        .ReferenceObjectSelect = False
        .SubObjectSelect = False
      End With

      ' At least one object is required, and 0 as the maximum places no upper limit.
      Dim rc As Rhino.Input.GetResult = go.GetMultiple(1, 0)

      If rc = Rhino.Input.GetResult.Object Then
        values = New List(Of GH_ModelObject)

        ' Each picked object becomes one entry in the result list.
        For i As Integer = 0 To go.ObjectCount - 1
          Dim obj As Rhino.DocObjects.ObjRef = go.Object(i)
          values.Add(New GH_ModelObject(obj.ObjectId))
        Next i

        Return GH_GetterResult.success
      Else
        Return GH_GetterResult.cancel
      End If
    End Function
#End Region

#Region " UI methods "
    Protected Overrides Sub Menu_AppendPromptOne(ByVal menu As ToolStripDropDown)
      MyBase.Menu_AppendPromptOne(menu)
    End Sub
    Protected Overrides Sub Menu_AppendPromptMore(ByVal menu As ToolStripDropDown)
      MyBase.Menu_AppendPromptMore(menu)
    End Sub
    ''' <summary>
    ''' Empty override, so no collection-management items are added to the menu.
    ''' </summary>
    Protected Overrides Sub Menu_AppendManageCollection(ByVal menu As ToolStripDropDown)
    End Sub
#End Region

  End Class
End Namespace
