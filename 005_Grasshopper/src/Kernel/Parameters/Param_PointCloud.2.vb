' Point cloud parameter that previews its data in the viewport, bakes it into a Rhino document,
' and pairs with attributes that track a gumball visibility flag. Param_PointCloud creates
' GH_PointCloud instances and leaves casting to its base. Both of its prompts return cancel.
' Preview members call the base preview helpers, and baking walks every volatile item and records
' the id of each successful bake. Param_PointCloudAttributes reports one gumball while its flag is
' set and none otherwise; the show and hide calls only change that flag.
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.UI
Imports System.Collections.Generic
Imports Grasshopper.Kernel.Data

Namespace Grasshopper.Kernel.Parameters
  Friend Class Param_PointCloudAttributes
    Inherits GH_FloatingParamAttributes
    Implements IGH_GumballAwareAttributes
#Region "Constructor"
    Public Sub New(ByVal owner As Param_PointCloud)
      MyBase.New(owner)
    End Sub

#End Region

    ''' <summary>
    ''' The only state behind GumballCount. It starts False, so no gumball is reported until
    ''' ShowGumballs(True) is called.
    ''' </summary>
    Private m_show_gumballs As Boolean

    Public Overrides Property Selected() As Boolean
      Get
        Return MyBase.Selected
      End Get
      Set(ByVal value As Boolean)
        MyBase.Selected = value
      End Set
    End Property

    ''' <summary>
    ''' Nested mouse callback whose three handlers pass each event to the base unchanged.
    ''' </summary>
    Private Class MouseHandler : Inherits MouseCallback
      Protected Overrides Sub OnMouseDown(ByVal e As MouseCallbackEventArgs)
        MyBase.OnMouseDown(e)
      End Sub
      Protected Overrides Sub OnMouseMove(ByVal e As MouseCallbackEventArgs)
        MyBase.OnMouseMove(e)
      End Sub
      Protected Overrides Sub OnMouseUp(ByVal e As MouseCallbackEventArgs)
        MyBase.OnMouseUp(e)
      End Sub

    End Class

    ''' <summary>
    ''' Returns 1 while the flag is set and 0 otherwise. It can never exceed one because a single
    ''' Boolean drives it.
    ''' </summary>
    Public ReadOnly Property GumballCount() As Integer Implements IGH_GumballAwareAttributes.GumballCount
      Get
        If Not m_show_gumballs Then Return 0
        Return 1
      End Get
    End Property
    ''' <summary>
    ''' HideAllGumballs and ShowAllGumballs both route through ShowGumballs, so the flag has one
    ''' writer.
    ''' </summary>
    Public Sub HideAllGumballs() Implements IGH_GumballAwareAttributes.HideAllGumballs
      ShowGumballs(False)
    End Sub
    Public Sub ShowAllGumballs() Implements IGH_GumballAwareAttributes.ShowAllGumballs
      ShowGumballs(True)
    End Sub
    Public Sub ShowGumballs(show As Boolean) Implements IGH_GumballAwareAttributes.ShowGumballs
      m_show_gumballs = show
    End Sub
  End Class

  ''' <summary>
  ''' Represents a special parameter for manipulating point clouds.
  ''' </summary>
  Public Class Param_PointCloud
    Inherits GH_PersistentGeometryParam(Of GH_PointCloud)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    Public Overrides Sub CreateAttributes()
      m_attributes = New Param_PointCloudAttributes(Me)
    End Sub

    Protected Overrides Function InstantiateT() As GH_PointCloud
      Return New GH_PointCloud()
    End Function

    ''' <summary>
    ''' No conversion of its own; whatever the base cast returns is passed on.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_PointCloud
      Return MyBase.PreferredCast(data)
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_PointCloud) As GH_GetterResult
      ' Picking point clouds from Rhino is not offered, so both prompts report cancel and leave
      ' the value untouched.
      Return GH_GetterResult.cancel
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_PointCloud)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("4A0F3C7E-9B1D-4E62-8C5A-2F7B6D91E034")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Placed in the primary group and also flagged obscure.
        Return GH_Exposure.primary Or GH_Exposure.obscure
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.IconPanel_PointCloud
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String

      Dim help = Grasshopper.CentralSettings.HelpServer
      ' Without a help server, or with a browser setting other than "Grasshopper", the fixed
      ' fallback address is returned. Otherwise the bundled point cloud page is passed through the
      ' server.
      If help Is Nothing OrElse Not Grasshopper.CentralSettings.HelpBrowser = "Grasshopper" Then
        Return "http://help.example/labs/explode"
      End If

      Dim page = My.Resources.HelpResources.param_pointcloud
      If (help IsNot Nothing) Then
        Return help.ReplacePageContent(page)
      End If

      Return "http://help.example/labs/explode"

    End Function

#Region "IGH_PreviewObject Members"
    ''' <summary>
    ''' Auto-implemented and False by default; this class does not read it itself.
    ''' </summary>
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden

    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Recomputed from the current data on every read rather than cached.
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub

    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub
#End Region

#Region "IGH_BakeAwareObject Members"
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' True whenever any volatile data exists, even if none of the items can actually bake.
        Return Not VolatileData.IsEmpty
      End Get
    End Property

    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Passing Nothing makes the other overload use the document's default attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The same attributes object is used for every item baked in this call.
      If att Is Nothing Then att = doc.CreateDefaultAttributes()
      ' AllData(True) flattens every branch and skips null items.
      For Each goo As IGH_Goo In VolatileData.AllData(True)
        Dim bake_data As IGH_BakeAwareData = TryCast(goo, IGH_BakeAwareData)
        ' Items that do not implement IGH_BakeAwareData are skipped without a message.
        If bake_data Is Nothing Then Continue For
        Dim id As Guid
        ' Only ids of items whose bake reports success are added. obj_ids is appended to and never
        ' cleared, so ids from earlier calls remain.
        If bake_data.BakeGeometry(doc, att, id) Then obj_ids.Add(id)
      Next
    End Sub
#End Region

  End Class
End Namespace
