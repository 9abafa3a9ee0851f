' Wraps a Rhino Brep, which may be null, as geometric goo with validation, bounding boxes,
' transforms, casts, serialization, baking, viewport and render preview, and a read-only property
' proxy. Brep is a reference object, so Transform and Morph duplicate it before changing it, while
' casts to Brep and ScriptVariable hand out the stored instance. Assigning through Value or
' ReferenceID, or a successful LoadGeometry, clears the base-class caches. CurrentMesh and
' CurrentFastMesh from those caches feed the shaded preview and GetPreviewMeshes. A null value is
' written as a Nulled flag that Read checks first, so empty goo comes back empty after a save and
' load.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Utility
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.FileIO
Imports Rhino.Render
Imports Grasshopper.Rhinoceros

Imports GH_IO
Imports GH_IO.Serialization

Imports System.ComponentModel

Namespace Grasshopper.Kernel.Types
  Partial Public Class GH_Brep
    Inherits GH_GeometricGoo(Of Brep)
    Implements IGH_BakeAwareData, _
               IGH_PreviewData, _
               IGH_PreviewMeshData, _
               IGH_RenderAwareData
    Implements IGH_GeometricGooWithObjRef
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateBrep()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateBrep()
    End Function
    ''' <summary>
    ''' Duplicates this instance.
    ''' </summary>
    ''' <returns>An exact copy of this instance.</returns>
    Public Function DuplicateBrep() As GH_Brep
      Dim dup As GH_Brep
      dup = New GH_Brep(Me)

      Return dup
    End Function
    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()
    End Sub
    Public Overrides Property Value() As Brep
      Get
        Return m_value
      End Get
      Set(value As Brep)
        ' Caches are cleared on every assignment, so cached data tied to the previous Brep is not
        ' reused.
        Me.ClearCaches()
        m_value = value
      End Set
    End Property
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        ' A missing Brep is invalid before RhinoCommon's own test runs.
        If m_value Is Nothing Then Return False
        If Not [m_value].IsValid Then Return False
        Return True
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        If m_value Is Nothing Then Return "No data"
        Dim log As String = Nothing
        ' IsValidWithLog fills log with the reasons for failure, and that text is returned
        ' unchanged.
        If Not [m_value].IsValidWithLog(log) Then Return log
        Return String.Empty
      End Get
    End Property
    Public Overrides ReadOnly Property Boundingbox() As BoundingBox
      Get
        Dim bbox As BoundingBox
        If Not m_value Is Nothing Then
          ' The estimated bounding box is used here, while BrepTightBoundingBox asks for the
          ' accurate one. A null Brep gives BoundingBox.Empty.
          Dim precise As Boolean = False
          bbox = [m_value].GetBoundingBox(accurate:=precise)
        Else
          bbox = bbox.Empty
        End If
        Return bbox
      End Get
    End Property
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If m_value Is Nothing Then Return BoundingBox.Empty
      Return [m_value].GetBoundingBox(xform)
    End Function

    Public Overrides ReadOnly Property IsGeometryLoaded() As Boolean
      Get
        Return MyBase.IsGeometryLoaded
      End Get
    End Property
    Public Overrides Function ToString() As String
      If m_value Is Nothing Then
        Return "Empty Brep"
      Else
        Dim topolc As String
        ' A solid box Brep reads "Brep with Topol[v8 c12 f6 S6 T24 E12]", giving counts of
        ' vertices, 3D curves, faces, surfaces, trims and edges.
        topolc = "Topol[v" & m_value.Vertices.Count & " c" & m_value.Curves3D.Count & " f" & m_value.Faces.Count & " S" & m_value.Surfaces.Count & " T" & m_value.Trims.Count & " E" & m_value.Edges.Count & "]"
        Return "Brep with " & topolc
      End If
    End Function
#Region "IGH_PreviewData"
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Represent 2D / 3D Breps (Boundary Representation)"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Brep"
      End Get
    End Property
    Public Overrides Property ReferenceID As Guid
      Get
        Return MyBase.ReferenceID
      End Get
      Set
        ClearCaches()
        MyBase.ReferenceID = Value
      End Set
    End Property
    Public Overrides Function LoadGeometry(doc As Rhino.RhinoDoc) As Boolean
      ' Caches are cleared only after LoadGeometryEx succeeds. On failure the method returns False
      ' and the caches stay as they were.
      If Not LoadGeometryEx(doc, m_value) Then Return False
      Me.ClearCaches()
      Return True
    End Function
    'Brep functions
    Public Shared Function BrepTightBoundingBox(ByVal [in] As Brep) As BoundingBox
      If [in] Is Nothing Then Return BoundingBox.Empty
      Return [in].GetBoundingBox(True)
    End Function
    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      Dim dup As Brep
      dup = Me.Value
      ' The Brep is duplicated before it is transformed so the stored instance does not move. A
      ' null value passes through as new empty goo.
      If (Not dup Is Nothing) Then dup = dup.DuplicateBrep()
      If (Not dup Is Nothing) Then dup.Transform(xform)

      Return New GH_Brep(dup)
    End Function
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      Dim dup As Brep
      dup = Me.Value
      If (Not dup Is Nothing) Then dup = dup.DuplicateBrep()
      ' Morph follows the same pattern as Transform: it deforms a duplicate and leaves the stored
      ' Brep untouched.
      If (Not dup Is Nothing) Then xmorph.Morph(dup)

      Return New GH_Brep(dup)
    End Function
    ''' <summary>
    ''' Tries to cast data from a Brep or GH_Brep source.
    ''' </summary>
    ''' <param name="source">Data source.</param>
    ''' <returns></returns>
    Public Overrides Function CastFrom(source As Object) As Boolean
      'Rule 1: Null
      If source Is Nothing Then Return False

      'Rule 2: Brep
      If (TypeOf source Is Brep) Then
        m_value = CType(source, Brep)
        Return True
      End If

      'Rule 3: GH_Brep
      If (TypeOf source Is GH_Brep) Then
        m_value = CType(source, GH_Brep).Value
        Return True
      End If

      'Rule 4: IGH_GeometricGoo
      If TypeOf source Is IGH_GeometricGoo Then
        Return CastFrom(CType(source, IGH_GeometricGoo).ScriptVariable)
      End If

      Return False
    End Function
    ''' <summary>
    ''' Tries to cast data to a differnet form than GH_Brep.
    ''' </summary>
    ''' <param name="target">Target object.</param>
    ''' <returns></returns>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' A null Brep converts to nothing.
      If (m_value Is Nothing) Then Return False
      If GetTypeId(GetType(T)).Equals(GetTypeId(GetType(Brep))) Then
        ' The stored Brep instance is handed out directly, not a duplicate.
        target = CType(CObj(m_value), T)
        Return True
      End If
      If (GetTypeId(GetType(T)).Equals(GetTypeId(GetType(GH_Surface)))) Then
        Dim s_srf As BrepFace
        ' Only a Brep with exactly one face becomes a surface.
        If m_value.Faces.Count <> 1 Then Return False
        ' The single face is wrapped in a new GH_Surface.
        s_srf = m_value.Faces.Item(0)
        Dim srf As New GH_Surface(s_srf)
        target = CType(CObj(srf), T)
        Return True
      End If
      Return CastToPriv(target)
    End Function
    Public Overrides Function ScriptVariable() As Object
      Dim brep As Brep = Value
      If brep Is Nothing Then Return Nothing
      Return brep
    End Function
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Flagging a null Brep lets Read return early with an empty value instead of reading
      ' geometry.
      If m_value Is Nothing Then writer.SetBoolean("Nulled", True)
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Clearing the value first makes an archive flagged Nulled produce a null Brep.
      m_value = Nothing

      Dim nulled As Boolean
      If reader.TryGetBoolean("Nulled", nulled) Then
        If nulled Then Return True
      End If
      Return MyBase.Read(reader)
    End Function

    Public Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Null or invalid Breps are not baked, and obj_guid is set only when AddBrep returns a real
      ' id.
      If m_value Is Nothing OrElse Not m_value.IsValid Then Return False
      Dim id As Guid = doc.Objects.AddBrep(m_value, att)
      If id = Guid.Empty Then Return False
      obj_guid = id
      Return True
    End Function

    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Boundingbox
      End Get
    End Property
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      Dim m As Mesh = Nothing
      ' Fast previews use the cheaper fast mesh, and a missing mesh means nothing is drawn.
      If args.Pipeline.IsFastPreview Then
        m = CurrentFastMesh
      Else
        m = CurrentMesh
      End If
      If m Is Nothing Then Return
      args.Pipeline.DrawMeshShaded(m, args.Material)
    End Sub
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      Dim disp As DisplayMaterial = args.DisplayMaterial
      ' A material set to follow layers is replaced by the default display material.
      If disp IsNot Nothing AndAlso disp.DisableByLayer Then _
        disp = DisplayMaterial.Default

      args.Pipeline.DrawBrepWires(m_value, args.Color, args.Thickness)
      ' Edges are always drawn first. Shading is added only when a material exists and its opacity
      ' is at least GH_Viewport.min_curve_occlusion_opacity, so more transparent materials leave
      ' only the wires.
      If disp Is Nothing OrElse (disp.Opacity < GH_Viewport.min_curve_occlusion_opacity) Then Return
      If m_value.SolidOrientation < 0 Then
        args.Pipeline.DrawBrepShaded(m_value, disp)
      Else
        args.Pipeline.DrawBrepShaded(m_value, disp)
      End If

    End Sub
#End Region
#Region "IGH_PreviewMeshData"
    Public Function GetPreviewMeshes() As Mesh() Implements IGH_PreviewMeshData.GetPreviewMeshes
      ' Returns a one-element array holding the cached mesh, or Nothing when no mesh is cached.
      If CurrentMesh Is Nothing Then
        Return Nothing
      Else
        Return New Mesh() {CurrentMesh}
      End If
    End Function
    Public Sub DestroyPreviewMeshes() Implements IGH_PreviewMeshData.DestroyPreviewMeshes
    End Sub
#End Region
#Region "IGH_RenderAwareData"
    Public Sub AppendRenderGeometry(args As GH_RenderArgs, materialHint As RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
      ' A null Brep adds nothing to the render. Otherwise the Brep is passed through AppendBrep
      ' with the preview color and through Add with the material hint.
      If Value Is Nothing Then Return

      args.AppendBrep(Value, args.Color, materialHint)

      args.Add(Value, materialHint)
    End Sub
#End Region

    Private Function IGH_GeometricGooWithObjRef_GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      Dim brep = Value
      If brep Is Nothing Then Return Nothing
      ' Nothing is returned unless GH_Convert.ToObjRef succeeds for the current ReferenceID and
      ' this Brep.
      If Not GH_Convert.ToObjRef(ReferenceID, brep) Then Return Nothing
      Return New ObjRef(brep)
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_BrepProxy(Me)
    End Function


    Public Class GH_BrepProxy
      Inherits GH_GooProxy(Of GH_Brep)

      Public Sub New(goo As GH_Brep)
        MyBase.New(goo)
      End Sub
      Public Overrides Sub Construct()
        MyBase.Construct()
      End Sub
      Public Overrides Function FromString([in] As String) As Boolean
        ' Breps cannot be entered as text, so parsing always fails.
        Return False
      End Function

      <Description("Object ID of referenced Brep")> _
      <Category("Reference")> _
      <DisplayName("Object ID")> _
      <RefreshProperties(RefreshProperties.All)> _
      Public Property ObjectID() As String
        Get
          Return Owner.ReferenceID.ToString("D")
        End Get
        Set(ByVal str As String)
          ' New Guid throws a FormatException on text that is not a GUID.
          Owner.ReferenceID = New Guid(str)
        End Set
      End Property

      <Description("Number of faces")> _
      <Category("Topology")> _
      Public ReadOnly Property FaceCount() As Integer
        Get
          ' Each topology count falls back to 0 for a null Brep.
          If Owner.Value Is Nothing Then Return 0
          Return Owner.Value.Faces.Count
        End Get
      End Property
      <Description("Number of edges")> _
      <Category("Topology")> _
      Public ReadOnly Property EdgeCount() As Integer
        Get
          If Owner.Value Is Nothing Then Return 0
          Return Owner.Value.Edges.Count
        End Get
      End Property
      <Description("Number of vertices")> _
      <Category("Topology")> _
      Public ReadOnly Property VertexCount() As Integer
        Get
          If Owner.Value Is Nothing Then Return 0
          Return Owner.Value.Vertices.Count
        End Get
      End Property
      <Description("Number of loops")> _
      <Category("Topology")> _
      Public ReadOnly Property LoopCount() As Integer
        Get
          If Owner.Value Is Nothing Then Return 0
          Return Owner.Value.Loops.Count
        End Get
      End Property
      <Description("Solid (closed) Brep")> _
      <Category("Topology")> _
      Public ReadOnly Property Solid() As Boolean
        Get
          ' A null Brep is reported as neither solid nor manifold.
          If Owner.Value Is Nothing Then Return False
          Return Owner.Value.IsSolid
        End Get
      End Property
      <Description("Manifold Brep geometry")> _
      <Category("Topology")> _
      Public ReadOnly Property Manifold() As Boolean
        Get
          If Owner.Value Is Nothing Then Return False
          Return Owner.Value.IsManifold
        End Get
      End Property

      <Description("Added surface area of all faces")> _
      <Category("Geometry")> _
      Public ReadOnly Property Area() As String
        Get
          If Owner.Value Is Nothing Then Return String.Empty
          Dim amp As AreaMassProperties
          ' AreaMassProperties.Compute adds up all faces, and a null result is shown as an empty
          ' string instead of a number.
          amp = AreaMassProperties.Compute(Owner.Value)

          If amp Is Nothing Then Return String.Empty
          Return amp.Area.ToString("0.00") & " Units" & RhinoMath.UnicodeText(RhinoMath.UnicodeCodes.SuperscriptTwo)
        End Get
      End Property
      <Description("Volume of closed Brep")> _
      <Category("Geometry")> _
      Public ReadOnly Property Volume() As String
        Get
          If Owner.Value Is Nothing Then Return String.Empty
          Dim vmp As VolumeMassProperties
          ' A null result from VolumeMassProperties.Compute shows as an empty string. A volume of
          ' 6 shows as "6.00 Units" followed by the cubed symbol.
          vmp = VolumeMassProperties.Compute(Owner.Value)

          If vmp Is Nothing Then Return String.Empty
          Return vmp.Volume.ToString("0.00") & " Units" & RhinoMath.UnicodeText(RhinoMath.UnicodeCodes.Cubed)
        End Get
      End Property

    End Class
  End Class
End Namespace
