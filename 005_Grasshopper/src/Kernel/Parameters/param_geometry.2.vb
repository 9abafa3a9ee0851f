' Holds generic geometric goo as a persistent parameter that can also preview and bake its
' contents. Interactive picking goes through GH_GeometryGetter, and a null or empty pick is
' reported as cancel. Incoming objects are cast with GH_Convert.ToGeometricGoo. Once volatile data
' is collected, any GH_GeometricGooWrapper items in m_data are replaced in place by the goo they
' wrap. Viewport drawing and the clipping box are passed to the base class's Preview_ helpers, and
' baking hands all of m_data to a GH_BakeUtility.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters.Hints
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Getters
Imports Grasshopper.Kernel.Data

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents the Grasshopper Geometry Parameter
  ''' </summary>
  Public Class Param_Geometry
    Inherits GH_PersistentGeometryParam(Of IGH_GeometricGoo)
    Implements IGH_PreviewObject, IGH_BakeAwareObject, IGH_RenderAwareObject

    #Region "Constructor"

    ''' <summary>
    ''' Initializes a new instance of the Geometry parameter class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("几何体", "Geo", "包含一组通用几何体", "Params", "Geometry"))
    End Sub

    #End Region

    #Region "GetGeometry overrides"

    Protected Function PromptWrapper(ByVal iPrompt As String, ByVal maxCount As Integer, ByVal nList As List(Of IGH_GeometricGoo)) As GH_GetterResult
      Return GH_GetterResult.cancel
    End Function

    ''' <summary>
    ''' Returns cancel when the getter yields Nothing, which leaves value as Nothing. Any non-null
    ''' result counts as success.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As IGH_GeometricGoo) As GH_GetterResult
      value = GH_GeometryGetter.GetGeometry()
      If (value Is Nothing) Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function

    ''' <summary>
    ''' An empty list is treated the same as Nothing: both return cancel. A pick that selects zero
    ''' objects therefore never reports success with no data.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of IGH_GeometricGoo)) As GH_GetterResult
      values = GH_GeometryGetter.GetGeometries()
      If (values Is Nothing OrElse values.Count = 0) Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function

#End Region

    #Region "Casting overrides"

    ''' <summary>
    ''' The blank instance is a GH_GeometricGooWrapper. Wrappers like this are swapped for their
    ''' InternalGoo in OnVolatileDataCollected.
    ''' </summary>
    Protected Overrides Function InstantiateT() As IGH_GeometricGoo
      Return New GH_GeometricGooWrapper()
    End Function

    ''' <summary>
    ''' Nothing returns Nothing before any conversion is tried. Every other input goes to
    ''' GH_Convert.ToGeometricGoo, and its result is returned unchanged.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As IGH_GeometricGoo
      If (data Is Nothing) Then Return Nothing
      Return GH_Convert.ToGeometricGoo(data)
    End Function

    ''' <summary>
    ''' Calls the base first so that m_data holds the collected data. It then replaces each
    ''' GH_GeometricGooWrapper item in every branch with its InternalGoo, writing back to the same
    ''' index. Null branches, null items and other goo types are left as they are. For example, a
    ''' branch {wrapper(A), B, Nothing} becomes {A, B, Nothing}.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      MyBase.OnVolatileDataCollected()
      For p As Integer = 0 To m_data.PathCount - 1
        Dim list As List(Of IGH_GeometricGoo) = m_data.Branches(p)
        If list Is Nothing Then Continue For

        For i As Integer = 0 To list.Count - 1
          If list(i) Is Nothing Then Continue For
          If TypeOf list(i) Is GH_GeometricGooWrapper Then
            Dim wrapper As GH_GeometricGooWrapper = DirectCast(list(i), GH_GeometricGooWrapper)
            list(i) = wrapper.InternalGoo
          End If
        Next i
      Next p

    End Sub

    #End Region

    #Region "Additional Properties"

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' The Or combines two flags, the septenary tier and dropdown placement, into one exposure
        ' value.
        Return GH_Exposure.septenary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Geometry_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Geometry"
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me) With {.Title = "几何体(Geometry)参数", .Description = "表示一组空间几何体。由于Grasshopper被不断添加新类型的几何体，因此该参数的预览和转换算法可能不完整，因为它可能无法识别某些在完美世界中被视为常规几何体的数据类型。", .ContactURI = "https://support.example/"}
      html.AddRemark("请注意，当连入到几何体参数中时，向量结构目前会被转换为点。这通常不会产生任何问题，因为向量和点可以彼此实例化，但是变换矩阵在这两种类型上的作用方式不同。因此，目前还不可能对向量进行本地转换。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat
    End Function

    Protected Overrides Function Prompt_ManageCollection(ByVal values As GH_Structure(Of IGH_GeometricGoo)) As Boolean

      Return MyBase.Prompt_ManageCollection(values)
    End Function


    #End Region

    #Region "Display overrides"

    Public Class GH_GeometryProxy
      Inherits GH_GooProxy(Of IGH_GeometricGoo)

      Sub New(ByVal nValue As IGH_GeometricGoo)
        MyBase.New(nValue)
      End Sub

      ''' <summary>
      ''' Always False, so this proxy never offers parsing of text into geometry.
      ''' </summary>
      Public Overrides ReadOnly Property IsParsable() As Boolean
        Get
          Return False
        End Get
      End Property
    End Class

#End Region

#Region "Custom Preview"

    ''' <summary>
    ''' Backing field for Hidden. It starts False, meaning not hidden.
    ''' </summary>
    Private m_hidden As Boolean = False

    Public Overloads Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return Me.m_hidden
      End Get
      Set(value As Boolean)
        Me.m_hidden = value
      End Set
    End Property

    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' Recomputed by the base helper on every read; no value is cached here.
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      ' Mesh drawing is forwarded to the base helper, and wire drawing is forwarded the same way
      ' below.
      Preview_DrawMeshes(args)
    End Sub

    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

    ''' <summary>
    ''' OBSOLETE; please use IsPreviewCapable
    ''' Assumes false
    ''' </summary>
    <Obsolete(), EditorBrowsable(EditorBrowsableState.Never)>
    Public Sub AppendRenderGeometry(args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry
    End Sub

#End Region

#Region "Custom Baking"

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Depends only on whether m_data is empty, not on whether its items can actually be baked.
        Return Not m_data.IsEmpty
      End Get
    End Property

    Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Passes Nothing for the attributes to the three-argument overload.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The utility is bound to the document that owns this object. It bakes all of m_data into
      ' doc using att. The baked ids are appended to obj_ids without clearing what is already
      ' there, so the caller must pass a non-null list.
      Dim btn As New GH_BakeUtility(OnPingDocument())
      btn.BakeObjects(m_data, att, doc)
      obj_ids.AddRange(btn.BakedIds)
    End Sub

#End Region

#Region "Identity"

    Public Shared ReadOnly Property GeometryParameterID As Guid
      Get
        ' A new Guid is built from the fixed string on each read. ComponentGuid returns this same
        ' value, so the shared identity and the instance identity always agree.
        Return New Guid("{AC2BC2CB-70FB-4dd5-9C78-7E1EA97FE278}")
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return GeometryParameterID
      End Get
    End Property

#End Region

  End Class
End Namespace
