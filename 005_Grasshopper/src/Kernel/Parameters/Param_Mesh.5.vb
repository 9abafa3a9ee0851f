' Holds mesh wrappers as a persistent geometry parameter and connects them to Rhino. Raw Rhino
' meshes are wrapped on input, and viewport getters supply the meshes the user picks. Preview
' calls draw shaded faces or edges depending on the document's preview mode, and baking writes
' each stored item into a Rhino document. The only state this class adds is the preview visibility
' flag, which starts cleared. Bake members read the stored data directly, while clipping and
' drawing go through base preview helpers.
Imports System.Collections.Generic

Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports System.Drawing

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Getters

Namespace Grasshopper.Kernel.Parameters
    ''' <summary>
    ''' Component parameter that holds Mesh data.
    ''' </summary>
    Public Class Param_Mesh
        Inherits GH_PersistentGeometryParam(Of GH_Mesh)
        Implements IGH_BakeAwareObject, IGH_PreviewObject

        ''' <summary>
        ''' Initializes a new instance of the Mesh parameter class.
        ''' </summary>
        Public Sub New()
            ' The instance description supplies name, nickname, description, category and
            ' subcategory. The hidden flag is cleared, so new instances are not hidden in the
            ' viewport.
            MyBase.New(New GH_InstanceDescription("网格", "Mesh", "包含一组多边形网格", "Params", "Geometry"))
            Me.m_hidden = False
        End Sub
        ''' <summary>
        ''' Gives the generic base a fresh, empty mesh wrapper whenever it needs a blank item.
        ''' </summary>
        Protected Overrides Function InstantiateT() As GH_Mesh
            Return New GH_Mesh()
        End Function
        ''' <summary>
        ''' Only a raw Rhino Mesh is wrapped here. Every other input, including an existing GH_Mesh,
        ''' yields Nothing from this method.
        ''' </summary>
        Protected Overrides Function PreferredCast(data As Object) As GH_Mesh
            If TypeOf data Is Mesh Then Return New GH_Mesh(DirectCast(data, Mesh))
            Return Nothing
        End Function

        ''' <summary>
        ''' A Nothing from the getter, such as when picking is aborted, is reported as cancel and
        ''' leaves value as Nothing.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As GH_Mesh) As GH_GetterResult
            value = GH_MeshGetter.GetMesh()
            If value Is Nothing Then Return GH_GetterResult.cancel
            Return GH_GetterResult.success
        End Function
        ''' <summary>
        ''' A Nothing list and an empty list are both reported as cancel, so a pick that selects
        ''' nothing looks the same as an aborted one.
        ''' </summary>
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Mesh)) As GH_GetterResult
            values = GH_MeshGetter.GetMeshes()
            If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
            Return GH_GetterResult.success
        End Function

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.tertiary
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Mesh_24x24
            End Get
        End Property

        ''' <summary>
        ''' Builds the help page by adding a title, a description and four remarks to a formatter
        ''' bound to this object, then rendering it to an HTML string.
        ''' </summary>
        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim html As New GH_HtmlFormatter(Me)
            html.Title = "网格（Mesh）参数"
            html.Description = "表示一组<a/ href=""http://en.wikipedia.org/wiki/Polygon_mesh"" target=""_blank"">网格几何体</a>。Rhino中的网格仅由三角形和四边形的网格面组成。网格总是包含顶点数组，法向数组（每个顶点一个）和一个面数组。网格也可以包含顶点纹理坐标和色彩。"
            html.ContactURI = "support@plugin.example"

            html.AddRemark("网格数据可以从Grasshopper网络中的其他电池继承，也可以在Rhino模型中引用对象。若你引用现有的网格，这个Grasshopper网络将依赖于你当前的Rhino模型。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("网格像其他对象一样绘制，除非它们具有False-Color数据集。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("网格几何体可以从其他网格和方盒实例化。其他曲面类型尚未能自动网格化。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

            Return html.HtmlFormat()
        End Function

        ''' <summary>
        ''' Private hidden data container.
        ''' </summary>
        Private m_hidden As Boolean
        ''' <summary>
        ''' Gets or sets the hidden state of the preview of this object in the Rhino viewport.
        ''' </summary>
        Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
            Get
                Return m_hidden
            End Get
            Set(value As Boolean)
                m_hidden = value
            End Set
        End Property
        ''' <summary>
        ''' Reports preview support unconditionally, whether or not any data is stored.
        ''' </summary>
        Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
            Get
                Return True
            End Get
        End Property
        ''' <summary>
        ''' Recomputed through the base helper on every read; nothing is cached here.
        ''' </summary>
        Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
            Get
                Return Preview_ComputeClippingBox()
            End Get
        End Property
        ''' <summary>
        ''' Shaded faces are drawn only when both conditions hold: the preview mode is Shaded and
        ''' the display pipeline supports shading.
        ''' </summary>
        Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
            If args.Document.PreviewMode <> GH_PreviewMode.Shaded Then Exit Sub
            If args.Display.SupportsShading = False Then Exit Sub
            Preview_DrawMeshes(args)
        End Sub
        ''' <summary>
        ''' In Wireframe mode edges are always drawn. In Shaded mode they are drawn only when the
        ''' global mesh-edge setting is on. Any other mode draws no wires.
        ''' </summary>
        Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
            Select Case args.Document.PreviewMode
                Case GH_PreviewMode.Wireframe : Preview_DrawWires(args)
                Case GH_PreviewMode.Shaded : If CentralSettings.PreviewMeshEdges Then Preview_DrawWires(args)
            End Select
        End Sub

        ''' <summary>
        ''' True as soon as the stored tree has at least one item, even if that item later fails to
        ''' bake.
        ''' </summary>
        Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
            Get
                Return Not Me.m_data.IsEmpty
            End Get
        End Property
        ''' <summary>
        ''' Forwards Nothing attributes, which the full overload replaces with the document's
        ''' defaults.
        ''' </summary>
        Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            BakeGeometry(doc, Nothing, obj_ids)
        End Sub
        ''' <summary>
        ''' Each non-null item bakes itself with the shared attributes. Only IDs of successful bakes
        ''' are appended, so three items with one failure add two IDs.
        ''' </summary>
        Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            If att Is Nothing Then att = doc.CreateDefaultAttributes()

            For Each Obj As IGH_BakeAwareData In m_data
                If Obj Is Nothing Then Continue For

                Dim guid As Guid
                If Obj.BakeGeometry(doc, att, guid) Then
                    obj_ids.Add(guid)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Gets the unique ID for this parameter type.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{1E936DF3-0EEA-4246-8549-514CB8862B7A}")
            End Get
        End Property
    End Class
End Namespace
