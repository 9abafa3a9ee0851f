' Stores planes as a persistent parameter and connects them to Rhino. Raw Rhino planes are wrapped
' on input, and viewport getters supply the planes the user picks. Each valid plane draws itself
' in the wire preview pass, using the selection colour when the parameter is selected, and baking
' writes each item into a Rhino document. The only extra state is the preview visibility flag,
' which starts cleared. A shared helper, PlaneThroughBox, builds a plane surface on a given plane
' that covers a bounding box's projection with a one-unit margin.
Imports System.Collections.Generic

Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports System.Drawing

Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Getters
Imports Grasshopper.Kernel.Attributes

Namespace Grasshopper.Kernel.Parameters
    ''' <summary>
    ''' Component parameter that holds Plane data.
    ''' </summary>
    Public Class Param_Plane
        Inherits GH_PersistentParam(Of GH_Plane)
        Implements IGH_BakeAwareObject, IGH_PreviewObject

        ''' <summary>
        ''' Initializes a new instance of the Plane parameter class.
        ''' </summary>
        Public Sub New()
            MyBase.New(New GH_InstanceDescription("平面", "Pln", "包含一组空间轴坐标系", "Params", "Geometry"))
            ' The hidden flag is cleared, so new instances are not hidden in the viewport.
            Me.m_hidden = False
        End Sub
        Protected Overrides Function InstantiateT() As GH_Plane
            Return New GH_Plane()
        End Function
        ''' <summary>
        ''' Only a raw Rhino Plane is wrapped here. Other types, including points and curves, yield
        ''' Nothing from this method.
        ''' </summary>
        Protected Overrides Function PreferredCast(data As Object) As GH_Plane
            If TypeOf data Is Plane Then Return New GH_Plane(DirectCast(data, Plane))
            Return Nothing
        End Function

        ''' <summary>
        ''' A Nothing from the getter is reported as cancel.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As GH_Plane) As GH_GetterResult
            value = GH_PlaneGetter.GetPlane()
            If value Is Nothing Then Return GH_GetterResult.cancel
            Return GH_GetterResult.success
        End Function
        ''' <summary>
        ''' A Nothing or empty list is reported as cancel, the same as an aborted pick.
        ''' </summary>
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Plane)) As GH_GetterResult
            values = GH_PlaneGetter.GetPlanes()
            If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
            Return GH_GetterResult.success
        End Function

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.secondary
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Plane_24x24
            End Get
        End Property

        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim html As New GH_HtmlFormatter(Me)
            html.Title = "平面（Plane）参数"
            html.Description = "表示一组基础平面。平面由基点和三轴向量定义。它们代表经常用于转换操作的局部坐标系。<BR> " & Environment.NewLine & "平面参数能够存储存储持久性数据。你可以通过参数菜单设置内化数据来永久记录。"
            html.ContactURI = "support@plugin.example"

            html.AddRemark("平面被预览为小型C平面（工作平面）网格系统。这些网格的范围在每个方向始终为1.0，这可能导致预览太小或太大，无法达到你的目的。目前，没有办法调整预览控件的大小。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
            html.AddRemark("平面可以从许多不同的数据类型中实例化。 任何可以由点表示的事物也可以由一个平面表示。当面对点数据时，以点为基点创建平行于世界XY平面的新平面。平面也可以从平面曲线和曲面实例化。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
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
        Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
            Get
                Return Preview_ComputeClippingBox()
            End Get
        End Property
        ''' <summary>
        ''' Planes have no shaded geometry; all of their preview happens in DrawViewportWires.
        ''' </summary>
        Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
        End Sub
        Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
            ' Nothing is drawn when there is no data or the parameter is locked.
            If m_data.IsEmpty Then Exit Sub
            If Locked Then Exit Sub

            Dim cB As GH_PreviewWireArgs
            ' The colour is chosen once from the top-level attributes' selection state. The same
            ' wire arguments are then shared by every plane.
            If Attributes.GetTopLevel.Selected Then
                cB = New GH_PreviewWireArgs(args.Viewport, args.Display, args.WireColour_Selected, args.DefaultCurveThickness)
            Else
                cB = New GH_PreviewWireArgs(args.Viewport, args.Display, args.WireColour, args.DefaultCurveThickness)
            End If

            For Each cL As List(Of GH_Plane) In m_data.Branches
                For Each cP As GH_Plane In cL
                    ' Null and invalid planes are skipped one by one, so a bad item does not stop
                    ' the rest from drawing.
                    If cP Is Nothing Then Continue For
                    If cP.IsValid = False Then Continue For
                    cP.DrawViewportWires(cB)
                Next
            Next
        End Sub

        ''' <summary>
        ''' True as soon as at least one item is stored.
        ''' </summary>
        Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
            Get
                Return Not m_data.IsEmpty
            End Get
        End Property
        Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            BakeGeometry(doc, Nothing, obj_ids)
        End Sub
        ''' <summary>
        ''' Each non-null item bakes itself with one shared attribute set, using the document
        ''' defaults when att is Nothing. Only IDs of successful bakes are appended.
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
                Return New Guid("{4F8984C4-7C7A-4d69-B0A2-183CBB330D20}")
            End Get
        End Property

        ''' <summary>
        ''' Constructs a plane surface through a point and a bounding box. The plane surface is fitted
        ''' to match the extents of the bounding box.
        ''' </summary>
        ''' <param name="P">Plane to define orientation and plane surface position.</param>
        ''' <param name="B">Bounding box to fit plane to.</param>
        ''' <returns>New plane surface if successful, Nothing if plane or bounding box are invalid.</returns>
        Public Shared Function PlaneThroughBox(P As Plane, B As BoundingBox) As PlaneSurface
            ' An invalid plane or box returns Nothing before any projection happens.
            If (Not P.IsValid) Then Return Nothing
            If (Not B.IsValid) Then Return Nothing

            ' PointAt takes normalized box coordinates, so the eight 0/1 combinations are the box
            ' corners. Each corner is projected to the plane's x and y parameters by
            ' closest-parameter.
            Dim pX(0 To 7), pY(0 To 7) As Double
            P.ClosestParameter(B.PointAt(0, 0, 0), pX(0), pY(0))
            P.ClosestParameter(B.PointAt(1, 0, 0), pX(1), pY(1))
            P.ClosestParameter(B.PointAt(1, 1, 0), pX(2), pY(2))
            P.ClosestParameter(B.PointAt(0, 1, 0), pX(3), pY(3))
            P.ClosestParameter(B.PointAt(0, 0, 1), pX(4), pY(4))
            P.ClosestParameter(B.PointAt(1, 0, 1), pX(5), pY(5))
            P.ClosestParameter(B.PointAt(1, 1, 1), pX(6), pY(6))
            P.ClosestParameter(B.PointAt(0, 1, 1), pX(7), pY(7))

            ' Minima start at Double.MaxValue and maxima at Double.MinValue, the most negative
            ' double, so the first corner replaces both seeds.
            Dim bboxX As Double() = {Double.MaxValue, Double.MinValue}
            Dim bboxY As Double() = {Double.MaxValue, Double.MinValue}
            For I = 0 To 7
                bboxX(0) = Math.Min(bboxX(0), pX(I))
                bboxX(1) = Math.Max(bboxX(1), pX(I))
                bboxY(0) = Math.Min(bboxY(0), pY(I))
                bboxY(1) = Math.Max(bboxY(1), pY(I))
            Next I

            ' Each domain is widened by 1 on both sides, in plane units. Corners projecting to x
            ' from 2 to 5 and y from -1 to 3 give intervals [1, 6] and [-2, 4].
            Return New PlaneSurface(P, New Interval(bboxX(0) - 1, bboxX(1) + 1), New Interval(bboxY(0) - 1, bboxY(1) + 1))
        End Function
    End Class
End Namespace
