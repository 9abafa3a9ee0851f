' Wraps a Rhino hatch as Grasshopper geometric data, carrying its hatch pattern and the document
' attributes that style its background fill and boundary. A value either holds hatch geometry
' directly or refers to a document object by ID. In the second case LoadGeometry copies the
' geometry, pattern and style attributes from that object, and Transform or assigning Value
' detaches it again. Boundary curves, pattern wires and a solid background copy are built lazily
' and dropped by ClearCaches, which loading, reading and transforming all call. Write and Read
' store only non-default style values, and PushGeometry writes the same style back into object
' attributes when baking.
Imports System.Drawing
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Utility
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Drafting
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types
  Partial Public Class GH_Hatch
    Inherits GH_GeometricGoo(Of Hatch)
    Implements IGH_GeometricGooWithObjRef, IGH_BakeAwareData, IGH_PushAwareContentGeometry, IGH_PreviewData

    ''' <summary>
    ''' Creates an empty value with no geometry, no reference and the default "none" style fields,
    ''' so IsValid and IsGeometryLoaded both report False.
    ''' </summary>
    Public Sub New()
      'Do nothing...
    End Sub
    Public Sub New(ByVal hatch As Hatch)
      MyBase.New(hatch)

      ' The pattern is resolved from the active document only when the hatch says it is
      ' document-controlled and has a usable index, so a free-standing hatch keeps a Nothing
      ' pattern and draws as solid.
      If hatch IsNot Nothing AndAlso hatch.IsDocumentControlled AndAlso hatch.PatternIndex >= 0 Then
        Me.m_pattern = ModelHatchPattern.FromIndex(Instances.ActiveRhinoDoc, hatch.PatternIndex)
      End If
    End Sub
    ''' <summary>
    ''' Takes both the geometry and its pattern as given. No document lookup is done, so the caller
    ''' decides which pattern the hatch is displayed and baked with.
    ''' </summary>
    Public Sub New(ByVal hatch As Rhino.Geometry.Hatch, ByVal pattern As ModelHatchPattern)
      MyBase.New(hatch)
      Me.m_pattern = pattern
    End Sub
    ''' <summary>
    ''' Reference-only value: it holds just the document object ID, and the hatch itself stays
    ''' Nothing until LoadGeometry fills it from the document.
    ''' </summary>
    Public Sub New(ByVal ref_guid As System.Guid)
      Me.m_ref_guid = ref_guid
    End Sub
    ''' <summary>
    ''' Deep enough copy for independent editing: the ObjRef and the hatch geometry are duplicated,
    ''' so disposing or transforming one copy leaves the other intact. Display caches are not copied
    ''' and are rebuilt on demand.
    ''' </summary>
    Public Sub New(ByVal other As GH_Hatch)
      Me.m_ref_guid = other.m_ref_guid

      If other.m_objref IsNot Nothing Then Me.m_objref = New ObjRef(other.m_objref)
      If other.m_value IsNot Nothing Then Me.m_value = CType(other.m_value.Duplicate(), Hatch)

      Me.m_pattern = other.m_pattern
      Me.m_background_fill_color = other.m_background_fill_color
      Me.m_boundary_visible = other.m_boundary_visible
      Me.m_background_fill_plot_color = other.m_background_fill_plot_color
      Me.m_boundary_color = other.m_boundary_color
      Me.m_boundary_color_source = other.m_boundary_color_source
      Me.m_boundary_plot_color = other.m_boundary_plot_color
      Me.m_boundary_plot_color_source = other.m_boundary_plot_color_source
      Me.m_boundary_plot_weight_millimeters = other.m_boundary_plot_weight_millimeters
    End Sub
    Friend Sub New(ByVal objectReference As ObjRef)
      Me.m_ref_guid = objectReference.ObjectId
      ' A fresh ObjRef is built from the document and ID instead of storing the caller's instance,
      ' so this object owns and later disposes only its own reference.
      Me.m_objref = New ObjRef(objectReference.Document, objectReference.ObjectId)
    End Sub

    ''' <summary>
    ''' Always hands out a new ObjRef the caller can dispose. Without a stored reference but with an
    ''' ID, the result carries no document, so it only identifies the object.
    ''' </summary>
    Private Function GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      If Me.m_objref IsNot Nothing Then
        Return New ObjRef(Me.m_objref)
      ElseIf Me.ReferenceID <> System.Guid.Empty Then
        Return New ObjRef(Nothing, Me.ReferenceID)
      Else
        Return Nothing
      End If
    End Function
    ''' <summary>
    ''' Both duplicate overrides route through the copy constructor, so geometry and ObjRef are
    ''' duplicated the same way whichever one is called.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateHatch()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return Me.DuplicateHatch()
    End Function
    Public Overloads Function DuplicateHatch() As GH_Hatch
      Return New GH_Hatch(Me)
    End Function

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
    ''' Only the first outer boundary loop is measured. Inner loops lie inside it, and a hatch that
    ''' yields no outer curve gets an empty box instead of an exception.
    ''' </summary>
    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        If Me.m_value Is Nothing Then Return BoundingBox.Empty
        Dim boundary_curve As Curve = Me.Value.Get3dCurves(True).FirstOrDefault
        If boundary_curve Is Nothing Then Return BoundingBox.Empty
        Return boundary_curve.GetBoundingBox(True)
      End Get
    End Property
    ''' <summary>
    ''' Same first-outer-loop rule as Boundingbox, but the curve is measured under the given
    ''' transform. CastTo uses this to size a rectangle in the hatch plane.
    ''' </summary>
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If Me.m_value Is Nothing Then Return BoundingBox.Empty
      Dim boundary_curve As Curve = Me.Value.Get3dCurves(True).FirstOrDefault
      If boundary_curve Is Nothing Then Return BoundingBox.Empty
      Return boundary_curve.GetBoundingBox(xform)
    End Function
    Public Overrides Property Value As Hatch
      Get
        Return Me.m_value
      End Get
      Set(ByVal hatch As Hatch)
        ' Assigning geometry directly turns the value into an unreferenced one. Clearing
        ' ReferenceID here also disposes any stored ObjRef through the ReferenceID setter.
        Me.m_value = hatch
        Me.ReferenceID = System.Guid.Empty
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

    ''' <summary>
    ''' The style properties below are plain field accessors with no validation. Readers such as
    ''' Write, PushGeometry and the preview rely on ColorNone and -10.0 as the unset values.
    ''' </summary>
    Public Property Pattern As ModelHatchPattern
      Get
        Return Me.m_pattern
      End Get
      Set(ByVal value As ModelHatchPattern)
        Me.m_pattern = value
      End Set
    End Property
    Public Property BackgroundColor As Color
      Get
        Return Me.m_background_fill_color
      End Get
      Set(ByVal value As Color)
        Me.m_background_fill_color = value
      End Set
    End Property
    Public Property BackgroundPlotColor As Color
      Get
        Return Me.m_background_fill_plot_color
      End Get
      Set(ByVal value As Color)
        Me.m_background_fill_plot_color = value
      End Set
    End Property
    Public Property BoundaryVisible As Boolean
      Get
        Return Me.m_boundary_visible
      End Get
      Set(ByVal value As Boolean)
        Me.m_boundary_visible = value
      End Set
    End Property
    Public Property BoundaryColor As Color
      Get
        Return Me.m_boundary_color
      End Get
      Set(ByVal value As Color)
        Me.m_boundary_color = value
      End Set
    End Property
    Public Property BoundaryColorSource As ItemColorSource
      Get
        Return Me.m_boundary_color_source
      End Get
      Set(ByVal value As ItemColorSource)
        Me.m_boundary_color_source = value
      End Set
    End Property
    Public Property BoundaryPlotColor As Color
      Get
        Return Me.m_boundary_plot_color
      End Get
      Set(ByVal value As Color)
        Me.m_boundary_plot_color = value
      End Set
    End Property
    Public Property BoundaryPlotColorSource As ItemColorSource
      Get
        Return Me.m_boundary_plot_color_source
      End Get
      Set(ByVal value As ItemColorSource)
        Me.m_boundary_plot_color_source = value
      End Set
    End Property
    Public Property BoundaryPlotWeightMillimeters As Double
      Get
        Return Me.m_boundary_plot_weight_millimeters
      End Get
      Set(ByVal value As Double)
        Me.m_boundary_plot_weight_millimeters = value
      End Set
    End Property
    ''' <summary>
    ''' Outer curves come first, then inner ones, in one array. It is cached until ClearCaches, so
    ''' geometry changes must go through ClearCaches or the old curves keep being drawn.
    ''' </summary>
    Private ReadOnly Property Boundaries As Curve()
      Get
        If Me.Value IsNot Nothing AndAlso Me.m_boundaries Is Nothing Then Me.m_boundaries = Me.Value.Get3dCurves(True).Concat(Me.Value.Get3dCurves(False)).ToArray()
        Return Me.m_boundaries
      End Get
    End Property


    ''' <summary>
    ''' Builds the pattern wires at the pattern's display scale with no viewport, and caches them
    ''' together with the scale that produced them.
    ''' </summary>
    Friend ReadOnly Property Points As Point3d()
      Get
        ' A Nothing pattern yields a Nothing scale. That also leaves scale_changed Nothing, so the
        ' cached wires are reused until m_lines is cleared.
        Dim scale As Double? = Me.m_pattern?.DisplayScale(Nothing)
        If Me.Value IsNot Nothing Then
          'Flush chache
          Dim scale_changed As Boolean? = If((scale.HasValue AndAlso Me.m_model_space_scale.HasValue), Not (Me.m_model_space_scale.Value = scale.Value), CType(Nothing, Boolean?))
          ' scale_changed is True only when both the cached and the current display scale exist and
          ' differ. If either is Nothing it stays Nothing and the existing wires are kept. Points
          ' and Lines share one cache, so reading either one rebuilds both.
          If Me.m_lines Is Nothing OrElse scale_changed.GetValueOrDefault() Then
            'Create display geometry
            Me.m_model_space_scale = scale

            ' Rebuilding is keyed on m_lines only, so clearing m_lines (as ClearCaches and the
            ' proxy's base point callback do) is enough to regenerate the points as well.
            Dim wires = CreateWires(Nothing)
            Me.m_points = wires.Item1
            Me.m_lines = wires.Item2
          End If
        End If
        Return Me.m_points
      End Get
    End Property
    ''' <summary>
    ''' Same cache check and rebuild as Points. Whichever property is read first fills both arrays
    ''' from one CreateWires call.
    ''' </summary>
    Friend ReadOnly Property Lines As Line()
      Get
        Dim scale As Double? = Me.m_pattern?.DisplayScale(Nothing)
        If Me.Value IsNot Nothing Then
          'Flush chache
          Dim scale_changed As Boolean? = If((scale.HasValue AndAlso Me.m_model_space_scale.HasValue), Not (Me.m_model_space_scale.Value = scale.Value), CType(Nothing, Boolean?))
          If Me.m_lines Is Nothing OrElse scale_changed.GetValueOrDefault() Then
            'Create display geometry
            Me.m_model_space_scale = scale

            Dim wires = CreateWires(Nothing)
            Me.m_points = wires.Item1
            Me.m_lines = wires.Item2
          End If
        End If
        Return Me.m_lines
      End Get
    End Property
    ''' <summary>
    ''' A copy of the hatch with its pattern index set to -1 and its gradient removed, used only as
    ''' a plain backdrop drawn in the background fill color under line patterns.
    ''' </summary>
    Friend ReadOnly Property BackgroundDisplay As Hatch
      Get
        If Me.Value IsNot Nothing AndAlso Me.m_display Is Nothing Then
          'Create display geometry
          Me.m_display = CType(Me.Value.Duplicate(), Hatch)
          ' Clearing the pattern index and gradient on the copy lets DrawHatch paint a flat area
          ' in whatever color is passed, leaving the stored hatch untouched.
          Me.m_display.PatternIndex = -1
          Me.m_display.SetGradientFill(Nothing)
        End If
        Return Me.m_display
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatHatch(Me)
    End Function

    ''' <summary>
    ''' The stored ObjRef is kept only while it still points at the same object ID. Any other ID,
    ''' including Empty, disposes it so LoadGeometry cannot read from a stale reference.
    ''' </summary>
    Public Overrides Property ReferenceID As System.Guid
      Get
        Return Me.m_ref_guid
      End Get
      Set(ByVal value As System.Guid)
        Me.m_ref_guid = value
        If Me.m_objref IsNot Nothing AndAlso Me.m_objref.ObjectId <> Me.m_ref_guid Then
          Me.m_objref.Dispose()
          Me.m_objref = Nothing
        End If
      End Set
    End Property
    ''' <summary>
    ''' For referenced geometry the style fields are reset to their unset values as well, because
    ''' they came from the document object and are reloaded together with it. Unreferenced values
    ''' keep their own style.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()

      If Me.IsReferencedGeometry Then
        Me.m_pattern = Nothing
        Me.m_background_fill_color = ModelColors.ColorNone
        Me.m_boundary_visible = False
        Me.m_background_fill_plot_color = ModelColors.ColorNone
        Me.m_boundary_color = ModelColors.ColorNone
        Me.m_boundary_color_source = Nothing
        Me.m_boundary_plot_color = ModelColors.ColorNone
        Me.m_boundary_plot_color_source = Nothing
        Me.m_boundary_plot_weight_millimeters = -10.0
      End If

      ' Resetting the scale and m_lines makes the next Points or Lines read rebuild the wires.
      ' m_points need not be reset because it is rebuilt in the same step.
      Me.m_model_space_scale = Nothing
      Me.m_boundaries = Nothing
      Me.m_lines = Nothing
      ' The background copy is disposed rather than just dropped, since it is a separate hatch
      ' owned only by this object.
      If Me.m_display IsNot Nothing Then
        Me.m_display.Dispose()
        Me.m_display = Nothing
      End If
    End Sub

    ''' <summary>
    ''' Geometry alone is not enough: a pattern must be present, and if that pattern is itself
    ''' referenced data, that data must be loaded too. A hatch with a Nothing pattern therefore
    ''' always reports not loaded.
    ''' </summary>
    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        If Me.m_value Is Nothing Then Return False
        If Me.m_pattern IsNot Nothing AndAlso (Not Me.m_pattern.IsReferencedData OrElse
                                               Me.m_pattern.IsReferencedDataLoaded) Then Return True
        Return False
      End Get
    End Property
    Public Overrides Function LoadGeometry() As Boolean
      ' A stored ObjRef with a document is reused directly. Otherwise the base class resolves the
      ' reference ID, typically through the document overload below.
      If Me.m_objref IsNot Nothing AndAlso Me.m_objref.Document IsNot Nothing Then
        Return Me.LoadGeometry(Me.m_objref)
      Else
        Return MyBase.LoadGeometry
      End If
    End Function
    Public Overrides Function LoadGeometry(ByVal doc As Rhino.RhinoDoc) As Boolean
      ' A new ObjRef for the current ID is passed in and, once loaded, kept as m_objref. The
      ' result comes from IsGeometryLoaded, so a missing pattern reports failure even when the
      ' geometry loaded.
      If Me.IsReferencedGeometry Then LoadGeometry(New ObjRef(doc, Me.ReferenceID))
      Return Me.IsGeometryLoaded
    End Function
    ''' <summary>
    ''' Order matters here: caches are cleared first, then the reference is swapped, then geometry
    ''' and style are copied, so no display data from a previous object survives the load.
    ''' </summary>
    Private Overloads Function LoadGeometry(ByVal objRef As ObjRef) As Boolean
      'Clear all previous data
      ClearCaches()

      'Set the new objref
      If Not Object.ReferenceEquals(objRef, m_objref) Then
        ' The old reference is disposed only when a different instance comes in. Passing m_objref
        ' itself, as the parameterless LoadGeometry does, must not dispose the reference about to
        ' be read.
        If Not m_objref Is Nothing Then
          m_objref.Dispose()
          m_objref = Nothing
        End If
        m_objref = objRef
      End If

      'Grab the real goodies
      Dim hatch As Hatch = CType(TryCast(objRef.Object?.Geometry, Hatch)?.Duplicate, Hatch)
      ' The document geometry is duplicated so later transforms or base point edits change only
      ' this copy. If the object is gone or not a hatch, the value becomes Nothing and the style
      ' fields stay at their cleared defaults.
      Me.m_value = hatch
      If hatch IsNot Nothing Then
        ' Pattern and all eight style values come from the same document object, mirroring what
        ' PushGeometry writes back on bake.
        Me.m_pattern = ModelHatchPattern.FromIndex(objRef.Document, hatch.PatternIndex)
        Me.m_background_fill_color = objRef.Object.Attributes.HatchBackgroundFillColor
        Me.m_boundary_visible = objRef.Object.Attributes.HatchBoundaryVisible
        Me.m_background_fill_plot_color = objRef.Object.Attributes.HatchBackgroundFillPrintColor
        Me.m_boundary_color = objRef.Object.Attributes.HatchBoundaryColor
        Me.m_boundary_color_source = objRef.Object.Attributes.HatchBoundaryColorSource
        Me.m_boundary_plot_color = objRef.Object.Attributes.HatchBoundaryPlotColor
        Me.m_boundary_plot_color_source = objRef.Object.Attributes.HatchBoundaryPlotColorSource
        Me.m_boundary_plot_weight_millimeters = objRef.Object.Attributes.HatchBoundaryPlotWeightMillimeters
      End If

      Return Me.m_value IsNot Nothing
    End Function

    Public Overrides Function Transform(ByVal xform As Transform) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      ' Hatches are kept in a form that only tolerates similarity transforms, so shears or
      ' non-uniform scales first convert it with MakeDeformable.
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then Me.m_value.MakeDeformable()

      Me.m_value.Transform(xform)
      ' After an in-place edit the value no longer matches the document object, so the reference
      ' is dropped and the cached wires, boundaries and background copy are rebuilt from the new
      ' shape.
      Me.ReferenceID = System.Guid.Empty
      Me.ClearCaches()

      Return Me
    End Function
    ''' <summary>
    ''' A space morph is approximated by a rigid transform: a world-aligned plane at the hatch
    ''' bounding box centre is morphed, and the hatch is moved from the original plane to the
    ''' morphed one.
    ''' </summary>
    Public Overrides Function Morph(ByVal xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      Dim bbox = Me.m_value.GetBoundingBox(True)
      Dim base_plane = Plane.WorldXY
      base_plane.Origin = bbox.Center
      Dim actual_plane = base_plane
      ' If the morph cannot act on the plane, the two planes stay equal and PlaneToPlane becomes
      ' the identity, so the hatch is returned unchanged but detached from its reference.
      If Not xmorph.Morph(actual_plane) Then
        actual_plane = base_plane
      End If

      Return Me.Transform(Rhino.Geometry.Transform.PlaneToPlane(base_plane, actual_plane))
    End Function

    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      Return GH_Convert.ToGHHatch(source, GH_Conversion.Both, Me)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Each branch first checks that the requested type can take the wrapped value, and returns
      ' False for a Nothing hatch. Hatch, plane, origin point and plane normal are offered in
      ' turn.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_hatch) Then
        If Me.m_value Is Nothing Then Return False
        Dim dupe = Me.m_value.Duplicate()
        target = CType(CObj(dupe), T)
        Return True
      End If

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_plane) Then
        If Me.m_value Is Nothing Then Return False
        target = CType(CObj(New GH_Plane(Me.m_value.Plane)), T)
        Return True
      End If
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_point) Then
        If Me.m_value Is Nothing Then Return False
        target = CType(CObj(New GH_Point(Me.m_value.Plane.Origin)), T)
        Return True
      End If
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_vector) Then
        If Me.m_value Is Nothing Then Return False
        target = CType(CObj(New GH_Vector(Me.m_value.Plane.ZAxis)), T)
        Return True
      End If
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_rectangle) Then
        If Me.m_value Is Nothing Then Return False
        ' The boundary box is taken under a change of basis built from the hatch plane. Its X and
        ' Y extents become the rectangle's intervals, laid out on the hatch plane itself.
        Dim bb = GetBoundingBox(Rhino.Geometry.Transform.ChangeBasis(Plane.WorldXY, Me.m_value.Plane))
        Dim rec As New Rectangle3d(Me.m_value.Plane, New Interval(bb.Min.X, bb.Max.X), New Interval(bb.Min.Y, bb.Max.Y))
        target = CType(CObj(New GH_Rectangle(rec)), T)
        Return True
      End If

      Return False
    End Function

    Public Overrides Function ScriptVariable() As Object
      If Me.m_value Is Nothing Then Return Nothing

      ' Scripts receive a shallow duplicate, so the wrapped hatch object is not the instance
      ' handed to script code.
      Return Me.m_value.DuplicateShallow
    End Function
    ''' <summary>
    ''' The reference ID, pattern and geometry are always written. Each style value is written only
    ''' when it differs from its default, and Read restores that default when the key is absent.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetGuid("RefID", Me.m_ref_guid)

      'Write existing pattern file.
      ModelData.Write(writer, "Pattern", m_pattern)

      GH_Convert.WriteCommonObject(writer, Me.m_value)

      If Not Grasshopper.Rhinoceros.ModelColors.IsNoneColor(Me.m_background_fill_color) Then
        writer.SetDrawingColor("BackgroundColor", Me.m_background_fill_color)
      End If
      If Not Grasshopper.Rhinoceros.ModelColors.IsNoneColor(Me.m_background_fill_plot_color) Then
        writer.SetDrawingColor("BackgroundPlotColor", Me.m_background_fill_plot_color)
      End If

      If Me.m_boundary_visible Then writer.SetBoolean("BoundaryVisible", Me.m_boundary_visible)
      ' Both color sources are written only when they are not ColorFromLayer. The explicit color
      ' is added only when its source is ColorFromObject and the color is not ColorNone.
      If Me.m_boundary_color_source <> ItemColorSource.ColorFromLayer Then
        writer.SetInt32("BoundaryColorSource", CInt(Me.m_boundary_color_source))
        If Me.m_boundary_color_source = ItemColorSource.ColorFromObject AndAlso Not Grasshopper.Rhinoceros.ModelColors.IsNoneColor(Me.m_boundary_color) Then
          writer.SetDrawingColor("BoundaryColor", Me.m_boundary_color)
        End If
      End If

      If Me.m_boundary_plot_color_source <> ItemColorSource.ColorFromLayer Then
        writer.SetInt32("BoundaryPlotColorSource", CInt(Me.m_boundary_plot_color_source))
        If Me.m_boundary_plot_color_source = ItemColorSource.ColorFromObject AndAlso Not Grasshopper.Rhinoceros.ModelColors.IsNoneColor(Me.m_boundary_plot_color) Then
          writer.SetDrawingColor("BoundaryPlotColor", Me.m_boundary_plot_color)
        End If
      End If

      ' -10.0 serves as the unset plot weight: it is never stored, and Read, ClearCaches and the
      ' field initializer all fall back to it.
      If Me.m_boundary_plot_weight_millimeters <> -10.0 Then writer.SetDouble("BoundaryPlotWeightMillimeters", Me.m_boundary_plot_weight_millimeters)

      Return True
    End Function
    ''' <summary>
    ''' Caches are cleared before anything is read, so no display data from the previous geometry
    ''' outlives the new values.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      'Clear all previous data
      ClearCaches()

      ' ReferenceID is a property passed ByRef, so VB copies the read value back through its
      ' setter. That setter also disposes any ObjRef that points at another ID.
      If Not reader.TryGetGuid("RefID", Me.ReferenceID) Then
        Me.ReferenceID = System.Guid.Empty
      End If

      ModelData.Read(reader, "Pattern", m_pattern)
      GH_Convert.ReadCommonObject(reader, Me.m_value)

      If Not reader.TryGetDrawingColor("BackgroundColor", Me.m_background_fill_color) Then Me.m_background_fill_color = ModelColors.ColorNone
      If Not reader.TryGetDrawingColor("BackgroundPlotColor", Me.m_background_fill_plot_color) Then Me.m_background_fill_plot_color = ModelColors.ColorNone

      If Not reader.TryGetBoolean("BoundaryVisible", Me.m_boundary_visible) Then Me.m_boundary_visible = False

      ' Assigning Nothing to an Integer gives 0. The value is only used after a successful
      ' TryGetInt32, and unknown enum numbers fall back to ColorFromLayer.
      Dim source_index As Integer = Nothing
      If reader.TryGetInt32("BoundaryColorSource", source_index) AndAlso [Enum].IsDefined(GetType(ItemColorSource), source_index) Then
        Me.m_boundary_color_source = CType(source_index, ItemColorSource)
      Else
        Me.m_boundary_color_source = ItemColorSource.ColorFromLayer
      End If

      ' The boundary color is read whenever present, even though Write stores it only for the
      ' ColorFromObject source.
      If Not reader.TryGetDrawingColor("BoundaryColor", Me.m_boundary_color) Then Me.m_boundary_color = ModelColors.ColorNone


      If reader.TryGetInt32("BoundaryPlotColorSource", source_index) AndAlso [Enum].IsDefined(GetType(ItemColorSource), source_index) Then
        Me.m_boundary_plot_color_source = CType(source_index, ItemColorSource)
      Else
        Me.m_boundary_plot_color_source = ItemColorSource.ColorFromLayer
      End If

      If Not reader.TryGetDrawingColor("BoundaryPlotColor", Me.m_boundary_plot_color) Then Me.m_boundary_plot_color = ModelColors.ColorNone

      If Not reader.TryGetDouble("BoundaryPlotWeightMillimeters", Me.m_boundary_plot_weight_millimeters) Then Me.m_boundary_plot_weight_millimeters = -10.0

      'Return value
      Return True
    End Function

    ''' <summary>
    ''' Preview clipping uses the same first-outer-loop box as Boundingbox.
    ''' </summary>
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Me.Boundingbox
      End Get
    End Property

    Public Sub DrawViewportMeshes(ByVal args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      'Do nothing
    End Sub
    ''' <summary>
    ''' Without a pattern the hatch is treated as solid. Linear and radial gradients take a branch
    ''' of their own and return early; other hatches draw their boundaries and then either a solid
    ''' fill or pattern lines and points.
    ''' </summary>
    Public Sub DrawViewportWires(ByVal args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      Dim hatch = Me.Value
      If hatch Is Nothing Then Return

      Dim pattern_type As HatchPatternFillType = If(Me.m_pattern?.FillType, HatchPatternFillType.Solid)
      Dim gradient = hatch.GetGradientFill
      ' The backdrop is drawn only under line patterns and only when the background color has
      ' non-zero alpha, so ColorNone or a transparent color draws nothing.
      If pattern_type = HatchPatternFillType.Lines AndAlso m_background_fill_color.A <> 0 AndAlso Me.BackgroundDisplay IsNot Nothing Then
        args.Pipeline.DrawHatch(Me.BackgroundDisplay, m_background_fill_color, Color.Empty)
      End If

      If gradient IsNot Nothing AndAlso (gradient.GradientType = GradientType.Linear OrElse gradient.GradientType = GradientType.Radial) Then
        'Draw gradient.
        Dim stops = gradient.GetColorStops()
        ' Each color stop is pulled 25% toward the preview color when the wire thickness is above
        ' 1; otherwise factor 0 leaves the stops unchanged.
        For i = 0 To stops.Length - 1
          stops(i).Color = Tint(stops(i).Color, args.Color, If(args.Thickness > 1, 0.25, 0)) ' Yield less contrast since the display pipeline will draw the hatch lines at some unfortunate color.
        Next
        Dim start = gradient.StartPoint
        Dim stop_ = gradient.EndPoint
        Dim repeat = CSng(gradient.Repeat)
        Dim linear = gradient.GradientType = GradientType.Linear

        ' A solid pattern with a gradient is drawn as a filled gradient area, while pattern fills
        ' show the gradient along the pattern lines instead.
        If pattern_type = HatchPatternFillType.Solid Then
          'Gradient fill is displayed without boundaries.
          args.Pipeline.DrawGradientHatch(Me.m_value, stops, start, stop_, linear, repeat, args.CurvePen, Color.Empty)
        Else
          'When using a pattern fill with gradient colors,
          'draw the hatch boundaries and the gradient lines.
          If Me.m_boundary_visible AndAlso Me.Boundaries IsNot Nothing Then
            ' Boundaries are drawn only when the boundary-visible attribute is set, mirroring how
            ' the document object would show them.
            For Each bc In Me.Boundaries
              args.Pipeline.DrawCurve(bc, args.CurvePen)
            Next
          End If
          ' The wires are built fresh for this viewport, so the pattern spacing follows the
          ' viewport's display scale instead of using the cached Lines.
          args.Pipeline.DrawGradientLines(Me.ViewportWires(args.Pipeline, args.Viewport).Item2, args.DefaultPen.Thickness, stops, start, stop_, linear, repeat)
        End If

        Return
      End If

      ' Non-gradient path: boundaries first, then the fill, so a solid fill is drawn in the
      ' preview color over the outline.
      If Me.m_boundary_visible AndAlso Me.Boundaries IsNot Nothing Then
        For Each bc In Me.Boundaries
          args.Pipeline.DrawCurve(bc, args.CurvePen)
        Next
      End If

      If pattern_type = HatchPatternFillType.Solid Then
        args.Pipeline.DrawHatch(Me.m_value, args.Color, args.CurvePen, Color.Empty)
        Return
      End If

      'When using a pattern fill with no gradient colors,
      'draw the hatch lines and the control points.
      Dim wires = Me.ViewportWires(args.Pipeline, args.Viewport)
      ' Zero-length dashes were turned into points by CreateWires, so lines and dots are drawn
      ' separately with the default pen thickness.
      Dim wire_lines = wires.Item2
      Dim wire_points = wires.Item1
      args.Pipeline.DrawLines(wire_lines, args.DefaultPen)
      args.Pipeline.DrawPoints(wire_points, PointStyle.Simple, args.DefaultPen.Thickness, args.Color)
    End Sub

    ''' <summary>
    ''' Linear blend of each ARGB channel from source toward tintColor. For example, red 200 blended
    ''' toward 0 with factor 0.25 gives (0 - 200) * 0.25 + 200 = 150, and factor 0 returns the
    ''' source.
    ''' </summary>
    Private Shared Function Tint(ByVal source As Color, ByVal tintColor As Color, ByVal factor As Double) As Color
      Dim red As Integer = Convert.ToInt32(((CInt(tintColor.R) - source.R) * factor) + source.R)
      Dim blue As Integer = Convert.ToInt32(((CInt(tintColor.B) - source.B) * factor) + source.B)
      Dim green As Integer = Convert.ToInt32(((CInt(tintColor.G) - source.G) * factor) + source.G)
      Dim alpha As Integer = Convert.ToInt32(((CInt(tintColor.A) - source.A) * factor) + source.A)

      Return Color.FromArgb(alpha, red, green, blue)
    End Function
    ''' <summary>
    ''' The points and lines the pattern shows in the viewport (the pattern scale depends on the viewport).
    ''' </summary>
    Private Function ViewportWires(pipeline As DisplayPipeline, viewport As RhinoViewport) As (Point3d(), Line())
      Return CreateWires(viewport)
    End Function
    ''' <summary>
    ''' Without a pattern both arrays stay empty, so nothing is drawn. Callers must ensure m_value
    ''' is not Nothing, because it is used unchecked once a pattern exists.
    ''' </summary>
    Private Function CreateWires(viewport As RhinoViewport) As (Point3d(), Line())
      Dim wire_points As Point3d() = Array.Empty(Of Point3d)()
      Dim wire_lines As Line() = Array.Empty(Of Line)()

      ' The pattern object is created only to compute the display geometry and is disposed right
      ' after. The boundary field is passed as it currently stands.
      Dim hatch_pattern = Me.m_pattern?.ToHatchPattern(Nothing, Nothing)
      If hatch_pattern IsNot Nothing Then
        Using hatch_pattern
          Me.m_value.CreateDisplayGeometry(hatch_pattern, Me.m_pattern.DisplayScale(viewport), Me.m_boundaries, wire_lines, Nothing)
        End Using

        ' When the predicate finds a qualifying dash segment in any pattern line, lines shorter
        ' than zero tolerance are treated as dots: their midpoints become points and they are
        ' removed from the line list.
        If Me.m_pattern.Lines.Any(Function(line) If(line?.Segments?.Any(Function(x) (x >= 0) OrElse (x < Rhino.RhinoMath.ZeroTolerance)), False)) Then
          wire_points = wire_lines.
          Where(Function(line) line.From.EpsilonEquals(line.To, Rhino.RhinoMath.ZeroTolerance)).
          Select(Function(x) x.From * 0.5 + x.To * 0.5).
          ToArray()

          wire_lines = wire_lines.
          Where(Function(line) Not line.From.EpsilonEquals(line.To, Rhino.RhinoMath.ZeroTolerance)).
          ToArray()
        End If
      End If

      ' Item1 holds the dot points and Item2 the dash lines. Points, Lines and DrawViewportWires
      ' all read the tuple in that order.
      Return (wire_points, wire_lines)
    End Function

    ''' <summary>
    ''' Baking goes through PushGeometry so the pattern is registered in the target document and the
    ''' style attributes are copied before the object is added.
    ''' </summary>
    Public Function BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As ObjectAttributes, ByRef obj_guid As System.Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Me.m_value Is Nothing Then Return False
      ' An invalid hatch is baked only if the user agrees. The type name is lower-cased for that
      ' prompt.
      If Not Me.IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(Me.TypeName.ToLowerInvariant()) Then Return False

      Dim context As PushContentContext = PushContentContext.Bake.Content(doc, att)
      Dim geometry As GeometryBase = Nothing
      If Not Me.PushGeometry(context, geometry) Then Return False

      ' Success is judged by the returned object ID alone; an empty ID means the document did not
      ' add the hatch.
      obj_guid = doc.Objects.Add(geometry, context.Attributes)
      Return obj_guid <> System.Guid.Empty
    End Function
    Private Function PushGeometry(ByVal context As PushContentContext, ByRef geometry As GeometryBase) As Boolean Implements IGH_PushAwareContentGeometry.PushGeometry
      If Me.m_value Is Nothing Then Return False

      ' A pattern that reports IsNone is swapped for the solid pattern before it is pushed into
      ' the target document. Failure to get a pattern there aborts the push.
      Dim hatch_pattern As HatchPattern = ModelHatchPattern.PushReference(context, If(If(Me.m_pattern?.IsNone, False), ModelHatchPattern.Solid, Me.m_pattern))
      If hatch_pattern Is Nothing Then Return False

      ' The hatch style lives on the object attributes rather than on the geometry, so it is
      ' copied onto the context attributes that the new object is added with.
      context.Attributes.HatchBackgroundFillColor = Me.m_background_fill_color
      context.Attributes.HatchBoundaryVisible = Me.m_boundary_visible
      context.Attributes.HatchBackgroundFillPrintColor = Me.m_background_fill_plot_color
      context.Attributes.HatchBoundaryColor = Me.m_boundary_color
      context.Attributes.HatchBoundaryColorSource = Me.m_boundary_color_source
      context.Attributes.HatchBoundaryPlotColor = Me.m_boundary_plot_color
      context.Attributes.HatchBoundaryPlotColorSource = Me.m_boundary_plot_color_source
      context.Attributes.HatchBoundaryPlotWeightMillimeters = Me.m_boundary_plot_weight_millimeters

      ' The stored hatch is duplicated and re-pointed at the pattern's index in the target
      ' document, so the wrapped value keeps its own pattern index.
      Dim dupe As Hatch = CType(Me.m_value.Duplicate(), Hatch)
      dupe.PatternIndex = hatch_pattern.Index
      geometry = dupe
      Return True
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_HatchProxy(Me)
    End Function

    ''' <summary>
    ''' Owned reference to the document object. It is disposed whenever it is replaced or no longer
    ''' matches m_ref_guid.
    ''' </summary>
    Private m_objref As ObjRef
    ''' <summary>
    ''' Empty means the value is not tied to a document object. Read, Transform and the Value setter
    ''' set it back to Empty.
    ''' </summary>
    Private m_ref_guid As System.Guid = System.Guid.Empty
    Private m_pattern As ModelHatchPattern
    ''' <summary>
    ''' The style fields start at the same unset values that ClearCaches restores and that Write
    ''' treats as default and skips.
    ''' </summary>
    Private m_background_fill_color As Color = ModelColors.ColorNone
    Private m_boundary_visible As Boolean
    Private m_background_fill_plot_color As Color = ModelColors.ColorNone
    Private m_boundary_color As Color = ModelColors.ColorNone
    Private m_boundary_color_source As ItemColorSource
    Private m_boundary_plot_color As Color = ModelColors.ColorNone
    Private m_boundary_plot_color_source As ItemColorSource
    Private m_boundary_plot_weight_millimeters As Double = -10.0



    ''' <summary>
    ''' Display caches derived from m_value and m_pattern. All are rebuilt lazily after ClearCaches;
    ''' m_model_space_scale records the pattern scale the wires were built at.
    ''' </summary>
    Private m_model_space_scale As Double?
    Private m_boundaries As Curve()
    Private m_lines As Line()
    Private m_points As Point3d()
    Private m_display As Hatch

    ''' <summary>
    ''' Property-grid view of a hatch, exposing its reference ID, pattern path and pattern
    ''' placement, and letting the user pick a document hatch.
    ''' </summary>
    Public Class GH_HatchProxy
      Inherits GH_GooProxy(Of GH_Hatch)

      Public Sub New(Value As GH_Hatch)
        MyBase.New(Value)
      End Sub

      Public Overrides Sub Construct()
        Try
          ' The editor is faded out while the user picks a hatch, and the Finally block brings it
          ' back even when picking throws.
          Instances.DocumentEditorFadeOut()
          Dim obj = Grasshopper.Getters.GH_HatchGetter.GetHatch()
          ' The picked hatch's geometry and ID are adopted, then LoadGeometry re-reads pattern and
          ' style from the document through the new reference.
          If obj IsNot Nothing Then
            Me.Owner.m_value = obj.m_value
            Me.Owner.ReferenceID = obj.m_ref_guid
            Me.Owner.LoadGeometry()
          End If
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub

      <System.ComponentModel.Description("Object ID of referenced hatch")>
      <System.ComponentModel.Category("Reference")>
      <System.ComponentModel.DisplayName("Object ID")>
      <System.ComponentModel.RefreshProperties(ComponentModel.RefreshProperties.All)>
      Property ObjectID As String
        Get
          ' Unreferenced hatches show "none" and ignore edits to this field, so an ID can only be
          ' changed on a value that already refers to a document object.
          If Me.Owner.IsReferencedGeometry Then
            Return String.Format("{0}", Me.Owner.ReferenceID)
          Else
            Return "none"
          End If
        End Get
        Set(value As String)
          If Me.Owner.IsReferencedGeometry Then
            Try
              ' A string that is not a GUID throws here and the empty Catch leaves the old
              ' reference in place. A valid ID replaces the reference, clears the caches and
              ' reloads from the document.
              Dim newid As New Guid(value)
              Me.Owner.ReferenceID = newid
              Me.Owner.ClearCaches()
              Me.Owner.LoadGeometry()
            Catch ex As Exception

            End Try
          End If
        End Set
      End Property
      <System.ComponentModel.Description("Hatch Pattern")>
      <System.ComponentModel.Category("Style")>
      ReadOnly Property Pattern As String
        Get
          ' An empty string stands for both an invalid hatch and a hatch without a pattern.
          If Not Me.Owner.IsValid OrElse Me.Owner.Pattern Is Nothing Then Return String.Empty
          Return CType(Me.Owner.Pattern.Path, String)
        End Get
      End Property
      <System.ComponentModel.Description("Pattern Scale")>
      <System.ComponentModel.Category("Geometry")>
      ReadOnly Property PatternScale As Double
        Get
          ' NaN marks an invalid or missing hatch, because a Double property has no empty value to
          ' show.
          If Not Me.Owner.IsValid Then Return Double.NaN
          Return Me.Owner.Value.PatternScale
        End Get
      End Property
      <System.ComponentModel.Description("Pattern Rotation")>
      <System.ComponentModel.Category("Geometry")>
      ReadOnly Property PatternRotation As Double
        Get
          If Not Me.Owner.IsValid Then Return Double.NaN
          Return Me.Owner.Value.PatternRotation
        End Get
      End Property
      <System.ComponentModel.Description("Patternn Base Point")>
      <System.ComponentModel.Category("Geometry")>
      <System.ComponentModel.RefreshProperties(ComponentModel.RefreshProperties.All)>
      ReadOnly Property BasePoint As GH_Point3d_Wrapper
        Get
          ' The wrapper edits the base point through the P_Changed callback instead of a copy, so
          ' grid edits reach the wrapped hatch.
          If Me.Owner.m_value Is Nothing Then Return Nothing
          Return New GH_Point3d_Wrapper(
            Me.Owner.m_value.BasePoint,
            AddressOf P_Changed)
        End Get
      End Property

      Private Sub P_Changed(sender As GH_Point3d_Wrapper, point As Point3d)
        ' The base point is set on the hatch in place, and clearing m_lines makes the next Points
        ' or Lines read rebuild the wires for the moved pattern origin.
        Me.Owner.m_value.BasePoint = point
        Me.Owner.m_lines = Nothing
      End Sub
    End Class

  End Class

End Namespace
