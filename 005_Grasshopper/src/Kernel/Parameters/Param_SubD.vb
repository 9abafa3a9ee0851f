Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Getters
Imports Rhino
Imports Grasshopper.Documentation
Imports Grasshopper.GUI
Imports GH_IO.Serialization
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' SubD parameters handles collections of <see cref="GH_SubD"/> data types. 
  ''' </summary>
  Public Class Param_SubD
    Inherits GH_PersistentGeometryParam(Of GH_SubD)
    Implements IGH_PreviewObject, IGH_BakeAwareObject, IGH_RenderAwareObject

    ''' <summary>
    ''' Registers the parameter with "SubD" as both name and nickname, under the Params tab and its
    ''' Geometry subcategory.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("SubD", "SubD", "Contains a collection of SubDs", "Params", "Geometry"))
    End Sub

    ''' <summary>
    ''' Gives the generic base class a way to create a blank GH_SubD when it needs a new instance of
    ''' its data type.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_SubD
      Return New GH_SubD()
    End Function
    ''' <summary>
    ''' Only a raw SubD is wrapped here. Anything else returns Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_SubD
      ' TypeOf ... Is matches SubD and any type derived from it, so derived instances are wrapped
      ' as well.
      If (TypeOf (data) Is SubD) Then
        Return New GH_SubD(CType(data, SubD))
      End If
      Return Nothing
    End Function

#Region "UI Methods"
    Protected Overrides Function Prompt_Singular(ByRef value As GH_SubD) As GH_GetterResult
      ' Only a Nothing result from the getter becomes a cancel. Any object it returns counts as
      ' success.
      value = GH_SubDGetter.GetSubD()
      If (value Is Nothing) Then
        Return GH_GetterResult.cancel
      End If
      Return GH_GetterResult.success
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_SubD)) As GH_GetterResult
      values = GH_SubDGetter.GetSubDs()
      ' A null or empty selection counts as a cancel, not as an empty success.
      If (values Is Nothing OrElse values.Count = 0) Then
        Return GH_GetterResult.cancel
      End If
      Return GH_GetterResult.success
    End Function

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Both flags are combined with a bitwise Or. The Surface parameter uses tertiary alone.
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_SubD_24x24
      End Get
    End Property
#End Region

#Region "IGH_PreviewObject"
    ''' <summary>
    ''' Starts False and changes only through the Hidden setter. No other member of this class reads
    ''' it.
    ''' </summary>
    Dim m_hidden As Boolean = False
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set
        m_hidden = Value
      End Set
    End Property
    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        ' Always True, whether or not any data is present. IsBakeCapable, by contrast, depends on
        ' the data.
        Return True
      End Get
    End Property
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Delegates to the base helper on every read. This class keeps no box of its own.
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

#End Region

#Region "IGH_RenderAwareObject"
    ''' <summary>
    ''' Kept only to satisfy the interface, and it adds no render geometry.
    ''' </summary>
    <System.Obsolete>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public Sub AppendRenderGeometry(args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry
    End Sub

#End Region

#Region "IGH_BakeAwareObject"
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered only when volatile data exists.
        Return Not m_data.IsEmpty
      End Get
    End Property
    Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Bakes with Nothing as the attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' A new utility is created on each call and tied to the document that owns this parameter,
      ' so the IDs read below come from this call's instance only.
      Dim bakeutil As New GH_BakeUtility(OnPingDocument())
      ' The whole m_data tree is passed in one call together with the caller's attributes. The
      ' attributes are Nothing when the two-argument overload is used.
      bakeutil.BakeObjects(m_data, att, doc)
      ' Baked IDs are appended to the caller's list and never replace its contents.
      obj_ids.AddRange(bakeutil.BakedIds)
    End Sub
#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' A new Guid is built from the same literal on every call, so the identifier never changes
        ' between calls or sessions.
        Return New Guid("{89CD1A12-0007-4581-99BA-66578665E610}")
      End Get
    End Property

  End Class
End Namespace
