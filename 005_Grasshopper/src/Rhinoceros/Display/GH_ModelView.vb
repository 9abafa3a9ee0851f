' Wraps a Rhino camera and view frustum (a ViewportInfo) as Grasshopper data, with an optional
' title and an optional reference ID that names a named view, open view or detail object in a
' Rhino document. Values come from the constructors or, for referenced instances, from
' LoadGeometry, which resolves the ID and fills the value and title; ClearCaches empties them
' again, so a referenced instance must be reloaded before its camera is read. FromViewport copies
' a live viewport and then moves the near and far planes to enclose the objects visible in it.
' Equals and GetHashCode compare camera and frustum using the same tolerance step, CastTo and
' PreferredCast convert to and from other Grasshopper types, the preview members draw the frustum,
' and baking adds a named view.
Imports System.Runtime.InteropServices

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Geometry

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Display

Namespace Grasshopper.Rhinoceros.Display
  ''' <summary>
  ''' Represents a 3D Rhino camera
  ''' </summary>
  Public NotInheritable Class GH_ModelView
    Implements IGH_GeometricGoo, IEquatable(Of GH_ModelView)
    Implements IGH_PreviewData, IGH_BakeAwareData

#Region "Members"
    ''' <summary>
    ''' Camera and frustum. Nothing means an empty instance or a referenced one not yet loaded;
    ''' IsGeometryLoaded tests exactly this field.
    ''' </summary>
    Private m_value As ViewportInfo
    ''' <summary>
    ''' Name used by ToString and required by BakeGeometry; Transform and ClearCaches reset it to
    ''' String.Empty.
    ''' </summary>
    Private m_title As String = String.Empty
    ''' <summary>
    ''' Guid.Empty marks an unreferenced instance; any other value is the ID that LoadGeometry
    ''' searches for among named views, views and detail objects.
    ''' </summary>
    Private m_ref_guid As Guid = Guid.Empty

    ''' <summary>
    ''' Private, so outside code gets camera data only as copies through ToViewportInfo,
    ''' ScriptVariable or CastTo.
    ''' </summary>
    Private ReadOnly Property Value As ViewportInfo
      Get
        Return m_value
      End Get
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Default constructor
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Construct a view-goo from a ViewportInfo struct
    ''' </summary>
    Public Sub New(viewportInfo As ViewportInfo)
      ' Unlike the copy constructor, this keeps the passed instance itself without building a New
      ' ViewportInfo.
      m_value = viewportInfo
    End Sub

    ''' <summary>
    ''' Construct a view-goo from a ViewportInfo and a title
    ''' </summary>
    Public Sub New(viewportInfo As ViewportInfo, title As String)
      m_value = viewportInfo
      m_title = title
    End Sub

    ''' <summary>
    ''' Construct a view-goo from a ViewInfo
    ''' </summary>
    Public Sub New(viewInfo As ViewInfo)
      ' The title comes from the view's name; no reference ID is set, so the result does not count
      ' as referenced geometry.
      m_value = viewInfo.Viewport
      m_title = viewInfo.Name
    End Sub

    ''' <summary>
    ''' Construct a view-goo from a RhinoView
    ''' </summary>
    Public Sub New(view As RhinoView)
      ' Going through FromViewport also tightens the near and far planes to the objects visible in
      ' the view.
      Call FromViewport(view.Document, view.MainViewport)
    End Sub

    ''' <summary>
    ''' Construct a view-goo from a RhinoViewport
    ''' </summary>
    Public Sub New(viewport As RhinoViewport)
      ' A viewport with no parent view has no document whose objects could be enumerated, so its
      ' clipping planes are kept exactly as copied.
      If viewport.ParentView IsNot Nothing Then
        Call FromViewport(viewport.ParentView.Document, viewport)
      Else
        m_value = New ViewportInfo(viewport)
        m_title = viewport.Name
      End If
    End Sub

    ''' <summary>
    ''' Construct a view-goo from a Guid
    ''' </summary>
    Public Sub New(ref_guid As Guid)
      ' Only the reference is stored; the value stays Nothing until LoadGeometry resolves the ID.
      m_ref_guid = ref_guid
    End Sub

    Public Sub New(other As GH_ModelView)
      If other Is Nothing Then Throw New ArgumentNullException("other")
      m_ref_guid = other.ReferenceID
      ' The viewport is deep-copied, so an in-place Transform on the duplicate leaves the original
      ' unchanged.
      If other.Value IsNot Nothing Then m_value = New ViewportInfo(other.Value)
      m_title = other.m_title
    End Sub

    Private Function IGH_Goo_Duplicate() As IGH_Goo Implements IGH_Goo.Duplicate
      ' Both duplicate entry points end in the copy constructor, so they return equal, independent
      ' objects.
      Return DirectCast(Me, IGH_GeometricGoo).DuplicateGeometry()
    End Function

    Private Function IGH_GeometricGoo_DuplicateGeometry() As IGH_GeometricGoo Implements IGH_GeometricGoo.DuplicateGeometry
      Return New GH_ModelView(Me)
    End Function
#End Region

#Region "Equality"
    Public Overrides Function Equals(other As Object) As Boolean
      ' TryCast yields Nothing for any other type, and the typed overload answers Nothing with
      ' False.
      Return Me.Equals(TryCast(other, GH_ModelView))
    End Function

    Public Overloads Function Equals(other As GH_ModelView) As Boolean Implements IEquatable(Of GH_ModelView).Equals
      If ReferenceEquals(Me, other) Then Return True
      If other Is Nothing Then Return False

      ' The title is not compared, but the reference ID is, so two instances with the same camera
      ' and different IDs are unequal.
      Return (Me.ReferenceID.Equals(other.ReferenceID) AndAlso
              EqualsViewportInfo(Me.Value, other.Value))
    End Function

    ''' <summary>
    ''' Doubles and vectors are compared within a tolerance, while the projection flags and the
    ''' ScreenPort must match exactly; the first mismatch returns False.
    ''' </summary>
    Public Overloads Shared Function EqualsViewportInfo(x As ViewportInfo, y As ViewportInfo) As Boolean
      If ReferenceEquals(x, y) Then Return True
      If x Is Nothing OrElse y Is Nothing Then Return False

      ' The same step that GetHashCode(Double) rounds to.
      Const epsilon As Double = 2.3283064365386963E-10
      If Not x.CameraLocation.EpsilonEquals(y.CameraLocation, epsilon) Then Return False
      If Not x.CameraDirection.EpsilonEquals(y.CameraDirection, epsilon) Then Return False
      If Not x.CameraUp.EpsilonEquals(y.CameraUp, epsilon) Then Return False
      If x.IsParallelProjection <> y.IsParallelProjection Then Return False
      If x.IsPerspectiveProjection <> y.IsPerspectiveProjection Then Return False
      If x.IsTwoPointPerspectiveProjection <> y.IsTwoPointPerspectiveProjection Then Return False
      If Not RhinoMath.EpsilonEquals(x.FrustumLeft, y.FrustumLeft, epsilon) Then Return False
      If Not RhinoMath.EpsilonEquals(x.FrustumRight, y.FrustumRight, epsilon) Then Return False
      If Not RhinoMath.EpsilonEquals(x.FrustumBottom, y.FrustumBottom, epsilon) Then Return False
      If Not RhinoMath.EpsilonEquals(x.FrustumTop, y.FrustumTop, epsilon) Then Return False
      If Not RhinoMath.EpsilonEquals(x.FrustumNear, y.FrustumNear, epsilon) Then Return False
      If Not RhinoMath.EpsilonEquals(x.FrustumFar, y.FrustumFar, epsilon) Then Return False
      If x.ScreenPort <> y.ScreenPort Then Return False

      Return True
    End Function
#End Region

#Region "GetHashCode"
    ''' <summary>
    ''' The product and sum are formed in Long, and Mod Integer.MaxValue keeps the magnitude below
    ''' Integer.MaxValue, so the CInt calls never overflow; for example CombineHash(1, 0) gives
    ''' -1521134295 and CombineHash(0, 5) gives 5.
    ''' </summary>
    Private Shared Function CombineHash(hashCode As Long, hash As Integer) As Long
      Return (hashCode * -1521134295L + hash) Mod Integer.MaxValue
    End Function
    Private Overloads Shared Function GetHashCode(value As Double) As Integer
      ' Dividing by the tolerance step and rounding maps doubles that differ by much less than one
      ' step to the same count, so nearly equal values usually hash alike.
      Return Math.Round(value / 2.3283064365386963E-10).GetHashCode()
    End Function
    Private Overloads Shared Function GetHashCode(value As Point3d) As Integer
      ' Seed, then X, Y and Z are folded in order; the vector overload below uses the same scheme.
      Return CInt(CombineHash(CombineHash(CombineHash(1861411795L, GetHashCode(value.X)), GetHashCode(value.Y)), GetHashCode(value.Z)))
    End Function
    Private Overloads Shared Function GetHashCode(value As Vector3d) As Integer
      Return CInt(CombineHash(CombineHash(CombineHash(1861411795L, GetHashCode(value.X)), GetHashCode(value.Y)), GetHashCode(value.Z)))
    End Function

    ''' <summary>
    ''' Folds in the same camera, projection, frustum and screen fields that EqualsViewportInfo
    ''' checks, in that order; the reference ID is left out, so equal instances still share a hash.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
      If Me.Value Is Nothing Then Return 0
      Return CInt(CombineHash(CombineHash(CombineHash(CombineHash(CombineHash(CombineHash(CombineHash(CombineHash(CombineHash(CombineHash(CombineHash(CombineHash(CombineHash(
              1861411795L, GetHashCode(Me.Value.CameraLocation)), GetHashCode(Me.Value.CameraDirection)), GetHashCode(Me.Value.CameraUp)),
              Me.Value.IsParallelProjection.GetHashCode()), Me.Value.IsPerspectiveProjection.GetHashCode()), Me.Value.IsTwoPointPerspectiveProjection.GetHashCode()),
              GetHashCode(Me.Value.FrustumLeft)), GetHashCode(Me.Value.FrustumRight)), GetHashCode(Me.Value.FrustumBottom)), GetHashCode(Me.Value.FrustumTop)),
              GetHashCode(Me.Value.FrustumNear)), GetHashCode(Me.Value.FrustumFar)), Me.Value.ScreenPort.GetHashCode()))
    End Function
#End Region

#Region "IGH_Goo"
    ''' <summary>
    ''' An empty or unloaded instance is invalid.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean Implements IGH_Goo.IsValid
      Get
        If Me.Value Is Nothing Then Return False
        Return Me.Value.IsValid
      End Get
    End Property
    Private ReadOnly Property IsValidWhyNot As String Implements IGH_Goo.IsValidWhyNot
      Get
        If Me.Value Is Nothing Then Return "View is a null reference."
        If Me.Value.IsValid Then Return String.Empty

        ' IsValidWithLog writes its reasons into log; a blank log falls through to the generic
        ' message.
        Dim log As String = Nothing
        Value.IsValidWithLog(log)
        If Not String.IsNullOrWhiteSpace(log) Then Return "View : " & log

        Return "View is not valid, but I don't know why."
      End Get
    End Property
    Private ReadOnly Property TypeName As String Implements IGH_Goo.TypeName
      Get
        Return "View"
      End Get
    End Property
    Private ReadOnly Property TypeDescription As String Implements IGH_Goo.TypeDescription
      Get
        Return "A 3D view frustum"
      End Get
    End Property
    Public ReadOnly Property Title As String
      Get
        Return m_title
      End Get
    End Property
    Public Overrides Function ToString() As String
      If Me.Value Is Nothing Then Return "Null View"
      If Not Me.Value.IsValid Then Return "Invalid View"

      ' Stays at this text only when none of the three projection flags is set.
      Dim vtype As String = "Unrecogized projection"

      If Me.Value.IsTwoPointPerspectiveProjection Then
        vtype = "Two-point perspesctive"
      ElseIf Me.Value.IsPerspectiveProjection Then
        ' The third angle output of GetCameraAngles is doubled and converted from radians to whole
        ' degrees; for la = 0.5 the label shows 57°.
        Dim lx, ly, la As Double
        Me.Value.GetCameraAngles(lx, ly, la)
        vtype = $"Perspective {Math.Round(Me.Value.Camera35mmLensLength, 0)}mm. | {Math.Round(la * 2.0 * 180.0 / Math.PI, 0)}°"
      ElseIf Me.Value.IsParallelProjection Then
        vtype = "Parallel"

        ' IsParallelTo returns 1 for same direction, -1 for opposite, 0 otherwise. The three
        ' checks run in sequence, so a direction along a world axis picks that axis' label and any
        ' other keeps "Parallel"; for example direction (0,0,-1) yields "Parallel Top".
        Select Case Me.Value.CameraDirection.IsParallelTo(Vector3d.XAxis)
          Case -1 : vtype = "Parallel Right"
          Case 1 : vtype = "Parallel Left"
        End Select

        Select Case Me.Value.CameraDirection.IsParallelTo(Vector3d.YAxis)
          Case -1 : vtype = "Parallel Back"
          Case 1 : vtype = "Parallel Front"
        End Select

        Select Case Me.Value.CameraDirection.IsParallelTo(Vector3d.ZAxis)
          Case -1 : vtype = "Parallel Top"
          Case 1 : vtype = "Parallel Bottom"
        End Select
      End If

      ' Titled views read "Name (projection)", untitled ones only "(projection)".
      If Not String.IsNullOrWhiteSpace(Me.Title) Then
        Return $"{Me.Title} ({vtype})"
      Else
        Return $"({vtype})"
      End If
    End Function
#End Region

#Region "IGH_GeometricGoo"
    Private Property ReferenceID As System.Guid Implements Types.IGH_GeometricGoo.ReferenceID
      Get
        Return m_ref_guid
      End Get
      Set(ByVal value As System.Guid)
        m_ref_guid = value
      End Set
    End Property
    Private ReadOnly Property IsReferencedGeometry As Boolean Implements Types.IGH_GeometricGoo.IsReferencedGeometry
      Get
        Return (m_ref_guid <> System.Guid.Empty)
      End Get
    End Property
    ''' <summary>
    ''' Only referenced instances drop their data, because only they can rebuild it through
    ''' LoadGeometry; an unreferenced instance would lose its camera for good.
    ''' </summary>
    Private Sub IGH_GeometricGoo_ClearCaches() Implements Types.IGH_GeometricGoo.ClearCaches
      If Not Me.IsReferencedGeometry Then Return
      m_value = Nothing
      m_title = String.Empty
    End Sub
    Private ReadOnly Property IsGeometryLoaded As Boolean Implements Types.IGH_GeometricGoo.IsGeometryLoaded
      Get
        Return (m_value IsNot Nothing)
      End Get
    End Property
    Private Function IGH_GeometricGoo_LoadGeometry() As Boolean Implements Types.IGH_GeometricGoo.LoadGeometry
      ' Uses the active Rhino document as the lookup source.
      Return DirectCast(Me, Types.IGH_GeometricGoo).LoadGeometry(Instances.ActiveRhinoDoc)
    End Function
    Private Function IGH_GeometricGoo_LoadGeometry(doc As RhinoDoc) As Boolean Implements Types.IGH_GeometricGoo.LoadGeometry
      ' Without a reference there is nothing to look up.
      If CType(Me, IGH_GeometricGoo).ReferenceID = Guid.Empty Then Return False

      ' Named views are searched first; a match copies its viewport and name but skips the near
      ' and far adjustment that FromViewport applies.
      Dim view_info = doc.NamedViews.FirstOrDefault(Function(x) x.NamedViewId = CType(Me, IGH_GeometricGoo).ReferenceID)
      If view_info IsNot Nothing Then
        m_value = New ViewportInfo(view_info.Viewport)
        m_title = view_info.Name
        Return True
      End If

      ' Then open views by ID, then a detail object with that ID; the null-conditional calls leave
      ' view_port Nothing when neither exists.
      Dim view_port = doc.Views.Find(CType(Me, IGH_GeometricGoo).ReferenceID)?.MainViewport
      If view_port Is Nothing Then view_port = TryCast(doc.Objects.Find(CType(Me, IGH_GeometricGoo).ReferenceID), DetailViewObject)?.Viewport
      If view_port Is Nothing Then Return False

      Return FromViewport(doc, view_port)
    End Function
    ''' <summary>
    ''' Overwrites both value and title and always returns True. Only standard modelling and detail
    ''' viewports get the clipping pass; other viewport types keep their copied near and far planes.
    ''' </summary>
    Private Function FromViewport(doc As RhinoDoc, vport As RhinoViewport) As Boolean
      '' Get the ViewportInfo value.
      m_value = New ViewportInfo(vport)
      m_title = vport.Name

      Select Case vport.ViewportType
        Case ViewportType.StandardModelingViewport, ViewportType.DetailViewport
          ' view_xform takes world points into camera space, where depth in front of the camera is
          ' -Z; proj_xform takes camera space to clip space, where the visible window spans -1 to
          ' +1 in X and Y.
          Dim view_xform = m_value.GetXform(CoordinateSystem.World, CoordinateSystem.Camera)
          Dim proj_xform = m_value.GetXform(CoordinateSystem.Camera, CoordinateSystem.Clip)
          Dim dist_trgt = m_value.TargetDistance(True)
          ' Starts as a small interval around the target distance, so the result has a nonzero
          ' range even if no object is found; target 100 with minimum near distance 0.5 gives
          ' [99.5, 100.5].
          Dim dist_clip = New Interval(dist_trgt - m_value.PerspectiveMinNearDist, dist_trgt + m_value.PerspectiveMinNearDist)

          ' Only objects visible in this viewport, without grips or lights, take part.
          Dim obj_settings = New ObjectEnumeratorSettings() With {
          .ViewportFilter = vport,
          .VisibleFilter = True,
          .IncludeGrips = False,
          .IncludeLights = False
          }

          For Each r_obj In doc.Objects.GetObjectList(obj_settings)
            Dim bbox = r_obj.Geometry.GetBoundingBox(view_xform)
            ' Depth is -Z, so the box's Max.Z gives the nearest distance and Min.Z the furthest.
            Dim bbox_dist = New Interval(-bbox.Max.Z, -bbox.Min.Z)

            ' Objects whose clip-space box lies wholly left, right, below or above the window are
            ' skipped; depth is not tested, since it is what the loop measures.
            bbox.Transform(proj_xform)
            If bbox.Min.X > +1.0 Then Continue For
            If bbox.Max.X < -1.0 Then Continue For
            If bbox.Min.Y > +1.0 Then Continue For
            If bbox.Max.Y < -1.0 Then Continue For

            ' The interval only ever grows to enclose each remaining object.
            If bbox_dist.T0 < dist_clip.T0 Then dist_clip.T0 = bbox_dist.T0 '-- Closer
            If bbox_dist.T1 > dist_clip.T1 Then dist_clip.T1 = bbox_dist.T1 '-- Further
          Next

          If m_value.IsParallelProjection Then
            ' h is sqrt(3)/2 of the frustum width. Subtracting CameraZ*T0 moves the camera T0
            ' toward the scene and adding CameraZ*h backs it off by h, so the nearest object sits
            ' at depth h; width 10, T0 20 and T1 50 give near 8.66 and far 38.66.
            Dim h = 0.5 * Math.Sqrt(3.0) * (m_value.FrustumRight - m_value.FrustumLeft)

            m_value.SetCameraLocation(m_value.CameraLocation -
                                      m_value.CameraZ * dist_clip.T0 +
                                      m_value.CameraZ * h)

            m_value.SetFrustumNearFar(h, h + dist_clip.Length)
          Else
            ' Objects behind or very close to the camera can push T0 to zero or below, so the near
            ' plane is clamped to the minimum perspective distance.
            m_value.SetFrustumNearFar(Math.Max(dist_clip.T0, m_value.PerspectiveMinNearDist), dist_clip.T1)
          End If
      End Select

      Return True
    End Function
    ''' <summary>
    ''' Box around the eight frustum corners in world coordinates; empty when there is no value or
    ''' the camera or frustum is invalid.
    ''' </summary>
    Private ReadOnly Property GeometricGoo_Boundingbox As BoundingBox Implements Types.IGH_GeometricGoo.Boundingbox
      Get
        If Me.Value Is Nothing Then Return BoundingBox.Empty
        If Not Me.Value.IsValidCamera Then Return BoundingBox.Empty
        If Not Me.Value.IsValidFrustum Then Return BoundingBox.Empty

        Dim crnr_near = Me.Value.GetNearPlaneCorners()
        Dim crnr_far = Me.Value.GetFarPlaneCorners()

        Dim bbox_near = New BoundingBox(crnr_near)
        Dim bbox_far = New BoundingBox(crnr_far)

        Return BoundingBox.Union(bbox_near, bbox_far)
      End Get
    End Property
    ''' <summary>
    ''' Each corner is transformed before being added, giving the box of the transformed frustum
    ''' rather than a transformed box.
    ''' </summary>
    Public Function GetBoundingBox(xform As Rhino.Geometry.Transform) As Rhino.Geometry.BoundingBox Implements Types.IGH_GeometricGoo.GetBoundingBox
      If Me.IsValid Then
        Dim bbox As Rhino.Geometry.BoundingBox = Rhino.Geometry.BoundingBox.Empty
        For Each pt In Value.GetNearPlaneCorners()
          pt.Transform(xform)
          bbox.Union(pt)
        Next
        For Each pt In Value.GetFarPlaneCorners()
          pt.Transform(xform)
          bbox.Union(pt)
        Next
        Return bbox
      End If
      Return Rhino.Geometry.BoundingBox.Empty
    End Function
    Public Function Transform(xform As Rhino.Geometry.Transform) As IGH_GeometricGoo Implements Types.IGH_GeometricGoo.Transform
      ' Changes this instance in place and returns it. Title and reference ID are cleared because
      ' the moved camera no longer matches the named or referenced view.
      If Me.Value Is Nothing OrElse Not Me.Value.IsValid OrElse Not Me.Value.TransformCamera(xform) Then Return Nothing
      m_title = String.Empty
      m_ref_guid = Guid.Empty
      Return Me
    End Function
    Public Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo Implements Types.IGH_GeometricGoo.Morph
      Return Nothing
    End Function

    ''' <summary>
    ''' Returns a copy, so callers cannot alter the stored camera.
    ''' </summary>
    Public Function ToViewportInfo() As ViewportInfo
      If Me.m_value Is Nothing Then Return Nothing
      Return New ViewportInfo(Me.m_value)
    End Function

    Private Function IGH_Goo_EmitProxy() As IGH_GooProxy Implements IGH_Goo.EmitProxy
      Return Nothing
    End Function

    Private Function IGH_Goo_ScriptVariable() As Object Implements IGH_Goo.ScriptVariable
      Return ToViewportInfo()
    End Function
    ''' <summary>
    ''' Branches are tried in order and the first match wins. Any Q that can hold a ViewportInfo,
    ''' including Object, receives the stored instance itself, not a copy.
    ''' </summary>
    Friend Function CastTo(Of Q)(<Out()> ByRef target As Q) As Boolean Implements IGH_Goo.CastTo
      If Me.Value Is Nothing Then Return False
      Dim x As Object

      If GetType(Q).IsAssignableFrom(GetType(ViewportInfo)) Then
        x = Value
        target = CType(x, Q)
        Return True
      Else
        ' The caller's existing target is examined next, so a GH_Goo(Of ViewportInfo) target is
        ' filled only when a non-Nothing instance was passed in.
        x = target
      End If

      If TypeOf (x) Is GH_Goo(Of ViewportInfo) Then
        DirectCast(x, GH_Goo(Of ViewportInfo)).Value = New ViewportInfo(Me.Value)
        target = CType(x, Q)
        Return True
      End If

      If GetType(Q).IsAssignableFrom(GetType(GH_Interval)) Then
        ' Both ends are negated; near 1 and far 100 give the interval (-1, -100).
        Dim iv = New Interval(-Me.Value.FrustumNear, -Me.Value.FrustumFar)
        x = New GH_Interval(iv)
        target = CType(x, Q)
        Return True
      End If

      If GetType(Q).IsAssignableFrom(GetType(GH_Interval2D)) Then
        Dim iv1 = New Interval(Me.Value.FrustumLeft, Me.Value.FrustumRight)
        Dim iv2 = New Interval(Me.Value.FrustumBottom, Me.Value.FrustumTop)
        x = New GH_Interval2D(New Grasshopper.Kernel.Types.UVInterval(iv1, iv2))
        target = CType(x, Q)
        Return True
      End If

      If GetType(Q).IsAssignableFrom(GetType(GH_Point)) Then
        x = New GH_Point(Me.Value.CameraLocation)
        target = CType(x, Q)
        Return True
      End If

      If GetType(Q).IsAssignableFrom(GetType(GH_Vector)) Then
        x = New GH_Vector(Me.Value.CameraDirection)
        target = CType(x, Q)
        Return True
      End If

      If GetType(Q).IsAssignableFrom(GetType(GH_Plane)) Then
        ' Plane at the camera location spanned by the camera's X and Y axes.
        x = New GH_Plane(New Plane(Me.Value.CameraLocation, Me.Value.CameraX, Me.Value.CameraY))
        target = CType(x, Q)
        Return True
      End If

      If GetType(Q).IsAssignableFrom(GetType(GH_Transform)) Then
        x = New GH_Transform(Me.Value.GetXform(CoordinateSystem.World, CoordinateSystem.Camera))
        target = CType(x, Q)
        Return True
      End If

      If GetType(Q).IsAssignableFrom(GetType(GH_Rectangle)) Then
        Dim np = Me.Value.GetNearPlaneCorners()
        ' Corners 0 and 3 are opposite corners of the near plane, so they fix the rectangle on
        ' that plane.
        Dim re = New Rectangle3d(Me.Value.FrustumNearPlane, np(0), np(3))
        x = New GH_Rectangle(re)
        target = CType(x, Q)
        Return True
      End If

      If GetType(Q).IsAssignableFrom(GetType(GH_Box)) Then
        ' X and Y use the near-plane extents over the full depth range from -far to -near in the
        ' camera frame.
        Dim bx = New Box(
        New Plane(Me.Value.CameraLocation, Me.Value.CameraX, Me.Value.CameraY),
        New Interval(Me.Value.FrustumLeft, Me.Value.FrustumRight),
        New Interval(Me.Value.FrustumBottom, Me.Value.FrustumTop),
        New Interval(-Me.Value.FrustumFar, -Me.Value.FrustumNear)
        )
        x = New GH_Box(bx)
        target = CType(x, Q)
        Return True
      End If

      Return False
    End Function
    Private Function IGH_Goo_CastFrom(source As Object) As Boolean Implements IGH_Goo.CastFrom
      Return False
    End Function
    ''' <summary>
    ''' Accepts ViewportInfo or goo holding one directly, then reduces geometric goo to its script
    ''' variable, so a value that is a Plane or Rectangle3d reaches the branches below; everything
    ''' else gives Nothing.
    ''' </summary>
    Public Shared Function PreferredCast(data As Object) As GH_ModelView
      If data Is Nothing Then Return Nothing

      Dim vpi = TryCast(data, ViewportInfo)
      If vpi IsNot Nothing Then Return New GH_ModelView(New ViewportInfo(vpi))

      Dim gvi = TryCast(data, GH_Goo(Of ViewportInfo))
      If gvi IsNot Nothing Then
        If gvi.Value Is Nothing Then Return Nothing
        Return New GH_ModelView(New ViewportInfo(gvi.Value))
      End If

      Dim x = TryCast(data, IGH_GeometricGoo)
      If x IsNot Nothing Then
        data = x.ScriptVariable()
      End If

      If TypeOf (data) Is Plane Then
        ' A plane becomes a 2000 by 2000 rectangle centred on its origin.
        data = New Rectangle3d(CType(data, Plane), New Interval(-1000.0, +1000.0), New Interval(-1000.0, +1000.0))
      End If

      If TypeOf (data) Is Rectangle3d Then
        Dim rc = CType(data, Rectangle3d)
        ' ra is the diagonal and rh is sqrt(3)/2 of the width. The camera sits rh above the plane
        ' looking back along its normal, so the rectangle lies at the near plane; a 2000 by 2000
        ' rectangle gives near 1732.1 and far 4560.5, with the target halfway between.
        Dim ra = Math.Sqrt(rc.Width * rc.Width + rc.Height * rc.Height)
        Dim rh = 0.5 * Math.Sqrt(3.0) * rc.Width
        Dim pl = rc.Plane

        Dim vp = New ViewportInfo() With {
        .IsParallelProjection = True
        }
        vp.SetCameraLocation(pl.Origin + pl.ZAxis * rh)
        vp.SetCameraDirection(pl.ZAxis * -(rh * ra))
        vp.SetCameraUp(pl.YAxis)
        vp.TargetPoint = pl.Origin - pl.ZAxis * (ra * 0.5)

        If vp.SetFrustum(rc.X.T0, rc.X.T1, rc.Y.T0, rc.Y.T1, rh, rh + ra) Then
          ' Screen width 1000 and height 1000 divided by aspect keep the port's proportions equal
          ' to the frustum's; aspect 2 gives height 500.
          vp.SetScreenPort(0, 1000, 0, CInt(1000 / vp.FrustumAspect), 0, 1)
          Return New GH_ModelView(vp)
        End If
      End If

      Return Nothing
    End Function
    ''' <summary>
    ''' The reference ID is always written under "RefID"; title and the serialized viewport bytes
    ''' are written only when present.
    ''' </summary>
    Private Function GH_ISerializable_Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      writer.SetGuid("RefID", m_ref_guid)
      If m_title IsNot Nothing Then writer.SetString("Title", m_title)
      If m_value IsNot Nothing Then
        Dim arr = GH_Convert.CommonObjectToByteArray(m_value)
        If arr IsNot Nothing Then writer.SetByteArray("ON_Data", arr)
      End If
      Return True
    End Function
    Private ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' The box also takes in the camera location and target point, which can lie outside the
        ' frustum, so the preview does not clip them away.
        If m_value Is Nothing Then Return BoundingBox.Empty

        Dim bbox = BoundingBox.Empty

        If Me.Value.IsValidCamera Then
          bbox.Union(Me.Value.CameraLocation)
        End If
        If Me.Value.TargetPoint.IsValid Then
          bbox.Union(Me.Value.TargetPoint)
        End If

        If Me.Value.IsValidFrustum Then
          bbox.Union(CType(Me, IGH_GeometricGoo).Boundingbox)
        End If

        Return bbox
      End Get
    End Property
    Private Sub IGH_PreviewData_DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If Me.Value Is Nothing Then Return
      If Not Me.Value.IsValidCamera Then Return

      ' Camera drawn as a round dot, target as an X, then an arrow from the camera to the near
      ' plane centre.
      args.Pipeline.DrawPoint(Me.Value.CameraLocation, PointStyle.RoundSimple, 4, args.Color)

      If Me.Value.TargetPoint.IsValid Then
        args.Pipeline.DrawPoint(Me.Value.TargetPoint, PointStyle.X, 8, args.Color)
      End If

      If Not Me.Value.IsValidFrustum Then Return

      Dim near_pl = Me.Value.FrustumNearPlane
      Dim near_ln = New Line(Me.Value.CameraLocation, near_pl.Origin)
      ' Arrow heads scale with DpiScale so they keep their on-screen size.
      args.Pipeline.DrawArrow(near_ln, args.Color, args.Pipeline.DpiScale * 15.0F, 0.0)

      Dim near_crv = Me.Value.GetNearPlaneCorners()
      Dim far_crv = Me.Value.GetFarPlaneCorners()

      If near_crv Is Nothing OrElse near_crv.Length <> 4 OrElse
         far_crv Is Nothing OrElse far_crv.Length <> 4 Then
        Return
      End If

      args.Pipeline.DrawDottedLine(Me.Value.CameraLocation, near_crv(0), args.Color)
      args.Pipeline.DrawDottedLine(Me.Value.CameraLocation, near_crv(1), args.Color)
      args.Pipeline.DrawDottedLine(Me.Value.CameraLocation, near_crv(2), args.Color)
      args.Pipeline.DrawDottedLine(Me.Value.CameraLocation, near_crv(3), args.Color)

      ' Edges 0-1, 1-3, 3-2, 2-0 trace the rectangle with corners 0 and 3 diagonal; the far plane
      ' uses the same order.
      args.Pipeline.DrawLine(near_crv(0), near_crv(1), args.Color)
      args.Pipeline.DrawLine(near_crv(1), near_crv(3), args.Color)
      args.Pipeline.DrawLine(near_crv(3), near_crv(2), args.Color)
      args.Pipeline.DrawLine(near_crv(2), near_crv(0), args.Color)

      args.Pipeline.DrawLine(far_crv(0), far_crv(1), args.Color)
      args.Pipeline.DrawLine(far_crv(1), far_crv(3), args.Color)
      args.Pipeline.DrawLine(far_crv(3), far_crv(2), args.Color)
      args.Pipeline.DrawLine(far_crv(2), far_crv(0), args.Color)

      args.Pipeline.DrawLine(near_crv(0), far_crv(0), args.Color)
      args.Pipeline.DrawLine(near_crv(1), far_crv(1), args.Color)
      args.Pipeline.DrawLine(near_crv(2), far_crv(2), args.Color)
      args.Pipeline.DrawLine(near_crv(3), far_crv(3), args.Color)

      ' Up marker: from the near plane centre along its Y axis, half as long as the distance
      ' between corners 0 and 2.
      Dim far_ln = New Line(near_pl.Origin, near_pl.YAxis, 0.5 * near_crv(2).DistanceTo(near_crv(0)))
      args.Pipeline.DrawArrow(far_ln, args.Color, args.Pipeline.DpiScale * 15.0F, 0.0)
    End Sub
    Private Sub IGH_PreviewData_DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      '' Pointless, model views are non-geometric
    End Sub
    Private Function IGH_BakeAwareData_BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, <Out()> ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Me.Value Is Nothing Then Return False
      ' The title becomes the named view's name, so untitled instances are not baked.
      If String.IsNullOrWhiteSpace(Me.Title) Then Return False

      ' A temporary viewport turns the camera into a ViewInfo, and it is disposed once the
      ' ViewInfo exists.
      Dim vport = New RhinoViewport()
      vport.Name = Me.Title
      vport.SetViewProjection(Me.Value, False)

      Dim vinfo = New ViewInfo(vport)
      vport.Dispose()
      Dim index = doc.NamedViews.Add(vinfo)

      ' Reports the new named view's ID; success means that ID is not empty.
      obj_guid = doc.NamedViews.Item(index).NamedViewId
      Return (obj_guid <> Guid.Empty)
    End Function
#End Region
  End Class
End Namespace
