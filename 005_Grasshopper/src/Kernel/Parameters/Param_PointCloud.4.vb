' Defines the Grasshopper parameter that holds point cloud geometry, either fed from upstream
' components or kept as persistent data picked in Rhino. PreferredCast wraps raw
' Rhino.Geometry.PointCloud objects in GH_PointCloud. The two Prompt methods turn the getter's
' result into success or cancel. Preview and baking go through inherited helpers: ClippingBox and
' both Draw methods call the base Preview_ methods, and BakeGeometry hands m_data to
' GH_BakeUtility. The constructor and the Hidden property share the inherited _Hidden field.
Option Strict Off
Option Explicit On

Imports System
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System.Collections.Generic

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_PointCloud
    Inherits GH_PersistentGeometryParam(Of GH_PointCloud)
    Implements IGH_PreviewObject, IGH_BakeAwareObject

    ''' <summary>
    ''' Preview starts switched on, because _Hidden is cleared after the base constructor has run.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Point Cloud", "PCloud", "Contains a collection of point clouds", "Params", "Geometry"))
      _Hidden = False
    End Sub
    '/// <summary>
    '/// Always create Param_PointCloudAttributes for this parameter.
    '/// </summary>
    Public Overrides Sub CreateAttributes()
      m_attributes = New Param_PointCloudAttributes(Me)
    End Sub

#Region "Customisation"
    ''' <summary>
    ''' Factory for a new, empty GH_PointCloud of this parameter's data type.
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_PointCloud
      Return New GH_PointCloud()
    End Function

    ''' <summary>
    ''' Only a Rhino.Geometry.PointCloud is wrapped here. Every other input, including Nothing,
    ''' returns Nothing, so this method offers no direct conversion for it.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_PointCloud
      If TypeOf data Is Rhino.Geometry.PointCloud Then
        Return New GH_PointCloud(DirectCast(data, Rhino.Geometry.PointCloud))
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' A Nothing result from the getter is reported as cancel, and any returned object counts as
    ''' success.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_PointCloud) As GH_GetterResult
      value = Getters.GH_PointCloudGetter.GetPointCloud()
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    ''' <summary>
    ''' Both a Nothing list and an empty list count as cancel, so success always carries at least
    ''' one point cloud.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_PointCloud)) As GH_GetterResult
      values = Getters.GH_PointCloudGetter.GetPointClouds()
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
#End Region

#Region "Exposure & Icon"
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{850B6368-FF26-48CE-9773-AC554FFBAEEF}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Bitwise Or combines the septenary section flag with the dropdown flag into one exposure
        ' value.
        Return GH_Exposure.septenary Or GH_Exposure.dropdown
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_PointCloud_24x24
      End Get
    End Property
#End Region

#Region "Docs"
    ''' <summary>
    ''' Builds the help page: a formatter seeded with title, description and contact, four
    ''' black-on-white remarks appended in order, then rendered to an HTML string by HtmlFormat.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim _doc As New GUI.HTML.GH_HtmlFormatter(Me) With {
        .Title = "Point Cloud parameter",
        .Description = "Represents a collection of <a/ href=""https://en.wikipedia.org/wiki/Point_cloud"" target=""_blank"">Point Cloud geometry</a>. " &
                       "Point Clouds in Rhino consist in a set of three-dimension points." &
                       "Point Clouds can optionally contain colours, normals and a values per point.",
        .ContactURI = "https://discourse.teltera.com/"
      }
      _doc.AddRemark("Point Cloud data can either be inherited from other components inside the Grasshopper Network, or they can be referenced objects " &
                     "in the Rhino model. If you reference an existing Point Cloud, this Grasshopper Network becomes dependent to your current Rhino model.",
                     GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)

      _doc.AddRemark("Point Cloud are drawn like other objects, unless they have Color data set.",
                     GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)

      _doc.AddRemark("Point Cloud geometry can instantiate itself from other Point Clouds and from many other geometry types.",
                     GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
      _doc.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion",
                     GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)

      Return _doc.HtmlFormat()
    End Function
#End Region

#Region "IGH_PreviewObject Members"
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' Backed by the inherited _Hidden field, the same one the constructor clears. The setter
    ''' writes only when the value actually changes.
    ''' </summary>
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return _Hidden
      End Get
      Set(value As Boolean)
        If _Hidden <> value Then
          _Hidden = value
        End If
      End Set
    End Property
    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        ' Point clouds can always be previewed, whatever data the parameter holds.
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Recomputed by the base helper on every access rather than cached here.
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      ' Point clouds are drawn in both the mesh pass and the wire pass, each delegated to the
      ' matching base helper.
      Preview_DrawMeshes(args)
    End Sub
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub
#End Region

#Region "IGH_BakeAwareObject Members"
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered only when m_data holds something.
        Return Not m_data.IsEmpty
      End Get
    End Property

    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Passes Nothing for the attributes and forwards to the full overload.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The bake utility is bound to the document that owns this parameter, and all of m_data is
      ' baked. The new object ids are appended to the caller's list without clearing it.
      Dim bake = New GH_BakeUtility(OnPingDocument)
      bake.BakeObjects(m_data, att, doc)
      obj_ids.AddRange(bake.BakedIds)
    End Sub
#End Region
  End Class
End Namespace
