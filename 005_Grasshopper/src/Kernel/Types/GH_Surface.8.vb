' Wraps one Rhino brep face as a Grasshopper surface value, held either as local geometry in
' m_Surface or as a reference to a Rhino document object through m_UUID. For referenced values,
' LoadGeometry looks the object up by id and duplicates its brep. ClearCaches discards that copy
' again, so the next access fetches it fresh. Transform, Morph, Translate and Untrim each load the
' geometry, edit m_Surface in place, set m_UUID to Guid.Empty and then call ClearCaches, which
' turns the value into local geometry. The evaluation methods check the parameter domain first
' and, for trimmed faces, a cached point-on-face test. The nested proxy exposes topology and
' properties for display.
Imports System.Windows.Forms
Imports System.ComponentModel


Imports Grasshopper.Kernel.Special
Imports GH_IO.Serialization
Imports RMA.OpenNURBS
Imports RMA.Rhino


Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Only the first surface and the first face of m_Surface are used by the accessors and
  ''' evaluators. m_Trimmed records whether the brep is more than a bare surface.
  ''' </summary>
  Public Class GH_Surface
    Inherits GH_GeometricGoo
    Implements IGH_BakeAwareData

#Region "Constructors"
    Public Sub New()
    End Sub
    Public Sub New(ByVal nSurface As IOnSurface)
      [Set](nSurface)
    End Sub
    Public Sub New(ByVal nBRep As IOnBrep)
      [Set](nBRep)
    End Sub
    ''' <summary>
    ''' Stores only the reference id; the geometry is fetched lazily by LoadGeometry.
    ''' </summary>
    Public Sub New(ByVal nUUID As System.Guid)
      MyBase.New(nUUID)
    End Sub
    Public Sub New(ByVal iOther As GH_Surface)
      [Set](iOther)
    End Sub

#End Region

#Region "Set Methods"
    ''' <summary>
    ''' A Nothing argument leaves the value untouched. The surface is turned into a brep through
    ''' BrepForm, so the result is never trimmed.
    ''' </summary>
    Public Sub [Set](ByVal iOther As IOnSurface)
      If (iOther Is Nothing) Then Exit Sub

      m_UUID = Guid.Empty

      m_Surface = CType(iOther.BrepForm(), OnBrep)
      m_Trimmed = False

      ClearCaches()
    End Sub
    Public Sub [Set](ByVal iOther As IOnBrep)
      If (iOther Is Nothing) Then Exit Sub

      ' A brep with some other surface count only raises the ASSERT. Execution continues and the
      ' whole brep is stored, but the accessors below read only index 0.
      If (iOther.m_S.Count() <> 1) Then
        ASSERT(New Guid("{E0D3F1A0-EE40-4c75-972E-211682B2615A}"), "GH_Surface cannot be constructed with an ON_Brep.m_S.Count() != 1")
      End If

      m_UUID = Guid.Empty

      m_Surface = New OnBrep(iOther)
      ' IsSurface is true for a brep that is a single untrimmed surface, so m_Trimmed is its
      ' negation.
      m_Trimmed = Not (m_Surface.IsSurface())

      ClearCaches()
    End Sub
    ''' <summary>
    ''' ClearCaches runs after the id changes, so any geometry held for a referenced value is
    ''' discarded and later reloaded from the new id.
    ''' </summary>
    Public Sub [Set](ByVal iUUID As Guid)
      m_UUID = iUUID
      ClearCaches()
    End Sub
    Public Sub [Set](ByVal iother As GH_Surface)
      If (iother Is Nothing) Then Exit Sub

      m_Box = Nothing
      m_UUID = iother.m_UUID
      m_Trimmed = iother.m_Trimmed

      ' ClearCaches runs before the box and brep are copied. If it ran afterwards, a referenced
      ' copy would lose the source's loaded brep, because ClearCaches drops m_Surface for
      ' referenced geometry.
      ClearCaches()

      If (iother.m_Box IsNot Nothing) Then
        m_Box = New OnBoundingBox(iother.m_Box)
      End If
      If (iother.m_Surface IsNot Nothing) Then
        m_Surface = New OnBrep(iother.m_Surface)
      End If

    End Sub

    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateSurfaceGeometry()
    End Function

    ''' <summary>
    ''' Goes through the copy constructor, so the duplicate carries the id, trim flag, box and brep
    ''' of this value.
    ''' </summary>
    Public Function DuplicateSurfaceGeometry() As GH_Surface
      Return New GH_Surface(Me)
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_SurfaceProxy(Me)
    End Function

#End Region


    Public Overrides ReadOnly Property IsValid() As Boolean Implements IGH_BakeAwareData.IsValid
      Get
        ' Loading first means a referenced id that no longer resolves to a single-face brep
        ' reports as invalid.
        Call LoadGeometry()

        If (m_Surface Is Nothing) Then Return False

        Return (m_Surface.IsValid())
      End Get
    End Property

    Public Overrides ReadOnly Property IsGeometryLoaded() As Boolean
      Get
        ' Does not trigger loading, unlike most members here.
        Return (m_Surface IsNot Nothing)
      End Get
    End Property

    Public ReadOnly Property Surface() As OnSurface
      Get
        ' The result of LoadGeometry is not checked, so callers must know the geometry is
        ' loadable; otherwise m_Surface is Nothing at this point.
        Call LoadGeometry()
        Return m_Surface.m_S.Item(0)
      End Get
    End Property

    Public ReadOnly Property Face() As OnBrepFace
      Get
        Call LoadGeometry()
        Return m_Surface.m_F.Item(0)
      End Get
    End Property

    Public Property BRep() As OnBrep
      Get
        Call LoadGeometry()
        Return m_Surface
      End Get
      Set(ByVal value As OnBrep)
        ' The setter drops the reference id and clears the caches. Assigning Nothing keeps the
        ' old m_Trimmed value.
        m_UUID = Guid.Empty
        m_Surface = value
        If (m_Surface IsNot Nothing) Then m_Trimmed = Not (m_Surface.IsSurface())
        ClearCaches()
      End Set
    End Property


    ''' <summary>
    ''' For referenced values this is a duplicate of the document brep, and it is dropped by every
    ''' ClearCaches call.
    ''' </summary>
    Protected m_Surface As OnBrep
    Protected m_Trimmed As Boolean

    Public ReadOnly Property Trimmed() As Boolean
      Get
        ' Returns the stored flag without loading, so an unloaded referenced value reports the
        ' last known state.
        Return m_Trimmed
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatSurface(Me)
    End Function
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "3D Surface with trimming curves"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Surface"
      End Get
    End Property

    ''' <summary>
    ''' Already-loaded geometry is returned as is. Otherwise the id must resolve to a brep object
    ''' with exactly one face, so polysurfaces fail. The brep is duplicated so that later edits
    ''' never touch the document object.
    ''' </summary>
    Public Overrides Function LoadGeometry() As Boolean
      If (m_Surface IsNot Nothing) Then Return True
      If (Not IsReferencedGeometry) Then Return False

      Dim rhObj As IRhinoObject = RhUtil.RhinoApp().ActiveDoc().LookupObject(m_UUID)
      If (rhObj Is Nothing) Then Return False
      If (Not rhObj.IsKindOf(MRhinoBrepObject.m_CRhinoBrepObject_class_id)) Then Return False

      Dim rhBSurface As MRhinoBrepObject = MRhinoBrepObject.ConstCast(rhObj)
      If (rhBSurface.Brep().m_F.Count() <> 1) Then Return False

      m_Surface = CType(rhBSurface.Brep().Duplicate(), OnBrep)
      m_Trimmed = Not (m_Surface.IsSurface())

      Return True
    End Function

    ''' <summary>
    ''' Clears the point-on-face lookup because its answers depend on the current geometry. Local
    ''' geometry is kept and only its bounding box is reset.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()

      m_UV_LUT.Clear()

      If (IsReferencedGeometry) Then
        m_Surface = Nothing
      Else
        If (m_Surface IsNot Nothing) Then m_Surface.ClearBoundingBox()
      End If
    End Sub

    ''' <summary>
    ''' Tries the shared GH_Brep tight-box helper first and falls back to the brep's own
    ''' GetTightBoundingBox when that yields Nothing.
    ''' </summary>
    Public Overrides Function CalculateBoundingBox() As OnBoundingBox
      If (Not LoadGeometry()) Then
        Return Nothing
      End If

      Dim BBox As OnBoundingBox = GH_Brep.BRepTightBoundingBox(m_Surface)
      If (BBox IsNot Nothing) Then
        Return BBox
      End If

      BBox = New OnBoundingBox()

      m_Surface.GetTightBoundingBox(BBox)

      Return BBox
    End Function

    Public Overrides Function Transform(ByVal xForm As RMA.OpenNURBS.IOnXform) As IGH_GeometricGoo
      If (Not LoadGeometry()) Then Return Nothing

      ' IsSimilarity returns 1 for an orientation-preserving similarity, -1 for an
      ' orientation-reversing one and 0 otherwise. For 0, such as a non-uniform scale, the brep
      ' may need to become deformable before it can be transformed.
      If (xForm.IsSimilarity() = 0) AndAlso (Not m_Surface.IsDeformable()) Then m_Surface.MakeDeformable()

      m_Surface.Transform(xForm)

      ' A mirror gives -1. Flipping restores the face orientation so normals keep pointing the
      ' same way relative to the geometry.
      If (xForm.IsSimilarity() = -1) Then
        m_Surface.Flip()
      End If

      ' The id is cleared before ClearCaches so the edited brep counts as local and survives the
      ' cache clear. The method edits this instance and returns Nothing.
      m_UUID = Guid.Empty
      ClearCaches()

      Return Nothing
    End Function

    Public Overrides Function Morph(ByVal xMorph As RMA.OpenNURBS.IOnSpaceMorph) As IGH_GeometricGoo
      If (Not LoadGeometry()) Then Return Nothing

      ' With HQMorphs off, the fast in-place morph is tried first. It still jumps back to the
      ' document-based morph when the brep cannot be made morphable.
      If (Not CBool(Global_Proc.Settings.GetValue("HQMorphs", False))) Then GoTo Fast_Morph

HQ_Morph:
      ' The brep is wrapped in a temporary document object so the document's MorphObject can
      ' process it. The morphed brep is then copied back into m_Surface.
      Dim tBrep As New MRhinoBrepObject()
      tBrep.SetBrep(m_Surface)

      Dim mBrep As MRhinoObject = RhUtil.RhinoApp().ActiveDoc().MorphObject(tBrep, xMorph, False, False)
      ' A failed document morph returns here, before the id and caches are reset, so the value
      ' keeps its previous state.
      If (mBrep Is Nothing) Then Return Nothing

      Dim rMesh As MRhinoBrepObject = MRhinoBrepObject.Cast(mBrep)
      m_Surface = New OnBrep(rMesh.Brep())

      GoTo Morph_Done

Fast_Morph:
      If (Not m_Surface.IsDeformable()) Then m_Surface.MakeDeformable()

      If (Not m_Surface.IsMorphable()) Then
        GoTo HQ_Morph
      End If

      m_Surface.Morph(xMorph)

Morph_Done:
      m_UUID = Guid.Empty
      ClearCaches()
      Return Nothing
    End Function

    Public Overrides Sub Translate(ByVal vMove As RMA.OpenNURBS.IOn3dVector)
      If (Not LoadGeometry()) Then Exit Sub

      m_Surface.Translate(vMove)

      m_UUID = Guid.Empty
      ClearCaches()
    End Sub

    ''' <summary>
    ''' Returns False for an untrimmed brep. Otherwise the first underlying surface replaces the
    ''' whole brep, which discards every trimming loop.
    ''' </summary>
    Public Function Untrim() As Boolean
      If (Not LoadGeometry()) Then Return False

      If (m_Surface.IsSurface()) Then Return False
      If (m_Surface.m_S.Count() = 0) Then Return False

      m_Surface = m_Surface.m_S.Item(0).BrepForm()
      m_Trimmed = False

      m_UUID = Guid.Empty
      ClearCaches()

      Return True
    End Function

    Public Function IsPointOnFace(ByVal u As Double, ByVal v As Double) As Boolean
      ' The cache key is the text of both parameters, e.g. u = 0.5 and v = 0.25 give "0.5;0.25".
      ' Repeated queries at the same parameters skip the Rhino call until ClearCaches empties the
      ' lookup.
      Dim lut As String = u & ";" & v

      Dim rc As Boolean
      If (m_UV_LUT.TryGetValue(lut, rc)) Then Return rc

      ' The document's absolute tolerance is used, so results depend on the active document's
      ' settings.
      rc = RhUtil.RhinoIsPointOnFace(Me.Face, RhUtil.RhinoApp().ActiveDoc().AbsoluteTolerance(), False, u, v)
      m_UV_LUT.Add(lut, rc)

      Return rc
    End Function
    Public Function IsPointOnDomain(ByVal u As Double, ByVal v As Double) As Boolean
      ' This is an absolute slack on each domain. On a domain of 0 to 1, u = 1.00000000005 passes
      ' and u = 1.000001 fails. The geometry is loaded first.
      If (Not LoadGeometry()) Then Return False
      Dim eps As Double = 0.0000000001

      Dim t As OnInterval = m_Surface.m_S.Item(0).Domain(0)
      If (t.Min() - eps > u) Then Return False
      If (t.Max() + eps < u) Then Return False

      t = m_Surface.m_S.Item(0).Domain(1)
      If (t.Min() - eps > v) Then Return False
      If (t.Max() + eps < v) Then Return False

      Return True
    End Function

    ''' <summary>
    ''' Maps "u;v" keys to point-on-face results. It is emptied by ClearCaches whenever the geometry
    ''' changes.
    ''' </summary>
    Protected m_UV_LUT As New SortedDictionary(Of String, Boolean)

    Public Function PointAt(ByVal u As Double, ByVal v As Double) As RMA.OpenNURBS.On3dPoint
      ' Parameters outside the domain, or inside the domain but in a trimmed-away region, give
      ' Nothing. Evaluation itself uses the underlying untrimmed surface.
      If Not (IsPointOnDomain(u, v)) Then Return Nothing

      If (Me.Trimmed) Then
        If Not (IsPointOnFace(u, v)) Then Return Nothing
      End If

      Return m_Surface.m_S.Item(0).PointAt(u, v)
    End Function
    Public Function NormalAt(ByVal u As Double, ByVal v As Double) As RMA.OpenNURBS.On3dVector
      If Not (IsPointOnDomain(u, v)) Then Return Nothing

      If (Me.Trimmed) Then
        If Not (IsPointOnFace(u, v)) Then Return Nothing
      End If

      Dim N As On3dVector = m_Surface.m_S.Item(0).NormalAt(u, v)
      ' m_bRev marks a face whose orientation is opposite to its surface, so the surface normal is
      ' reversed to match the face.
      If (m_Surface.m_F.Item(0).m_bRev) Then N.Reverse()

      Return N
    End Function

    Public Function FrameAt(ByVal u As Double, ByVal v As Double) As RMA.OpenNURBS.OnPlane
      If Not (IsPointOnDomain(u, v)) Then Return Nothing

      If (Me.Trimmed) Then
        If Not (IsPointOnFace(u, v)) Then Return Nothing
      End If

      Dim uPlane As New OnPlane()
      ' A frame that cannot be evaluated also yields Nothing, and the frame is flipped for
      ' reversed faces the same way as NormalAt.
      If (Not m_Surface.m_S.Item(0).FrameAt(u, v, uPlane)) Then Return Nothing

      If (m_Surface.m_F.Item(0).m_bRev) Then
        uPlane.Flip()
      End If

      Return uPlane
    End Function

    ''' <summary>
    ''' Finds the closest point on the untrimmed surface. The result can therefore lie in a
    ''' trimmed-away region; ProjectTrimmed respects the trims.
    ''' </summary>
    Public Overloads Function Project(ByVal pt As RMA.OpenNURBS.IOn3dPoint, ByRef u As Double, ByRef v As Double, ByRef p As RMA.OpenNURBS.On3dPoint) As Boolean
      If (Not LoadGeometry()) Then Return False
      If (pt Is Nothing) Then Return False

      Dim rc As Boolean = Surface.GetClosestPoint(pt, u, v)
      If (Not (rc)) Then Return False

      p = New On3dPoint(Surface.PointAt(u, v))

      Return True
    End Function
    Public Function ProjectTrimmed(ByVal pt As RMA.OpenNURBS.IOn3dPoint, ByRef u As Double, ByRef v As Double, ByRef p As RMA.OpenNURBS.On3dPoint) As Boolean
      If (Not LoadGeometry()) Then Return False
      If (pt Is Nothing) Then Return False

      Dim bfi As New RMA.OpenNURBS.OnCOMPONENT_INDEX()
      p = New On3dPoint()

      Dim d As Double
      Dim s As Double
      ' The closest point is first found on the brep, which honours the trims. Its parameters are
      ' then recovered by projecting that point back onto the underlying surface.
      Dim rc As Boolean = RhUtil.RhinoBrepClosestPoint(m_Surface, pt, bfi, d, s, p)
      If (Not (rc)) Then Return False

      rc = Surface.GetClosestPoint(p, u, v)
      If (Not (rc)) Then Return False

      Return True
    End Function

    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' Only the reference id is stored, never m_Surface. A local value therefore reads back with
      ' Guid.Empty as its id.
      writer.SetGuid("RefID", Me.m_UUID)
      Return True
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ' All state is reset before the id is read, so nothing from the previous value survives.
      m_UUID = Guid.Empty
      m_Box = Nothing
      m_Surface = Nothing
      ClearCaches()

      m_UUID = reader.GetGuid("RefID")
      Return True
    End Function

    ''' <summary>
    ''' Uses m_Surface as it is, without loading it. A referenced value that was never loaded
    ''' therefore fails to bake. On success, obj_guid receives the id of the newly added document
    ''' object.
    ''' </summary>
    Public Function BakeGeometry(ByVal doc As MRhinoDoc, ByVal att As IRhinoObjectAttributes, ByRef obj_guid As Guid, ByRef obj_inst As IRhinoObject) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If (m_Surface Is Nothing) Then Return False
      If (Not m_Surface.IsValid()) Then Return False

      obj_inst = doc.AddBrepObject(m_Surface, att)
      obj_guid = obj_inst.Attributes().m_uuid

      Return True
    End Function


#Region "Retrieve Methods"
    ''' <summary>
    ''' Keeps prompting while multiple selection is allowed. Each pick appends to rcList, and
    ''' pressing Enter (Nothing) ends the loop with the collected list. Preselection returns at
    ''' once, and Cancel returns Nothing, discarding every pick.
    ''' </summary>
    Public Overloads Shared Function GetSurface(Optional ByVal ObjectPrompt As String = "Surface objects to reference", Optional ByVal bAllowPreselect As Boolean = False, Optional ByVal bAllowMultiple As Boolean = True) As List(Of GH_Surface)
      Dim rcList As New List(Of GH_Surface)

      Do
        Dim ic As Integer = rcList.Count

        Select Case PromptForObjectReference(rcList, bAllowPreselect, bAllowMultiple, ObjectPrompt)
          Case GH_RhinoGetterResult.Preselected
            Return rcList
          Case GH_RhinoGetterResult.PickedOne
            If Not (bAllowMultiple) Then Return rcList Else Continue Do
          Case GH_RhinoGetterResult.PickedMore
            If Not (bAllowMultiple) Then Return rcList Else Continue Do

          Case GH_RhinoGetterResult.Nothing
            Return rcList
          Case GH_RhinoGetterResult.Cancel
            Return Nothing
          Case Else
            Continue Do
        End Select
      Loop

    End Function

    ''' <summary>
    ''' Every picked object becomes a referencing GH_Surface holding only its id. While a conduit is
    ''' active, the object's edges are drawn as temporary curves to show what was picked.
    ''' </summary>
    Public Overloads Shared Function PromptForObjectReference(ByVal rcList As List(Of GH_Surface), ByVal bAllowPreselect As Boolean, ByVal bAllowMultiple As Boolean, ByVal ObjectPrompt As String) As GH_RhinoGetterResult
      Dim goPoints As New MRhinoGetObject()

      If String.IsNullOrEmpty(ObjectPrompt) Then ObjectPrompt = "<Missing Getter Prompt>"

      goPoints.SetCommandPrompt(ObjectPrompt)
      goPoints.AcceptNothing(True)

      goPoints.EnablePreSelect(bAllowPreselect)
      goPoints.SetGeometryFilter(RMA.Rhino.IRhinoGetObject.GEOMETRY_TYPE_FILTER.surface_filter)

      Dim res As IRhinoGet.result
      If (bAllowMultiple) Then
        ' GetObjects(1, -1) asks for at least one object with no upper limit; (1, 1) asks for
        ' exactly one.
        res = goPoints.GetObjects(1, -1)
      Else
        res = goPoints.GetObjects(1, 1)
      End If

      Select Case res
        Case IRhinoGet.result.[object]

          For i As Integer = 0 To goPoints.ObjectCount() - 1
            rcList.Add(New GH_Surface(goPoints.Object(i).m_uuid))

            If GH_InstanceServer.ActiveConduit IsNot Nothing Then
              Dim brep As IOnBrep = goPoints.Object(i).Brep()
              If brep IsNot Nothing Then
                For Each edge As IOnBrepEdge In brep.m_E
                  GH_InstanceServer.ActiveConduit.AddTempCurve(edge)
                Next
              End If
            End If
          Next
          If goPoints.ObjectsWerePreSelected() Then
            Return GH_RhinoGetterResult.Preselected
          Else
            If goPoints.ObjectCount() = 1 Then
              Return GH_RhinoGetterResult.PickedOne
            Else
              Return GH_RhinoGetterResult.PickedMore
            End If
          End If

        Case IRhinoGet.result.[nothing]
          Return GH_RhinoGetterResult.Nothing

        Case Else
          Return GH_RhinoGetterResult.Cancel

      End Select

    End Function

#End Region

#Region "Casting Methods"

    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      Return GH_Convert.ToGHSurface(source, GH_Conversion.Both, Me)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' IsAssignableFrom is true when T is the listed type or one of its base types, so the order
      ' of checks matters. For T = Object, the first branch wins and a duplicated OnSurface is
      ' returned.
      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_on_surface)) Then
        If Not (LoadGeometry()) Then Return False

        Dim ptr As Object = Surface.DuplicateSurface()
        target = CType(ptr, T)
        Return True
      End If

      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_on_brep)) Then
        If Not (LoadGeometry()) Then Return False

        Dim ptr As Object = BRep.Duplicate()
        target = CType(ptr, T)
        Return True
      End If

      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_on_brepface)) Then
        If Not (LoadGeometry()) Then Return False

        Dim ptr As Object = Face.Duplicate()
        target = CType(ptr, T)
        Return True
      End If

      Return MyBase.CastTo(Of T)(target)
    End Function

#End Region

#Region "Inner Proxy"

    ''' <summary>
    ''' Serves as a more accessible way for users to interact with a Rhino.Brep object
    ''' </summary>
    Public Class GH_SurfaceProxy
      Inherits GH_GooProxy(Of GH_Surface)

      Public Sub New(ByVal Value As GH_Surface)
        MyBase.New(Value)
      End Sub

      ''' <summary>
      ''' Text input is never accepted, so the value cannot be changed from a string.
      ''' </summary>
      Public Overrides Function FromString(ByVal [in] As String) As Boolean
        Return False
      End Function

      <RefreshProperties(RefreshProperties.All), DisplayName("Object ID"), Category("Reference"), Description("Object ID of referenced surface")> _
      Public Property ObjectID() As String
        Get
          If (m_owner.IsReferencedGeometry) Then
            Return String.Format("{0}", m_owner.ReferenceID)
          Else
            Return "none"
          End If
        End Get
        Set(ByVal value As String)
          ' Only a referenced value accepts a new id. A string that is not a valid Guid throws
          ' inside the Try and is silently ignored.
          If (Not (m_owner.IsReferencedGeometry)) Then Exit Property

          Try
            Dim tGuid As New Guid(value)
            m_owner.ReferenceID = tGuid

            m_owner.ClearCaches()
          Catch ex As Exception
          End Try
        End Set
      End Property

      <Category("Topology"), Description("Number of edges")> _
      Public ReadOnly Property EdgeCount() As Integer
        Get
          ' The BRep getter calls LoadGeometry, so showing these properties can trigger a document
          ' lookup for referenced values.
          If (m_owner.BRep Is Nothing) Then Return 0

          Return m_owner.BRep.m_E.Count()
        End Get
      End Property

      <Category("Topology"), Description("Number of vertices")> _
      Public ReadOnly Property VertexCount() As Integer
        Get
          If (m_owner.BRep Is Nothing) Then Return 0

          Return m_owner.BRep.m_V.Count()
        End Get
      End Property

      <Category("Topology"), Description("Number of loops")> _
      Public ReadOnly Property LoopCount() As Integer
        Get
          If (m_owner.BRep Is Nothing) Then Return 0

          Return m_owner.BRep.m_L.Count()
        End Get
      End Property

      <Category("Properties"), Description("Solid (closed) Surface")> _
      Public ReadOnly Property Solid() As Boolean
        Get
          If (m_owner.BRep Is Nothing) Then Return False

          Return m_owner.BRep.IsSolid()
        End Get
      End Property

      <Category("Properties"), Description("True if surface is trimmed")> _
      Public ReadOnly Property Trimmed() As Boolean
        Get
          Return m_owner.Trimmed
        End Get
      End Property

      <Category("Properties"), Description("Valid surface geometry")> _
      Public ReadOnly Property Planar() As Boolean
        Get
          If (m_owner.BRep Is Nothing) Then Return False

          ' Planarity is tested on the first face only.
          Return m_owner.Face.IsPlanar()
        End Get
      End Property

      <Category("Properties"), Description("True if surface is singular along u or v")> _
      Public ReadOnly Property Singular() As Boolean
        Get
          If (m_owner.BRep Is Nothing) Then Return False

          If (m_owner.Face.IsSingular(0)) Then Return True
          If (m_owner.Face.IsSingular(1)) Then Return True

          Return False
        End Get
      End Property

      <Category("Properties"), Description("True if surface is closed along u or v")> _
      Public ReadOnly Property Closed() As Boolean
        Get
          If (m_owner.BRep Is Nothing) Then Return False

          If (m_owner.Face.IsClosed(0)) Then Return True
          If (m_owner.Face.IsClosed(1)) Then Return True

          Return False
        End Get
      End Property

      <Category("Properties"), Description("True if surface is periodic along u or v")> _
      Public ReadOnly Property Periodic() As Boolean
        Get
          If (m_owner.BRep Is Nothing) Then Return False

          If (m_owner.Face.IsPeriodic(0)) Then Return True
          If (m_owner.Face.IsPeriodic(1)) Then Return True

          Return False
        End Get
      End Property

      <Category("Properties"), Description("True if surface is deformable")> _
      Public ReadOnly Property Deformable() As Boolean
        Get
          If (m_owner.BRep Is Nothing) Then Return False

          Return m_owner.Face.IsDeformable()
        End Get
      End Property

      <Category("Geometry"), Description("Surface area")> _
      Public ReadOnly Property Area() As String
        Get
          If (m_owner.BRep Is Nothing) Then Return String.Format("{0}", Double.NaN)

          Dim Mp As New OnMassProperties()
          m_owner.BRep.AreaMassProperties(Mp, True, False, False, False)

          ' The area is formatted with three decimals, then the unit symbol and a superscript two.
          ' For example, an area of 12.3456 displays as 12.346 followed by the unit and the
          ' squared sign.
          Return String.Format("{0:0.000} {1}" & ChrW(178), Mp.Area(), GH_Format.RhinoUnitSymbol())
        End Get
      End Property

      <Category("Geometry"), Description("Surface volume")> _
      Public ReadOnly Property Volume() As String
        Get
          If (m_owner.BRep Is Nothing) Then Return String.Format("{0}", Double.NaN)
          ' Volume is only computed for solid and manifold breps. The bounding box center is
          ' passed as the base point for the volume calculation.
          If Not (m_owner.BRep.IsSolid()) Then Return "Non-solid surface"
          If Not (m_owner.BRep.IsManifold()) Then Return "Non-manifold surface"

          Dim Mp As New OnMassProperties()
          m_owner.BRep.VolumeMassProperties(Mp, 1, 0, 0, 0, m_owner.Boundingbox.Center())

          Return String.Format("{0:0.000} {1}" & ChrW(179), Mp.Volume(), GH_Format.RhinoUnitSymbol())
        End Get
      End Property

    End Class

#End Region

  End Class

End Namespace
