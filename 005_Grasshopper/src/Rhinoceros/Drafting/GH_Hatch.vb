' Wraps a Rhino hatch as Grasshopper geometry. The hatch is either a private copy or a reference
' to a document object by id, and it carries a hatch pattern, a background color and a
' boundary-visibility flag. Boundary curves, pattern lines and a planar background brep are built
' lazily and cached. Transform, Morph and ClearCaches discard those caches so they are rebuilt
' from the current hatch. Assigning Value or transforming clears the reference id, which turns the
' item into local geometry. Read restores the data and then calls LoadGeometry for references, and
' baking pushes the pattern into the target document before adding a re-indexed duplicate.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports Rhino.Display

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Drafting
  Public Class GH_Hatch
    Inherits GH_GeometricGoo(Of Rhino.Geometry.Hatch)
    Implements IGH_BakeAwareData, IGH_PushAwareContentGeometry, IGH_PreviewData, IGH_GeometricGooWithObjRef

    ''' <summary>
    ''' Guid.Empty marks a local hatch; any other value names the document object this hatch was
    ''' taken from.
    ''' </summary>
    Private m_ref_guid As Guid = Guid.Empty
    ''' <summary>
    ''' Set only by the ObjRef constructor for objects in headless documents. The ReferenceID setter
    ''' disposes it once the id no longer matches.
    ''' </summary>
    Private m_objref As Rhino.DocObjects.ObjRef
    Private m_pattern As GH_ModelHatchPattern
    Private m_background_color As Color
    Private m_boundary_visible As Boolean

#Region " CONSTRUCTORS "

    ''' <summary>
    ''' Every copy handed out passes through here: the copy constructor, CastTo, ScriptVariable and
    ''' baking. Each of those copies therefore keeps the gradient fill.
    ''' </summary>
    Private Shared Function DuplicateValue(ByVal hatch As Rhino.Geometry.Hatch) As Rhino.Geometry.Hatch

      ' Gradient fill is lost when CommonObjectDuplicate is used

      Dim gradient = hatch.GetGradientFill()
      Dim copy = CType(hatch.Duplicate(), Rhino.Geometry.Hatch)
      copy.SetGradientFill(gradient)

      Return copy
    End Function

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The pattern is looked up only for document-controlled hatches with a non-negative index.
    ''' Otherwise, or when no active document exists, it stays Nothing, which leaves
    ''' IsGeometryLoaded false and Lines empty.
    ''' </summary>
    Public Sub New(ByVal hatch As Rhino.Geometry.Hatch)
      MyBase.New(hatch)
      If hatch IsNot Nothing AndAlso hatch.IsDocumentControlled AndAlso
        hatch.PatternIndex >= 0 Then
        Me.m_pattern = CType(Instances.ActiveRhinoDoc?.HatchPatterns(hatch.PatternIndex), GH_ModelHatchPattern)
      End If
    End Sub

    ''' <summary>
    ''' Takes the pattern as given, with no document lookup, so the index stored in the hatch need
    ''' not match it.
    ''' </summary>
    Public Sub New(hatch As Rhino.Geometry.Hatch, pattern As GH_ModelHatchPattern)
      MyBase.New(hatch)
      Me.m_pattern = pattern
    End Sub

    Public Sub New(ByVal ref_guid As Guid)
      Me.m_ref_guid = ref_guid
    End Sub

    ''' <summary>
    ''' The pattern object is shared, but the hatch is duplicated. The ObjRef and the display caches
    ''' are not copied, so a copy of a headless reference resolves by id alone and rebuilds its
    ''' caches on demand.
    ''' </summary>
    Public Sub New(ByVal other As GH_Hatch)
      Me.m_value = other.m_value
      Me.m_pattern = other.m_pattern
      Me.m_background_color = other.m_background_color
      Me.m_boundary_visible = other.m_boundary_visible
      If Me.m_value IsNot Nothing Then
        Me.m_value = DuplicateValue(Me.m_value)
      End If
      Me.m_ref_guid = other.m_ref_guid
    End Sub

    ''' <summary>
    ''' Only objects in headless documents get a private ObjRef, which GetObjRef and LoadGeometry
    ''' use before falling back to the id.
    ''' </summary>
    Friend Sub New(objectReference As Rhino.DocObjects.ObjRef)
      Me.m_ref_guid = objectReference.ObjectId

      Dim rhObj = objectReference.Object()
      If rhObj IsNot Nothing AndAlso rhObj.Document.IsHeadless Then
        Me.m_objref = New Rhino.DocObjects.ObjRef(rhObj)
      End If
    End Sub

    ''' <summary>
    ''' Returns a fresh ObjRef on each call so the caller owns and may dispose it. Without a stored
    ''' ObjRef, it builds one from the id with no document attached.
    ''' </summary>
    Private Function GetObjRef() As Rhino.DocObjects.ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      If Me.m_objref IsNot Nothing Then
        Return New Rhino.DocObjects.ObjRef(Me.m_objref)
      ElseIf Me.ReferenceID <> Guid.Empty Then
        Return New Rhino.DocObjects.ObjRef(CType(Nothing, Rhino.RhinoDoc), ReferenceID)
      Else
        Return Nothing
      End If
    End Function

#End Region


#Region " DUPLICATION "

    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateHatch()
    End Function

    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return Me.DuplicateHatch()
    End Function

    Public Function DuplicateHatch() As GH_Hatch
      Return New GH_Hatch(Me)
    End Function

#End Region


#Region " PROPERTIES "

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        If Me.m_value Is Nothing Then Return False
        Return Me.m_value.IsValid
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatHatchValidity(Me.m_value, "Hatch")
      End Get
    End Property

    ''' <summary>
    ''' Helper function to support casting to plane.
    ''' </summary>
    ''' <param name="hatch">The hatch.</param>
    ''' <param name="plane">The resulting plane.</param>
    ''' <returns>True on success, false otherwise.</returns>
    Friend Shared Function TryGetPlane(ByVal hatch As Rhino.Geometry.Hatch, <Out> ByRef plane As Rhino.Geometry.Plane) As Boolean

      ' Might have more than one plane in pattern, but only get the first plane.
      Dim curve = hatch.Get3dCurves(True).FirstOrDefault()
      ' Only the first outer boundary curve decides the plane; an empty boundary list gives False.
      If curve IsNot Nothing Then
        Return curve.TryGetPlane(plane)
      Else
        Return False
      End If
    End Function

    Public Overrides ReadOnly Property Boundingbox As Rhino.Geometry.BoundingBox
      Get
        ' Measured on the first outer boundary alone, since inner loops lie inside it. Empty is
        ' returned when there is no value or no curve.
        If Me.m_value Is Nothing Then Return Rhino.Geometry.BoundingBox.Empty Else Return If(Me.Value.Get3dCurves(True).FirstOrDefault()?.GetBoundingBox(True), Rhino.Geometry.BoundingBox.Empty)
      End Get
    End Property

    Public Overrides Function GetBoundingBox(ByVal xform As Rhino.Geometry.Transform) As Rhino.Geometry.BoundingBox
      If Me.m_value Is Nothing Then Return Rhino.Geometry.BoundingBox.Empty Else Return If(Me.Value.Get3dCurves(True).FirstOrDefault()?.GetBoundingBox(xform), Rhino.Geometry.BoundingBox.Empty)
    End Function

    ''' <summary>
    ''' Replacing the hatch drops the reference id, which through the ReferenceID setter also
    ''' disposes a mismatched ObjRef. The display caches are left as they were.
    ''' </summary>
    Public Overrides Property Value As Rhino.Geometry.Hatch
      Get
        Return Me.m_value
      End Get
      Set
        Me.m_value = Value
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

    Public Property Pattern As GH_ModelHatchPattern
      Get
        Return Me.m_pattern
      End Get
      Set
        Me.m_pattern = Value
      End Set
    End Property

    ''' <summary>
    ''' Drawing opacity of background color. Corresponds to the ALPHA value of the ARGB color.
    ''' </summary>
    Public Property BackgroundColor As Color
      Get
        Return Me.m_background_color
      End Get
      Set
        Me.m_background_color = Value
      End Set
    End Property

    ''' <summary>
    ''' Drawing visibility of the hatch boundary. Hides/shows all boundary curves.
    ''' </summary>
    Public Property BoundaryVisible As Boolean
      Get
        Return Me.m_boundary_visible
      End Get
      Set
        Me.m_boundary_visible = Value
      End Set
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatHatch(Me)
    End Function

#End Region


#Region " GH_GEOMETRY IMPLEMENTATION "

    Public Overrides Property ReferenceID As Guid
      Get
        Return Me.m_ref_guid
      End Get
      Set
        Me.m_ref_guid = Value
        ' Setting the same id keeps the ObjRef; any different id, including Guid.Empty, disposes
        ' it.
        If Me.m_objref IsNot Nothing AndAlso Me.m_objref.ObjectId <> Me.m_ref_guid Then
          Me.m_objref.Dispose()
          Me.m_objref = Nothing
        End If
      End Set
    End Property

    ''' <summary>
    ''' Only referenced geometry loses its pattern and display caches here. A local hatch keeps
    ''' them, because they still match its own value.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()
      If IsReferencedGeometry Then
        Me.m_pattern = Nothing
        Me.m_boundaries = Nothing
        Me.m_lines = Nothing
        Me.m_brep = Nothing
      End If
    End Sub

    ''' <summary>
    ''' Counts as loaded only when both the hatch and a pattern whose referenced data is loaded are
    ''' present.
    ''' </summary>
    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        If Me.m_value Is Nothing Then Return False
        Return Me.m_pattern IsNot Nothing AndAlso DirectCast(Me.m_pattern, IGH_ReferencedData).IsReferencedDataLoaded
      End Get
    End Property

    Private ReadOnly Property Boundaries As Rhino.Geometry.Curve()
      Get
        If Me.m_value IsNot Nothing AndAlso Me.m_boundaries Is Nothing Then
          ' Outer curves come first, then inner ones. The array stays cached until a transform,
          ' morph or cache clear resets it, and Lines may overwrite it.
          Me.m_boundaries = Me.m_value.Get3dCurves(True).Concat(Me.m_value.Get3dCurves(False)).ToArray()
        End If
        Return Me.m_boundaries
      End Get
    End Property
    Private m_boundaries As Rhino.Geometry.Curve()

    Private ReadOnly Property Lines As Rhino.Geometry.Line()
      Get
        If Me.m_value IsNot Nothing AndAlso Me.m_lines Is Nothing Then
          ' Without a pattern, an empty array is cached so the lookup is not retried on every
          ' redraw.
          Dim hatchPattern = Me.m_pattern?.ToHatchPattern(Nothing)
          If hatchPattern Is Nothing Then
            Me.m_lines = Array.Empty(Of Rhino.Geometry.Line)()
          Else
            Using hatchPattern
              ' CreateDisplayGeometry fills all three caches through its output parameters at
              ' once, replacing any boundaries computed earlier. The temporary pattern is disposed
              ' afterwards.
              Me.m_value.CreateDisplayGeometry(hatchPattern, Me.m_value.PatternScale,
                Me.m_boundaries, Me.m_lines, Me.m_brep)
            End Using
          End If
        End If
        Return Me.m_lines
      End Get
    End Property
    Private m_lines As Rhino.Geometry.Line()

    Private ReadOnly Property Brep As Rhino.Geometry.Brep
      Get
        If Value IsNot Nothing AndAlso Boundaries IsNot Nothing AndAlso m_brep Is Nothing Then
          ' Uses the active document's absolute tolerance and keeps only the first planar brep. A
          ' failed creation leaves Nothing, which is then recomputed on the next access.
          m_brep = Rhino.Geometry.Brep.CreatePlanarBreps(Boundaries, Instances.ActiveRhinoDoc.ModelAbsoluteTolerance)?.FirstOrDefault()
        End If
        Return Me.m_brep
      End Get
    End Property
    Private m_brep As Rhino.Geometry.Brep

    Public Overrides Function LoadGeometry(doc As Rhino.RhinoDoc) As Boolean
      ' A reference is reloaded from scratch. The stored ObjRef's object is preferred, and the
      ' document is searched by id only when that yields Nothing.
      If IsReferencedGeometry OrElse m_objref IsNot Nothing Then
        ClearCaches()

        Dim obj = If(m_objref?.Object(), doc.Objects.FindId(ReferenceID))

        If TypeOf obj IsNot Rhino.DocObjects.HatchObject Then
          Return False
        End If

        Dim hatch = CType(obj.Geometry, Rhino.Geometry.Hatch)

        If hatch Is Nothing Then
          Return False
        End If

        m_value = hatch
        ' The pattern comes from the object's own document, so the index matches the loaded hatch.
        m_pattern = CType(obj.Document.HatchPatterns(m_value.PatternIndex), GH_ModelHatchPattern)
        Return True
      Else
        ' Local geometry needs no loading and just reports its current state.
        Return IsGeometryLoaded
      End If
    End Function

    Public Overrides Function Transform(xform As Rhino.Geometry.Transform) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing

      Dim similarity = xform.SimilarityType
      ' A uniform scale of 2 is a similarity and transforms directly. A scale of (2, 1, 1) is not,
      ' so the hatch is first made deformable.
      If similarity = Rhino.Geometry.TransformSimilarityType.NotSimilarity Then

        'Hatch can not be skewed but can be deformed by non-uniform and projective transforms.
        m_value.MakeDeformable()
      End If

      ' Works in place and returns this same instance, so callers wanting the original must
      ' duplicate first. Caches and the reference id are dropped because the geometry no longer
      ' matches either.
      m_value.Transform(xform)
      Me.m_boundaries = Nothing
      Me.m_lines = Nothing
      Me.m_brep = Nothing
      ReferenceID = Guid.Empty
      Return Me
    End Function

    Public Overrides Function Morph(xmorph As Rhino.Geometry.SpaceMorph) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing

      ' A morph can bend the hatch arbitrarily, so it is always made deformable first.
      m_value.MakeDeformable()
      xmorph.Morph(m_value)
      Me.m_boundaries = Nothing
      Me.m_lines = Nothing
      Me.m_brep = Nothing
      ReferenceID = Guid.Empty
      Return Me

    End Function

#End Region


#Region " CASTING "

    Public Overrides Function CastFrom(source As Object) As Boolean
      Return GH_Convert.ToGHHatch(source, GH_Conversion.Both, Me)
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      ' Hands out a gradient-preserving duplicate, so the caller cannot alter this item's hatch.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_hatch) Then

        If m_value Is Nothing Then Return False
        Dim dummy = DuplicateValue(m_value)

        target = CType(CType(dummy, Object), T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_plane) Then
        If m_value Is Nothing Then Return False
        ' The plane stays Unset if extraction fails, and the cast then reports False.
        Dim plane = Rhino.Geometry.Plane.Unset
        If TryGetPlane(m_value, plane) Then
          Dim dummy = New GH_Plane(plane)
          target = CType(CType(dummy, Object), T)
          Return True
        Else
          Return False
        End If
      End If

      Return False
    End Function

    Public Overrides Function ScriptVariable() As Object
      If (m_value Is Nothing) Then
        Return Nothing
      End If
      Return DuplicateValue(m_value)
    End Function

#End Region


#Region " SERIALISATION "

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' The id is always written. The geometry bytes are written only when serialization produced
      ' them, so a pure reference stores just its id and pattern.
      writer.SetGuid("RefID", Me.m_ref_guid)

      If m_value IsNot Nothing Then
        Dim geometry_bytes As Byte() = GH_Convert.CommonObjectToByteArray(Me.m_value)
        If geometry_bytes IsNot Nothing Then writer.SetByteArray("ON_Data", geometry_bytes)
      End If

      GH_ModelData.Write(Of GH_ModelHatchPattern)(writer, "Pattern", m_pattern)

      Return True
    End Function

    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ClearCaches()

      ' Everything is reset first so keys missing from the archive cannot leave stale state
      ' behind.
      ReferenceID = Guid.Empty
      Value = Nothing
      Pattern = Nothing

      ReferenceID = reader.GetGuid("RefID")

      If reader.ItemExists("ON_Data") Then
        Dim b() As Byte = reader.GetByteArray("ON_Data")
        ' Assigned to the field rather than Value so the id just read is not cleared.
        m_value = GH_Convert.ByteArrayToCommonObject(Of Rhino.Geometry.Hatch)(b)
      End If

      GH_ModelData.Read(Of GH_ModelHatchPattern)(reader, "Pattern", m_pattern)

      ' Only references are resolved against a document after reading.
      If ReferenceID <> Guid.Empty Then LoadGeometry()

      Return True
    End Function

#End Region


#Region " PREVIEW "

    Public ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Boundingbox
      End Get
    End Property

    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      'No meshes to draw
    End Sub

    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If Me.m_value Is Nothing Then Return

      ' A thickness of 0 hides the outline drawn by the pipeline when boundaries are switched off.
      Dim hatchPen As DisplayPen = New DisplayPen() With {
        .Color = args.Color,
        .Thickness = If(Me.m_boundary_visible, args.Thickness, 0)
      }

      Dim gradient As ColorGradient = Me.m_value.GetGradientFill()
      Dim backColor As Color = Color.Empty
      If gradient IsNot Nothing AndAlso (gradient.GradientType = GradientType.Linear OrElse gradient.GradientType = GradientType.Radial) Then
        'Set ColorStop array
        Dim stops() As ColorStop = gradient.GetColorStops()
        For i As Integer = 0 To stops.Length - 1
          ' With thicker preview wires, each stop moves 25% toward the preview color. For example,
          ' red (255,0,0) tinted toward green (0,255,0) becomes (191,64,0); otherwise the factor
          ' is 0 and the stops are unchanged.
          stops(i).Color = Tint(stops(i).Color, args.Color, If(args.Thickness > 1, 0.25, 0.0))
        Next

        'Display
        Dim p0 As Rhino.Geometry.Point3d = gradient.StartPoint
        Dim p1 As Rhino.Geometry.Point3d = gradient.EndPoint
        Dim repeat As Single = CSng(gradient.Repeat)
        Dim linear As Boolean = gradient.GradientType = GradientType.Linear
        ' A missing pattern makes the nullable comparison false, so it is drawn like any non-line
        ' fill through the pipeline's gradient hatch.
        If Not (Rhino.DocObjects.HatchPatternFillType.Lines.Equals(Me.m_pattern?.FillType)) Then
          args.Pipeline.DrawGradientHatch(Me.m_value, stops, p0, p1, linear, repeat, hatchPen, backColor)
          Return
        End If

        ' Line-based gradients are drawn from the computed pattern lines, so the boundaries must
        ' be drawn separately here.
        If Me.m_boundary_visible AndAlso Me.Boundaries IsNot Nothing Then
          For Each curve As Rhino.Geometry.Curve In Boundaries
            args.Pipeline.DrawCurve(curve, args.Color, args.Thickness)
          Next
        End If
        args.Pipeline.DrawGradientLines(Me.Lines, args.Thickness, stops, p0, p1, linear, repeat)
      Else
        ' Draw background color
        If Not Me.m_background_color.IsEmpty Then
          ' Opacity maps to transparency. Alpha 255 gives 0 (opaque), and alpha 64 gives about
          ' 0.75.
          Dim backgroundMaterial As DisplayMaterial = New DisplayMaterial(Me.m_background_color, 1 - Me.m_background_color.A / 255)
          If Me.Brep IsNot Nothing Then args.Pipeline.DrawBrepShaded(Me.Brep, backgroundMaterial)
        End If

        If Me.m_boundary_visible AndAlso Me.Boundaries IsNot Nothing Then
          For Each curve As Rhino.Geometry.Curve In Me.Boundaries
            args.Pipeline.DrawCurve(curve, args.Color, args.Thickness)
          Next
        End If

        ' Non-line fills, or a missing pattern, use the native hatch drawing. Line fills draw the
        ' cached pattern lines.
        If Not (Rhino.DocObjects.HatchPatternFillType.Lines.Equals(Me.m_pattern?.FillType)) Then
          args.Pipeline.DrawHatch(Me.m_value, args.Color, hatchPen, backColor)
        Else
          args.Pipeline.DrawLines(Me.Lines, args.Color, args.Thickness)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Interpolates each channel, alpha included, linearly. A factor of 0 returns the source, and 1
    ''' returns the tint color.
    ''' </summary>
    Private Shared Function Tint(source As Color, tintColor As Color, factor As Double) As Color
      Dim r As Integer = CType((CType(tintColor.R, Integer) - source.R) * factor + source.R, Integer)
      Dim g As Integer = CType((CType(tintColor.G, Integer) - source.G) * factor + source.G, Integer)
      Dim b As Integer = CType((CType(tintColor.B, Integer) - source.B) * factor + source.B, Integer)
      Dim a As Integer = CType((CType(tintColor.A, Integer) - source.A) * factor + source.A, Integer)
      Return Color.FromArgb(a, r, g, b)
    End Function

#End Region

#Region " BAKING "

    Public Function BakeGeometry(doc As Rhino.RhinoDoc,
                                 att As Rhino.DocObjects.ObjectAttributes,
                                 ByRef obj_guid As Guid) As Boolean _
    Implements IGH_BakeAwareData.BakeGeometry

      If m_value Is Nothing Then Return False
      ' An invalid hatch is baked only after the user agrees.
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant()) Then Return False

      Dim context As PushContentContext = PushContentContext.Bake.Content(doc, att)
      Dim val As Rhino.Geometry.GeometryBase = Nothing
      If Not GetGeometryContent(context, val) Then Return False

      obj_guid = doc.Objects.Add(val, att)
      ' Success means the document returned a real id for the added object.
      Return Not obj_guid = Guid.Empty
    End Function

    Private Function GetGeometryContent(context As PushContentContext, ByRef geometry As Rhino.Geometry.GeometryBase) As Boolean Implements IGH_PushAwareContentGeometry.GetGeometryContent
      ' The pattern must resolve in the target context, because the baked hatch needs its index;
      ' without it nothing is produced.
      Dim hatchPattern As Rhino.DocObjects.HatchPattern = GH_ModelHatchPattern.PushReference(context, m_pattern)
      If hatchPattern Is Nothing Then Return False

      context.Attributes.HatchBackgroundFillColor = Me.m_background_color
      context.Attributes.HatchBoundaryVisible = Me.m_boundary_visible

      ' The duplicate is re-indexed so the stored hatch keeps its original pattern index.
      Dim hatch As Rhino.Geometry.Hatch = DuplicateValue(Me.m_value)
      hatch.PatternIndex = hatchPattern.Index
      geometry = hatch
      Return True
    End Function

#End Region

  End Class
End Namespace
