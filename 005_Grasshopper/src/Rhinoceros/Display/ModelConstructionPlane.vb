' Wraps a construction plane as Grasshopper geometric data, so that it can pass through
' parameters, preview as a grid and bake into the document's named construction planes. The values
' sit in nullable fields. They are filled directly from a plane or a ConstructionPlane, or filled
' lazily from a view or detail object that a reference Guid names. LoadGeometry resolves that Guid
' through FromViewport and FromConstructionPlane, and ClearCaches empties the fields again for
' referenced instances. ToConstructionPlane turns the fields back into a ConstructionPlane, which
' is what scripts, casts, drawing and baking consume. Transform and Morph edit the plane in place
' and drop the title and reference.
Imports System.Runtime.Caching

Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Display
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.GUI
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Display

  ''' <summary>
  ''' Every setting is optional: Nothing in a field means unknown or not loaded, which is different
  ''' from zero.
  ''' </summary>
  Public NotInheritable Class ModelConstructionPlane
    Implements IGH_GeometricGoo, IEquatable(Of ModelConstructionPlane)
    Implements IEquivatable(Of ModelConstructionPlane)
    Implements IGH_PreviewData
    Implements IGH_BakeAwareData

#Region "Constructors"

    ''' <summary>
    ''' All fields stay Nothing, so IsValid is False and ToString yields "Null CPlane" until Read or
    ''' LoadGeometry fills them.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Only the plane is known here, so ToConstructionPlane later falls back to its defaults (5
    ''' grid lines, thick frequency 0) or to the settings of a ConstructionPlane passed to it.
    ''' </summary>
    Public Sub New(plane As Rhino.Geometry.Plane)
      m_plane = plane
    End Sub
    Public Sub New(plane As Rhino.Geometry.Plane, title As String)
      m_plane = plane
      m_title = title
    End Sub

    ''' <summary>
    ''' All settings are copied, with negative spacings and counts turned positive by
    ''' FromConstructionPlane.
    ''' </summary>
    Public Sub New(cplane As ConstructionPlane)
      FromConstructionPlane(cplane)
    End Sub

    ''' <summary>
    ''' The view's id is not kept as a reference, so the result is plain data. If the main viewport
    ''' is not one of the accepted types, the fields stay empty.
    ''' </summary>
    Public Sub New(view As RhinoView)
      FromViewport(view.Document, view.MainViewport)
    End Sub
    ''' <summary>
    ''' A viewport without a parent view skips the viewport-type check and reads its construction
    ''' plane directly.
    ''' </summary>
    Public Sub New(viewport As RhinoViewport)
      If viewport.ParentView IsNot Nothing Then
        FromViewport(viewport.ParentView.Document, viewport)
      Else
        FromConstructionPlane(viewport.GetConstructionPlane())
      End If
    End Sub

    ''' <summary>
    ''' Only the reference is stored; the geometry stays unloaded until LoadGeometry finds a view or
    ''' detail object with this id.
    ''' </summary>
    Public Sub New(ref_guid As Guid)
      m_ref_guid = ref_guid
    End Sub

    ''' <summary>
    ''' Every field is a value type or an immutable string, so the copy shares no mutable state with
    ''' the source.
    ''' </summary>
    Public Sub New(other As ModelConstructionPlane)
      If other Is Nothing Then Throw New ArgumentNullException(NameOf(other))
      m_ref_guid = other.ReferenceID
      m_title = other.m_title
      m_plane = other.m_plane
      m_grid_spacing = other.m_grid_spacing
      m_snap_spacing = other.m_snap_spacing
      m_grid_line_count = other.m_grid_line_count
      m_grid_thick_frequency = other.m_grid_thick_frequency
      m_depth_buffered = other.m_depth_buffered
    End Sub

    ''' <summary>
    ''' Both duplicate entry points produce the same independent copy through the copy constructor.
    ''' </summary>
    Private Function Duplicate() As IGH_Goo Implements IGH_Goo.Duplicate
      Return DuplicateGeometry()
    End Function
    Private Function DuplicateGeometry() As IGH_GeometricGoo Implements IGH_GeometricGoo.DuplicateGeometry
      Return New ModelConstructionPlane(Me)
    End Function
#End Region
#Region "IEquatable"

    ''' <summary>
    ''' A non-ModelConstructionPlane becomes Nothing, and the typed overload then returns False.
    ''' </summary>
    Public Overrides Function Equals(other As Object) As Boolean
      Return Equals(TryCast(other, ModelConstructionPlane))
    End Function
    Public Overloads Function Equals(other As ModelConstructionPlane) As Boolean Implements IEquatable(Of ModelConstructionPlane).Equals
      Return IEquivatable_Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
    End Function

    ''' <summary>
    ''' The reference Guid is not compared, so a referenced value and a plain value with the same
    ''' settings are equal.
    ''' </summary>
    Private Overloads Function IEquivatable_Equivalents(other As ModelConstructionPlane, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of ModelConstructionPlane).Equivalents

      If ReferenceEquals(Me, other) Then Return True Else If other Is Nothing Then Return False

      ' The plane and the double spacings go through the epsilon variant of the comparer, so tiny
      ' floating-point differences do not break equality; strings, counts and flags use the
      ' comparer as given.
      Dim element_comparer As IEquivalenceComparer = EquivalenceComparisons.AsEpsilonComparer(comparer)

      If Not comparer.Equivalents(m_title, other.m_title) Then Return False
      If Not comparer.Equivalents(m_title, other.m_title) Then Return False
      If Not element_comparer.Equivalents(m_plane, other.m_plane) Then Return False
      If Not element_comparer.Equivalents(m_grid_spacing, other.m_grid_spacing) Then Return False
      If Not element_comparer.Equivalents(m_snap_spacing, other.m_snap_spacing) Then Return False
      If Not comparer.Equivalents(m_grid_line_count, other.m_grid_line_count) Then Return False
      If Not comparer.Equivalents(m_grid_thick_frequency, other.m_grid_thick_frequency) Then Return False
      If Not comparer.Equivalents(m_depth_buffered, other.m_depth_buffered) Then Return False

      Return True

    End Function

    ''' <summary>
    ''' The Long product of a value below Int32.MaxValue and the constant cannot overflow. Mod then
    ''' keeps the magnitude below Int32.MaxValue, so the final CType to Integer cannot overflow
    ''' either. Example: hashCode 1, hash 0 gives -1521134295.
    ''' </summary>
    Private Shared Function CombineHash(hashCode As Long, hash As Integer) As Long
      Return (hashCode * -1521134295 + hash) Mod Int32.MaxValue
    End Function
    ''' <summary>
    ''' Doubles are hashed by the same epsilon comparer that supplies the tolerance for plane
    ''' comparisons.
    ''' </summary>
    Private Shared Overloads Function GetHashCode(value As Double) As Integer
      Return EquivalenceComparisons.EpsilonEqualityComparer.GetHashCode(value)
    End Function
    Private Shared Overloads Function GetHashCode(value As Rhino.Geometry.Point3d) As Integer
      Return (CombineHash(CombineHash(CombineHash(1861411795, GetHashCode(value.X)), GetHashCode(value.Y)), GetHashCode(value.Z)))
    End Function
    Private Shared Overloads Function GetHashCode(value As Rhino.Geometry.Vector3d) As Integer
      Return (CombineHash(CombineHash(CombineHash(1861411795, GetHashCode(value.X)), GetHashCode(value.Y)), GetHashCode(value.Z)))
    End Function
    ''' <summary>
    ''' Only the origin and the X and Y axes feed the hash. Values that differ only in title or grid
    ''' settings hash alike, which still agrees with Equals. Without a plane the result is the seed
    ''' 1861411795.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
      Dim hashCode As Long = 1861411795
      If Plane IsNot Nothing Then
        hashCode = CombineHash(hashCode, GetHashCode(m_plane.Value.Origin))
        hashCode = CombineHash(hashCode, GetHashCode(m_plane.Value.XAxis))
        hashCode = CombineHash(hashCode, GetHashCode(m_plane.Value.YAxis))
      End If
      Return CType(hashCode, Integer)
    End Function

    ''' <summary>
    ''' Compares names ordinally, compares the plane and the spacings within the epsilon tolerance,
    ''' and compares counts and the depth flag exactly.
    ''' </summary>
    Friend Shared Overloads Function Equals(x As ConstructionPlane, y As ConstructionPlane) As Boolean
      If ReferenceEquals(x, y) Then
        Return True
      ElseIf y Is Nothing Then
        Return False
      End If

      If Not StringComparer.Ordinal.Equals(x.Name, y.Name) Then Return False

      If Not x.Plane.EpsilonEquals(y.Plane, EquivalenceComparisons.EpsilonEqualityComparer.Tolerance) Then Return False

      If Not RhinoMath.EpsilonEquals(x.GridSpacing, y.GridSpacing, EquivalenceComparisons.EpsilonEqualityComparer.Tolerance) Then Return False
      If Not RhinoMath.EpsilonEquals(x.SnapSpacing, y.SnapSpacing, EquivalenceComparisons.EpsilonEqualityComparer.Tolerance) Then Return False
      If x.GridLineCount <> y.GridLineCount Then Return False
      If x.ThickLineFrequency <> y.ThickLineFrequency Then Return False
      If x.DepthBuffered <> y.DepthBuffered Then Return False

      Return True
    End Function

#End Region
#Region "IGH_Goo"

#Region "IGH_Goo implementation"

    ''' <summary>
    ''' A valid plane is the only requirement; the geometric members below return Unset or Nothing
    ''' when this is False.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean Implements IGH_Goo.IsValid
      Get
        If m_plane.HasValue Then Return m_plane.Value.IsValid
        Return False
      End Get
    End Property

    ''' <summary>
    ''' The checks run in order and report the first failure; Nothing means that all passed.
    ''' </summary>
    Private ReadOnly Property IsValidWhyNot As String Implements IGH_Goo.IsValidWhyNot
      Get
        If Not m_plane.HasValue Then Return "Construction plane geometry is null."
        If Not m_plane.Value.IsValid Then Return "Construction plane geometry is not valid."
        If String.IsNullOrEmpty(m_title) Then Return "Construction plane name is not valid."

        Return Nothing
      End Get
    End Property

    Private ReadOnly Property TypeName As String Implements IGH_Goo.TypeName
      Get
        Return "CPlane"
      End Get
    End Property
    Private ReadOnly Property TypeDescription As String Implements IGH_Goo.TypeDescription
      Get
        Return "A construction plane"
      End Get
    End Property

    ''' <summary>
    ''' These expose the raw nullable fields; a referenced instance reports Nothing here until its
    ''' geometry is loaded.
    ''' </summary>
    Public ReadOnly Property Title As String
      Get
        Return m_title
      End Get
    End Property
    Public ReadOnly Property Plane As Rhino.Geometry.Plane?
      Get
        Return m_plane
      End Get
    End Property
    Public ReadOnly Property GridSpacing As Double?
      Get
        Return m_grid_spacing
      End Get
    End Property
    Public ReadOnly Property SnapSpacing As Double?
      Get
        Return m_snap_spacing
      End Get
    End Property
    Public ReadOnly Property LineCount As Integer?
      Get
        Return m_grid_line_count
      End Get
    End Property
    Public ReadOnly Property ThickLineFrequency As Integer?
      Get
        Return m_grid_thick_frequency
      End Get
    End Property

    ''' <summary>
    ''' Examples: a referenced instance titled "Top" gives "Referenced CPlane : Top", and an
    ''' untitled plain one shows its formatted plane after the colon.
    ''' </summary>
    Public Overrides Function ToString() As String Implements IGH_Goo.ToString
      If Not m_plane.HasValue Then Return String.Format("Null {0}", TypeName)
      If Not m_plane.Value.IsValid Then Return String.Format("Invalid {0}", TypeName)

      Dim namestr As String = If(String.IsNullOrEmpty(Title), String.Format(" : {0}", GH_Format.FormatPlane(m_plane.Value)), String.Format(" : {0}", Title))

      Dim ref_str = If(IsReferencedGeometry, "Referenced ", String.Empty)

      Return String.Format("{0}{1}{2}", ref_str, TypeName, namestr)
    End Function

    ''' <summary>
    ''' Guid.Empty marks a value that is not referenced; any other Guid names a view or detail
    ''' object that LoadGeometry reads.
    ''' </summary>
    Private m_ref_guid As Guid = Guid.Empty
    Private m_title As String
    Private m_plane As Rhino.Geometry.Plane?
    Private m_grid_spacing As Double?
    Private m_snap_spacing As Double?
    Private m_grid_line_count As Integer?
    Private m_grid_thick_frequency As Integer?
    Private m_depth_buffered As Boolean?

#End Region
#Region "IGH_GeometricGoo implementation"

    ''' <summary>
    ''' Setting the id neither clears nor reloads the cached fields; that is left to ClearCaches and
    ''' LoadGeometry.
    ''' </summary>
    Friend Property ReferenceID As Guid Implements Kernel.Types.IGH_GeometricGoo.ReferenceID
      Get
        Return m_ref_guid
      End Get
      Set(Value As Guid)
        m_ref_guid = Value
      End Set
    End Property
    Friend ReadOnly Property IsReferencedGeometry As Boolean Implements Kernel.Types.IGH_GeometricGoo.IsReferencedGeometry
      Get
        Return m_ref_guid <> Guid.Empty
      End Get
    End Property

    ''' <summary>
    ''' Only referenced values are emptied, because LoadGeometry can restore them from the document;
    ''' clearing a plain value would lose it for good.
    ''' </summary>
    Private Sub ClearCaches() Implements Kernel.Types.IGH_GeometricGoo.ClearCaches
      If IsReferencedGeometry Then
        m_title = Nothing
        m_plane = Nothing
        m_grid_spacing = Nothing
        m_snap_spacing = Nothing
        m_grid_line_count = Nothing
        m_grid_thick_frequency = Nothing
        m_depth_buffered = Nothing
      End If
    End Sub

    ''' <summary>
    ''' Only the plane counts as loaded geometry; the other settings may still be Nothing.
    ''' </summary>
    Private ReadOnly Property IsGeometryLoaded As Boolean Implements Kernel.Types.IGH_GeometricGoo.IsGeometryLoaded
      Get
        Return m_plane.HasValue
      End Get
    End Property

    Private Function LoadGeometry() As Boolean Implements Kernel.Types.IGH_GeometricGoo.LoadGeometry
      Return LoadGeometry(Instances.ActiveRhinoDoc)
    End Function
    ''' <summary>
    ''' Returns False without touching the fields when there is no reference or no match.
    ''' </summary>
    Private Function LoadGeometry(doc As Rhino.RhinoDoc) As Boolean Implements Kernel.Types.IGH_GeometricGoo.LoadGeometry

      If ReferenceID = Guid.Empty Then Return False

      ' Views are searched first; failing that, the id is tried as a detail object, whose viewport
      ' is used instead.
      Dim vport As RhinoViewport = doc.Views.Find(ReferenceID)?.MainViewport
      If vport Is Nothing Then vport = TryCast(doc.Objects.Find(ReferenceID), Rhino.DocObjects.DetailViewObject)?.Viewport
      If vport Is Nothing Then Return False

      Return FromViewport(doc, vport)
    End Function

    ''' <summary>
    ''' Only modeling, page-main and detail viewports are read; other types return False and leave
    ''' the fields as they were.
    ''' </summary>
    Private Function FromViewport(doc As Rhino.RhinoDoc, vport As Rhino.Display.RhinoViewport) As Boolean
      Select Case vport.ViewportType
        Case ViewportType.StandardModelingViewport, ViewportType.PageViewMainViewport, ViewportType.DetailViewport
          Return FromConstructionPlane(vport.GetConstructionPlane())
        Case Else
          Return False
      End Select
    End Function

    ''' <summary>
    ''' A square centred on the plane origin with half-width spacing × line count. For example,
    ''' spacing 1.0 and 5 lines give radius 5 and a 10 × 10 square. If either value is missing the
    ''' radius is 0 and the square collapses to the origin.
    ''' </summary>
    Private ReadOnly Property Rectangle As Rectangle3d
      Get
        If Not IsValid Then Return Rectangle3d.Unset

        Dim radius As Double = 0.0
        If m_grid_line_count.HasValue AndAlso m_grid_spacing.HasValue Then
          radius = m_grid_spacing.Value * m_grid_line_count.Value
        End If

        Return New Rectangle3d(m_plane.Value, New Interval(-radius, radius), New Interval(-radius, radius))
      End Get
    End Property
    ''' <summary>
    ''' Uses the same radius as Rectangle, with a zero-height Z interval, so the box is the flat
    ''' grid square measured in world axes.
    ''' </summary>
    Private ReadOnly Property IGH_GeometricGoo_Boundingbox As BoundingBox Implements Kernel.Types.IGH_GeometricGoo.Boundingbox
      Get
        If Not IsValid Then Return BoundingBox.Unset

        Dim radius As Double = 0.0
        If m_grid_line_count.HasValue AndAlso m_grid_spacing.HasValue Then
          radius = m_grid_spacing.Value * m_grid_line_count.Value
        End If

        Dim box = New Rhino.Geometry.Box(m_plane.Value, New Interval(-radius, radius), New Interval(-radius, radius), New Interval(0, 0))
        Return box.BoundingBox
      End Get
    End Property

    ''' <summary>
    ''' The four rectangle corners are transformed, not a world box, so a rotated grid still gets a
    ''' box around its real corners.
    ''' </summary>
    Public Function GetBoundingBox(xform As Rhino.Geometry.Transform) As BoundingBox Implements Kernel.Types.IGH_GeometricGoo.GetBoundingBox
      If Not IsValid Then Return BoundingBox.Unset

      Dim polyline = Rectangle.ToPolyline()
      polyline.Transform(xform)
      Return polyline.BoundingBox
    End Function

    ''' <summary>
    ''' Changes this instance and returns it rather than a copy. If plane.Transform fails, Nothing
    ''' is returned and the fields are left alone.
    ''' </summary>
    Public Function Transform(xform As Rhino.Geometry.Transform) As IGH_GeometricGoo Implements Kernel.Types.IGH_GeometricGoo.Transform
      If Not IsValid Then Return Nothing

      Dim plane = m_plane.Value
      If plane.Transform(xform) Then
        m_plane = plane

        ' The title and reference are dropped, so the moved plane is plain geometry and
        ' LoadGeometry cannot overwrite it with the view's original plane.
        m_title = String.Empty
        m_ref_guid = Nothing

        Return Me
      End If

      Return Nothing
    End Function
    ''' <summary>
    ''' Changes this instance in place; spacings and counts are kept as they are.
    ''' </summary>
    Public Function Morph(xmorph As Rhino.Geometry.SpaceMorph) As IGH_GeometricGoo Implements Kernel.Types.IGH_GeometricGoo.Morph
      If Not IsValid Then Return Nothing

      Dim plane = m_plane.Value

      ' Three points (the origin and unit steps along X and Y) are morphed, and a new plane is
      ' rebuilt through them, so the axes follow the deformation at the origin.
      Dim pO = plane.Origin
      Dim pX = pO + plane.XAxis
      Dim pY = pO + plane.YAxis

      pO = xmorph.MorphPoint(pO)
      pX = xmorph.MorphPoint(pX)
      pY = xmorph.MorphPoint(pY)

      m_plane = New Rhino.Geometry.Plane(pO, pX, pY)

      m_title = String.Empty
      m_ref_guid = Nothing

      Return Me
    End Function

#End Region
#Region "Casting methods"

    ''' <summary>
    ''' Always returns True. Absolute values make a spacing of -2.5 become 2.5, and likewise for
    ''' counts.
    ''' </summary>
    Private Function FromConstructionPlane(cplane As ConstructionPlane) As Boolean
      m_title = cplane.Name
      m_plane = cplane.Plane
      m_grid_spacing = Math.Abs(cplane.GridSpacing)
      m_snap_spacing = Math.Abs(cplane.SnapSpacing)
      m_grid_line_count = Math.Abs(cplane.GridLineCount)
      m_grid_thick_frequency = Math.Abs(cplane.ThickLineFrequency)
      m_depth_buffered = cplane.DepthBuffered

      Return True
    End Function

    ''' <summary>
    ''' Null fields leave the given target's settings in place. That is how the preview inherits the
    ''' viewport's own line style and axis display.
    ''' </summary>
    Public Function ToConstructionPlane(Optional cplane As ConstructionPlane = Nothing) As ConstructionPlane
      If Not m_plane.HasValue Then Return Nothing

      ' A fresh plane starts with 5 grid lines and thick frequency 0 before the stored values
      ' override them.
      If cplane Is Nothing Then
        cplane = New ConstructionPlane()
        cplane.GridLineCount = 5
        cplane.ThickLineFrequency = 0
      End If

      If m_title IsNot Nothing Then cplane.Name = m_title
      If m_plane.HasValue Then cplane.Plane = m_plane.Value

      If m_grid_spacing.HasValue Then cplane.GridSpacing = m_grid_spacing.Value
      If m_snap_spacing.HasValue Then cplane.SnapSpacing = m_snap_spacing.Value
      If m_grid_line_count.HasValue Then cplane.GridLineCount = m_grid_line_count.Value
      If m_grid_thick_frequency.HasValue Then cplane.ThickLineFrequency = m_grid_thick_frequency.Value
      If m_depth_buffered.HasValue Then cplane.DepthBuffered = m_depth_buffered.Value

      Return cplane
    End Function

    Private Function EmitProxy() As IGH_GooProxy Implements IGH_Goo.EmitProxy
      Return Nothing
    End Function
    ''' <summary>
    ''' Scripts receive a ConstructionPlane, or Nothing when the plane is missing.
    ''' </summary>
    Private Function ScriptVariable() As Object Implements IGH_Goo.ScriptVariable
      Return ToConstructionPlane()
    End Function

    ''' <summary>
    ''' The order of the branches matters. For example, a target of type Object or IGH_Goo fails the
    ''' first test but passes the GH_Point test, so it receives the origin as a point.
    ''' </summary>
    Friend Function CastTo(Of Q)(ByRef target As Q) As Boolean Implements IGH_Goo.CastTo

      If Not IsValid Then Return False

      If GetType(ConstructionPlane).IsAssignableFrom(GetType(Q)) Then
        target = CType(CObj(ToConstructionPlane()), Q)
        Return True
      ElseIf TypeOf target Is GH_Goo(Of ConstructionPlane) Then
        CType(CObj(target), GH_Goo(Of ConstructionPlane)).Value = ToConstructionPlane()
        Return True
      ElseIf GetType(Q).IsAssignableFrom(GetType(GH_Point)) Then
        target = CType(CObj(New GH_Point(m_plane.Value.Origin)), Q)
        Return True
      ElseIf GetType(Q).IsAssignableFrom(GetType(GH_Vector)) Then
        target = CType(CObj(New GH_Vector(m_plane.Value.ZAxis)), Q)
        Return True
      ElseIf GetType(Q).IsAssignableFrom(GetType(GH_Plane)) Then
        target = CType(CObj(New GH_Plane(m_plane.Value)), Q)
        Return True
      ElseIf GetType(Q).IsAssignableFrom(GetType(GH_Transform)) Then
        Dim xform = Rhino.Geometry.Transform.PlaneToPlane(Rhino.Geometry.Plane.WorldXY, m_plane.Value)
        target = CType(CObj(New GH_Transform(xform)), Q)
        Return True
      End If

      Return False

    End Function
    ''' <summary>
    ''' Incoming conversions go through the shared Cast method instead.
    ''' </summary>
    Private Function CastFrom(source As Object) As Boolean Implements IGH_Goo.CastFrom
      Return False
    End Function

    ''' <summary>
    ''' Recognised inputs are a ConstructionPlane, a goo wrapping one, a Guid (directly or inside
    ''' GH_Guid), a Plane, or geometric goo convertible to a plane. Anything else gives Nothing.
    ''' </summary>
    Public Shared Overloads Function Cast(data As Object) As ModelConstructionPlane
      If data Is Nothing Then Return Nothing

      Dim cplane = TryCast(data, ConstructionPlane)
      If cplane IsNot Nothing Then
        Return New ModelConstructionPlane(cplane)
      End If

      Dim cplane_goo = TryCast(data, GH_Goo(Of ConstructionPlane))
      If cplane_goo IsNot Nothing Then
        Return If(cplane_goo.Value Is Nothing, Nothing, New ModelConstructionPlane(cplane_goo.Value))
      End If

      Dim goo As IGH_Goo = TryCast(data, IGH_Goo)
      If goo IsNot Nothing Then
        ' A GH_Guid is unwrapped through ScriptVariable so that the Guid test below can turn it
        ' into a referenced instance.
        If TypeOf goo Is GH_Guid Then data = goo.ScriptVariable()
        If TypeOf goo Is IGH_GeometricGoo Then
          Dim geo_plane As Rhino.Geometry.Plane
          ' On a failed conversion, data stays the goo object, and neither test below matches it.
          If GH_Convert.ToPlane(data, geo_plane, GH_Conversion.Both) Then
            data = geo_plane
          End If
        End If
      End If

      If TypeOf data Is Guid Then
        Return New ModelConstructionPlane(CType(data, Guid))
      End If
      If TypeOf data Is Rhino.Geometry.Plane Then
        Return New ModelConstructionPlane(CType(data, Rhino.Geometry.Plane))
      End If

      Return Nothing
    End Function

#End Region
#Region "Serialization methods"

    ''' <summary>
    ''' Only the reference id, title and plane are stored. After Read, the grid settings are
    ''' Nothing, and ToConstructionPlane uses defaults or the target's values for them.
    ''' </summary>
    Private Function Write(writer As GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      writer.SetGuid("RefID", m_ref_guid)
      If m_title IsNot Nothing Then writer.SetString("Title", m_title)
      ' The plane is stored as its origin plus X and Y axis components.
      If m_plane.HasValue Then writer.SetPlane("Plane", New GH_IO.Types.GH_Plane(m_plane.Value.Origin.X, m_plane.Value.Origin.Y, m_plane.Value.Origin.Z, m_plane.Value.XAxis.X, m_plane.Value.XAxis.Y, m_plane.Value.XAxis.Z, m_plane.Value.YAxis.X, m_plane.Value.YAxis.Y, m_plane.Value.YAxis.Z))

      Return True
    End Function
    ''' <summary>
    ''' Always returns True, even when Title and Plane are missing.
    ''' </summary>
    Private Function Read(reader As GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      ' ClearCaches acts only on referenced values, so the fields are also reset explicitly, so
      ' that absent entries do not leave earlier data behind.
      DirectCast(Me, IGH_GeometricGoo).ClearCaches()
      m_ref_guid = Nothing
      m_plane = Nothing
      m_title = Nothing

      ' RefID is read unconditionally; Title and Plane are optional and stay Nothing when absent.
      Me.ReferenceID = reader.GetGuid("RefID")
      reader.TryGetString("Title", m_title)
      Dim gh_plane As GH_IO.Types.GH_Plane = Nothing
      If reader.TryGetPlane("Plane", gh_plane) Then
        m_plane = New Rhino.Geometry.Plane(New Rhino.Geometry.Point3d(gh_plane.Origin.x, gh_plane.Origin.y, gh_plane.Origin.z), New Rhino.Geometry.Vector3d(gh_plane.XAxis.x, gh_plane.XAxis.y, gh_plane.XAxis.z), New Rhino.Geometry.Vector3d(gh_plane.YAxis.x, gh_plane.YAxis.y, gh_plane.YAxis.z))
      End If

      Return True
    End Function

#End Region
#End Region
#Region "Interfaces: IGH_PreviewData"

    ''' <summary>
    ''' Reuses the flat grid box, so the clipping extent matches the drawn grid square.
    ''' </summary>
    Private ReadOnly Property ClippingBox As BoundingBox Implements Kernel.IGH_PreviewData.ClippingBox
      Get
        Return IGH_GeometricGoo_Boundingbox
      End Get
    End Property

    Private Sub DrawViewportWires(args As Kernel.GH_PreviewWireArgs) Implements Kernel.IGH_PreviewData.DrawViewportWires
      If Not IsValid Then Return

      ' mirror initial line style from parent viewport settings.
      ' This includes CVWireThickness//CVThinWireThickness and CVDisplayPlaneAxes.
      ' but should exclude GridLineCount, ThickLineFrequency, GridSpacing, SnapSpacing.
      Dim cplane = ToConstructionPlane(args.Viewport.GetConstructionPlane())

      ' initial line style overrides:
      cplane.ThickLineColor = args.Color
      ' Thin lines are offset from the preview colour so that they stay distinct from the thick
      ' lines drawn in the preview colour itself.
      cplane.ThinLineColor = GH_GraphicsUtil.OffsetColour(args.Color, 50)
      cplane.GridXColor = GH_Plane.UAxisColor
      cplane.GridYColor = GH_Plane.VAxisColor
      cplane.GridZColor = GH_Plane.WAxisColor
      cplane.ShowZAxis = args.Pipeline.DisplayPipelineAttributes.ViewSpecificAttributes.DrawZAxis
      cplane.ShowGrid = True
      cplane.ShowAxes = True

      ' The grid extent and spacing come from this value where set; otherwise they come from the
      ' viewport's own construction plane.
      args.Pipeline.DrawConstructionPlane(cplane)
    End Sub
    ''' <summary>
    ''' A construction plane has no shaded part, so nothing is drawn here.
    ''' </summary>
    Private Sub DrawViewportMeshes(args As Kernel.GH_PreviewMeshArgs) Implements Kernel.IGH_PreviewData.DrawViewportMeshes

    End Sub

#End Region
#Region "Interfaces: IGH_BakeAwareData"

    ''' <summary>
    ''' Baking adds a named construction plane rather than an object, so no object id can be
    ''' returned.
    ''' </summary>
    Private Function BakeGeometry(doc As RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements Kernel.IGH_BakeAwareData.BakeGeometry

      If Not IsValid Then Return False

      Dim cplane = ToConstructionPlane()
      If String.IsNullOrWhiteSpace(cplane.Name) Then
        Dim name = If(String.IsNullOrEmpty(att?.Name), "CPlane", att.Name)
        Dim suffix As Integer = 0
        ' Names compare with the document's model-content comparer, so a clash is found the same
        ' way the document would treat it.
        Dim names As HashSet(Of String) = New HashSet(Of String)((From x In doc.NamedConstructionPlanes Select cplane_name = x.Name), ModelContentName.Comparer)
        Dim unique_name As String
        ' A suffix is always appended, even when the bare name is free. If "CPlane (1)" and
        ' "CPlane (2)" exist, the result is "CPlane (3)".
        Do
          suffix += 1
          unique_name = String.Format("{0} ({1})", name, suffix)
        Loop While names.Contains(unique_name)
        name = unique_name

        cplane.Name = name
      End If

      Dim index = doc.NamedConstructionPlanes.Add(cplane)

      obj_guid = Guid.Empty

      ' Add returns a negative index on failure, which becomes False here.
      Return index >= 0
    End Function

#End Region
  End Class
End Namespace
