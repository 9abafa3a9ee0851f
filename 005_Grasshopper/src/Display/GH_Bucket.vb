' These classes group geometry into display buckets that a GH_Conduit draws on behalf of one
' owning object. Constructors skip null items and build a cached bounding box. Grow passes that
' box to the conduit's clipping box, and Draw renders the data only on the channels a bucket
' handles: wires for outlines and points, faces for shaded meshes. Before drawing, the owner's
' selection state decides which colour or material is used. GH_GenericBucket sorts a mixed goo
' list into typed sub-buckets and forwards drawing, growing and meshing to them. Brep faces appear
' only after BeginMeshing has set the state to completed.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Expressions
Imports RMA.OpenNURBS
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters

Namespace Grasshopper.Display
  Public MustInherit Class GH_BasicBucket
    Implements IGH_ConduitBucket
#Region "Members & Overrides"
    ''' <summary>
    ''' Owner whose Attributes.Selected picks between selected and unselected display settings; both
    ''' Draw_Setup helpers dereference it without a check, so it must be set before any drawing.
    ''' </summary>
    Protected m_owner As IGH_ActiveObject
    ''' <summary>
    ''' Nothing in this file sets this flag to True; it is only stored and returned through Expired.
    ''' </summary>
    Protected m_expired As Boolean = False
    ''' <summary>
    ''' Each bucket type should implement its own drawing code using the GH_Conduit external drawing interface.
    ''' </summary>
    ''' <param name="Conduit"> The drawing conduit.</param>
    ''' <param name="Channel"> The drawing channel to draw.</param>
    Public MustOverride Sub Draw(ByVal Conduit As GH_Conduit, ByVal Channel As GH_ConduitChannel) Implements IGH_ConduitBucket.Draw
    ''' <summary>
    ''' Each bucket type should implement its own bounding box caching code.
    ''' </summary>
    ''' <param name="Conduit"> Bounding box.</param>
    Public MustOverride Sub Grow(ByVal Conduit As IGH_ConduitClippingBox) Implements IGH_ConduitBucket.Grow
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Initializes a new instance of the GH_BasicBucket class.
    ''' </summary>
    ''' <param name="nOwner">The owner of this bucket.</param>
    Protected Sub New(ByVal nOwner As IGH_ActiveObject)
      ' Stored as given, without a null check.
      m_owner = nOwner
    End Sub
#End Region

#Region "ConduitBucket Properties"
    Public Overridable ReadOnly Property Owner() As IGH_ActiveObject Implements IGH_ConduitBucket.Owner
      Get
        Return m_owner
      End Get
    End Property
    ''' <summary>
    ''' Sets the conduit's wire colour before any wire drawing. Selected owners get
    ''' default_SelectedWireColour and others get default_UnselectedWireColour, so it must run
    ''' before the Draw calls it is meant to affect.
    ''' </summary>
    Protected Sub Draw_SetupDefaultWireColour(ByVal conduit As GH_Conduit)
      If (m_owner.Attributes.Selected) Then
        conduit.SetupAttributes(conduit.default_SelectedWireColour)
      Else
        conduit.SetupAttributes(conduit.default_UnselectedWireColour)
      End If
    End Sub
    ''' <summary>
    ''' Shaded counterpart of Draw_SetupDefaultWireColour; it chooses the selected or unselected
    ''' default material before mesh faces are drawn.
    ''' </summary>
    Protected Sub Draw_SetupDefaultMaterial(ByVal conduit As GH_Conduit)
      If (m_owner.Attributes.Selected) Then
        conduit.SetupAttributes(conduit.default_SelectedMaterial)
      Else
        conduit.SetupAttributes(conduit.default_UnselectedMaterial)
      End If
    End Sub
    ''' <summary>
    ''' A plain flag with no side effects here; setting it does not clear data or caches.
    ''' </summary>
    Public Overridable Property Expired() As Boolean Implements IGH_ConduitBucket.Expired
      Get
        Return m_expired
      End Get
      Set(ByVal value As Boolean)
        m_expired = value
      End Set
    End Property
#End Region
  End Class

  ''' <summary>
  ''' Parametric GH_ConduitBucket class.
  ''' </summary>
  Public MustInherit Class GH_AbstractBucket(Of T)
    Inherits GH_BasicBucket

#Region "Members"
    ''' <summary>
    ''' Every constructor path creates this list, so derived Draw methods can test Count without a
    ''' null check.
    ''' </summary>
    Protected m_Data As List(Of T)
    ''' <summary>
    ''' Stays Nothing until the first item is added. A Nothing cache makes Grow a no-op, so an empty
    ''' bucket never enlarges the clipping box.
    ''' </summary>
    Protected m_BBoxCache As OnBoundingBox
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Initializes a new instance of the GH_AbstractBucket class.
    ''' </summary>
    ''' <param name="nOwner">The owner of this bucket.</param>
    Protected Sub New(ByVal nOwner As IGH_ActiveObject)
      MyBase.New(nOwner)
      m_Data = New List(Of T)()
    End Sub

    ''' <summary>
    ''' Copies only non-null items. The capacity is preset to the source count and trimmed
    ''' afterwards; for example, 5 items with 2 Nothing give capacity 5 and then 3 stored items. A
    ''' Nothing list leaves the data empty.
    ''' </summary>
    Protected Sub New(ByVal nOwner As IGH_ActiveObject, ByVal nData As List(Of T))
      Me.New(nOwner)

      If (Not nData Is Nothing) Then
        Dim item As T
        m_Data.Capacity = nData.Count
        For Each item In nData
          If (Not item Is Nothing) Then
            m_Data.Add(item)
          End If
        Next
        m_Data.TrimExcess()
      End If
    End Sub
#End Region

#Region "IGH_ConduitBucket"
    ''' <summary>
    ''' Returns the live list rather than a copy. Items added through it are drawn, but m_BBoxCache
    ''' is not updated for them.
    ''' </summary>
    Public ReadOnly Property Data() As List(Of T)
      Get
        Return m_Data
      End Get
    End Property
    ''' <summary>
    ''' Adds the cached box to the conduit's clipping box; derived constructors must fill
    ''' m_BBoxCache for the bucket to affect clipping.
    ''' </summary>
    Public Overrides Sub Grow(ByVal Conduit As IGH_ConduitClippingBox)
      If (Not m_BBoxCache Is Nothing) Then
        Conduit.GrowClippingBox(m_BBoxCache)
      End If
    End Sub
#End Region
  End Class

#Region "Point Bucket"
  Public Class GH_PointBucket
    Inherits GH_AbstractBucket(Of On3dPoint)

#Region "ClassConstructors"
    Public Sub New(ByVal nOwner As IGH_ActiveObject, ByVal List As List(Of On3dPoint))
      MyBase.New(nOwner, List)
      Dim bbox_itm As On3dPoint
      ' The first point makes a zero-size box at that point, and each later point extends it;
      ' (0,0,0) then (2,1,3) gives a box from (0,0,0) to (2,1,3).
      For Each bbox_itm In m_Data
        If (m_BBoxCache Is Nothing) Then
          m_BBoxCache = New OnBoundingBox(bbox_itm, bbox_itm)
        Else
          m_BBoxCache.Set(bbox_itm, True)
        End If
      Next
    End Sub
#End Region

#Region "IGH_ConduitBucket"
    Public Overrides Sub Draw(ByVal Conduit As GH_Conduit, ByVal Channel As GH_ConduitChannel)
      ' Points have no faces, so every other channel is ignored.
      If (Channel = GH_ConduitChannel.wires) Then
        If (m_Data.Count = 0) Then Return
        Draw_SetupDefaultWireColour(Conduit)
        Conduit.DrawPoints(m_Data)
      End If
    End Sub
#End Region
  End Class
#End Region

#Region "Plane Bucket"
  Public Class GH_PlaneBucket
    Inherits GH_AbstractBucket(Of GH_Plane)

#Region "ClassConstructors"
    Public Sub New(ByVal nOwner As IGH_ActiveObject, ByVal List As List(Of GH_Plane))
      MyBase.New(nOwner, List)

      Dim bbox_itm As GH_Plane
      ' Only plane origins enter the box here, so the result covers the centres but not the drawn
      ' extent of the planes.
      For Each bbox_itm In m_Data
        If (m_BBoxCache Is Nothing) Then
          m_BBoxCache = New OnBoundingBox(bbox_itm.origin, bbox_itm.origin)
        Else
          m_BBoxCache.Set(bbox_itm.origin, True)
        End If
      Next
      'Adjust the bounding box to account for the width of our planes.
      If (m_BBoxCache Is Nothing) Then Return
      ' Pads every axis by PlaneRadius on both sides. A single origin at (0,0,0) with radius r
      ' becomes a box from (-r,-r,-r) to (r,r,r).
      Dim padding As Double = GH_Conduit.PlaneRadius
      m_BBoxCache.m_min -= New On3dVector(padding, padding, padding)
      m_BBoxCache.m_max += New On3dVector(padding, padding, padding)
    End Sub
#End Region

#Region "IGH_ConduitBucket"
    Public Overrides Sub Draw(ByVal Conduit As GH_Conduit, ByVal Channel As GH_ConduitChannel)
      If (Channel = GH_ConduitChannel.wires) Then
        If (m_Data.Count = 0) Then Return
        Draw_SetupDefaultWireColour(Conduit)
        For Each my_plane As OnPlane In m_Data
          Conduit.DrawPlane(my_plane)
        Next
      End If

    End Sub
#End Region
  End Class
#End Region

#Region "Line Bucket"
  Public Class GH_LineBucket
    Inherits GH_AbstractBucket(Of On3dPoint)

#Region "Members"
    ''' <summary>
    ''' End points matching m_Data by index; it must always have the same length as m_Data.
    ''' </summary>
    Protected m_Data_B As New List(Of On3dPoint)
#End Region

#Region "ClassConstructors"
    Public Sub New(ByVal nOwner As IGH_ActiveObject, ByVal List As List(Of GH_Line))
      ' The base constructor without a list is used because GH_Line items are split into two point
      ' lists here instead of being copied.
      MyBase.New(nOwner)
      If (Not List Is Nothing AndAlso List.Count > 0) Then
        For I As Integer = 0 To List.Count - 1
          ' A null line is skipped before either list is touched, which keeps the two lists
          ' aligned.
          If (List(I) Is Nothing) Then Continue For
          m_Data.Add(List(I).from)
          m_Data_B.Add(List(I).to)
          If (m_BBoxCache Is Nothing) Then
            m_BBoxCache = New OnBoundingBox(List(I).Boundingbox)
          Else
            m_BBoxCache.Union(List(I).Boundingbox)
          End If
        Next
      End If
    End Sub
#End Region

#Region "IGH_ConduitBucket"
    Public Overrides Sub Draw(ByVal Conduit As GH_Conduit, ByVal Channel As GH_ConduitChannel)
      If (Channel = GH_ConduitChannel.wires) Then
        If (m_Data.Count = 0) Then Return
        Draw_SetupDefaultWireColour(Conduit)
        For I As Integer = 0 To m_Data.Count - 1
          ' Relies on m_Data_B having at least as many entries as m_Data; adding to only one list
          ' would break this indexing.
          Conduit.DrawLine(m_Data(I), m_Data_B(I))
        Next
      End If
    End Sub
#End Region
  End Class
#End Region

#Region "Circle Bucket"
  Public Class GH_CircleBucket
    Inherits GH_AbstractBucket(Of GH_Circle)

#Region "ClassConstructors"
    Public Sub New(ByVal nOwner As IGH_ActiveObject, ByVal List As List(Of GH_Circle))
      MyBase.New(nOwner, List)

      ' The box is the union of each circle's own bounding box, starting from a copy of the first
      ' one.
      For Each bbox_itm As GH_Circle In m_Data
        If (m_BBoxCache Is Nothing) Then
          m_BBoxCache = New OnBoundingBox(bbox_itm.Boundingbox)
        Else
          m_BBoxCache.Union(bbox_itm.Boundingbox)
        End If
      Next
    End Sub
#End Region

#Region "IGH_ConduitBucket"
    Public Overrides Sub Draw(ByVal Conduit As GH_Conduit, ByVal Channel As GH_ConduitChannel)
      If (Channel = GH_ConduitChannel.wires) Then
        If (m_Data.Count = 0) Then Return
        Draw_SetupDefaultWireColour(Conduit)
        For Each my_circle As OnCircle In m_Data
          Conduit.DrawCircle(my_circle)
        Next
      End If
    End Sub
#End Region
  End Class
#End Region

#Region "Curve Bucket"
  Public Class GH_CurveBucket
    Inherits GH_AbstractBucket(Of OnCurve)

#Region "ClassConstructors"
    Public Sub New(ByVal nOwner As IGH_ActiveObject, ByVal List As List(Of OnCurve))
      MyBase.New(nOwner, List)

      ' Same union scheme as the circle bucket, using each curve's BoundingBox.
      For Each bbox_itm As OnCurve In m_Data
        If (m_BBoxCache Is Nothing) Then
          m_BBoxCache = New OnBoundingBox(bbox_itm.BoundingBox)
        Else
          m_BBoxCache.Union(bbox_itm.BoundingBox)
        End If
      Next
    End Sub
#End Region

#Region "IGH_ConduitBucket"
    Public Overrides Sub Draw(ByVal Conduit As GH_Conduit, ByVal Channel As GH_ConduitChannel)
      If (Channel = GH_ConduitChannel.wires) Then
        If (m_Data.Count = 0) Then Return
        Draw_SetupDefaultWireColour(Conduit)
        For Each my_curve As OnCurve In m_Data
          Conduit.DrawCurve(my_curve)
        Next
      End If
    End Sub
#End Region
  End Class
#End Region

#Region "BRep Bucket"
  ''' <summary>
  ''' Keeps the original breps for meshing and stores duplicated edge curves in m_Data, so
  ''' wireframes can be drawn before, or without, any meshing.
  ''' </summary>
  Public Class GH_BRepBucket
    Inherits GH_AbstractBucket(Of OnCurve)
    Implements IGH_BucketMesher

#Region "Members"
    ''' <summary>
    ''' Stays Nothing when the constructor gets a Nothing list; BeginMeshing treats that like an
    ''' empty list.
    ''' </summary>
    Protected m_originals As List(Of OnBrep)
    ''' <summary>
    ''' Created only by BeginMeshing; until then the faces channel draws nothing.
    ''' </summary>
    Protected m_meshes As List(Of OnMesh)
    ''' <summary>
    ''' Starts at null; shaded faces are drawn only once this reaches completed.
    ''' </summary>
    Protected m_meshing_state As GH_BucketMesherState = GH_BucketMesherState.null
#End Region

#Region "ClassConstructors"
    Public Sub New(ByVal nOwner As IGH_ActiveObject, ByVal List As List(Of OnBrep))
      MyBase.New(nOwner)
      If (Not List Is Nothing) Then
        Dim my_brep As OnBrep
        m_originals = New List(Of OnBrep)(List.Count)
        For Each my_brep In List
          If (my_brep Is Nothing) Then Continue For
          m_originals.Add(my_brep)
          If (m_BBoxCache Is Nothing) Then
            m_BBoxCache = New OnBoundingBox(my_brep.BoundingBox)
          Else
            m_BBoxCache.Union(my_brep.BoundingBox)
          End If
          ' Every edge of each brep is duplicated into m_Data, so a brep with 12 edges adds 12
          ' curves to the wire display.
          For I As Integer = 0 To my_brep.m_E.Count - 1
            m_Data.Add(CType(my_brep.m_E.Item(I), OnCurve).DuplicateCurve)
          Next
        Next
      End If
    End Sub
#End Region

#Region "IGH_ConduitBucket"
    Public Overrides Sub Draw(ByVal Conduit As GH_Conduit, ByVal channel As GH_ConduitChannel)
      If channel = GH_ConduitChannel.wires Then
        If m_Data.Count = 0 Then Return
        Draw_SetupDefaultWireColour(Conduit)
        For Each my_curve As OnCurve In m_Data
          Conduit.DrawCurve(my_curve)
        Next
      ElseIf channel = GH_ConduitChannel.faces Then
        ' Faces need finished meshing, shaded display mode and at least one mesh; if any check
        ' fails, nothing is drawn.
        If (m_meshing_state <> GH_BucketMesherState.completed) Then Return
        If (Conduit.Mode <> GH_ConduitMode.shaded) Then Return
        If (m_meshes Is Nothing) Then Return
        If (m_meshes.Count = 0) Then Return
        Draw_SetupDefaultMaterial(Conduit)
        For Each my_mesh As OnMesh In m_meshes
          Conduit.DrawMeshShaded(my_mesh)
        Next
      End If
    End Sub
#End Region

#Region "IGH_BucketMesher"
    Public ReadOnly Property MeshingState() As GH_BucketMesherState Implements IGH_BucketMesher.MeshingState
      Get
        Return m_meshing_state
      End Get
    End Property

    Public Sub BeginMeshing(ByVal engine As GH_ThreadMesher) Implements IGH_BucketMesher.BeginMeshing
      ' Set to inprogress first, so any reader of MeshingState sees in-progress while meshes are
      ' being built.
      m_meshing_state = GH_BucketMesherState.inprogress
      If (m_originals Is Nothing OrElse m_originals.Count = 0) Then
        ' With no breps the state still becomes completed, m_meshes stays Nothing, and Draw then
        ' returns early on faces.
        m_meshing_state = GH_BucketMesherState.completed
        Return
      End If

      m_meshes = New List(Of OnMesh)
      For Each my_brep As OnBrep In m_originals
        If (my_brep Is Nothing) Then Continue For
        ' Breps whose bounding-box diagonal is longer than 1000000 get no mesh, though their edges
        ' are still drawn as wires.
        If (my_brep.BoundingBox.Diagonal.Length > 1000000) Then Continue For
        ' Only breps with at most 50 faces are meshed; one with 51 faces is shown only as wires.
        If (my_brep.m_F.Count <= 50) Then
          Dim my_meshes() As OnMesh = Nothing
          ' Uses the shared GH_ThreadMesher.MeshParams, and a brep that yields no mesh array is
          ' skipped.
          my_brep.CreateMesh(GH_ThreadMesher.MeshParams, my_meshes)
          If (my_meshes Is Nothing) Then Continue For
          m_meshes.AddRange(my_meshes)
        End If
      Next
      ' Reaches completed even when some or all breps were skipped, so completed does not mean
      ' every brep has a mesh.
      m_meshing_state = GH_BucketMesherState.completed
    End Sub
#End Region
  End Class
#End Region

#Region "Box Bucket"
  ''' <summary>
  ''' Stores each box's mesh for drawing, while the bounding box comes from the box itself.
  ''' </summary>
  Public Class GH_BoxBucket
    Inherits GH_AbstractBucket(Of OnMesh)

#Region "ClassConstructors"
    Public Sub New(ByVal nOwner As IGH_ActiveObject, ByVal List As List(Of GH_Box))
      MyBase.New(nOwner)
      If (Not List Is Nothing) Then
        For Each my_box As GH_Box In List
          If (my_box Is Nothing) Then Continue For
          If (m_BBoxCache Is Nothing) Then
            m_BBoxCache = New OnBoundingBox(my_box.Boundingbox)
          Else
            m_BBoxCache.Union(my_box.Boundingbox)
          End If
          ' A box whose Mesh is Nothing still counts in the bounding box but is not drawn.
          Dim my_mesh As OnMesh = my_box.Mesh
          If (Not my_mesh Is Nothing) Then
            m_Data.Add(my_mesh)
          End If
        Next
      End If

    End Sub
#End Region

#Region "IGH_ConduitBucket"
    Public Overrides Sub Draw(ByVal Conduit As GH_Conduit, ByVal channel As GH_ConduitChannel)
      If (channel = GH_ConduitChannel.wires) Then
        If (m_Data.Count = 0) Then Return
        Draw_SetupDefaultWireColour(Conduit)
        For Each my_mesh As OnMesh In m_Data
          Conduit.DrawMeshWires(my_mesh)
        Next
      ElseIf (channel = GH_ConduitChannel.faces) Then
        ' Faces are drawn only in shaded mode; wire drawing on the wires channel does not depend
        ' on the mode.
        If (Conduit.Mode <> GH_ConduitMode.shaded) Then Return
        If (m_Data.Count = 0) Then Return
        Draw_SetupDefaultMaterial(Conduit)
        For Each my_mesh As OnMesh In m_Data
          Conduit.DrawMeshShaded(my_mesh)
        Next
      End If
    End Sub
#End Region
  End Class
#End Region

#Region "Mesh Bucket"
  ''' <summary>
  ''' Mesh data is drawn only on the faces channel; the wires channel draws nothing for this bucket.
  ''' </summary>
  Public Class GH_MeshBucket
    Inherits GH_AbstractBucket(Of OnMesh)

#Region "ClassConstructors"
    Public Sub New(ByVal nOwner As IGH_ActiveObject, ByVal List As List(Of OnMesh))
      MyBase.New(nOwner, List)
      For Each bbox_itm As OnMesh In m_Data
        If (m_BBoxCache Is Nothing) Then
          m_BBoxCache = New OnBoundingBox(bbox_itm.BoundingBox)
        Else
          m_BBoxCache.Union(bbox_itm.BoundingBox)
        End If
      Next
    End Sub
#End Region

#Region "IGH_ConduitBucket"
    Public Overrides Sub Draw(ByVal Conduit As GH_Conduit, ByVal Channel As GH_ConduitChannel)
      If (Channel = GH_ConduitChannel.faces) Then
        If (m_Data.Count = 0) Then Return
        Draw_SetupDefaultMaterial(Conduit)
        ' Both the material and the wire colour are set, in that order, before DrawMesh is called
        ' for each mesh.
        Draw_SetupDefaultWireColour(Conduit)
        For Each my_mesh As OnMesh In m_Data
          Conduit.DrawMesh(my_mesh)
        Next
      End If
    End Sub
#End Region
  End Class
#End Region

#Region "Generic Geometry Bucket"
  ''' <summary>
  ''' Splits a mixed goo list into up to six typed sub-buckets and acts as their single front for
  ''' drawing, clipping and meshing.
  ''' </summary>
  Public Class GH_GenericBucket
    Inherits GH_BasicBucket
    Implements IGH_BucketMesher

#Region "Members"
    ''' <summary>
    ''' Each sub-bucket stays Nothing unless at least one item of its kind was found.
    ''' </summary>
    Protected m_box_bucket As GH_BoxBucket
    Protected m_brep_bucket As GH_BRepBucket
    Protected m_mesh_bucket As GH_MeshBucket
    Protected m_point_bucket As GH_PointBucket
    Protected m_plane_bucket As GH_PlaneBucket
    Protected m_curve_bucket As GH_CurveBucket
#End Region

#Region "Constructors"
    Public Sub New(ByVal nOwner As IGH_ActiveObject, ByVal iList As List(Of IGH_Goo))
      MyBase.New(nOwner)
      ' A Nothing list leaves every sub-bucket Nothing, so Draw and Grow do nothing.
      If (iList Is Nothing) Then Return

      Dim lst_points As New List(Of On3dPoint)
      Dim lst_planes As New List(Of GH_Plane)
      Dim lst_curves As New List(Of OnCurve)
      Dim lst_boxes As New List(Of GH_Box)
      Dim lst_breps As New List(Of OnBrep)
      Dim lst_meshes As New List(Of OnMesh)

      Dim Itm As IGH_Goo
      For Each Itm In iList
        If (Itm Is Nothing) Then Continue For

        ' Wrapped values are unwrapped first: goo inside is used directly, other objects go
        ' through GH_Convert.ToGeometry, and anything that cannot be converted is skipped.
        If (TypeOf (Itm) Is GH_ObjectWrapper) Then
          Dim ObjW As GH_ObjectWrapper = CType(Itm, GH_ObjectWrapper)
          If (ObjW.Value Is Nothing) Then Continue For

          If (TypeOf (ObjW.Value) Is IGH_Goo) Then
            Itm = CType(ObjW.Value, IGH_Goo)
          Else
            Dim Geo As IGH_GeometricGoo = GH_Convert.ToGeometry(ObjW.Value)
            If (Geo Is Nothing) Then Continue For
            Itm = Geo
          End If
        End If

        ' Geometric goo is sorted by ParseIGH_GeometricGoo, VAR_Point is copied into an On3dPoint
        ' by its coordinates, and any other type is dropped without notice.
        If (TypeOf (Itm) Is IGH_GeometricGoo) Then
          ParseIGH_GeometricGoo(CType(Itm, IGH_GeometricGoo), lst_points, lst_planes, lst_curves, lst_boxes, lst_breps, lst_meshes)
        ElseIf (TypeOf (Itm) Is VAR_Point) Then
          Dim Pt As VAR_Point = CType(Itm, VAR_Point)
          lst_points.Add(New On3dPoint(Pt.X, Pt.Y, Pt.Z))
        End If
      Next
      ' Sub-buckets are built only from non-empty lists, which is why Draw, Grow and BeginMeshing
      ' check each one for Nothing.
      If (lst_points.Count > 0) Then m_point_bucket = New GH_PointBucket(nOwner, lst_points)
      If (lst_planes.Count > 0) Then m_plane_bucket = New GH_PlaneBucket(nOwner, lst_planes)
      If (lst_curves.Count > 0) Then m_curve_bucket = New GH_CurveBucket(nOwner, lst_curves)
      If (lst_boxes.Count > 0) Then m_box_bucket = New GH_BoxBucket(nOwner, lst_boxes)
      If (lst_breps.Count > 0) Then m_brep_bucket = New GH_BRepBucket(nOwner, lst_breps)
      If (lst_meshes.Count > 0) Then m_mesh_bucket = New GH_MeshBucket(nOwner, lst_meshes)
    End Sub
    ''' <summary>
    ''' Sends each item to one list by its runtime type, where the first matching branch wins, and
    ''' drops items whose IsValid is False. Lines, circles and arcs are turned into curve objects
    ''' for the curve bucket, and surfaces and breps share the brep list.
    ''' </summary>
    Private Sub ParseIGH_GeometricGoo(ByVal G As IGH_GeometricGoo, ByVal lst_points As List(Of On3dPoint), ByVal lst_planes As List(Of GH_Plane), _
                                      ByVal lst_curves As List(Of OnCurve), ByVal lst_boxes As List(Of GH_Box), ByVal lst_breps As List(Of OnBrep), ByVal lst_meshes As List(Of OnMesh))
      If (TypeOf (G) Is GH_Point) Then
        Dim Pt As GH_Point = CType(G, GH_Point)
        If (Not Pt.IsValid) Then Return
        lst_points.Add(Pt.Point)
      ElseIf (TypeOf (G) Is GH_Box) Then
        Dim B As GH_Box = CType(G, GH_Box)
        If (Not B.IsValid) Then Return
        lst_boxes.Add(B)
      ElseIf (TypeOf (G) Is GH_Surface) Then
        Dim S As GH_Surface = CType(G, GH_Surface)
        If (Not S.IsValid) Then Return
        lst_breps.Add(S.BRep)
      ElseIf (TypeOf (G) Is GH_Brep) Then
        Dim B As GH_Brep = CType(G, GH_Brep)
        If (Not B.IsValid) Then Return
        lst_breps.Add(B.BRep)
      ElseIf (TypeOf (G) Is GH_Mesh) Then
        Dim M As GH_Mesh = CType(G, GH_Mesh)
        If (Not M.IsValid) Then Return
        lst_meshes.Add(M.Mesh)
      ElseIf (TypeOf (G) Is GH_Curve) Then
        Dim C As GH_Curve = CType(G, GH_Curve)
        If (Not C.IsValid) Then Return
        lst_curves.Add(C.Curve)
      ElseIf (TypeOf (G) Is GH_Line) Then
        Dim L As GH_Line = CType(G, GH_Line)
        If (Not L.IsValid) Then Return
        Dim real_L As New OnLineCurve(L)
        lst_curves.Add(real_L)
      ElseIf (TypeOf (G) Is GH_Circle) Then
        Dim Ci As GH_Circle = CType(G, GH_Circle)
        If (Not Ci.IsValid) Then Return
        Dim real_Ci As New OnArcCurve(Ci)
        lst_curves.Add(real_Ci)
      ElseIf (TypeOf (G) Is GH_Arc) Then
        Dim Ar As GH_Arc = CType(G, GH_Arc)
        If (Not Ar.IsValid) Then Return
        Dim real_Ar As New OnArcCurve(Ar)
        lst_curves.Add(real_Ar)
      ElseIf (TypeOf (G) Is GH_Plane) Then
        Dim Pln As GH_Plane = CType(G, GH_Plane)
        If (Not Pln.IsValid) Then Return
        lst_planes.Add(Pln)
      End If
    End Sub
#End Region

#Region "Interface IGH_BucketMesher"
    ''' <summary>
    ''' Only the brep sub-bucket needs meshing; without one, this call does nothing.
    ''' </summary>
    Public Sub BeginMeshing(ByVal engine As GH_ThreadMesher) Implements IGH_BucketMesher.BeginMeshing
      If (m_brep_bucket Is Nothing) Then Return
      m_brep_bucket.BeginMeshing(engine)
    End Sub
    Public ReadOnly Property MeshingState() As GH_BucketMesherState Implements IGH_BucketMesher.MeshingState
      Get
        ' Returning Nothing from an enum property gives the enum's zero value.
        If (m_brep_bucket Is Nothing) Then Return Nothing
        Return m_brep_bucket.MeshingState
      End Get
    End Property
#End Region

#Region "IGH_ConduitBucket"
    ''' <summary>
    ''' On wires, every present sub-bucket draws in the order box, brep, mesh, point, plane, curve.
    ''' On faces, only box, brep and mesh are called, since those are the only buckets that draw
    ''' shaded geometry.
    ''' </summary>
    Public Overrides Sub Draw(ByVal Conduit As GH_Conduit, ByVal Channel As GH_ConduitChannel)
      If (Channel = GH_ConduitChannel.wires) Then
        If (Not m_box_bucket Is Nothing) Then
          m_box_bucket.Draw(Conduit, Channel)
        End If
        If (Not m_brep_bucket Is Nothing) Then
          m_brep_bucket.Draw(Conduit, Channel)
        End If
        If (Not m_mesh_bucket Is Nothing) Then
          m_mesh_bucket.Draw(Conduit, Channel)
        End If
        If (Not m_point_bucket Is Nothing) Then
          m_point_bucket.Draw(Conduit, Channel)
        End If
        If (Not m_plane_bucket Is Nothing) Then
          m_plane_bucket.Draw(Conduit, Channel)
        End If
        If (Not m_curve_bucket Is Nothing) Then
          m_curve_bucket.Draw(Conduit, Channel)
        End If
      End If
      If (Channel = GH_ConduitChannel.faces) Then
        If (Not m_box_bucket Is Nothing) Then
          m_box_bucket.Draw(Conduit, Channel)
        End If
        If (Not m_brep_bucket Is Nothing) Then
          m_brep_bucket.Draw(Conduit, Channel)
        End If
        If (Not m_mesh_bucket Is Nothing) Then
          m_mesh_bucket.Draw(Conduit, Channel)
        End If
      End If
    End Sub
    ''' <summary>
    ''' The clipping box grows by the cached box of each sub-bucket that exists.
    ''' </summary>
    Public Overrides Sub Grow(ByVal Conduit As IGH_ConduitClippingBox)
      If (Not m_box_bucket Is Nothing) Then m_box_bucket.Grow(Conduit)
      If (Not m_brep_bucket Is Nothing) Then m_brep_bucket.Grow(Conduit)
      If (Not m_mesh_bucket Is Nothing) Then m_mesh_bucket.Grow(Conduit)
      If (Not m_point_bucket Is Nothing) Then m_point_bucket.Grow(Conduit)
      If (Not m_plane_bucket Is Nothing) Then m_plane_bucket.Grow(Conduit)
      If (Not m_curve_bucket Is Nothing) Then m_curve_bucket.Grow(Conduit)
    End Sub
#End Region
  End Class
#End Region
End Namespace
