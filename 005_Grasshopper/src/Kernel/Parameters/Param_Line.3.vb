' Implements the parameter for straight line segments stored as GH_Line. Lines can be picked in
' Rhino through GH_LineGetter. The stored lines are drawn as wires in the viewport, bounded by a
' clipping box built from their extents, and baked into a Rhino document through GH_BakeUtility.
' LineThroughBox is a shared helper that trims a line to the span that a bounding box covers along
' it.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq

Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Getters

Namespace Grasshopper.Kernel.Parameters
    ''' <summary>
    ''' Provides a base class for line parameters.
    ''' Derived classes store the data in Grasshopper.Kernel.Types.GH_Line.
    ''' </summary>
    Public Class Param_Line
        Inherits GH_PersistentParam(Of GH_Line)
        Implements IGH_PreviewObject
        Implements IGH_BakeAwareObject

        ''' <summary>
        ''' Initializes a new instance of the Param_Line class.
        ''' </summary>
        Public Sub New()
            ' Registers name, nickname, description, category and subcategory with the base class.
            MyBase.New(New GH_InstanceDescription("直线", "Line", "包含一组线段", "参数", "几何"))
        End Sub

        #Region "IGH_InstanceDescription"

        ''' <summary>
        ''' This region overrides the typical component interface.
        ''' </summary>

        Protected Overrides Function InstantiateT() As GH_Line
            ' Blank GH_Line handed out whenever the base class needs a new empty item.
            Return New GH_Line()
        End Function

        ''' <summary>
        ''' Wraps a raw Rhino Line struct directly. For any other input this method gives Nothing.
        ''' </summary>
        Protected Overrides Function PreferredCast(data As Object) As GH_Line
            If TypeOf data Is Line Then
                Return New GH_Line(CType(data, Line))
            End If

            Return Nothing
        End Function

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                ' Fixed identity of this parameter type in saved definitions.
                Return New Guid("{8529DBDF-9B6F-42e9-8E1F-C7A2BDE56A70}")
            End Get
        End Property

        Public Overrides ReadOnly Property TypeName As String
            Get
                Return "Line"
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                ' Places the parameter in the secondary toolbar group.
                Return GH_Exposure.secondary
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Line_24x24
            End Get
        End Property

        ''' <summary>
        ''' Opens a getter to acquire a Line element.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As GH_Line) As GH_GetterResult
            ' A Nothing from the getter is treated as the user cancelling.
            value = GH_LineGetter.GetLine()
            If value Is Nothing Then
                Return GH_GetterResult.cancel
            End If

            Return GH_GetterResult.success
        End Function

        ''' <summary>
        ''' Opens a getter to acquire several Line elements.
        ''' </summary>
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Line)) As GH_GetterResult
            ' Both a Nothing and an empty list count as cancel, so success always means at least
            ' one line.
            values = GH_LineGetter.GetLines()
            If values Is Nothing OrElse values.Count = 0 Then
                Return GH_GetterResult.cancel
            End If

            Return GH_GetterResult.success
        End Function

        Protected Friend Overrides Function HtmlHelp_Source() As String
            ' Help page made up of a description and remarks on domain, interpretation and
            ' conversions.
            Dim html As New GH_HtmlFormatter(Me) With {.Title = "直线 参数", .Description = "表示一组直线图元。" & vbLf & "直线在内部以参数化（非 NURBS）曲线的形式存储，因此无法与 Rhino 模型中的线性曲线对象直接关联，因为 Rhino 中的直线并不保证始终保持为直线。" & Environment.NewLine & "直线参数 能够存储持久数据。您可以通过参数右键菜单设置持久记录（内化数据）。", .ContactURI = "https://discourse.teltera.com/"
            }

            html.AddRemark("直线始终拥有 0 至 1（0.0  1.0）的区间。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("请注意：某些组件将直线视为有限线段，而另一些组件则将其视为无限射线。如有疑问，请查阅相关组件的帮助主题。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("直线可由其他参数化直线或线性曲线实例化。尽管直线参数不接受 Rhino 对象引用，但当输入为线性 NURBS 曲线时仍能识别。因此，即使将直线传入接受并输出曲线几何的组件，最终仍可能得到有效的直线。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("如果遇到无法转换的数据，该参数将为每个失败的转换生成一条错误信息。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

            Return html.HtmlFormat()
        End Function

#End Region

        #Region "Properties"
        ''' <summary>
        ''' Preview visibility flag. It is only stored here and read back through Hidden.
        ''' </summary>
        Private m_hidden As Boolean = False
        Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
            Get
                Return m_hidden
            End Get
            Set(value As Boolean)
                m_hidden = Value
            End Set
        End Property
        ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
            Get
                ' Lines always take part in preview; whether they are actually drawn depends on
                ' Hidden.
                Return True
            End Get
        End Property

        ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
            Get
                ' Starts empty, so with no data, or only invalid or null lines, the box stays
                ' BoundingBox.Empty.
                Dim bbox As BoundingBox = BoundingBox.Empty

                If Not m_data.IsEmpty Then
                    ' NonNulls skips null entries. Invalid lines are filtered out next, so neither
                    ' can widen the box.
                    For Each lineGoo As GH_Line In m_data.NonNulls
                        If lineGoo.IsValid Then
                            bbox.Union(lineGoo.Boundingbox)
                        End If
                    Next
                    Return bbox
                Else
                    Return bbox
                End If
            End Get
        End Property

        ''' <summary>
        ''' Lines have no surfaces, so nothing is drawn in the shaded-mesh pass.
        ''' </summary>
        Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
        End Sub

        Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
            ' All line drawing happens here through the base class's wire preview.
            Preview_DrawWires(args)
        End Sub
        #End Region

        #Region "Baking"
        ''' <summary>
        ''' Is this param capable of baking?
        ''' </summary>
        Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
            Get
                ' Bakeable whenever any data exists, even if every item is null or invalid. Such
                ' items are skipped during baking.
                Return Not m_data.IsEmpty
            End Get
        End Property

        ''' <summary>
        ''' Bake all preview geometry to a Rhino document.
        ''' </summary>
        Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            ' Bakes with Nothing as attributes, leaving the choice of attributes to the bake
            ' utility.
            BakeGeometry(doc, Nothing, obj_ids)
        End Sub

        ''' <summary>
        ''' Bake all preview geometry to a Rhino document.
        ''' If an object cannot be baked, it will be silently ignored. 
        ''' </summary>
        ''' <param name="doc">Document to bake to.</param>
        ''' <param name="att">Baking attributes.</param>
        ''' <param name="obj_ids">Baking ids.</param>
        Public Sub BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            ' The utility is tied to the owning Grasshopper document. The ids it produced are
            ' appended to the caller's list, not put in its place.
            Dim bake_utility As New GH_BakeUtility(OnPingDocument())
            bake_utility.BakeObjects(m_data, att, doc)
            obj_ids.AddRange(bake_utility.BakedIds)
        End Sub
        #End Region

        ''' <summary>
        ''' Returns the part of P's line that spans box B. Each of the 8 corners is projected onto
        ''' the infinite line through P, and the new segment runs from the lowest to the highest
        ''' parameter found. For example, with P from (0,0,0) to (1,0,0) and B from (2,-1,-1) to
        ''' (5,1,1), the parameters are 2 and 5, giving (2,0,0) to (5,0,0). The result lies on P's
        ''' line even when that line misses the box. An invalid line or box gives Line.Unset.
        ''' </summary>
        Public Shared Function LineThroughBox(P As Line, B As BoundingBox) As Line
            If Not P.IsValid Then Return Line.Unset
            If Not B.IsValid Then Return Line.Unset

            Dim T(7) As Double
            ' Corners 0 to 3 are the bottom face (z = 0 in the box's normalised coordinates), and
            ' corners 4 to 7 are the top face.
            T(0) = P.ClosestParameter(B.PointAt(0, 0, 0))
            T(1) = P.ClosestParameter(B.PointAt(1, 0, 0))
            T(2) = P.ClosestParameter(B.PointAt(1, 1, 0))
            T(3) = P.ClosestParameter(B.PointAt(0, 1, 0))

            T(4) = P.ClosestParameter(B.PointAt(0, 0, 1))
            T(5) = P.ClosestParameter(B.PointAt(1, 0, 1))
            T(6) = P.ClosestParameter(B.PointAt(1, 1, 1))
            T(7) = P.ClosestParameter(B.PointAt(0, 1, 1))

            ' Despite its name, the array holds both values: index 0 is the running minimum and
            ' index 1 is the running maximum, seeded so that the first corner replaces both.
            Dim Tmin() As Double = {Double.MaxValue, Double.MinValue}

            For i As Integer = 0 To 7
                Tmin(0) = Math.Min(Tmin(0), T(i))
                Tmin(1) = Math.Max(Tmin(1), T(i))
            Next

            ' The direction of P is kept: the new start is at the lower parameter.
            Return New Line(P.PointAt(Tmin(0)), P.PointAt(Tmin(1)))
        End Function
    End Class
End Namespace
