' Defines the plane parameter that stores GH_Plane items, lets them be picked in Rhino through
' GH_PlaneGetter, previews them as wire widgets and bakes them into a Rhino document. Only the
' wire pass draws anything. It skips empty or locked parameters and picks its colour from the
' selection state. Baking walks the same m_data tree as preview and collects the ids of items that
' bake successfully. The shared PlaneThroughBox helper turns a plane and a bounding box into a
' finite PlaneSurface that covers the box's projection onto the plane.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Imports Rhino.Geometry
Imports Rhino.DocObjects

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Gradient
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Getters
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Parameters
  Public Class Param_Plane : Inherits GH_PersistentParam(Of GH_Plane)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject

#Region "Constructor"
    ''' <summary>
    ''' Initializes a new instance of the Plane parameter class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Plane", "Pln", "Represents a collection of 3D Planes", "Params", "Geometry"))
    End Sub
#End Region

#Region "Casting"
    Protected Overrides Function InstantiateT() As GH_Plane
      Return New GH_Plane
    End Function

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Plane
      ' Plane is a structure, so only a boxed Plane matches this test. Every other input returns
      ' Nothing from this method.
      If TypeOf data Is Plane Then Return New GH_Plane(DirectCast(data, Plane))
      Return Nothing
    End Function
#End Region

#Region "Pickboxes"
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Plane) As Grasshopper.Kernel.GH_GetterResult
      value = GH_PlaneGetter.GetPlane
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As System.Collections.Generic.List(Of GH_Plane)) As Grasshopper.Kernel.GH_GetterResult
      values = GH_PlaneGetter.GetPlanes
      ' An empty pick list is reported as cancel, so success implies at least one plane was
      ' picked.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Plane_24x24
      End Get
    End Property
#End Region

#Region "HTML help"
    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)
      html.Title = "Plane parameter"
      html.Description = "Represents a collection of Plane primitives. Planes are defined by an origin point and three axis vectors. They represent local coordinate-systems which are often used in transformation operations. <BR> " & lf & "Plane parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      html.ContactURI = "developer@mail.example"
      html.AddRemark("Planes are previewed as small C-plane grid systems. The extent of these grids is always 1.0 in each direction, which could mean that the preview is far too small or way too big for your purposes. At present, there is no way to adjust the size of the preview widgets.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Planes can instantiate themselves from a number of different data types. Anything that can be represented by a point can also be represented by a plane.When confronted with point data (p), a new plane parallel to the World XY plane is created with the origin at (p). Planes can also be instantiated from planar curves and surfaces.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat
    End Function
#End Region

#Region "IGH_PreviewObject implementation"
    Private m_hidden As Boolean = False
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
    Public ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    ''' <summary>
    ''' Planes have no shaded geometry, so this pass draws nothing in any preview mode.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As Grasshopper.Kernel.IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(ByVal args As Grasshopper.Kernel.IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Nothing is drawn for an empty tree or for a locked parameter.
      If (m_data.IsEmpty) Then Exit Sub
      If Locked Then Return

      Dim col As Color
      ' The selection state of the top-level attributes decides the colour: the preview's selected
      ' wire colour when selected, otherwise plain gray.
      If (Me.Attributes.GetTopLevel.Selected) Then
        col = args.WireColour_Selected
      Else
        col = System.Drawing.Color.Gray
      End If

      For Each branch As List(Of GH_Plane) In m_data.Branches
        For Each pln As GH_Plane In branch
          ' Null and invalid planes are skipped one at a time, so a bad item does not stop the
          ' remaining planes from drawing.
          If pln Is Nothing Then Continue For
          If (Not pln.IsValid) Then Continue For
          pln.DrawViewportWires(args.Viewport, args.Display, col, args.DefaultCurveThickness)
        Next pln
      Next branch

    End Sub
#End Region

#Region "IGH_BakeAwareObject implementation"
    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered whenever the tree holds any item, even if none of the items bakes
        ' successfully.
        Return Not m_data.IsEmpty
      End Get
    End Property
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Callers may omit attributes. In that case the document's defaults are applied to every
      ' baked plane.
      If att Is Nothing Then att = doc.CreateDefaultAttributes

      Dim id As Guid

      ' Null entries are skipped, and an id is collected only for items whose BakeGeometry returns
      ' True. The same id variable is reused for each item.
      For Each bakeobject As IGH_BakeAwareData In m_data
        If bakeobject Is Nothing Then
          Continue For
        Else
          If (bakeobject.BakeGeometry(doc, att, id)) Then
            obj_ids.Add(id)
          End If
        End If
      Next
    End Sub
#End Region

#Region "IGH_Goo Identity Methods"
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{4F8984C4-7C7A-4d69-B0A2-183CBB330D20}")
      End Get
    End Property
#End Region

    ''' <summary>
    ''' Returns Nothing when either the plane or the box is invalid. Otherwise each of the eight box
    ''' corners is projected onto P with ClosestParameter. The plane coordinates are collected in
    ''' parameters for the first axis and in u for the second axis.
    ''' </summary>
    Public Shared Function PlaneThroughBox(ByVal P As Plane, ByVal B As BoundingBox) As Rhino.Geometry.PlaneSurface
      If (Not P.IsValid) Then Return Nothing
      If (Not B.IsValid) Then Return Nothing

      Dim parameters(7) As Double
      Dim u(7) As Double

      P.ClosestParameter(B.PointAt(0, 0, 0), parameters(0), u(0))
      P.ClosestParameter(B.PointAt(1, 0, 0), parameters(1), u(1))
      P.ClosestParameter(B.PointAt(1, 1, 0), parameters(2), u(2))
      P.ClosestParameter(B.PointAt(0, 1, 0), parameters(3), u(3))

      P.ClosestParameter(B.PointAt(0, 0, 1), parameters(4), u(4))
      P.ClosestParameter(B.PointAt(1, 0, 1), parameters(5), u(5))
      P.ClosestParameter(B.PointAt(1, 1, 1), parameters(6), u(6))
      P.ClosestParameter(B.PointAt(0, 1, 1), parameters(7), u(7))

      ' Each pair starts as {largest, most negative} double, so the first corner processed sets
      ' both the minimum and the maximum.
      Dim X() As Double = New Double() {Double.MaxValue, Double.MinValue}
      Dim Y() As Double = New Double() {Double.MaxValue, Double.MinValue}

      For i As Integer = 0 To 7
        X(0) = Math.Min(X(0), parameters(i))
        X(1) = Math.Max(X(1), parameters(i))
        Y(0) = Math.Min(Y(0), u(i))
        Y(1) = Math.Max(Y(1), u(i))
      Next

      ' Both extents are padded by 1 unit on each side. Example: P is World XY and B spans (0,0,0)
      ' to (2,3,5). The corners project to x in 0..2 and y in 0..3, which gives the intervals
      ' -1..3 and -1..4, so the surface overhangs the box's footprint by 1 on every edge.
      Return New PlaneSurface(P, New Interval(X(0) - 1, X(1) + 1), New Interval(Y(0) - 1, Y(1) + 1))
    End Function

  End Class
End Namespace
