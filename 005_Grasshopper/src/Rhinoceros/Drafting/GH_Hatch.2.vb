' Wraps a Rhino Hatch as Grasshopper geometric data, along with a hatch pattern, background color
' and boundary flag that are kept beside the geometry and written onto object attributes at bake
' time. The hatch is either held directly or referenced by a document object id, in which case
' LoadGeometry pulls the hatch and its pattern from a document and ClearCaches drops the derived
' state. Boundaries, pattern lines and a planar Brep are computed lazily and cached, and assigning
' Value discards them. DrawViewportWires builds gradient or plain previews from those caches.
' Baking first pushes the pattern into the target document, then adds a duplicate hatch whose
' PatternIndex points at that pushed pattern.
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Model
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports GH_IO.Serialization

Namespace Grasshopper.Rhinoceros.Drafting
  Public Class GH_Hatch
    Inherits GH_GeometricGoo(Of Hatch)
    Implements IGH_BakeAwareData, IGH_PushAwareContentGeometry
    Implements IGH_PreviewData
    Implements IGH_GeometricGooWithObjRef

    ''' <summary>
    ''' The gradient is read from the source and set again on the copy, so every duplicate made
    ''' through this helper carries the source's gradient fill whatever Duplicate itself copies.
    ''' </summary>
    Private Shared Function DuplicateValue(value As Hatch) As Hatch
      Dim gradient = value.GetGradientFill()
      Dim dupe = CType(value.Duplicate(), Hatch)
      dupe.SetGradientFill(gradient)
      Return dupe
    End Function

#Region "constructors"
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The caller's hatch is duplicated, so later edits to it don't reach this object; the pattern
    ''' is looked up in the active document by the hatch's PatternIndex, which therefore has to be a
    ''' valid index there.
    ''' </summary>
    Public Sub New(hatch As Hatch)
      MyBase.New(DuplicateValue(hatch))
      m_pattern = New GH_ModelHatchPattern(RhinoDoc.ActiveDoc.HatchPatterns(m_value.PatternIndex))
    End Sub

    ''' <summary>
    ''' Reference-only construction: no hatch value exists until LoadGeometry resolves the id
    ''' against a document.
    ''' </summary>
    Public Sub New(ref_guid As Guid)
      MyBase.New()
      Me.m_ref_guid = ref_guid
    End Sub

    ''' <summary>
    ''' The hatch is deep-copied, but the pattern object is shared with the source; the cached
    ''' curves, lines and Brep and the stored ObjRef are not copied, so the caches rebuild lazily on
    ''' demand.
    ''' </summary>
    Public Sub New(other As GH_Hatch)
      m_value = other.m_value
      m_pattern = other.m_pattern
      m_background_color = other.m_background_color
      m_boundary_visible = other.m_boundary_visible

      If m_value IsNot Nothing Then
        m_value = DuplicateValue(m_value)
      End If

      Me.m_ref_guid = other.m_ref_guid
    End Sub

    ''' <summary>
    ''' An ObjRef is kept only when the object lives in a headless document; otherwise just the id
    ''' is stored and LoadGeometry looks it up in the document it is given.
    ''' </summary>
    Friend Sub New(objectReference As Rhino.DocObjects.ObjRef)
      m_ref_guid = objectReference.ObjectId
      Dim ro = objectReference.Object()
      If ro IsNot Nothing AndAlso ro.Document.IsHeadless Then
        m_objref = New ObjRef(ro)
      End If
    End Sub
#End Region

    ''' <summary>
    ''' Returns a fresh ObjRef wrapping the stored one, so a caller disposing it leaves the stored
    ''' ObjRef intact; failing that, builds one from the id with no document, and Nothing when there
    ''' is no id.
    ''' </summary>
    Private Function GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      If m_objref IsNot Nothing Then
        Return New ObjRef(m_objref)
      End If

      If ReferenceID <> Guid.Empty Then
        Return New ObjRef(DirectCast(Nothing, RhinoDoc), ReferenceID)
      End If

      Return Nothing
    End Function

#Region "duplication"
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateHatch()
    End Function

    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateHatch()
    End Function

    Public Overloads Function DuplicateHatch() As GH_Hatch
      Return New GH_Hatch(Me)
    End Function
#End Region

#Region "properties"
    ''' <summary>
    ''' <para>Indicates whether the data contained by this object can be considered valid
    ''' and usable by Grasshopper. </para>
    ''' <para>For Rhino Hatching, the internal Value must be non-null and valid.</para>
    ''' </summary>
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

    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        If m_value Is Nothing Then Return BoundingBox.Empty
        Return m_value.GetBoundingBox(True)
      End Get
    End Property

    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If m_value Is Nothing Then Return BoundingBox.Empty
      Return m_value.GetBoundingBox(xform)
    End Function

    Public Overrides Property Value As Hatch
      Get
        Return m_value
      End Get
      Set(value As Hatch)
        ' A new hatch invalidates all cached display geometry and detaches from the document
        ' object, but the pattern, background color and boundary flag are left as they were.
        m_value = value
        m_boundaries = Nothing
        m_lines = Nothing
        m_brep = Nothing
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
        Return m_pattern
      End Get
      Set(value As GH_ModelHatchPattern)
        m_pattern = value
      End Set
    End Property

    Public Property BackgroundColor As Color
      Get
        Return m_background_color
      End Get
      Set(value As Color)
        m_background_color = value
      End Set
    End Property

    Public Property BoundaryVisible As Boolean
      Get
        Return m_boundary_visible
      End Get
      Set(value As Boolean)
        m_boundary_visible = value
      End Set
    End Property

    Public ReadOnly Property Boundaries As Curve()
      Get
        If Value IsNot Nothing AndAlso m_boundaries Is Nothing Then
          ' Outer loops come first in the array, followed by the inner loops; the result stays
          ' cached until Value is assigned or ClearCaches runs on referenced geometry.
          m_boundaries = Value.Get3dCurves(True).Concat(Value.Get3dCurves(False)).ToArray()
        End If
        Return m_boundaries
      End Get
    End Property

    Public ReadOnly Property Lines As Line()
      Get
        ' Requires m_pattern to be set; callers such as DrawViewportWires only reach this after
        ' checking the pattern exists and is not solid.
        If Value IsNot Nothing AndAlso m_lines Is Nothing Then
          Dim hatchPattern As HatchPattern = m_pattern.ToHatchPattern(Nothing)
          If hatchPattern Is Nothing Then
            ' An empty array is cached when the pattern cannot be converted, so the conversion is
            ' not retried on every redraw.
            m_lines = New Line() {}
          Else
            Using hatchPattern
              ' CreateDisplayGeometry fills the boundary, line and Brep caches in one call,
              ' overwriting any boundaries cached earlier; the temporary HatchPattern is disposed
              ' once it has been used.
              m_value.CreateDisplayGeometry(hatchPattern, m_value.PatternScale, m_boundaries, m_lines, m_brep)
            End Using
          End If
        End If
        Return m_lines
      End Get
    End Property

    Public ReadOnly Property Brep As Brep
      Get
        If Value IsNot Nothing AndAlso Boundaries IsNot Nothing AndAlso m_brep Is Nothing Then
          ' The active document's absolute tolerance governs the planar fit; only the first Brep
          ' is kept, and a failed fit leaves the cache Nothing, so the next read tries again.
          m_brep = Brep.CreatePlanarBreps(Boundaries, Instances.ActiveRhinoDoc.ModelAbsoluteTolerance)?.FirstOrDefault()
        End If
        Return m_brep
      End Get
    End Property
#End Region

    Public Overrides Function ToString() As String
      Return GH_Format.FormatHatch(Me)
    End Function

    Public Overrides Property ReferenceID As Guid
      Get
        Return m_ref_guid
      End Get
      Set(value_guid As Guid)
        ' The stored ObjRef is disposed only when it points at a different object, so reassigning
        ' the same id keeps it.
        m_ref_guid = value_guid
        If m_objref IsNot Nothing AndAlso m_objref.ObjectId <> m_ref_guid Then
          m_objref.Dispose()
          m_objref = Nothing
        End If
      End Set
    End Property

#Region "referencing"
    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()
      ' Only referenced geometry drops its pattern and caches, because LoadGeometry can rebuild
      ' them from the document; a locally held hatch keeps them.
      If IsReferencedGeometry Then
        m_pattern = Nothing
        m_boundaries = Nothing
        m_lines = Nothing
        m_brep = Nothing
      End If
    End Sub

    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        If m_value Is Nothing Then Return False
        ' Loaded means both a hatch and a pattern whose own referenced data is loaded; a hatch
        ' without a pattern counts as unloaded.
        Return m_pattern IsNot Nothing AndAlso CType(m_pattern, IGH_ReferencedData).IsReferencedDataLoaded
      End Get
    End Property

    Public Overrides Function LoadGeometry(doc As RhinoDoc) As Boolean
      ' Geometry that neither has a reference id nor a stored ObjRef cannot be reloaded, so it
      ' only reports its current state.
      If IsReferencedGeometry OrElse m_objref IsNot Nothing Then

        Me.ClearCaches()
        ' The stored ObjRef takes priority; otherwise the id is searched in the given document,
        ' and any object that is not a HatchObject makes the load fail.
        Dim ro As RhinoObject = If(m_objref?.Object(), doc.Objects.FindId(Me.ReferenceID))
        If TypeOf ro Is HatchObject Then
          Dim hatchGeometry As Hatch = DirectCast(ro.Geometry, Hatch)
          If hatchGeometry Is Nothing Then Return False
          m_value = hatchGeometry
          ' The pattern is rebuilt from the document's pattern id at the hatch's index, and the
          ' result of pulling that pattern's content becomes the load result.
          m_pattern = New GH_ModelHatchPattern(doc.HatchPatterns(m_value.PatternIndex).Id)
          Return If(m_pattern Is Nothing, True, ModelContentExtension.PullContent(CType(m_pattern, IGH_ModelContent), doc))
        End If
        Return False
      Else
        Return IsGeometryLoaded
      End If
    End Function
#End Region

#Region "Transformations | Morphs"
    ''' <summary>
    ''' Changes 'this' to hold a Transformed copy of its original contents. Will 
    ''' set the reference ID to be nothing, as 'this' will be morphed away from 
    ''' its ReferencedGeometry.
    ''' </summary>
    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing

      ' Only similarity transforms are accepted, so a non-uniform scale or shear returns Nothing
      ' and leaves the hatch untouched; otherwise the hatch is changed in place and this same
      ' object is returned.
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then Return Nothing

      m_value.Transform(xform)
      ReferenceID = Guid.Empty
      Return Me
    End Function

    ''' <summary>
    ''' Changes 'this' to hold a Morphed copy of its original contents. Will 
    ''' set the reference ID to be nothing, as 'this' will be morphed away from 
    ''' its ReferencedGeometry.
    ''' </summary>
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing

      ' Non-deformable hatches return Nothing rather than being morphed.
      If Not m_value.IsDeformable Then Return Nothing

      xmorph.Morph(m_value)
      ReferenceID = Guid.Empty
      Return Me
    End Function

#End Region

#Region "casting"
    Public Overrides Function CastFrom(source As Object) As Boolean
      Return Grasshopper.Kernel.GH_Convert.ToGHHatch(source, GH_Conversion.Both, Me)
    End Function

    Public Overloads Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' IsAssignableFrom lets base types match, so asking for an Object gets the duplicated hatch,
      ' since this branch is tested before the plane branch.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_hatch) Then
        If m_value Is Nothing Then Return False
        Dim dupe = DuplicateValue(m_value)
        target = DirectCast(CObj(dupe), T)
        Return True

      ElseIf GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_plane) Then
        If m_value Is Nothing Then Return False
        Dim ghpl = New GH_Plane(m_value.Plane)
        target = DirectCast(CObj(ghpl), T)
        Return True

      End If
      Return False
    End Function
#End Region

#Region "scripting context"
    Public Overrides Function ScriptVariable() As Object
      ' Scripts receive a duplicate, so editing it in a script never changes the stored hatch.
      Return If(m_value Is Nothing, Nothing, DuplicateValue(m_value))
    End Function
#End Region

#Region "IO"
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetGuid("RefID", m_ref_guid)
      If m_pattern IsNot Nothing Then GH_ModelData.Write(writer, "Pattern", m_pattern)
      ' Default-valued items (no pattern, empty color, hidden boundary) are omitted, and Read
      ' restores those same defaults when the items are missing.
      If Not m_background_color.IsEmpty Then writer.SetDrawingColor("BackgroundColor", m_background_color)
      If m_boundary_visible Then writer.SetBoolean("BoundaryVisible", m_boundary_visible)
      If m_value IsNot Nothing Then
        Dim arr As Byte() = GH_Convert.CommonObjectToByteArray(m_value)
        If arr IsNot Nothing Then
          writer.SetByteArray("ON_Data", arr)
        End If
      End If
      Return True
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Every field is reset first, so no state from before the read survives an item that is
      ' absent from the archive.
      ClearCaches()
      m_ref_guid = Guid.Empty
      m_value = Nothing
      m_pattern = Nothing
      m_background_color = Color.Empty
      m_boundary_visible = False
      m_ref_guid = reader.GetGuid("RefID")
      If reader.ItemExists("BackgroundColor") Then m_background_color = reader.GetDrawingColor("BackgroundColor")
      If reader.ItemExists("BoundaryVisible") Then m_boundary_visible = reader.GetBoolean("BoundaryVisible")

      GH_ModelData.Read(reader, "Pattern", m_pattern)

      If reader.ItemExists("ON_Data") Then
        Dim arr As Byte() = reader.GetByteArray("ON_Data")
        m_value = GH_Convert.ByteArrayToCommonObject(Of Hatch)(arr)
      End If

      ' With a reference id present, the hatch just read from ON_Data is replaced by the one
      ' loaded from the document.
      If ReferenceID <> Guid.Empty Then LoadGeometry()
      Return True
    End Function
#End Region

#Region "Clipping Box"
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Boundingbox
      End Get
    End Property

    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes

    End Sub

    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If m_value Is Nothing Then Return

      ' Thickness 0 when the boundary is hidden, so DrawHatch and DrawGradientHatch draw the fill
      ' without an outline.
      Dim visibleBoundaryPen As New DisplayPen With {
        .Color = args.Color,
        .Thickness = If(m_boundary_visible,
                        args.Thickness,
                        0)
      }

      Dim gradient = m_value.GetGradientFill()
      Dim none = Color.Empty

      ' Only linear and radial gradients take this branch; any other gradient type falls through
      ' to the plain drawing path.
      If gradient IsNot Nothing AndAlso
         (gradient.GradientType = GradientType.Linear OrElse
          gradient.GradientType = GradientType.Radial) Then

        Dim stops = gradient.GetColorStops()
        For i = 0 To stops.Length - 1
          ' With Thickness above 1, each stop moves 25 percent toward the preview color: red
          ' (255,0,0) toward green (0,255,0) becomes (191,64,0).
          stops(i).Color = Tint(stops(i).Color, args.Color, If(args.Thickness > 1, 0.25, 0.0))
        Next
        Dim beg = gradient.StartPoint
        Dim [end] = gradient.EndPoint
        Dim repeat = CSng(gradient.Repeat)
        Dim wrap = gradient.GradientType = GradientType.Linear
        ' Solid or absent patterns fill the whole region; patterned hatches draw their boundaries
        ' explicitly and then color the pattern lines with the gradient.
        If m_pattern Is Nothing OrElse m_pattern.FillType = HatchPatternFillType.Solid Then
          args.Pipeline.DrawGradientHatch(m_value, stops, beg, [end], wrap, repeat, visibleBoundaryPen, none)
        Else
          If m_boundary_visible AndAlso Boundaries IsNot Nothing Then
            For Each crv In Boundaries
              args.Pipeline.DrawCurve(crv, args.Color, args.Thickness)
            Next
          End If

          args.Pipeline.DrawGradientLines(Lines, args.Thickness, stops, beg, [end], wrap, repeat)
        End If
      Else

        If Not m_background_color.IsEmpty Then
          ' Transparency is the inverse of alpha, so alpha 128 gives 1 - 128/255, about 0.498; the
          ' Brep is built from the boundaries on first use.
          Using material = New DisplayMaterial(m_background_color, 1.0 - (m_background_color.A / 255.0))
            If Brep IsNot Nothing Then
              args.Pipeline.DrawBrepShaded(Brep, material)
            End If
          End Using
        End If

        If m_boundary_visible AndAlso Boundaries IsNot Nothing Then
          For Each crv In Boundaries
            args.Pipeline.DrawCurve(crv, args.Color, args.Thickness)
          Next
        End If

        If m_pattern Is Nothing OrElse m_pattern.FillType = HatchPatternFillType.Solid Then
          args.Pipeline.DrawHatch(m_value, args.Color, visibleBoundaryPen, none)
          Return
        End If

        args.Pipeline.DrawLines(Lines, args.Color, args.Thickness)
      End If
    End Sub

    Private Shared Function Tint(source As Color, tintColor As Color, factor As Double) As Color
      ' Linear interpolation on each channel, alpha included: factor 0 returns the source and 1
      ' returns the tint color.
      Dim r As Integer = CInt((CInt(tintColor.R) - CInt(source.R)) * factor + source.R)
      Dim b As Integer = CInt((CInt(tintColor.B) - CInt(source.B)) * factor + source.B)
      Dim g As Integer = CInt((CInt(tintColor.G) - CInt(source.G)) * factor + source.G)
      Return Color.FromArgb(CInt((CInt(tintColor.A) - CInt(source.A)) * factor + source.A), r, g, b)
    End Function
#End Region

#Region "baking"
    Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If m_value Is Nothing Then Return False
      ' An invalid hatch is still baked when the user agrees to bake invalid objects.
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(Me.TypeName.ToLowerInvariant()) Then Return False

      Dim context = PushContentContext.Bake.Content(doc, att)
      Dim geometry As GeometryBase = Nothing
      If Not DirectCast(Me, IGH_PushAwareContentGeometry).GetGeometryContent(context, geometry) Then Return False

      obj_guid = doc.Objects.Add(geometry, att)
      ' Success is judged only by the document returning a non-empty id.
      Return obj_guid <> Guid.Empty
    End Function

    Private Function GetGeometryContent(context As PushContentContext, ByRef geometry As GeometryBase) As Boolean Implements IGH_PushAwareContentGeometry.GetGeometryContent
      ' The pattern is pushed into the target document first, so the duplicate's PatternIndex is
      ' valid there; if the push fails, nothing is produced.
      Dim pushedPattern = GH_ModelHatchPattern.PushReference(context, m_pattern)
      If pushedPattern Is Nothing Then Return False

      context.Attributes.HatchBackgroundFillColor = m_background_color
      context.Attributes.HatchBoundaryVisible = m_boundary_visible

      ' The stored hatch is duplicated, so its own PatternIndex stays unchanged by the bake.
      Dim dupe = DuplicateValue(m_value)
      dupe.PatternIndex = pushedPattern.Index

      geometry = dupe
      Return True
    End Function

#End Region

    ''' <summary>
    ''' Guid.Empty means the data is not referenced to any document object.
    ''' </summary>
    Private m_ref_guid As Guid = Guid.Empty
    ''' <summary>
    ''' Set only for objects in headless documents; disposed when ReferenceID moves to a different
    ''' object.
    ''' </summary>
    Private m_objref As ObjRef

    Private m_pattern As GH_ModelHatchPattern
    Private m_background_color As Color
    Private m_boundary_visible As Boolean

    ''' <summary>
    ''' Lazily built display caches; Nothing means not yet computed and triggers a rebuild on the
    ''' next read.
    ''' </summary>
    Private m_boundaries As Curve()
    Private m_lines As Line()
    Private m_brep As Brep
  End Class
End Namespace
