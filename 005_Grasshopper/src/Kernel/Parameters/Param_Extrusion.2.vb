' Wraps a collection of Rhino extrusions as a persistent geometry parameter that users can fill by
' picking objects, that draws its contents in viewports and that can bake them into a Rhino
' document. PreferredCast wraps an incoming Extrusion directly and returns Nothing for every other
' value. The preview members hand the work to base helpers, so the only preview state kept here is
' the hidden flag. Baking goes through the two-argument overload into the three-argument one,
' which passes m_data to GH_BakeUtility and adds the resulting ids to the caller's list.
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents a persistent parameter holding a collection of Extrusion geometry.
  ''' </summary>
  Public Class Param_Extrusion
    Inherits GH_PersistentGeometryParam(Of Types.GH_Extrusion)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject
    Implements IGH_RenderAwareObject

    '================================================================================
    '   CONSTRUCTOR
    '================================================================================

    ''' <summary>
    ''' Initializes a new instance of the Param_Extrusion class.
    ''' </summary>
    Public Sub New()
      ' Passes the display name, nickname, description, category and subcategory to the base
      ' description, in that order.
      MyBase.New(New GH_InstanceDescription("挤出体", "Extrusion", "包含一组挤出体对象", "参数", "几何"))
    End Sub

    ''' <summary>
    ''' Backing field for Hidden; it starts False, so the contents are previewed until the user
    ''' hides them.
    ''' </summary>
    Private m_hidden As Boolean = False

    '================================================================================
    '   OVERRIDES
    '================================================================================

    ''' <summary>
    ''' Exposure override for this param.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' The flags are OR-ed, so the parameter sits in the tertiary section and is listed inside
        ' a dropdown.
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property
    ''' <summary>
    ''' Icon override for this param.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Extrusion_24x24
      End Get
    End Property
    ''' <summary>
    ''' Builds the help page by setting title and description, adding three remarks in the same
    ''' black-on-white palette, and then rendering everything with HtmlFormat.
    ''' </summary>
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me) With {
          .Title = "挤出体 参数",
          .Description = "表示一组挤出几何体的集合。" & vbLf & "若挤出对象仅含一个面，Grasshopper 将其视为曲面。",
          .ContactURI = "https://forum.example/"
        }
      html.AddRemark("挤出数据既可在 Grasshopper 网络内部由其他组件继承而来，也可引用 Rhino 模型中的现有对象。若引用 Rhino 中的挤出对象，当前 Grasshopper 网络将依赖该 Rhino 模型。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("挤出体可由其他 Brep 或盒子实例化生成。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("如果遇到无法转换的数据，该参数将为每个失败的转换生成一条错误信息。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function

    '/<summary>
    '/Retrieve a new, empty instance of this goo class.
    ' '</summary>
    Protected Overrides Function InstantiateT() As Types.GH_Extrusion
      Return New Types.GH_Extrusion()
    End Function

    ''' <summary>
    ''' Only values whose runtime type is Extrusion (or derived from it) are wrapped here; every
    ''' other input, including Nothing, yields Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As Types.GH_Extrusion
      If TypeOf data Is Extrusion Then
        Return New Types.GH_Extrusion(DirectCast(data, Extrusion))
      End If
      Return Nothing
    End Function

    '/<summary>
    '/Prompts for a single extrusion.
    ' '</summary>
    '/<param name="value">Value to be filled in.</param>
    ' '<returns>Result code</returns>
    Protected Overrides Function Prompt_Singular(ByRef value As Types.GH_Extrusion) As GH_GetterResult
      ' The getter yields Nothing when the user aborts, and that is reported as cancel, leaving
      ' value as Nothing.
      value = Getters.GH_ExtrusionGetter.GetExtrusion()
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    '/<summary>
    '/Prompts for multiple extrusions.
    ' '</summary>
    '/<param name="values">Values to be filled in.</param>
    ' '<returns>Result code</returns>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of Types.GH_Extrusion)) As GH_GetterResult
      values = Getters.GH_ExtrusionGetter.GetExtrusions()
      ' A Nothing list and an empty list both count as cancel, so a success result always carries
      ' at least one item.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

#Region "IGH_PreviewObject"
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(ByVal value As Boolean)
        m_hidden = value
      End Set
    End Property

    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' The box is recomputed from the current data by the base helper each time this property
        ' is read.
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub

    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

    <Obsolete>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public Sub AppendRenderGeometry(ByVal args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry
    End Sub
#End Region

#Region "IGH_BakeAwareObject"
    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered only while the data tree holds at least one item.
        Return Not m_data.IsEmpty
      End Get
    End Property

    Public Overloads Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Passes Nothing as the attributes; the three-argument overload forwards att unchanged to
      ' the bake utility.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Overloads Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The utility is built for the owning Grasshopper document, and BakeObjects writes m_data
      ' into doc with att. BakedIds are appended to obj_ids rather than replacing its contents, so
      ' obj_ids must already exist.
      Dim bakedData As New GH_BakeUtility(OnPingDocument())
      bakedData.BakeObjects(m_data, att, doc)
      obj_ids.AddRange(bakedData.BakedIds)
    End Sub
#End Region

    '/<summary>
    '/Gets the unique ID for this parameter.
    ' '</summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' A new Guid is parsed from the same constant on every read, so the value never changes;
        ' it must stay fixed because it identifies this parameter type.
        Return New Guid("{F638F034-5CE2-4536-8FA5-2C6AB8E9456C}")
      End Get
    End Property
  End Class
End Namespace
