Imports System.Collections.Generic
Imports System.Drawing
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports My.Resources

Imports Rhino
Imports Rhino.Display
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' All classes that wish to expose a Param interface must derive from 
  ''' GH_Param and implement the appropriate sub-interface, in this case 
  ''' GH_PersistentParam.
  ''' </summary>
  Public Class Param_Plane
    Inherits GH_PersistentParam(Of GH_Plane)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject

    ''' <summary>
    ''' All classes must have a public constructor with this exact signature.
    ''' This constructor is used whenever the plug-in is registered in 
    ''' the Grasshopper component library. In this constructor we provide 
    ''' some essential information regarding the new parameter.
    ''' Most importantly, the 5 parameter let us provide the names.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("平面", "Pln", "包含一组空间轴坐标系", "Params", "Geometry"))
    End Sub

    ''' <summary>
    ''' Create a new instance of the appropriate goo class
    ''' </summary>
    Protected Overrides Function InstantiateT() As GH_Plane
      Return New GH_Plane()
    End Function

    ''' <summary>
    ''' Cast input data to a GH_Plane wrapper
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_Plane
      If TypeOf data Is Plane Then
        Return New GH_Plane(CType(data, Plane))
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Custom implementation of RegisterIds. 
    ''' This will make sure 3rd party plug-ins can user the graph ids.
    ''' </summary>
    Public Overrides Sub RegisterRemoteIDs(id_list As GH_GuidTable)
      ' When wired, the IDs come from the collected data. When unwired, they come from persistent
      ' data.
      If SourceCount > 0 Then
        For Each goo As IGH_GeometricGoo In m_data
          If goo IsNot Nothing Then
            ' Only referenced geometry contributes IDs, and each one is registered against this
            ' parameter.
            If goo.IsReferencedGeometry Then
              id_list.Add(goo.ReferenceID, Me)
            End If
          End If
        Next
      Else
        For Each goo As IGH_GeometricGoo In PersistentData
          If goo IsNot Nothing Then
            If goo.IsReferencedGeometry Then
              id_list.Add(goo.ReferenceID, Me)
            End If
          End If
        Next
      End If
    End Sub

    ''' <summary>
    ''' Launch the appropriate Singular Prompt in Grasshopper
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Plane) As GH_GetterResult
      value = Getters.GH_PlaneGetter.GetPlane()
      ' A Nothing result from the getter counts as a cancelled pick.
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    ''' <summary>
    ''' Launch the appropriate Plural Prompt in Grasshopper
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Plane)) As GH_GetterResult
      values = Getters.GH_PlaneGetter.GetPlanes()
      ' Both Nothing and an empty list count as cancel, so success always carries at least one
      ' plane.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

    ''' <summary>
    ''' Provides an Icon for every component that will be visible in the 
    ''' User Interface.
    ''' Icons need to be 24x24 pixels.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return Res_ObjectIcons.Param_Plane_24x24
      End Get
    End Property

    ''' <summary>
    ''' Each component must have a unique Guid to identify it. 
    ''' It is vital this Guid doesn't change otherwise old ghx files 
    ''' that use the old ID will partially fail during loading.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{4f8984c4-7c7a-4d69-b0a2-183cbb330d20}")
      End Get
    End Property

#Region "IO"
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html = New GH_HtmlFormatter(Me) With
      {.Title = "平面(Plane)参数",
      .Description = "表示一组基础平面。平面由基点和三轴向量定义。它们代表经常用于转换操作的局部坐标系。" & _
                         "<BR> " & _
                         System.Environment.NewLine & _
                         "平面参数能够存储存储持久性数据。你可以通过参数菜单设置内化数据来永久记录.",
      .ContactURI = "https://forum.example/"}

      html.AddRemark("平面被预览为小型C平面(工作平面)网格系统。这些网格的范围在每个方向始终为1.0，这可能导致预览太小或太大，无法达到你的目的。目前，没有办法调整预览控件的大小.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("平面可以从许多不同的数据类型中实例化。 任何可以由点表示的事物也可以由一个平面表示。当面对点数据时，以点为基点创建平行于世界XY平面的新平面。平面也可以从平面曲线和曲面实例化.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("若面临不可塑造的数据，该参数将包含每个失败转换的错误消息", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat()
    End Function
#End Region

#Region "Preview"
    ''' <summary>
    ''' Hide or Show param external geometry.
    ''' </summary>
    Private m_hidden As Boolean = False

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
        Return True
      End Get
    End Property
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' The box is recomputed on every access, not cached.
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      'No meshes to draw.
    End Sub
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Nothing is drawn when no data has been collected or the parameter is locked.
      If m_data.IsEmpty Then Return
      If Locked Then Return

      Dim wires As GH_PreviewWireArgs
      ' The top-level attributes decide the colour, so selecting the owning object highlights
      ' these planes.
      If Attributes.GetTopLevel.Selected Then
        wires = New GH_PreviewWireArgs(args.Viewport, args.Display, args.WireColour_Selected, args.DefaultCurveThickness)
      Else
        wires = New GH_PreviewWireArgs(args.Viewport, args.Display, args.WireColour, args.DefaultCurveThickness)
      End If

      For Each branch As List(Of GH_Plane) In m_data.Branches
        For Each plane As GH_Plane In branch
          ' Null and invalid planes are skipped without any message.
          If plane Is Nothing Then Continue For
          If Not plane.IsValid Then Continue For

          plane.DrawViewportWires(wires)
        Next
      Next
    End Sub


#End Region

#Region "IGH_BakeAwareData"
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking depends on collected data, not on persistent data alone.
        Return Not m_data.IsEmpty
      End Get
    End Property

    Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' This overload bakes with Nothing as the attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(doc As RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      Dim bake = New GH_BakeUtility(OnPingDocument())
      bake.BakeObjects(m_data, att, doc)
      ' The baked IDs are appended to the caller's list, so obj_ids must not be Nothing.
      obj_ids.AddRange(bake.BakedIds)
    End Sub
#End Region

    ''' <summary>
    ''' Returns Nothing when either the plane or the box is invalid. Otherwise it returns a plane
    ''' patch that covers the box's footprint on the plane.
    ''' </summary>
    Public Shared Function PlaneThroughBox(P As Plane, B As BoundingBox) As PlaneSurface
      If (Not P.IsValid) Then Return Nothing
      If (Not B.IsValid) Then Return Nothing

      ' VB array bounds are inclusive, so an upper bound of 7 holds the eight box corners.
      Dim ss = 8 - 1
      Dim u = New Double(ss) {}
      Dim v = New Double(ss) {}

      ' Each box corner is projected onto the plane and its u and v parameters are recorded.
      P.ClosestParameter(B.PointAt(0, 0, 0), u(0), v(0))
      P.ClosestParameter(B.PointAt(1, 0, 0), u(1), v(1))
      P.ClosestParameter(B.PointAt(1, 1, 0), u(2), v(2))
      P.ClosestParameter(B.PointAt(0, 1, 0), u(3), v(3))
      P.ClosestParameter(B.PointAt(0, 0, 1), u(4), v(4))
      P.ClosestParameter(B.PointAt(1, 0, 1), u(5), v(5))
      P.ClosestParameter(B.PointAt(1, 1, 1), u(6), v(6))
      P.ClosestParameter(B.PointAt(0, 1, 1), u(7), v(7))

      ' Seeding with the extreme values lets the first corner replace them on the first pass.
      Dim u0 = Double.MaxValue, v0 = Double.MaxValue
      Dim u1 = Double.MinValue, v1 = Double.MinValue
      Dim i As Integer = 0
      Do
        u0 = Math.Min(u0, u(i))
        u1 = Math.Max(u1, u(i))
        v0 = Math.Min(v0, v(i))
        v1 = Math.Max(v1, v(i))

        i += 1
      Loop While i <= ss

      ' Each side is padded by a fixed 1.0 plane unit, whatever the box size. For example, corners
      ' spanning u from -2 to 3 give a u interval from -3 to 4.
      Return New PlaneSurface(P, New Interval(u0 - 1.0, u1 + 1.0), New Interval(v0 - 1.0, v1 + 1.0))
    End Function
  End Class
End Namespace
