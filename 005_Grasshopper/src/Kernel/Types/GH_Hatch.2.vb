' Holds a Rhino hatch as Grasshopper data, either as local geometry or as a reference to a
' document object kept by id and ObjRef. It also keeps the hatch pattern, background fill colour
' and boundary visibility. LoadGeometry resolves a reference by duplicating the document hatch and
' reading the pattern and display attributes from that object, and ClearCaches drops them again
' for referenced data. Boundaries, a planar brep and pattern lines are built lazily for preview,
' and DrawViewportWires picks gradient, solid or line drawing from them. Baking goes through
' PushGeometry, which resolves the pattern in the target before adding a copy.
Option Strict On
Imports System.Drawing
Imports Rhino.Geometry
Imports Rhino.Runtime
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Drafting
Imports Grasshopper.Rhinoceros.Model

Namespace Grasshopper.Kernel.Types
  Partial Public Class GH_Hatch
    Inherits GH_GeometricGoo(Of Hatch)
    Implements IGH_BakeAwareData, IGH_PushAwareContentGeometry, IGH_PreviewData, IGH_GeometricGooWithObjRef

#Region "Constructors, Duplicates and Conversions"
    ''' <summary>
    ''' The gradient fill is read from the source and reapplied to the duplicate explicitly; every
    ''' copy taken from m_value in this class (copy constructor, casts, script access, push) goes
    ''' through here.
    ''' </summary>
    Private Shared Function DuplicateValue(ByVal value As Hatch) As Hatch
      Dim gradient = value.GetGradientFill()
      Dim hatch = DirectCast(value.Duplicate(), Hatch)
      hatch.SetGradientFill(gradient)
      Return hatch
    End Function
    Public Sub New()
      MyBase.New()
    End Sub
    ''' <summary>
    ''' A hatch that already lives in a document carries a pattern index, so the pattern is looked
    ''' up in the active document; a free hatch or a negative index leaves the pattern empty.
    ''' </summary>
    Public Sub New(hatch As Hatch)
      MyBase.New(hatch)
      If hatch IsNot Nothing AndAlso hatch.IsDocumentControlled Then
        If hatch.PatternIndex >= 0 Then
          m_pattern = ModelHatchPattern.FromIndex(Instances.ActiveRhinoDoc, hatch.PatternIndex)
        End If
      End If
    End Sub
    Public Sub New(hatch As Hatch, pattern As ModelHatchPattern)
      MyBase.New(hatch)
      m_pattern = pattern
    End Sub

    ''' <summary>
    ''' Reference-only instance: no geometry until one of the LoadGeometry overloads resolves the
    ''' id.
    ''' </summary>
    Public Sub New(ref_guid As Guid)
      m_ref_guid = ref_guid
    End Sub
    ''' <summary>
    ''' The ObjRef and hatch are duplicated, while the pattern object is shared by reference; cached
    ''' boundaries, lines and brep are not copied and get rebuilt on first use.
    ''' </summary>
    Public Sub New(other As GH_Hatch)
      m_ref_guid = other.m_ref_guid
      If other.m_objref IsNot Nothing Then
        m_objref = New Rhino.DocObjects.ObjRef(other.m_objref)
      End If
      If other.m_value IsNot Nothing Then
        m_value = DuplicateValue(other.m_value)
      End If
      m_pattern = other.m_pattern
      m_background_color = other.m_background_color
      m_boundary_visible = other.m_boundary_visible
    End Sub
    ''' <summary>
    ''' Only the document and id are kept, in a fresh ObjRef, rather than holding on to the caller's
    ''' instance.
    ''' </summary>
    Friend Sub New(objectReference As Rhino.DocObjects.ObjRef)
      m_ref_guid = objectReference.ObjectId
      m_objref = New Rhino.DocObjects.ObjRef(objectReference.Document, objectReference.ObjectId)
    End Sub

    ''' <summary>
    ''' A new ObjRef is returned on each call, so the caller owns it; with only an id the ObjRef has
    ''' no document, and with neither the result is Nothing.
    ''' </summary>
    Private Function GetObjRef() As Rhino.DocObjects.ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      If m_objref IsNot Nothing Then
        Return New Rhino.DocObjects.ObjRef(m_objref)
      ElseIf ReferenceID <> Guid.Empty Then
        Return New Rhino.DocObjects.ObjRef(Nothing, ReferenceID)
      End If
      Return Nothing
    End Function

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateHatch()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateHatch()
    End Function

    Public Function DuplicateHatch() As GH_Hatch
      Return New GH_Hatch(Me)
    End Function
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        If m_value Is Nothing Then Return False
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatHatchValidity(m_value, "Hatch")
      End Get
    End Property

#Disable Warning BC42301
    ''' <summary>
    ''' Bounds come from the first outer boundary curve only; a hatch with no outer curves yields an
    ''' empty box.
    ''' </summary>
    Public Overrides ReadOnly Property Boundingbox As Rhino.Geometry.BoundingBox
      Get
        If m_value Is Nothing Then Return Rhino.Geometry.BoundingBox.Empty
        Return If(Value.Get3dCurves(True).FirstOrDefault()?.GetBoundingBox(True), Rhino.Geometry.BoundingBox.Empty)
      End Get
    End Property
    Public Overrides Function GetBoundingBox(xform As Rhino.Geometry.Transform) As Rhino.Geometry.BoundingBox
      If m_value Is Nothing Then Return Rhino.Geometry.BoundingBox.Empty
      Return If(Value.Get3dCurves(True).FirstOrDefault()?.GetBoundingBox(xform), Rhino.Geometry.BoundingBox.Empty)
    End Function
#Enable Warning BC42301
    ''' <summary>
    ''' Assigning geometry directly detaches it from any document object: clearing ReferenceID also
    ''' disposes an ObjRef that points elsewhere.
    ''' </summary>
    Public Overloads Overrides Property Value As Hatch
      Get
        Return m_value
      End Get
      Set
        m_value = value
        ReferenceID = Guid.Empty
      End Set
    End Property
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Rhino hatch"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Hatch"
      End Get
    End Property

    Public Property Pattern As ModelHatchPattern
      Get
        Return m_pattern
      End Get
      Set(value As ModelHatchPattern)
        m_pattern = value
      End Set
    End Property

    Private m_background_color As Color
    Public Property BackgroundColor() As Color
      Get
        Return m_background_color
      End Get
      Set(value As Color)
        m_background_color = value
      End Set
    End Property

    Public Property BoundaryVisible() As Boolean
      Get
        Return m_boundary_visible
      End Get
      Set(value As Boolean)
        m_boundary_visible = value
      End Set
    End Property

    ''' <summary>
    ''' Outer curves followed by inner ones, built once and kept until ClearCaches resets them for
    ''' referenced geometry; stays Nothing while there is no value.
    ''' </summary>
    Private ReadOnly Property Boundaries As Curve()
      Get
        If Value IsNot Nothing AndAlso m_boundaries Is Nothing Then
          m_boundaries = Value.Get3dCurves(True).Concat(Value.Get3dCurves(False)).ToArray()
        End If
        Return m_boundaries
      End Get
    End Property

    ''' <summary>
    ''' NaN marks that no lines were built yet; since NaN &lt;&gt; NaN is true, a NaN scale (no
    ''' document or no pattern) also forces a rebuild on every access to Lines.
    ''' </summary>
    Private m_model_space_scale As Double = Double.NaN
    ''' <summary>
    ''' Rebuilt when missing or when the document's model-space hatch scale differs from the one
    ''' used last time, e.g. a change from 1.0 to 2.0 regenerates the lines.
    ''' </summary>
    Friend ReadOnly Property Lines As Line()
      Get
        Dim scale As Double = ModelSpaceHatchScale(Nothing)
        If Value IsNot Nothing AndAlso (m_lines Is Nothing OrElse m_model_space_scale <> scale) Then
          m_model_space_scale = scale
          m_lines = CreateLines(Nothing)
        End If
        Return m_lines
      End Get
    End Property

    Private m_brep As Brep
    ''' <summary>
    ''' Planar brep built once from all boundaries at the active document's absolute tolerance,
    ''' keeping only the first result; it backs the shaded background fill in the preview.
    ''' </summary>
    Friend ReadOnly Property Brep As Brep
      Get
        If Value IsNot Nothing AndAlso Boundaries IsNot Nothing AndAlso m_brep Is Nothing Then
          m_brep = Rhino.Geometry.Brep.CreatePlanarBreps(Boundaries, Instances.ActiveRhinoDoc.ModelAbsoluteTolerance).FirstOrDefault()
        End If
        Return m_brep
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatHatch(Me)
    End Function

    Private m_ref_guid As Guid = Guid.Empty
    ''' <summary>
    ''' Setting an id that differs from the ObjRef's object disposes and drops the ObjRef, so the
    ''' parameterless LoadGeometry then falls back to the base loader.
    ''' </summary>
    Public Overrides Property ReferenceID As Guid
      Get
        Return m_ref_guid
      End Get
      Set
        m_ref_guid = Value
        If m_objref IsNot Nothing AndAlso m_objref.ObjectId <> m_ref_guid Then
          m_objref.Dispose()
          m_objref = Nothing
        End If
      End Set
    End Property
    ''' <summary>
    ''' Only referenced geometry loses its pattern, display settings and caches, because loading
    ''' reads them back from the document; local hatches keep them. Nothing resets the colour to
    ''' Color.Empty and the flag to False.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()
      If Not IsReferencedGeometry Then Return
      ' Clear all referenced data.
      m_pattern = Nothing
      m_background_color = Nothing
      m_boundary_visible = Nothing
      m_boundaries = Nothing
      m_lines = Nothing
      m_brep = Nothing
    End Sub
    ''' <summary>
    ''' Loaded means a hatch plus a pattern, and a referenced pattern must be loaded itself; a hatch
    ''' without a pattern counts as not loaded.
    ''' </summary>
    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        Return m_value IsNot Nothing AndAlso (m_pattern IsNot Nothing AndAlso (Not DirectCast(m_pattern, IGH_ReferencedData).IsReferencedData OrElse DirectCast(m_pattern, IGH_ReferencedData).IsReferencedDataLoaded))
      End Get
    End Property
    ''' <summary>
    ''' The stored ObjRef is preferred whenever it still knows its document.
    ''' </summary>
    Public Overrides Function LoadGeometry() As Boolean
      If m_objref?.Document IsNot Nothing Then
        Return LoadGeometry(m_objref)
      End If
      Return MyBase.LoadGeometry()
    End Function
    ''' <summary>
    ''' Returns IsGeometryLoaded rather than the load result, so a hatch found in the document whose
    ''' pattern cannot be resolved still reports False.
    ''' </summary>
    Public Overrides Function LoadGeometry(doc As Rhino.RhinoDoc) As Boolean
      If IsReferencedGeometry Then
        LoadGeometry(New Rhino.DocObjects.ObjRef(doc, ReferenceID))
      End If
      Return IsGeometryLoaded
    End Function
    ''' <summary>
    ''' Takes ownership of objRef, disposing the previous ObjRef unless it is the same instance.
    ''' Caches are cleared first so boundaries, lines or brep of older geometry are not reused. The
    ''' document hatch is duplicated, its pattern is looked up by index in the same document, and
    ''' fill colour and boundary visibility come from the object's attributes.
    ''' </summary>
    Private Function LoadGeometry(objRef As Rhino.DocObjects.ObjRef) As Boolean
      ClearCaches()
      If Not ReferenceEquals(objRef, m_objref) Then
        m_objref?.Dispose()
        m_objref = objRef
      End If
      Dim obj = objRef.Object()
      m_value = DirectCast(TryCast(obj?.Geometry, Hatch)?.Duplicate(), Hatch)
      If m_value IsNot Nothing Then
        m_pattern = ModelHatchPattern.FromIndex(objRef.Document, m_value.PatternIndex)
        m_background_color = objRef.Object().Attributes.HatchBackgroundFillColor
        m_boundary_visible = objRef.Object().Attributes.HatchBoundaryVisible
      End If
      Return m_value IsNot Nothing
    End Function

    ''' <summary>
    ''' Changes this instance in place and returns it. A non-similarity transform, such as a
    ''' non-uniform scale, needs the hatch made deformable first. Clearing ReferenceID detaches the
    ''' result from the document object.
    ''' </summary>
    Public Overrides Function Transform(xform As Rhino.Geometry.Transform) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      If xform.SimilarityType = Rhino.Geometry.TransformSimilarityType.NotSimilarity Then m_value.MakeDeformable()
      m_value.Transform(xform)
      ReferenceID = Nothing
      Return Me
    End Function
    ''' <summary>
    ''' The hatch is moved rigidly instead of morphed point by point: a world-XY plane at the
    ''' bounding box centre is morphed, and the hatch follows the plane-to-plane transform. A box
    ''' from (0,0,0) to (4,2,0) gives origin (2,1,0); if the morph fails both planes match and the
    ''' transform is identity.
    ''' </summary>
    Public Overrides Function Morph(xmorph As Rhino.Geometry.SpaceMorph) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      Dim bbox As BoundingBox = m_value.GetBoundingBox(True)
      Dim pl As Plane = Plane.WorldXY
      pl.Origin = bbox.Center
      Dim mpl As Plane = pl
      If Not xmorph.Morph(mpl) Then mpl = pl
      Return Transform(Rhino.Geometry.Transform.PlaneToPlane(pl, mpl))
    End Function
#End Region

#Region "Casting"
    Public Overrides Function CastFrom(source As Object) As Boolean
      Return GH_Convert.ToGHHatch(source, GH_Conversion.Both, Me)
    End Function

    ''' <summary>
    ''' Targets are tried in order: the raw hatch (as a copy), its plane, the plane origin as a
    ''' point, the plane Z axis as a vector, then a rectangle; each fails when there is no value.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_hatch) Then
        If m_value Is Nothing Then Return False
        target = DirectCast(DirectCast(DuplicateValue(m_value), Object), T)
        Return True
      End If
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_plane) Then
        If m_value Is Nothing Then Return False
        target = DirectCast(CObj(New GH_Plane(m_value.Plane)), T)
        Return True
      End If
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_point) Then
        If m_value Is Nothing Then Return False
        target = DirectCast(CObj(New GH_Point(m_value.Plane.Origin)), T)
        Return True
      End If
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_vector) Then
        If m_value Is Nothing Then Return False
        target = DirectCast(CObj(New GH_Vector(m_value.Plane.ZAxis)), T)
        Return True
      End If
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_rectangle) Then
        If m_value Is Nothing Then Return False
        ' Bounds come from a change-of-basis transform between world XY and the hatch plane, and
        ' their X and Y ranges become the rectangle's intervals along the plane axes.
        Dim bounds = Me.GetBoundingBox(Rhino.Geometry.Transform.ChangeBasis(Plane.WorldXY, m_value.Plane))
        Dim rectangle = New Rectangle3d(m_value.Plane, New Interval(bounds.Min.X, bounds.Max.X), New Interval(bounds.Min.Y, bounds.Max.Y))
        target = DirectCast(CObj(New GH_Rectangle(rectangle)), T)
        Return True
      End If
      Return False
    End Function
#End Region

#Region "Object Access"
    ''' <summary>
    ''' Scripts get a copy, so editing it cannot change the hatch held here.
    ''' </summary>
    Public Overrides Function ScriptVariable() As Object
      Return If(m_value Is Nothing, Nothing, DuplicateValue(m_value))
    End Function
#End Region

#Region "Serialization and Deserialization"

    ''' <summary>
    ''' The hatch bytes are written only when conversion to a byte array succeeds; the reference id
    ''' and pattern are always written.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetGuid("RefID", m_ref_guid)
      If m_value IsNot Nothing Then
        Dim _bytes = GH_Convert.CommonObjectToByteArray(m_value)
        If _bytes IsNot Nothing Then writer.SetByteArray("ON_Data", _bytes)
      End If
      ModelData.Write(writer, "Pattern", m_pattern)
      Return True
    End Function
    ''' <summary>
    ''' Every field is reset first so nothing survives from the previous state when the archive
    ''' lacks hatch data. m_value is assigned directly, not through Value, because the Value setter
    ''' would wipe the reference id just read.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ClearCaches()
      ReferenceID = Guid.Empty
      Value = Nothing
      Pattern = Nothing
      ReferenceID = reader.GetGuid("RefID")
      If reader.ItemExists("ON_Data") Then
        Dim _bytes = reader.GetByteArray("ON_Data")
        m_value = GH_Convert.ByteArrayToCommonObject(Of Hatch)(_bytes)
      End If
      ModelData.Read(reader, "Pattern", m_pattern)
      Return True
    End Function

#End Region

#Region "IGH_PreviewData"
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Me.Boundingbox
      End Get
    End Property
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      ' Empty on purpose.
    End Sub

    ''' <summary>
    ''' Pen thickness is zero when the boundary is hidden, otherwise scaled by the display DPI. The
    ''' background is shaded only for a non-empty colour and a pattern with lines; transparency is 1
    ''' - A/255, so A=255 gives 0 and A=0 gives 1.
    ''' </summary>
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If m_value Is Nothing Then
        Return
      End If
      Dim pen = New Rhino.Display.DisplayPen() With {.Color = args.Color, .Thickness = If(m_boundary_visible, args.Thickness * args.Pipeline.DpiScale, 0)}
      Dim gradient = m_value.GetGradientFill()
      Dim color = System.Drawing.Color.Empty
      If Not m_background_color.IsEmpty Then
        ' Without a pattern the nullable comparison is Nothing, which If treats as false, so no
        ' background is drawn.
        If m_pattern?.Lines.Count > 0 Then
          Using wall_color = New Rhino.Display.DisplayMaterial(m_background_color, 1 - m_background_color.A / 255)
            If Brep IsNot Nothing Then args.Pipeline.DrawBrepShaded(Me.Brep, wall_color)
          End Using
        End If
      End If
      ' Only linear and radial gradients take this branch. Each colour stop moves 25% toward the
      ' preview colour when the preview thickness exceeds 1, and stays unchanged otherwise.
      If gradient IsNot Nothing AndAlso (gradient.GradientType = Rhino.Display.GradientType.Linear OrElse gradient.GradientType = Rhino.Display.GradientType.Radial) Then
        Dim stops = gradient.GetColorStops()
        For i = 0 To stops.Length - 1
          stops(i).Color = Tint(stops(i).Color, args.Color, If(args.Thickness > 1, 0.25, 0))
        Next
        Dim start = gradient.StartPoint
        Dim [end] = gradient.EndPoint
        Dim repeat = CSng(gradient.Repeat)
        Dim isLinear = gradient.GradientType = Rhino.Display.GradientType.Linear
        ' A missing pattern does not equal Lines, so it takes the gradient-hatch path.
        If Not Rhino.DocObjects.HatchPatternFillType.Lines.Equals(m_pattern?.FillType) Then
          'When FillType = gradient, the lines should not be drawn "striped".
          args.Pipeline.DrawGradientHatch(m_value, stops, start, [end], isLinear, repeat, pen, color)
          Return
        End If
        If m_boundary_visible AndAlso Me.Boundaries IsNot Nothing Then
          For Each b In Me.Boundaries
            args.Pipeline.DrawCurve(b, args.Color, args.Thickness)
          Next
        End If
        args.Pipeline.DrawGradientLines(ViewportWires(args.Pipeline, args.Viewport), CSng(args.Thickness), stops, start, [end], isLinear, repeat)
      Else
        ' Without a usable gradient, visible boundary curves are drawn explicitly, then the whole
        ' hatch or, for Lines patterns, the individual pattern lines.
        If m_boundary_visible AndAlso Me.Boundaries IsNot Nothing Then
          For Each b In Me.Boundaries
            args.Pipeline.DrawCurve(b, args.Color, args.Thickness)
          Next
        End If
        If Not Rhino.DocObjects.HatchPatternFillType.Lines.Equals(m_pattern?.FillType) Then
          args.Pipeline.DrawHatch(m_value, args.Color, pen, color)
        Else
          args.Pipeline.DrawLines(ViewportWires(args.Pipeline, args.Viewport), args.Color, args.Thickness)
        End If
      End If
    End Sub
    ''' <summary>
    ''' Linear blend per channel: factor 0 returns the source, 1 the tint. Source R=200, tint R=0,
    ''' factor 0.25 gives (0-200)*0.25+200 = 150.
    ''' </summary>
    Private Shared Function Tint(source As Color, tintColor As Color, factor As Double) As Color
      Dim centerR = Convert.ToInt32((CInt(tintColor.R) - source.R) * factor + source.R)
      Dim centerB = Convert.ToInt32((CInt(tintColor.B) - source.B) * factor + source.B)
      Dim centerG = Convert.ToInt32((CInt(tintColor.G) - source.G) * factor + source.G)
      Dim centerA = Convert.ToInt32((CInt(tintColor.A) - source.A) * factor + source.A)
      Return System.Drawing.Color.FromArgb(centerA, centerR, centerG, centerB)
    End Function

    ''' <summary>
    ''' NaN without an active document or pattern. The scale is 1 unless model-space hatch scaling
    ''' is on and the viewport is not a page's main view; then it is the document scale. In a
    ''' detail, the model length per page unit overrides it when it can be read, e.g. 1 page unit
    ''' showing 50 model units gives 50. A Nothing viewport counts as a standard modeling viewport.
    ''' </summary>
    Private Function ModelSpaceHatchScale(viewport As Rhino.Display.RhinoViewport) As Double
      Dim doc As Rhino.RhinoDoc = Instances.ActiveRhinoDoc
      If doc Is Nothing OrElse Me.m_pattern Is Nothing Then Return Double.NaN
      Dim viewportType As Rhino.Display.ViewportType = If(viewport?.ViewportType, Rhino.Display.ViewportType.StandardModelingViewport)
      Dim hatchScale = 1.0
      If doc.ModelSpaceHatchScalingEnabled AndAlso viewportType <> Rhino.Display.ViewportType.PageViewMainViewport Then
        hatchScale = doc.ModelSpaceHatchScale
        If viewportType = Rhino.Display.ViewportType.DetailViewport Then
          Dim detail As Rhino.DocObjects.DetailViewObject = TryCast(viewport.ParentView?.Document.Objects.FindId(viewport.Id), Rhino.DocObjects.DetailViewObject)
          Dim modelLengthPerPageLength = Double.NaN
          If (detail?.TryGetModelLength(1.0, modelLengthPerPageLength)).GetValueOrDefault Then
            hatchScale = modelLengthPerPageLength
          End If
        End If
      End If
      Return hatchScale
    End Function

    ''' <summary>
    ''' The model pattern becomes a Rhino HatchPattern only for this call and is disposed
    ''' afterwards. The same call overwrites m_boundaries and m_brep through its ByRef arguments;
    ''' without a pattern the result is an empty array.
    ''' </summary>
    Private Function CreateLines(viewport As Rhino.Display.RhinoViewport) As Line()
      Dim lines As Line() = Array.Empty(Of Line)()
      Using pattern = Me.m_pattern?.ToHatchPattern(Nothing)
        If pattern IsNot Nothing Then
          Me.m_value.CreateDisplayGeometry(pattern, ModelSpaceHatchScale(viewport), m_boundaries, lines, m_brep)
        End If
      End Using
      Return lines
    End Function

    ''' <summary>
    ''' An invalid hatch is baked only if the user agrees. Geometry and attributes are prepared by
    ''' PushGeometry in a bake context, and success means the document returned a non-empty id.
    ''' </summary>
    Public Overloads Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If m_value Is Nothing Then Return False
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant) Then Return False
      Dim context = PushContentContext.Bake.Content(doc, att)
      Dim geo As GeometryBase = Nothing
      If Not DirectCast(Me, IGH_PushAwareContentGeometry).PushGeometry(context, geo) Then Return False
      obj_guid = doc.Objects.Add(geo, att)
      Return obj_guid <> Guid.Empty
    End Function
    Private Overloads Function PushGeometry(context As PushContentContext, ByRef geometry As GeometryBase) As Boolean Implements IGH_PushAwareContentGeometry.PushGeometry
      ' The pattern is resolved in the target first, and with no resolved pattern nothing is
      ' pushed. The copy takes the resolved pattern's index, since an index from the source
      ' document need not match the target.
      Dim hatchPattern = ModelHatchPattern.PushReference(context, Me.m_pattern)
      If hatchPattern Is Nothing Then Return False
      context.Attributes.HatchBackgroundFillColor = Me.m_background_color
      context.Attributes.HatchBoundaryVisible = Me.m_boundary_visible
      Dim geo = DuplicateValue(Me.m_value)
      geo.PatternIndex = hatchPattern.Index
      geometry = geo
      Return True
    End Function
#End Region

  End Class
End Namespace
