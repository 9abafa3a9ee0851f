' Wraps a Rhino camera frustum as Grasshopper geometry, so a view can be passed between
' components, previewed, cast to simpler types, serialized and baked as a named view. The camera
' lives in a ViewInfo (for named views) or a standalone ViewportInfo, and the private Viewport
' property picks between them for every other member. A view can also hold only a document
' reference ID; LoadGeometry later resolves it against the Rhino document and fills the camera.
' For modeling and detail viewports, FromViewport fits the near and far clipping planes to the
' visible objects. Equals and GetHashCode compare cameras within a fixed tolerance rather than by
' object identity.
Imports GH_IO
Imports GH_IO.Serialization
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports System.Windows.Forms

Namespace Grasshopper.Rhinoceros.Display

  ''' <summary>
  ''' Represents a Model-view.
  ''' </summary>
  Public NotInheritable Class ModelView
    Implements IGH_GeometricGoo, IEquatable(Of ModelView), IGH_PreviewData,
    IGH_BakeAwareData

    ''' <summary>
    ''' Kind of source the camera came from; Named is set only for named views, while the others
    ''' come from ToViewType.
    ''' </summary>
    Friend Enum ViewType As Integer
      Unknown = 0
      Named = 1
      Model = 2
      Page = 3
      Detail = 4
    End Enum

    ''' <summary>
    ''' Maps a live viewport's type onto ViewType; it never yields Named, and any viewport type not
    ''' listed below maps to Unknown.
    ''' </summary>
    Private Shared Function ToViewType(vport As RhinoViewport) As ViewType
      Select vport.ViewportType
        Case ViewportType.StandardModelingViewport : Return ViewType.Model
        Case ViewportType.PageViewMainViewport : Return ViewType.Page
        Case ViewportType.DetailViewport : Return ViewType.Detail
        Case Else : Return ViewType.Unknown
      End Select
    End Function

    ''' <summary>
    ''' Camera of a named view; when set, it takes priority over m_vport in Viewport and its name
    ''' takes priority over m_title in Title.
    ''' </summary>
    Private m_view As ViewInfo
    Private m_vport As ViewportInfo
    Private m_title As String = String.Empty
    ''' <summary>
    ''' Document ID of the referenced view, named view or detail object; Guid.Empty means the camera
    ''' is not tied to the document.
    ''' </summary>
    Private m_ref_guid As Guid = Guid.Empty
    ''' <summary>
    ''' Change counter of the source viewport at capture time; only copied and exposed, never
    ''' compared here.
    ''' </summary>
    Private m_change_counter As UInt32 = 0
    Friend m_viewtype As ViewType

    ''' <summary>
    ''' Tolerance shared by Equals and the hash helpers, so both treat values within it as matching.
    ''' </summary>
    Private Const ZeroTolerance As Double = 2.3_283_064_365_386_963E-10

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42106 ' Function doesn't return a value on all code paths
#Disable Warning BC42109 ' Function doesn't return a value on all code paths
#Disable Warning BC42353 ' Function 'Viewport' is declared as 'Rhino.DocObjects.ViewportInfo', but it doesn't return a value on all code paths. Are you missing a 'Return' statement?
    Private ReadOnly Property Viewport As ViewportInfo
      Get
        ' The named view's camera wins; m_vport is used only when there is no ViewInfo or it has
        ' no viewport.
        Dim vport As ViewportInfo = If(m_view?.Viewport, m_vport)
        If vport Is Nothing Then
          Return Nothing
        ElseIf Not vport.Disposed Then
          Return vport
        Else
          m_view = Nothing
          m_vport = Nothing
          Return Nothing
        End If
      End Get
    End Property
#Enable Warning BC42353 ' Function 'Viewport' is declared as 'Rhino.DocObjects.ViewportInfo', but it doesn't return a value on all code paths. Are you missing a 'Return' statement?
#Enable Warning BC42109 ' Function doesn't return a value on all code paths
#Enable Warning BC42106 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    ''' <summary>
    ''' Initializes a new instance of a <see cref="ModelView"/>.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal viewportInfo As ViewportInfo)
      Me.m_vport = viewportInfo
    End Sub

    Public Sub New(ByVal viewportInfo As ViewportInfo, ByVal title As String)
      Me.m_vport = viewportInfo
      Me.m_title = title
    End Sub

    Public Sub New(ByVal viewInfo As ViewInfo)
      Me.m_view = viewInfo
      ' Only a ViewInfo with a non-empty NamedViewId counts as a named view; any other stays
      ' Unknown.
      Me.m_viewtype = If(viewInfo.NamedViewId <> Guid.Empty, ViewType.Named, ViewType.Unknown)
    End Sub

    Public Sub New(ByVal view As RhinoView)
      ' Goes through FromViewport, so the near and far planes get fitted to the document's visible
      ' objects.
      FromViewport(view.Document, view.MainViewport)
    End Sub

    Public Sub New(ByVal viewport As RhinoViewport)
      If viewport.ParentView IsNot Nothing Then
        FromViewport(viewport.ParentView.Document, viewport)
      Else
        ' A viewport with no parent view has no document to fit against, so its camera is copied
        ' as it stands.
        Me.m_vport = New ViewportInfo(viewport)
        Me.m_title = viewport.Name
        Me.m_change_counter = viewport.ChangeCounter
      End If
    End Sub

    Public Sub New(ByVal ref_guid As Guid)
      Me.m_ref_guid = ref_guid
    End Sub
    ''' <summary>
    ''' The copy gets its own ViewportInfo from ToViewportInfo, so transforming it leaves the source
    ''' untouched; the title comes from Title, so a named view's name carries over.
    ''' </summary>
    Public Sub New(ByVal other As ModelView)
      If other Is Nothing Then Throw New ArgumentNullException(NameOf(other))
      Me.m_ref_guid = other.ReferenceID
      Me.m_vport = other.ToViewportInfo()
      Me.m_change_counter = other.ChangeCounter
      Me.m_title = other.Title
    End Sub

#Region "IGH_GeometricGoo"

    Private Function IGH_Goo_Duplicate() As IGH_Goo Implements IGH_Goo.Duplicate
      ' Duplication is the same deep copy as DuplicateGeometry.
      Return DirectCast(Me, IGH_GeometricGoo).DuplicateGeometry()
    End Function
    Private Function IGH_GeometricGoo_DuplicateGeometry() As IGH_GeometricGoo Implements IGH_GeometricGoo.DuplicateGeometry
      Return New ModelView(Me)
    End Function

#End Region
#Region "IEquatable"

#Disable Warning CS0659
    Public Overrides Function Equals(ByVal other As Object) As Boolean
      Return Equals(TryCast(other, ModelView))
    End Function
#Enable Warning CS0659

    Public Overloads Function Equals(ByVal other As ModelView) As Boolean Implements IEquatable(Of ModelView).Equals
      If ReferenceEquals(Me, other) Then Return True
      If other Is Nothing Then Return False
      ' Two views are equal when their cameras match under the tolerant comparison below; two
      ' views without a camera are equal because both sides are Nothing.
      Return Equals(Viewport, other.Viewport)
    End Function

    Private Shared Function ToPoint3d(ByVal values As Double()) As Point3d
      Return New Point3d(values(0), values(1), values(2))
    End Function
    Private Shared Function ToPoint4d(ByVal values As Double()) As Point4d
      Return New Point4d(values(0), values(1), values(2), values(3))
    End Function
    Private Shared Function ToPoint4d(ByVal plane As Plane) As Point4d
      Return ToPoint4d(plane.GetPlaneEquation())
    End Function

    ''' <summary>
    ''' Compares two cameras flag by flag, then position, axes, scale and the four frustum side
    ''' planes, each within ZeroTolerance; the first mismatch returns False.
    ''' </summary>
    Private Overloads Shared Function Equals(ByVal x As ViewportInfo, ByVal y As ViewportInfo) As Boolean
      If ReferenceEquals(x, y) Then Return True
      If x Is Nothing OrElse y Is Nothing Then Return False
      If x.IsCameraLocationLocked <> y.IsCameraLocationLocked Then Return False
      If x.IsCameraDirectionLocked <> y.IsCameraDirectionLocked Then Return False
      If x.IsCameraUpLocked <> y.IsCameraUpLocked Then Return False

      If x.IsParallelProjection <> y.IsParallelProjection Then Return False
      If x.IsPerspectiveProjection <> y.IsPerspectiveProjection Then Return False

      If x.IsFrustumLeftRightSymmetric <> y.IsFrustumLeftRightSymmetric Then Return False
      If x.IsFrustumTopBottomSymmetric <> y.IsFrustumTopBottomSymmetric Then Return False

      ' A parallel camera's location is compared only inside the plane spanned by its X and Y
      ' axes, so two parallel cameras that differ only by sliding along the view direction still
      ' count as equal.
      If x.IsParallelProjection Then
        Dim pX As Point2d, pY As Point2d
        Dim planeX As New Plane(Point3d.Origin, x.CameraX, x.CameraY)
        Dim planeY As New Plane(Point3d.Origin, y.CameraX, y.CameraY)
        planeX.ClosestParameter(x.CameraLocation, pX.X, pX.Y)
        planeY.ClosestParameter(y.CameraLocation, pY.X, pY.Y)
        If Not pX.EpsilonEquals(pY, ZeroTolerance) Then Return False
      Else
        If Not x.CameraLocation.EpsilonEquals(y.CameraLocation, ZeroTolerance) Then Return False
      End If
      If Not x.CameraX.EpsilonEquals(y.CameraX, ZeroTolerance) Then Return False
      If Not x.CameraY.EpsilonEquals(y.CameraY, ZeroTolerance) Then Return False
      ' GetViewScale returns three scale factors, packed into a point so they can be compared in
      ' one call.
      If Not ToPoint3d(x.GetViewScale()).EpsilonEquals(ToPoint3d(y.GetViewScale()), ZeroTolerance) Then Return False
      ' Each side plane is compared through its plane equation, four coefficients packed into a
      ' Point4d.
      If Not ToPoint4d(x.FrustumLeftPlane).EpsilonEquals(ToPoint4d(y.FrustumLeftPlane), ZeroTolerance) Then Return False
      If Not ToPoint4d(x.FrustumRightPlane).EpsilonEquals(ToPoint4d(y.FrustumRightPlane), ZeroTolerance) Then Return False
      If Not ToPoint4d(x.FrustumBottomPlane).EpsilonEquals(ToPoint4d(y.FrustumBottomPlane), ZeroTolerance) Then Return False
      If Not ToPoint4d(x.FrustumTopPlane).EpsilonEquals(ToPoint4d(y.FrustumTopPlane), ZeroTolerance) Then Return False
      Return True
    End Function

    Private Shared Function CombineHash(ByVal hashCode As Int64, ByVal hash As Int32) As Int64
      ' Folds one hash into a running value with Int64 arithmetic; the Mod keeps the result
      ' strictly between -2147483647 and 2147483647, so the Convert.ToInt32 calls below cannot
      ' overflow.
      Return ((hashCode * -1_521_134_295) + hash) Mod 2_147_483_647
    End Function

    Private Overloads Shared Function GetHashCode(ByVal value As Double) As Integer
      ' Hashes the value's tolerance-sized step count rather than the raw double, so values that
      ' round to the same multiple of ZeroTolerance hash alike.
      Return Math.Round(value / ZeroTolerance).GetHashCode()
    End Function
    Private Overloads Shared Function GetHashCode(ByVal value As Point2d) As Integer
      Return Convert.ToInt32(
        CombineHash(CombineHash(1_861_411_795, GetHashCode(value.X)), GetHashCode(value.Y)))
    End Function
    Private Overloads Shared Function GetHashCode(ByVal value As Point3d) As Integer
      Return Convert.ToInt32(
      CombineHash(CombineHash(CombineHash(1_861_411_795, GetHashCode(value.X)), GetHashCode(value.Y)), GetHashCode(value.Z)))
    End Function
    Private Overloads Shared Function GetHashCode(ByVal value As Point4d) As Integer
      Return Convert.ToInt32(
        CombineHash(CombineHash(CombineHash(CombineHash(1_861_411_795, GetHashCode(value.X)),
                                                        GetHashCode(value.Y)),
                                                        GetHashCode(value.Z)),
                                                        GetHashCode(value.W)))
    End Function
    Private Overloads Shared Function GetHashCode(ByVal value As Vector3d) As Integer
      Return Convert.ToInt32(CombineHash(CombineHash(CombineHash(1_861_411_795, GetHashCode(value.X)), GetHashCode(value.Y)), GetHashCode(value.Z)))
    End Function
    ''' <summary>
    ''' Hashes the same fields Equals checks, using the same in-plane projection for parallel
    ''' cameras; a missing camera hashes to 0.
    ''' </summary>
    Private Overloads Shared Function GetHashCode(ByVal value As ViewportInfo) As Integer
      If value Is Nothing Then Return 0
      Dim hashCode As Int64 = 1_861_411_795
      If value.IsParallelProjection Then
        Dim planeXY As New Plane(Point3d.Origin, value.CameraX, value.CameraY)
        Dim pXY As Point2d
        planeXY.ClosestParameter(value.CameraLocation, pXY.X, pXY.Y)
        hashCode = CombineHash(hashCode, GetHashCode(pXY))
      Else
        hashCode = CombineHash(hashCode, GetHashCode(value.CameraLocation))
      End If
      hashCode = CombineHash(hashCode, GetHashCode(value.CameraX))
      hashCode = CombineHash(hashCode, GetHashCode(value.CameraY))
      hashCode = CombineHash(hashCode, value.IsParallelProjection.GetHashCode())
      hashCode = CombineHash(hashCode, value.IsPerspectiveProjection.GetHashCode())
      hashCode = CombineHash(hashCode, value.IsFrustumLeftRightSymmetric.GetHashCode())
      hashCode = CombineHash(hashCode, value.IsFrustumTopBottomSymmetric.GetHashCode())
      hashCode = CombineHash(hashCode, GetHashCode(ToPoint3d(value.GetViewScale())))
      hashCode = CombineHash(hashCode, GetHashCode(ToPoint4d(value.FrustumLeftPlane)))
      hashCode = CombineHash(hashCode, GetHashCode(ToPoint4d(value.FrustumRightPlane)))
      hashCode = CombineHash(hashCode, GetHashCode(ToPoint4d(value.FrustumBottomPlane)))
      hashCode = CombineHash(hashCode, GetHashCode(ToPoint4d(value.FrustumTopPlane)))
      Return Convert.ToInt32(hashCode)
    End Function

    Public Overrides Function GetHashCode() As Integer
      ' Wraps the camera hash once more, so a view with no camera hashes to
      ' CombineHash(1861411795, 0) rather than 0.
      Return Convert.ToInt32(CombineHash(1_861_411_795, GetHashCode(Viewport)))
    End Function

#End Region
#Region "IGH_Goo"

    Public ReadOnly Property IsValid As Boolean Implements IGH_Goo.IsValid
      Get
        ' Missing or disposed cameras are invalid, which guards every member below that reads
        ' Viewport after checking IsValid.
        Return If(Viewport?.IsValid, False)
      End Get
    End Property
    Private ReadOnly Property IGH_Goo_IsValidWhyNot As String Implements IGH_Goo.IsValidWhyNot
      Get
        Dim view = Viewport
        If view Is Nothing Then Return "View is a null reference."
        If view.Disposed Then Return "View reference was disposed."
        If view.IsValid Then Return String.Empty

        Dim msg As String = Nothing
        ' IsValidWithLog fills msg with RhinoCommon's reason; an empty or blank message falls
        ' through to the generic text.
        view.IsValidWithLog(msg)

        If Not String.IsNullOrWhiteSpace(msg) Then Return "View : " & msg
        Return "View is not valid, but I don't know why."
      End Get
    End Property

    Private ReadOnly Property TypeName As String Implements IGH_Goo.TypeName
      Get
        Return "View"
      End Get
    End Property

    Private ReadOnly Property IGH_Goo_TypeDescription As String Implements IGH_Goo.TypeDescription
      Get
        Return "A 3D view frustum"
      End Get
    End Property

    Public ReadOnly Property Title As String
      Get
        ' A named view's own name takes precedence over the stored title.
        Return If(m_view?.Name, m_title)
      End Get
    End Property

    Friend ReadOnly Property ChangeCounter As UInt32
      Get
        Return m_change_counter
      End Get
    End Property

    ''' <summary>
    ''' Builds text such as "Referenced Parallel View : (Top)": an optional "Referenced" prefix, the
    ''' projection kind, the type name, then the title or, when there is none, a label derived from
    ''' the camera.
    ''' </summary>
    Public Overrides Function ToString() As String Implements IGH_Goo.ToString
      Dim view = Viewport
      If view Is Nothing Then Return "Null View"
      If Not view.IsValid Then Return "Invalid View"

      Dim fProjectionType = "Unrecogized projection"
      Dim fProjectionName = If(String.IsNullOrEmpty(Title), String.Empty,
                           String.Format(" : {0}", Title))
      ' Two-point perspective is tested first, ahead of the general perspective case.
      If view.IsTwoPointPerspectiveProjection Then
        fProjectionType = "Two-point perspesctive"
      ElseIf view.IsPerspectiveProjection Then
        fProjectionType = "Perspective"
        ' An untitled perspective view is labelled from the 35 mm lens length and the roll angle,
        ' each rounded to whole numbers.
        If fProjectionName.Length = 0 Then
          Dim pitch, yaw, roll As Double
          view.GetCameraAngles(pitch, yaw, roll)
          fProjectionName = String.Format(" : ({0}mm. | {1}°)",
                                          Math.Round(view.Camera35mmLensLength, 0),
                                          Math.Round((roll * 2 * 180 / Math.PI), 0))
        End If
      ElseIf view.IsParallelProjection Then
        fProjectionType = "Parallel"
        If fProjectionName.Length = 0 Then
          ' IsParallelTo returns 1 for the same direction, -1 for the opposite and 0 otherwise, so
          ' only an axis-aligned camera gets a label; a camera looking down -Z reads "(Top)".
          Select Case view.CameraDirection.IsParallelTo(Vector3d.XAxis)
            Case 1 : fProjectionName = " : (Left)"
            Case -1 : fProjectionName = " : (Right)"
          End Select
          Select Case view.CameraDirection.IsParallelTo(Vector3d.YAxis)
            Case 1 : fProjectionName = " : (Front)"
            Case -1 : fProjectionName = " : (Back)"
          End Select
          Select Case view.CameraDirection.IsParallelTo(Vector3d.ZAxis)
            Case 1 : fProjectionName = " : (Bottom)"
            Case -1 : fProjectionName = " : (Top)"
          End Select
        End If
      End If
      Dim fType = If(IsReferencedGeometry, "Referenced ", String.Empty)
      Return $"{fType}{fProjectionType} {TypeName}{fProjectionName}"
    End Function

#End Region
#Region "IGH_GeometricGoo"

    Friend Property ReferenceID As Guid Implements IGH_GeometricGoo.ReferenceID
      Get
        Return m_ref_guid
      End Get
      Set(Value As Guid)
        m_ref_guid = Value
      End Set
    End Property

    Friend ReadOnly Property IsReferencedGeometry As Boolean Implements IGH_GeometricGoo.IsReferencedGeometry
      Get
        ' Any non-empty ID marks the view as referenced, even before the camera has been loaded.
        Return ReferenceID <> Guid.Empty
      End Get
    End Property

    ''' <summary>
    ''' Only referenced views drop their camera, because LoadGeometry can rebuild it from the
    ''' document; a free-standing view would lose its only copy.
    ''' </summary>
    Private Sub ClearCaches() Implements IGH_GeometricGoo.ClearCaches
      If Not IsReferencedGeometry Then Return
      m_view = Nothing
      m_vport = Nothing
      m_change_counter = 0
      m_title = String.Empty
    End Sub

    Private ReadOnly Property IsGeometryLoaded As Boolean Implements IGH_GeometricGoo.IsGeometryLoaded
      Get
        ' Reports loaded only when a camera exists and is not disposed.
        Return Viewport IsNot Nothing
      End Get
    End Property
    Private Function LoadGeometry() As Boolean Implements IGH_GeometricGoo.LoadGeometry
      Return LoadGeometry(Instances.ActiveRhinoDoc)
    End Function
    ''' <summary>
    ''' Resolves ReferenceID in a fixed order: named views by NamedViewId, then views by ID, then
    ''' detail objects; the first match wins.
    ''' </summary>
    Private Function LoadGeometry(ByVal doc As RhinoDoc) As Boolean Implements IGH_GeometricGoo.LoadGeometry
      If ReferenceID = Guid.Empty Then Return False
      ' A named view's camera is copied as stored, without the object-based depth fitting
      ' FromViewport applies.
      Dim namedView = doc.NamedViews.FirstOrDefault(Function(x) x.NamedViewId = ReferenceID)
      If namedView IsNot Nothing Then
        m_view = Nothing
        m_vport = New ViewportInfo(namedView.Viewport)
        m_title = namedView.Name
        m_viewtype = ViewType.Named
        Return True
      End If
      Dim view = doc.Views.Find(ReferenceID)?.MainViewport
      If view Is Nothing Then
        view = TryCast(doc.Objects.Find(ReferenceID), DetailViewObject)?.Viewport
      End If
      If view Is Nothing Then Return False
      Return FromViewport(doc, view)
    End Function
    ''' <summary>
    ''' Copies a live viewport's camera and title; returns False, changing nothing, for viewport
    ''' types other than modeling, page and detail.
    ''' </summary>
    Private Function FromViewport(doc As RhinoDoc, vport As RhinoViewport) As Boolean
      Select Case vport.ViewportType
        Case ViewportType.StandardModelingViewport, ViewportType.PageViewMainViewport, ViewportType.DetailViewport
        Case Else : Return False
      End Select

      m_view = Nothing
      m_vport = New ViewportInfo(vport)
      m_title = vport.Name
      m_change_counter = vport.ChangeCounter
      m_viewtype = ToViewType(vport)
      Select Case vport.ViewportType
        ' Modeling and detail viewports get their near and far planes refitted; page viewports
        ' keep their camera as copied and return True.
        Case ViewportType.StandardModelingViewport, ViewportType.DetailViewport
          Dim xform1 As Transform = m_vport.GetXform(CoordinateSystem.World, CoordinateSystem.Camera)
          Dim xform2 As Transform = m_vport.GetXform(CoordinateSystem.Camera, CoordinateSystem.Clip)
          ' Depth starts as a small band around the target distance; for example, target distance
          ' 10 and minimum near distance 0.1 give [9.9, 10.1] before any object widens it.
          Dim distance As Double = m_vport.TargetDistance(True)
          Dim depth As New Interval(distance - m_vport.PerspectiveMinNearDist,
                                    distance + m_vport.PerspectiveMinNearDist)
          ' Only visible objects shown in this viewport are visited; grips and lights are left
          ' out.
          Dim eos = New ObjectEnumeratorSettings With {
            .ViewportFilter = vport,
            .VisibleFilter = True,
            .IncludeGrips = False,
            .IncludeLights = False
          }
          Using objectEnumerator = doc.Objects.GetObjectList(eos).GetEnumerator()
            Do While objectEnumerator.MoveNext()
              ' The object's box is taken in camera coordinates, where the camera looks down -Z,
              ' so negating Z turns it into distance in front of the camera.
              Dim bbox = objectEnumerator.Current.Geometry.GetBoundingBox(xform1)
              Dim objectDepth = New Interval(-bbox.Max.Z, -bbox.Min.Z)
              ' After the move to clip coordinates, an object whose box lies entirely beyond -1 or
              ' +1 in X or Y is off screen and does not stretch the depth range.
              bbox.Transform(xform2)
              If bbox.Min.X > 1.0 Then Continue Do
              If bbox.Max.X < -1.0 Then Continue Do
              If bbox.Min.Y > 1.0 Then Continue Do
              If bbox.Max.Y < -1.0 Then Continue Do
              ' Each on-screen object can only widen the range; an object spanning depth 5 to 20
              ' turns [9.9, 10.1] into [5, 20].
              If objectDepth.T0 < depth.T0 Then depth.T0 = objectDepth.T0
              If objectDepth.T1 > depth.T1 Then depth.T1 = objectDepth.T1
            Loop
          End Using
          If m_vport.IsParallelProjection Then
            ' A parallel camera is moved instead: it steps forward by the nearest depth and back
            ' by 0.5·√3 times the frustum width, so the nearest object sits exactly on the near
            ' plane. A width of 20 gives about 17.32, and depth [5, 20] becomes near 17.32 and far
            ' 32.32.
            Dim num As Double = 0.5 * Math.Sqrt(3.0) * (m_vport.FrustumRight - m_vport.FrustumLeft)
            m_vport.SetCameraLocation(m_vport.CameraLocation - m_vport.CameraZ * depth.T0 + m_vport.CameraZ * num)
            m_vport.SetFrustumNearFar(num, num + depth.Length)
            Return True
          End If
          ' A perspective near plane is clamped to at least the minimum near distance; the return
          ' value is whether the frustum accepted the new planes.
          depth.T0 = Math.Max(depth.T0, m_vport.PerspectiveMinNearDist)
          Return m_vport.SetFrustumNearFar(depth.T0, depth.T1)
      End Select
      Return True
    End Function
    ''' <summary>
    ''' Box around the camera point and the eight near and far corners, so it covers the whole
    ''' frustum pyramid and its apex.
    ''' </summary>
    Private ReadOnly Property GeometricBounds As BoundingBox Implements IGH_GeometricGoo.Boundingbox
      Get
        If Not IsValid Then Return BoundingBox.Unset
        Dim vport = Viewport
        Dim fEdge = vport.CameraLocation
        Dim bbEdge As New BoundingBox(fEdge, fEdge)
        Dim bbNear As New BoundingBox(vport.GetNearPlaneCorners())
        Dim bbFar As New BoundingBox(vport.GetFarPlaneCorners())
        Dim bbFrus = BoundingBox.Union(bbNear, bbFar)
        Return BoundingBox.Union(bbEdge, bbFrus)
      End Get
    End Property

    ''' <summary>
    ''' Each point is transformed before being added, so the box fits the moved frustum rather than
    ''' a transformed world-axis box.
    ''' </summary>
    Public Function GetBoundingBox(xform As Transform) As BoundingBox Implements IGH_GeometricGoo.GetBoundingBox
      If Not IsValid Then Return BoundingBox.Unset
      Dim vport = Viewport
      Dim fEdge = xform * vport.CameraLocation
      Dim bbox As New BoundingBox(fEdge, fEdge)
      For Each fCorner In vport.GetNearPlaneCorners()
        bbox.Union(xform * fCorner)
      Next
      For Each fCorner In vport.GetFarPlaneCorners()
        bbox.Union(xform * fCorner)
      Next
      Return bbox
    End Function

    Public Function Transform(xform As Transform) As IGH_GeometricGoo Implements IGH_GeometricGoo.Transform
      ' Moves the camera in place and returns this same instance, not a copy; it returns Nothing
      ' if the view is invalid or the camera rejects the transform.
      If Not (IsValid AndAlso Viewport.TransformCamera(xform)) Then
        Return Nothing
      End If
      ' A moved camera no longer matches its source, so the title and document link are cleared
      ' and the view becomes free-standing.
      m_title = String.Empty
      m_ref_guid = Guid.Empty
      Return Me
    End Function

    Public Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo Implements IGH_GeometricGoo.Morph
      ' Space morphs are not supported; callers always get Nothing.
      Return Nothing
    End Function

    Public Function ToViewportInfo() As ViewportInfo
      If Viewport Is Nothing Then Return Nothing
      ' Returns a new ViewportInfo built from the current camera, so callers can change it without
      ' affecting this view.
      Return New ViewportInfo(Viewport)
    End Function

    Private Function IGH_Goo_EmitProxy() As IGH_GooProxy Implements IGH_Goo.EmitProxy
      Return Nothing
    End Function

    Private Function IGH_Goo_ScriptVariable() As Object Implements IGH_Goo.ScriptVariable
      Return ToViewportInfo()
    End Function

    ''' <summary>
    ''' Tried in a fixed order, so the first matching target type wins; Q as Object, for instance,
    ''' receives a ViewportInfo copy.
    ''' </summary>
    Friend Function CastTo(Of Q)(ByRef target As Q) As Boolean Implements IGH_Goo.CastTo
      If Not IsValid Then Return False

      If GetType(Q).IsAssignableFrom(GetType(ViewportInfo)) Then
        target = CType(CType(ToViewportInfo(), Object), Q)
        Return True
      End If
      ' Fills an existing GH_Goo(Of ViewportInfo) instance passed in by the caller rather than
      ' creating a new one, so it needs a non-null target.
      If TypeOf target Is GH_Goo(Of ViewportInfo) Then
        CType(CType(target, Object), GH_Goo(Of ViewportInfo)).Value = ToViewportInfo()
        Return True
      End If

      Dim vport = Viewport
      If GetType(Q).IsAssignableFrom(GetType(GH_Interval)) Then
        ' Near and far distances as negative camera-space Z values; near 1 and far 100 give the
        ' interval [-1, -100].
        Dim fFrustum As New Interval(-vport.FrustumNear, -vport.FrustumFar)
        target = CType(CType(New GH_Interval(fFrustum), Object), Q)
        Return True
      End If
      If GetType(Q).IsAssignableFrom(GetType(GH_Interval2D)) Then
        Dim fColumn As New Interval(vport.FrustumLeft, vport.FrustumRight)
        Dim fLine As New Interval(vport.FrustumBottom, vport.FrustumTop)
        target = CType(CType(New GH_Interval2D(New UVInterval(fColumn, fLine)), Object), Q)
        Return True
      End If
      If GetType(Q).IsAssignableFrom(GetType(GH_Point)) Then
        target = CType(CType(New GH_Point(vport.CameraLocation), Object), Q)
        Return True
      End If
      If GetType(Q).IsAssignableFrom(GetType(GH_Vector)) Then
        ' The camera direction rescaled to the target distance, so its length equals the distance
        ' from camera to target.
        target = CType(CType(New GH_Vector(vport.CameraDirection * (vport.TargetDistance(True) / vport.CameraDirection.Length)), Object), Q)
        Return True
      End If
      If GetType(Q).IsAssignableFrom(GetType(GH_Line)) Then
        target = CType(CType(New GH_Line(New Line(vport.CameraLocation, vport.CameraDirection * (vport.TargetDistance(True) / vport.CameraDirection.Length))), Object), Q)
        Return True
      End If
      If GetType(Q).IsAssignableFrom(GetType(GH_Plane)) Then
        target = CType(CType(New GH_Plane(New Plane(vport.CameraLocation, vport.CameraX, vport.CameraY)), Object), Q)
        Return True
      End If
      If GetType(Q).IsAssignableFrom(GetType(GH_Transform)) Then
        target = CType(CType(New GH_Transform(vport.GetXform(CoordinateSystem.World, CoordinateSystem.Camera)), Object), Q)
        Return True
      End If

      ' The frame rectangle at the target distance, on a plane through that point with the
      ' camera's X and Y axes, spanned by corners 0 and 3.
      If GetType(Q).IsAssignableFrom(GetType(GH_Rectangle)) Then
        Dim distance As Double = vport.TargetDistance(True)
        Dim corners = vport.GetFramePlaneCorners(distance)
        Dim framePlane As New Plane(vport.CameraLocation + vport.CameraDirection * (distance / vport.CameraDirection.Length), vport.CameraX, vport.CameraY)
        Dim rect As New Rectangle3d(framePlane, corners(0), corners(3))
        target = CType(CType(New GH_Rectangle(rect), Object), Q)
        Return True
      End If
      If GetType(Q).IsAssignableFrom(GetType(GH_Box)) Then
        ' The box sits on the camera plane, spanning the frustum's left/right and bottom/top
        ' extents across, and from -far to -near in depth.
        Dim frustumBox As New Box(New Plane(vport.CameraLocation, vport.CameraX, vport.CameraY),
                              New Interval(vport.FrustumLeft, vport.FrustumRight),
                              New Interval(vport.FrustumBottom, vport.FrustumTop),
                              New Interval(-vport.FrustumFar, -vport.FrustumNear))
        target = CType(CType(New GH_Box(frustumBox), Object), Q)
        Return True
      End If

      Return False
    End Function
    Private Function IGH_Goo_CastFrom(ByVal source As Object) As Boolean Implements IGH_Goo.CastFrom
      ' Casting into an existing view is not supported; conversions go through the shared Cast
      ' function instead.
      Return False
    End Function

#Enable Warning BC42105 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' Builds a new view from loosely typed data, testing ViewportInfo, viewport goo, ModelView,
    ''' unwrapped goo, Guid, Plane and Rectangle3d in that order; anything else yields Nothing.
    ''' </summary>
    Public Shared Function Cast(ByVal data As Object) As ModelView
      If data Is Nothing Then Return Nothing
      Dim vport As ViewportInfo = TryCast(data, ViewportInfo)
      ' Copies the incoming camera, so the caller's ViewportInfo is never shared.
      If vport IsNot Nothing Then Return New ModelView(New ViewportInfo(vport))

      Dim viewport_goo As GH_Goo(Of ViewportInfo) = TryCast(data, GH_Goo(Of ViewportInfo))
      If viewport_goo IsNot Nothing Then
        If viewport_goo.Value Is Nothing Then
          Return Nothing
        Else
          Return New ModelView(New ViewportInfo(viewport_goo.Value))
        End If
      End If

      Dim model_view As ModelView = TryCast(data, ModelView)
      If model_view IsNot Nothing Then Return New ModelView(model_view)

      Dim goo As IGH_Goo = TryCast(data, IGH_Goo)
      If goo IsNot Nothing Then
        ' Geometric goo and GH_Guid are unwrapped to their script values, so a GH_Plane arrives
        ' below as a Plane, a GH_Rectangle as a Rectangle3d and a GH_Guid as a Guid.
        If TypeOf goo Is IGH_GeometricGoo OrElse TypeOf goo Is GH_Guid Then
          data = goo.ScriptVariable()
        End If
      End If

      If TypeOf data Is Guid Then
        ' A Guid gives a reference-only view with no camera until LoadGeometry resolves it against
        ' the document.
        Return New ModelView(DirectCast(data, Guid))
      End If
      If TypeOf data Is Plane Then
        ' A plane becomes a 2000 by 2000 rectangle centred on its origin and then follows the
        ' rectangle path.
        data = New Rectangle3d(DirectCast(data, Plane),
                               New Interval(-1000.0, +1000.0),
                               New Interval(-1000.0, +1000.0))
      End If
      ' Builds a parallel camera above the rectangle looking back along -Z of its plane; for a
      ' 2000 by 2000 rectangle, diag ≈ 2828.43 and dist ≈ 1732.05, giving near 1732.05 and far
      ' 4560.48.
      If TypeOf data Is Rectangle3d Then
        Dim rect3d As Rectangle3d = DirectCast(data, Rectangle3d)
        Dim diag As Double = Math.Sqrt(rect3d.Width * rect3d.Width + rect3d.Height * rect3d.Height)
        Dim dist = 0.5 * Math.Sqrt(3.0) * rect3d.Width
        Dim rectPlane As Plane = rect3d.Plane
        Dim rectVport As New ViewportInfo With {.IsParallelProjection = True}
        rectVport.SetCameraLocation(rectPlane.Origin + rectPlane.ZAxis * dist)
        rectVport.SetCameraDirection(rectPlane.ZAxis * -(dist * diag))
        rectVport.SetCameraUp(rectPlane.YAxis)
        rectVport.TargetPoint = rectPlane.Origin - rectPlane.ZAxis * (0.5 * diag)
        If rectVport.SetFrustum(rect3d.X.T0, rect3d.X.T1, rect3d.Y.T0, rect3d.Y.T1, dist, dist + diag) Then
          ' The port is 1000 wide and 1000 / FrustumAspect high.
          Call rectVport.SetScreenPort(0, 1000, 0, CInt(1000.0 / rectVport.FrustumAspect), 0, 1)
          Return New ModelView(rectVport)
        End If
        ' A rectangle whose frustum cannot be set yields Nothing rather than a half-built view.
        Return Nothing
      End If

      Return Nothing
    End Function
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#End Region
#Region "GH_ISerializable"

    ''' <summary>
    ''' Writes the reference ID, the title when present and the current camera; the change counter
    ''' and view type are not written.
    ''' </summary>
    Private Function IGH_ISerializable_Write(ByVal writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
      writer.SetGuid("RefID", m_ref_guid)
      If m_title IsNot Nothing Then
        writer.SetString("Title", m_title)
      End If
      GH_Convert.WriteCommonObject(writer, Viewport)
      Return True
    End Function

    Private Function IGH_ISerializable_Read(ByVal reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
      ' ClearCaches runs while the old reference ID is still set, so a referenced view drops its
      ' camera before the new values are read.
      ClearCaches()
      ' The ViewInfo is dropped so that Viewport resolves to the m_vport read below.
      m_view = Nothing
      If Not reader.TryGetGuid("RefID", ReferenceID) Then
        ReferenceID = Guid.Empty
      End If
      If Not reader.TryGetString("Title", m_title) Then
        ' A missing title is stored as Nothing, so Title returns Nothing rather than an empty
        ' string for such data.
        m_title = Nothing
      End If
      GH_Convert.ReadCommonObject(reader, m_vport)
      Return True
    End Function

#End Region
#Region "IGH_PreviewData"

    Private ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' The clipping box is a single point, the target or else the frustum centre, not the
        ' frustum corners.
        If Not IsValid Then Return BoundingBox.Unset
        Dim clipBox As BoundingBox = BoundingBox.Empty
        If Viewport.TargetPoint.IsValid Then
          clipBox.Union(Viewport.TargetPoint)
        Else
          clipBox.Union(Viewport.FrustumCenter)
        End If
        Return clipBox
      End Get
    End Property
    Private Sub DrawViewportWires(ByVal args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If Not IsValid Then Return
      ' A view is not drawn inside the viewport it references.
      If ReferenceID = args.Viewport.Id Then Return

      Dim vport = Viewport
      Dim vCameraLoc As Point3d
      Dim vCameraU, vCameraR, vCameraF As Vector3d
      vport.GetCameraFrame(vCameraLoc, vCameraU, vCameraR, vCameraF)
      Dim displayPlane As Plane

      args.Viewport.GetCameraFrame(displayPlane)
      ' The frustum is also skipped when its camera frame matches the display camera exactly, with
      ' no tolerance.
      If vCameraLoc = displayPlane.Origin AndAlso
         vCameraU = displayPlane.XAxis AndAlso
         vCameraR = displayPlane.YAxis Then Return

      ' Marks the target with an 8-pixel X, or the frustum centre when no valid target is set.
      If vport.TargetPoint.IsValid Then
        args.Pipeline.DrawPoint(vport.TargetPoint, PointStyle.X, 8, args.Color)
      Else
        args.Pipeline.DrawPoint(vport.FrustumCenter, PointStyle.X, 8, args.Color)
      End If
      Dim p0 As Point3d() = vport.GetNearPlaneCorners()
      Dim p1 As Point3d() = vport.GetFarPlaneCorners()
      ' Draws only when both corner arrays hold four points; otherwise nothing beyond the marker
      ' is drawn.
      If p0 IsNot Nothing AndAlso p0.Length = 4 AndAlso p1 IsNot Nothing AndAlso p1.Length = 4 Then
        ' The four rays from the camera use the preview colour at alpha 100, fainter than the
        ' frustum edges drawn after them.
        args.Pipeline.DrawLineNoClip(vCameraLoc, p0(0), Drawing.Color.FromArgb(100, args.Color), args.Thickness)
        args.Pipeline.DrawLineNoClip(vCameraLoc, p0(1), Drawing.Color.FromArgb(100, args.Color), args.Thickness)
        args.Pipeline.DrawLineNoClip(vCameraLoc, p0(2), Drawing.Color.FromArgb(100, args.Color), args.Thickness)
        args.Pipeline.DrawLineNoClip(vCameraLoc, p0(3), Drawing.Color.FromArgb(100, args.Color), args.Thickness)
        ' Corners are visited 0, 1, 3, 2 so the lines run around each rectangle rather than across
        ' its diagonal.
        args.Pipeline.DrawLineNoClip(p0(0), p0(1), args.Color, args.Thickness + 1)
        args.Pipeline.DrawLineNoClip(p0(1), p0(3), args.Color, args.Thickness + 1)
        args.Pipeline.DrawLineNoClip(p0(3), p0(2), args.Color, args.Thickness + 1)
        args.Pipeline.DrawLineNoClip(p0(2), p0(0), args.Color, args.Thickness + 1)
        args.Pipeline.DrawLineNoClip(p1(0), p1(1), args.Color, args.Thickness + 1)
        args.Pipeline.DrawLineNoClip(p1(1), p1(3), args.Color, args.Thickness + 1)
        args.Pipeline.DrawLineNoClip(p1(3), p1(2), args.Color, args.Thickness + 1)
        args.Pipeline.DrawLineNoClip(p1(2), p1(0), args.Color, args.Thickness + 1)
        args.Pipeline.DrawLineNoClip(p0(0), p1(0), args.Color, args.Thickness + 1)
        args.Pipeline.DrawLineNoClip(p0(1), p1(1), args.Color, args.Thickness + 1)
        args.Pipeline.DrawLineNoClip(p0(2), p1(2), args.Color, args.Thickness + 1)
        args.Pipeline.DrawLineNoClip(p0(3), p1(3), args.Color, args.Thickness + 1)
      End If
    End Sub
    ''' <summary>
    ''' Frustums have no shaded preview, so mesh drawing does nothing.
    ''' </summary>
    Private Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub

#End Region
#Region "IGH_BakeAwareData"

    ''' <summary>
    ''' Bakes the camera as a named view under its title; untitled or invalid views are not baked
    ''' and return False.
    ''' </summary>
    Private Function IGH_BakeAwareData_BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Not IsValid Then Return False
      If String.IsNullOrWhiteSpace(Title) Then Return False

      ' The temporary viewport only carries the projection into a ViewInfo and is disposed once
      ' the named view has been added.
      Dim rvport = New RhinoViewport With {.Name = Title}
      rvport.SetViewProjection(Viewport, False)
      Dim view As New ViewInfo(rvport)

      Dim view_id = doc.NamedViews.Add(view)
      rvport.Dispose()
      obj_guid = doc.NamedViews(view_id).NamedViewId

      ' Success is judged by whether the stored named view has a non-empty ID.
      Return obj_guid <> Guid.Empty
    End Function

#End Region
  End Class

End Namespace
