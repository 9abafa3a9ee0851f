Imports System.Drawing
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Getters

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Parameter for a collection of points, stored in Grasshopper.Kernel.Types.GH_Point.
  ''' </summary>
  Public Class Param_Point
    Inherits GH_PersistentGeometryParam(Of GH_Point)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject

    ''' <summary>
    ''' Backs the Hidden flag of the preview interface. It is only stored here: DrawViewportWires
    ''' draws without checking it.
    ''' </summary>
    Private m_hidden As Boolean = False

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Point", "Pt", "Contains a collection of three-dimensional points", "Params", "Geometry"))
    End Sub

    Public Overrides Sub CreateAttributes()
      m_attributes = New Param_PointAttributes(Me)
    End Sub

    Protected Overrides Function InstantiateT() As GH_Point
      Return New GH_Point()
    End Function

    Protected Overrides Function PreferredCast(data As Object) As GH_Point
      ' Only a bare Point3d is wrapped here. Every other type returns Nothing, so this override
      ' converts nothing else.
      If TypeOf data Is Point3d Then Return New GH_Point(DirectCast(data, Point3d))
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Point) As GH_GetterResult
      ' The getter returns Nothing when the pick is abandoned, which maps to cancel; any point
      ' returned is a success.
      value = New GH_PointGetter().GetPoint()
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Point)) As GH_GetterResult
      values = New GH_PointGetter().GetPoints()
      ' An empty list is treated like Nothing, so a pick that ends with zero points is a cancel
      ' rather than an empty success.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' The fixed id identifies this parameter type when documents are saved and loaded, so it
        ' must stay constant.
        Return New Guid("{23B68989-5A94-4305-B81B-AB5E76EB02C5}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Point_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me) With {
        .Title = "Point parameter",
        .Description = "Represents a collection of three-dimensional points. Point parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      }
      html.AddRemark("Points can be referenced from point objects in the Rhino model or stored inside the parameter.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function

#Region "preview"
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(value As Boolean)
        m_hidden = value
      End Set
    End Property
    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' The box comes from the base class over the stored points, so the preview bounds follow
        ' whatever data the parameter holds.
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    ''' <summary>
    ''' Points have no meshes, so the mesh pass draws nothing and all point drawing happens in the
    ''' wire pass.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub
#End Region

#Region "bake"
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered only when the data tree holds something; an empty parameter reports it
        ' cannot bake.
        Return Not m_data.IsEmpty
      End Get
    End Property
    Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' This overload passes Nothing for the attributes and leaves their handling to the
      ' three-argument overload and GH_BakeUtility.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The utility is bound to the document this parameter belongs to. The ids of the new Rhino
      ' objects are appended to the caller's list, so entries already in obj_ids are kept.
      Dim bake_utility As New GH_BakeUtility(OnPingDocument())
      bake_utility.BakeObjects(m_data, att, doc)
      obj_ids.AddRange(bake_utility.BakedIds)
    End Sub
#End Region
  End Class
End Namespace
