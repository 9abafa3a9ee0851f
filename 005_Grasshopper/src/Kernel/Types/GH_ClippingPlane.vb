' Wraps a Rhino clipping plane surface as Grasshopper geometric data that either owns its surface
' or refers to a clipping plane object in a Rhino document by id, optionally holding an ObjRef to
' it. For referenced data, LoadGeometry resolves the reference into a duplicated surface plus the
' object's label style and annotation style, and ClearCaches drops that surface so it can be
' reloaded. Setting Value, Transform and Morph all clear ReferenceID, which turns referenced data
' into locally owned data. Casts, bakes and pushes derive planes, rectangles, views and
' construction planes from the surface's parameter midpoint and carry the label and annotation
' styles along. Drawing renders wires, a depth marker and name labels, and a nested proxy exposes
' the reference id, styles and plane axes for editing.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Utility
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Canvas
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports System.ComponentModel

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Represents a clipping plane goo wrapper
  ''' </summary>
  Public Class GH_ClippingPlane
    Inherits GH_GeometricGoo(Of Rhino.Geometry.ClippingPlaneSurface)
    Implements IGH_BakeAwareData, IGH_PreviewData, IGH_GeometricGooWithObjRef, Rhinoceros.IGH_PushAwareContentGeometry

#Region "comstructors"
    ''' <summary>
    ''' Create an empty clipping plane
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Create a clipping plane from a clipping plane surface
    ''' </summary>
    ''' <param name="clippingPlane">the input clippingplane</param>
    Public Sub New(clippingPlane As ClippingPlaneSurface)
      MyBase.New(clippingPlane)
    End Sub

    ''' <summary>
    ''' Create a clipping plane from a clipping plane GUID
    ''' </summary>
    ''' <param name="ref_guid">the ID of the referenced clippingplane</param>
    Public Sub New(ref_guid As Guid)
      ' Only the reference id is stored here, so the surface stays Nothing and IsValid stays False
      ' until LoadGeometry resolves the id against a document.
      m_ref_guid = ref_guid
    End Sub

    ''' <summary>
    ''' Copies both styles and the reference, duplicating the surface and the ObjRef so the copy can
    ''' be transformed or disposed without altering the source's geometry or ObjRef.
    ''' </summary>
    Public Sub New(other As GH_ClippingPlane)
      m_labelStyle = other.m_labelStyle
      m_annotationStyle = other.m_annotationStyle
      m_value = other.m_value
      If m_value IsNot Nothing Then
        m_value = CType(m_value.Duplicate(), ClippingPlaneSurface)
      End If
      m_ref_guid = other.m_ref_guid
      If other.m_objref IsNot Nothing Then m_objref = New ObjRef(other.m_objref)
      m_ref_guid = other.m_ref_guid
    End Sub

    ''' <summary>
    ''' Always keeps the object id, but keeps the ObjRef itself only when the object lives in a
    ''' headless document; without an ObjRef, LoadGeometry() falls back to the base implementation.
    ''' </summary>
    Friend Sub New(objectReference As ObjRef)
      m_ref_guid = objectReference.ObjectId
      Dim rhinoObject As Rhino.DocObjects.RhinoObject = objectReference.Object()
      If rhinoObject IsNot Nothing Then
        If rhinoObject.Document.IsHeadless Then
          m_objref = New ObjRef(rhinoObject)
        End If
      End If
    End Sub


    ''' <summary>
    ''' Returns a new ObjRef on each call so the caller can dispose it without disposing m_objref;
    ''' with no held ObjRef but a non-empty id it builds a document-less reference from the id, and
    ''' for purely local data it returns Nothing.
    ''' </summary>
    Private Function GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      If m_objref IsNot Nothing Then
        Return New ObjRef(m_objref)
      ElseIf ReferenceID <> Guid.Empty Then
        Return New ObjRef(Nothing, ReferenceID)
      Else
        Return Nothing
      End If
    End Function
#End Region

#Region "duplication methods"

    ''' <summary>
    ''' Every duplication route goes through the copy constructor, so all of them deep-copy the
    ''' surface and ObjRef.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateClippingPlane()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateClippingPlane()
    End Function
    Public Function DuplicateClippingPlane() As GH_ClippingPlane
      Return New GH_ClippingPlane(Me)
    End Function

#End Region

#Region "properties and methods"

    ''' <summary>
    ''' An unresolved reference has no surface and therefore reports False, even when its id is set.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        If m_value Is Nothing Then Return False
        Return m_value.IsValid
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        Return GH_Format.FormatClippingPlaneValidity(m_value, "Clipping Plane")
      End Get
    End Property

    ''' <summary>
    ''' Uses the accurate box of the surface; it is empty while no geometry is loaded.
    ''' </summary>
    Public Overrides ReadOnly Property Boundingbox() As BoundingBox
      Get
        If m_value Is Nothing Then Return BoundingBox.Empty
        Return m_value.GetBoundingBox(True)
      End Get
    End Property
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If m_value Is Nothing Then Return BoundingBox.Empty
      Return m_value.GetBoundingBox(xform)
    End Function

    ''' <summary>
    ''' Assigning new geometry detaches the data from any referenced object: ReferenceID is cleared,
    ''' and its setter then disposes a held ObjRef whose id differs from Guid.Empty.
    ''' </summary>
    Public Overrides Property Value() As ClippingPlaneSurface
      Get
        Return m_value
      End Get
      Set(ByVal data As ClippingPlaneSurface)
        m_value = data
        ReferenceID = Guid.Empty
      End Set
    End Property

    ''' <summary>Gets or sets the Object annotation label style.</summary>
    Public Property LabelStyle() As SectionLabelStyle
      Get
        Return m_labelStyle
      End Get
      Set(value As SectionLabelStyle)
        m_labelStyle = value
      End Set
    End Property
    ''' <summary>
    ''' With the default None, DrawLabel draws nothing for this data.
    ''' </summary>
    Dim m_labelStyle As SectionLabelStyle = SectionLabelStyle.None

    ''' <summary>
    ''' Setting a style also writes its id into the surface's DimensionStyleId so the geometry
    ''' carries it, with a missing Id stored as Guid.Empty; setting Nothing, or setting it before a
    ''' surface exists, leaves the surface untouched.
    ''' </summary>
    Public Property AnnotationStyle As Rhinoceros.Annotations.ModelAnnotationStyle
      Set(value As Rhinoceros.Annotations.ModelAnnotationStyle)
        m_annotationStyle = value
        If Me.m_value IsNot Nothing AndAlso m_annotationStyle IsNot Nothing Then
          Me.m_value.DimensionStyleId = If(m_annotationStyle.Id, Guid.Empty)
        End If
      End Set
      Get
        Return m_annotationStyle
      End Get
    End Property
    Private m_annotationStyle As Rhinoceros.Annotations.ModelAnnotationStyle

    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Rhino clipping plane"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Clipping Plane"
      End Get
    End Property
    Public Overrides Function ToString() As String
      Return GH_Format.FormatClippingPlane(Me)
    End Function

    ''' <summary>
    ''' Keeps m_objref consistent with the id: a held ObjRef pointing to a different object is
    ''' disposed and dropped, while one with the same id is kept for reloading.
    ''' </summary>
    Public Overrides Property ReferenceID() As Guid
      Get
        Return m_ref_guid
      End Get
      Set(value As Guid)
        m_ref_guid = value
        If m_objref IsNot Nothing Then
          If m_objref.ObjectId <> m_ref_guid Then
            m_objref.Dispose()
            m_objref = Nothing
          End If
        End If
      End Set
    End Property

    ''' <summary>
    ''' Only referenced geometry is discarded, because it can be loaded again from its document;
    ''' locally owned geometry has no other source and is kept.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      If IsReferencedGeometry Then
        m_value = Nothing
      End If
    End Sub

    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        Return (m_value IsNot Nothing)
      End Get
    End Property
    ''' <summary>
    ''' Reloads through the held ObjRef when it is tied to a document; otherwise it defers to the
    ''' base class.
    ''' </summary>
    Public Overrides Function LoadGeometry() As Boolean
      Return If(m_objref?.Document Is Nothing, MyBase.LoadGeometry(), LoadGeometry(m_objref))
    End Function
    ''' <summary>
    ''' Builds a new ObjRef from the given document and id, which the private overload then takes
    ''' ownership of; for unreferenced data it only reports whether a local surface already exists.
    ''' </summary>
    Public Overrides Function LoadGeometry(doc As Rhino.RhinoDoc) As Boolean
      If IsReferencedGeometry Then
        LoadGeometry(New ObjRef(doc, ReferenceID))
      End If
      Return IsGeometryLoaded
    End Function
    ''' <summary>
    ''' Clears the cache first, so a failed lookup leaves the surface Nothing rather than stale
    ''' geometry from an earlier load.
    ''' </summary>
    Private Overloads Function LoadGeometry(objRef As ObjRef) As Boolean

      ClearCaches()
      ' LoadGeometry() passes m_objref itself, so disposing it when it is the same instance would
      ' destroy the reference about to be read; any other previous ObjRef is disposed and
      ' replaced.
      If Not ReferenceEquals(objRef, m_objref) Then
        m_objref?.Dispose()
        m_objref = objRef
      End If

      ' The document's geometry is duplicated so later transforms on this data do not modify the
      ' Rhino object; the result is Nothing when the object is missing or is not a clipping plane
      ' surface.
      m_value = TryCast(objRef.Object()?.Geometry(), ClippingPlaneSurface)?.Duplicate
      If m_value IsNot Nothing Then
        ' Styles are only refreshed on success: the label style comes from the object's
        ' attributes, and the annotation style is the document content matching the surface's
        ' DimensionStyleId.
        m_labelStyle = objRef.Object.Attributes.ClippingPlaneLabelStyle
        m_annotationStyle = Rhinoceros.ModelContent.FromId(objRef.Document,
                                                           m_value.DimensionStyleId)
      End If

      Return (m_value IsNot Nothing)

    End Function

    ''' <summary>
    ''' Mutates the surface in place and returns this same instance, or Nothing when invalid;
    ''' shape-changing transforms such as non-uniform scaling first call MakeDeformable, and the
    ''' result no longer refers to the document object.
    ''' </summary>
    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then m_value.MakeDeformable()
      m_value.Transform(xform)
      ReferenceID = Guid.Empty
      Return Me
    End Function
    ''' <summary>
    ''' Space morphs are not limited to similarity transforms, so MakeDeformable is always called
    ''' before morphing.
    ''' </summary>
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      m_value.MakeDeformable()
      xmorph.Morph(m_value)
      ReferenceID = Guid.Empty
      Return Me
    End Function

#End Region

#Region "casting methods"

    ''' <summary>
    ''' Convert any source to a ClippingPlane value.
    ''' </summary>
    ''' <param name="source">The source value to convert from.</param>
    ''' <returns>True if cast was successful.</returns>
    Public Overrides Function CastFrom(source As Object) As Boolean
      ' Conversion writes straight into this instance, with GH_Conversion.Both passed as the
      ' conversion level.
      Return GH_Convert.ToGHClippingPlane(source, GH_Conversion.Both, Me)
    End Function

    ''' <summary>
    ''' Converts the value of the current instance to a target value suitable
    ''' to be stored in the target reference.
    ''' </summary>
    ''' <param name="target">The reference on a target that will be
    ''' replaced with the value of the current instance.</param>
    ''' <returns>
    '''    True if the cast was successful or False if it failed. On failure,
    '''    the value of target should remain unchanged.
    ''' </returns>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      ' Branches are tested in order and the first one whose target type accepts the produced type
      ' wins, so T = Object receives a shallow surface copy rather than a plane or rectangle.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_clippingplane) Then
        If m_value Is Nothing Then Return False
        Dim obj As Object = CType(CObj(m_value.DuplicateShallow), T)
        target = DirectCast(obj, T)
        Return True

      End If

      ' The plane sits at the midpoint of both surface domains, keeps the surface X axis and
      ' negates its Y axis; because Z is computed as X cross Y, the resulting normal points
      ' opposite the surface plane's Z axis.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_plane) Then
        If m_value Is Nothing Then Return False
        Dim obj As Object = New GH_Plane(New Plane(m_value.PointAt(m_value.Domain(0).Mid, m_value.Domain(1).Mid), m_value.Plane.XAxis, -m_value.Plane.YAxis))
        target = DirectCast(obj, T)
        Return True

      End If

      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_plane) Then
        If m_value Is Nothing Then Return False
        Dim obj As Object = New Rhino.Geometry.Plane(m_value.PointAt(m_value.Domain(0).Mid, m_value.Domain(1).Mid), m_value.Plane.XAxis, -m_value.Plane.YAxis)
        target = DirectCast(obj, T)
        Return True

      End If


      ' Extents are re-centred on zero so the rectangle is centred on the midpoint origin, e.g. an
      ' extent of length 10 becomes the interval -5 to 5.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_gh_rectangle) Then

        If m_value Is Nothing Then Return False
        Dim interval0 As Interval = m_value.GetExtents(0)
        interval0 = New Interval(-0.5 * interval0.Length, 0.5 * interval0.Length)
        Dim interval1 As Interval = m_value.GetExtents(1)
        interval1 = New Interval(-0.5 * interval1.Length, 0.5 * interval1.Length)

        Dim rc = New Rectangle3d(New Plane(m_value.PointAt(m_value.Domain(0).Mid, m_value.Domain(1).Mid), m_value.Plane.XAxis, -m_value.Plane.YAxis), interval0, interval1)
        Dim obj As Object = New GH_Rectangle(rc)
        target = DirectCast(obj, T)
        Return True

      End If

      ' Builds the same centred rectangle as the rectangle cast and hands it to ModelView.Cast.
      If GetType(T).IsAssignableFrom(GetType(Rhinoceros.Display.ModelView)) Then

        If m_value Is Nothing Then Return False
        Dim interval0 As Interval = m_value.GetExtents(0)
        interval0 = New Interval(-0.5 * interval0.Length, 0.5 * interval0.Length)
        Dim interval1 As Interval = m_value.GetExtents(1)
        interval1 = New Interval(-0.5 * interval1.Length, 0.5 * interval1.Length)

        Dim rc = New Rectangle3d(New Plane(m_value.PointAt(m_value.Domain(0).Mid, m_value.Domain(1).Mid), m_value.Plane.XAxis, -m_value.Plane.YAxis), interval0, interval1)
        Dim obj As Object = Rhinoceros.Display.ModelView.Cast(rc)
        target = DirectCast(obj, T)
        Return True

      End If

      ' Grid and snap spacing are one eighth of the first extent, e.g. an extent of 40 gives a
      ' spacing of 5, with 4 grid lines and a thick line every 4.
      If GetType(T).IsAssignableFrom(GetType(Rhinoceros.Display.ModelConstructionPlane)) Then

        If m_value Is Nothing Then Return False

        Dim p As New Plane(m_value.PointAt(m_value.Domain(0).Mid, m_value.Domain(1).Mid), m_value.Plane.XAxis, -m_value.Plane.YAxis)
        Dim ccp As New ConstructionPlane With {
               .Plane = p,
               .GridLineCount = 4,
               .GridSpacing = m_value.GetExtents(0).Length / 8,
               .SnapSpacing = m_value.GetExtents(0).Length / 8,
               .ThickLineFrequency = 4
            }
        Dim obj As Object = Rhinoceros.Display.ModelConstructionPlane.Cast(ccp)
        target = DirectCast(obj, T)
        Return True

      End If

      ' Nope, we couldn't cast to the target.
      Return False

    End Function

    ''' <summary>
    ''' Returns a shallow copy of the surface, or Nothing when no surface is loaded.
    ''' </summary>
    Public Overrides Function ScriptVariable() As Object
      If m_value Is Nothing Then Return Nothing
      Return CType(m_value.DuplicateShallow, Object)
    End Function

#End Region

#Region "i/o"

    ''' <summary>
    ''' RefID is always written, with Guid.Empty for local data; the surface bytes are written
    ''' alongside whenever a surface exists and converts successfully, so referenced data can carry
    ''' its geometry too.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetGuid("RefID", m_ref_guid)
      If m_value IsNot Nothing Then
        Dim bytes As Byte() = GH_Convert.CommonObjectToByteArray(m_value)
        If bytes IsNot Nothing Then
          writer.SetByteArray("ON_Data", bytes)
        End If
      End If
      Return True
    End Function
    ''' <summary>
    ''' Fields are reset first so state from before the read does not survive when keys are missing.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean

      m_ref_guid = Guid.Empty
      m_value = Nothing

      m_ref_guid = reader.GetGuid("RefID")
      If reader.ItemExists("ON_Data") Then
        Dim bytes As Byte() = reader.GetByteArray("ON_Data")
        m_value = GH_Convert.ByteArrayToCommonObject(Of ClippingPlaneSurface)(bytes)
      End If

      ' A reload is attempted for referenced data, but its result is ignored, so Read reports
      ' success even when the reference cannot be resolved.
      If ReferenceID <> Guid.Empty Then
        LoadGeometry()
      End If

      Return True

    End Function

#End Region

#Region "baking methods"

    ''' <summary>
    ''' A present but invalid surface bakes only if the user agrees; the caller's attributes receive
    ''' the label style, and this surface's own DimensionStyleId is overwritten with the id of the
    ''' annotation style pushed into the document.
    ''' </summary>
    Public Function BakeGeometry(doc As Rhino.RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If m_value Is Nothing Then Return False
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject("clipping plane") Then
        Return False
      End If

      att.ClippingPlaneLabelStyle = m_labelStyle
      m_value.DimensionStyleId = Rhinoceros.Annotations.ModelAnnotationStyle.PushReference(Rhinoceros.PushContentContext.Bake.Content(doc, Nothing), m_annotationStyle).Id
      ' obj_guid receives whatever id the document returns, and True is returned once the add is
      ' attempted.
      obj_guid = doc.Objects.AddClippingPlaneSurface(m_value, att, Nothing, False)

      Return True
    End Function

    ''' <summary>
    ''' Works like BakeGeometry, but sets DimensionStyleId on a duplicate, so this instance's
    ''' surface keeps its original style id.
    ''' </summary>
    Private Function IGH_PushAwareContentGeometry_PushGeometry(context As Rhinoceros.PushContentContext, ByRef geometry As GeometryBase) As Boolean Implements Rhinoceros.IGH_PushAwareContentGeometry.PushGeometry
      If m_value Is Nothing Then Return False
      context.Attributes.ClippingPlaneLabelStyle = m_labelStyle

      geometry = m_value.Duplicate()
      Dim clippingPlane = DirectCast(geometry, ClippingPlaneSurface)
      clippingPlane.DimensionStyleId = Rhinoceros.Annotations.ModelAnnotationStyle.PushReference(context, m_annotationStyle).Id

      Return True
    End Function

#End Region

#Region "drawing methods"

    ''' <summary>
    ''' The box is inflated by 1.0 on every side, so a flat plane with zero thickness gets a box 2
    ''' units thick along its normal.
    ''' </summary>
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Dim box As New BoundingBox(Boundingbox.Min, Boundingbox.Max)
        box.Inflate(1.0)
        Return box
      End Get
    End Property
    ''' <summary>
    ''' Nothing is drawn here; the clipping plane is previewed only through DrawViewportWires.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If m_Value IsNot Nothing Then
        args.Pipeline.DrawClippingPlaneWires(m_Value, args.Color)

        ' The depth marker is drawn only for a selected plane with custom depth enabled: a dotted
        ' line from the parameter centre along the plane's Z axis for PlaneDepth, with points at
        ' both ends.
        If m_value.PlaneDepthEnabled AndAlso args.Selected Then
          Dim interval0 = m_Value.Domain(0)
          Dim interval1 = m_Value.Domain(1)
          Dim pt0 = m_value.PointAt(interval0.ParameterAt(0.5), interval1.ParameterAt(0.5))
          Dim pt1 = pt0 + (m_value.Plane.ZAxis * m_value.PlaneDepth)
          args.Pipeline.DrawDottedLine(pt0, pt1, args.Color)
          args.Pipeline.DrawPoint(pt0)
          args.Pipeline.DrawPoint(pt1)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Draws the clipping plane label.
    ''' </summary>
    Friend Shared Sub DrawLabel(args As GH_PreviewWireArgs, geometry As IGH_GeometricGoo, name As String)

      ' Accepts any geometric goo and silently skips anything that is not a clipping plane.
      Dim cp = TryCast(geometry, GH_ClippingPlane)
      If cp Is Nothing Then Exit Sub

      Dim label = cp.LabelStyle
      ' No label is drawn for the None style or for a missing name.
      If label = Rhino.DocObjects.SectionLabelStyle.None OrElse String.IsNullOrEmpty(name) Then Exit Sub


      Dim rhinoCP = cp.Value
      Dim dHorz = rhinoCP.Domain(0)
      Dim dVert = rhinoCP.Domain(1)
      Select Case label
        Case SectionLabelStyle.TextDotFromName
          ' The dot is placed a quarter of the way across the first domain at the middle of the
          ' second, e.g. parameter 2 on a domain of 0 to 8.
          args.Document?.DrawDotPreview(args.Pipeline, args.Selected, rhinoCP.PointAt(dHorz.ParameterAt(0.25), dVert.ParameterAt(0.5)), name, 14, Nothing, args.Color)
        Case SectionLabelStyle.TextFromName
          Dim txt = New Rhino.Geometry.TextEntity()

          ' The annotation style's dimension style is used when present, otherwise the active
          ' document's current style.
          Dim ds = cp.AnnotationStyle?.ToDimensionStyle(Nothing)
          If ds Is Nothing Then ds = Instances.ActiveRhinoDoc.DimStyles.Current
          Dim textHeight As Double = ds.TextHeight
          ' The arrow size is taken from the text height, not from a separate arrow setting.
          Dim arrowSize As Double = ds.TextHeight
          Dim planeDepth As Double = ds.ClippingArrowLength
          Dim textGap As Double = ds.TextGap

          ' With model-space scaling, all four sizes are multiplied by DimensionScale, e.g. a text
          ' height of 2 at scale 10 becomes 20.
          If Instances.ActiveRhinoDoc.ModelSpaceAnnotationScalingEnabled Then
            textHeight *= ds.DimensionScale
            arrowSize *= ds.DimensionScale
            planeDepth *= ds.DimensionScale
            textGap *= ds.DimensionScale
          End If

          ' For each end, the arrow type adjusts a pair of widths (w00 and w01 at the start, s0
          ' and s1 at the end) and a height (hi0 or hi1) by zeroing, quartering, thirding or
          ' negating them; a negative height later pushes the text further from the surface.
          Dim bDrawArrowUp0 As Boolean = False
          Dim bDrawArrowDown0 As Boolean = False
          Dim bDrawArrowUp1 As Boolean = False
          Dim bDrawArrowDown1 As Boolean = False
          Dim w00 As Double = planeDepth
          Dim w01 As Double = planeDepth
          Dim g0 As Double = textGap
          Dim s0 As Double = planeDepth
          Dim s1 As Double = planeDepth
          Dim hi0 As Double = planeDepth
          Dim hi1 As Double = planeDepth
          Dim dpsUp, dpsDown As Plane
          Select Case ds.ClippingArrowType1
            Case DimensionStyle.ClippingArrowType.None
              bDrawArrowUp0 = True
              w01 = 0.0
            Case DimensionStyle.ClippingArrowType.Inside
              hi0 = -hi0
              w01 = 0.0
            Case DimensionStyle.ClippingArrowType.FullYInside
              w00 /= 4
              w01 /= 4
            Case DimensionStyle.ClippingArrowType.QuarterInside
              hi0 /= 4
            Case DimensionStyle.ClippingArrowType.LongYInside
              bDrawArrowDown0 = True
              w01 = 0
              w00 /= 3
            Case DimensionStyle.ClippingArrowType.SmallYInside
              w00 = 0
              w01 = 0
            Case DimensionStyle.ClippingArrowType.LongYOutside
              bDrawArrowDown0 = True
              w01 = 0
              w00 /= 3
              hi0 = -hi0
            Case DimensionStyle.ClippingArrowType.NoneReverse
              w00 = 0
              w01 = 0
              hi0 = 0
            Case Else
              w01 = 0.0
          End Select

          Select Case ds.ClippingArrowType2
            Case DimensionStyle.ClippingArrowType.None
              bDrawArrowUp1 = True
              s1 = 0.0
            Case DimensionStyle.ClippingArrowType.Inside
              hi1 = -hi1
              s1 = 0.0
            Case DimensionStyle.ClippingArrowType.FullYInside
              s0 /= 4
              s1 /= 4
            Case DimensionStyle.ClippingArrowType.QuarterInside
              hi1 /= 4
            Case DimensionStyle.ClippingArrowType.LongYInside
              bDrawArrowDown1 = True
              s1 = 0
              s0 /= 3
            Case DimensionStyle.ClippingArrowType.SmallYInside
              s0 = 0
              s1 = 0
            Case DimensionStyle.ClippingArrowType.LongYOutside
              bDrawArrowDown1 = True
              s1 = 0
              s0 /= 3
              hi1 = -hi1
            Case DimensionStyle.ClippingArrowType.NoneReverse
              s0 = 0
              s1 = 0
              hi1 = 0
            Case Else
              s1 = 0.0
          End Select
          ' Both planes are passed ByRef and overwritten by GenerateClippingPlaneDisplay; they are
          ' initialised only so they hold a value.
          dpsUp = Plane.WorldXY
          dpsDown = Plane.WorldXY
          ' The argument order matters because the names change: the Down flags become isArrow1
          ' and isArrow2, the Up flags become isOpenArrow1 and isOpenArrow2, and arrowSize becomes
          ' gh.
          GenerateClippingPlaneDisplay(rhinoCP, dpsUp, dpsDown, w00, w01, s0, s1, hi0, hi1, g0, arrowSize, bDrawArrowDown0, bDrawArrowDown1, bDrawArrowUp0, bDrawArrowUp1)
          txt.ParentDimensionStyle = ds
          txt.PlainText = name

          txt.TextHeight = textHeight
          txt.TextHorizontalAlignment = TextHorizontalAlignment.Center
          txt.TextVerticalAlignment = TextVerticalAlignment.Bottom
          ' The same bottom-centred text is drawn twice, once on the plane near each end of the
          ' line.
          txt.Plane = dpsUp
          args.Pipeline.DrawText(txt, args.Color)
          txt.Plane = dpsDown
          args.Pipeline.DrawText(txt, args.Color)

      End Select
    End Sub
    ''' <summary>
    ''' Computes two text planes near the ends of a line across the surface, each with its X axis
    ''' along the line and its Y axis along the surface normal, offset against the normal by the gap
    ''' plus the arrow size.
    ''' </summary>
    Private Shared Sub GenerateClippingPlaneDisplay(ps As ClippingPlaneSurface, ByRef dotPlaneStart As Rhino.Geometry.Plane, ByRef dotPlaneEnd As Rhino.Geometry.Plane, w0 As Double, w1 As Double, s0 As Double, s1 As Double, hi0 As Double, hi1 As Double, g As Double, gh As Double, isArrow1 As Boolean, isArrow2 As Boolean, isOpenArrow1 As Boolean, isOpenArrow2 As Boolean)
      Dim textOffset As Double = g + gh

      ' The line runs across the first domain at the middle of the second.
      Dim ps_width_i As Rhino.Geometry.Interval = ps.Domain(0)
      Dim ps_height_i As Rhino.Geometry.Interval = ps.Domain(1)
      Dim minW As Double = ps_width_i.Min
      Dim maxW As Double = ps_width_i.Max
      Dim midH As Double = ps_height_i.Mid
      Dim pt_start As Rhino.Geometry.Point3d = ps.PointAt(minW, midH)
      Dim pt_end As Rhino.Geometry.Point3d = ps.PointAt(maxW, midH)
      Dim crv_cp As Rhino.Geometry.Line = New Rhino.Geometry.Line(pt_start, pt_end)
      Dim dir As Rhino.Geometry.Vector3d = crv_cp.[To] - crv_cp.From
      dir.Unitize()
      Dim bFlipDirection As Boolean = False
      ' Base points are inset from each end by half of that end's first width, e.g. w0 = 4 moves
      ' the start anchor 2 units along the line.
      Dim pt_start_textVertical1_base As Rhino.Geometry.Point3d = pt_start + dir * (w0 / 2.0)
      Dim pt_end_textVertical1_base As Rhino.Geometry.Point3d = pt_end - dir * (s0 / 2.0)
      ' Precedence per end: an open arrow ignores the height, an arrow flag applies any negative
      ' height, and otherwise a negative height applies only when the second width is zero.
      If isOpenArrow1 Then
      ElseIf isArrow1 Then
        If hi0 < 0 AndAlso Not bFlipDirection Then
          textOffset += Math.Abs(hi0)
          bFlipDirection = True
        End If
      ElseIf hi0 < 0 AndAlso w1 = 0.0 Then
        If Not bFlipDirection Then

          textOffset += Math.Abs(hi0)
          bFlipDirection = True
        End If
      End If

      If isOpenArrow2 Then
      ElseIf isArrow2 Then
        ' bFlipDirection lets only the first negative height add to the offset, e.g. with g = 1,
        ' gh = 2 and both heights -3, the offset is 6, not 9.
        If hi1 < 0 AndAlso Not bFlipDirection Then
          textOffset += Math.Abs(hi1)
          bFlipDirection = True
        End If
      ElseIf hi1 < 0 AndAlso s1 = 0.0 Then
        If Not bFlipDirection Then
          textOffset += Math.Abs(hi1)
          bFlipDirection = True
        End If
      End If
      Dim dimBase As Rhino.Geometry.Point3d = pt_start_textVertical1_base
      ' Open arrows and arrows with a positive height anchor at the exact line end instead of the
      ' inset point.
      If isOpenArrow1 OrElse (isArrow1 AndAlso hi0 > 0) Then
        dimBase = pt_start
      End If
      ' Both anchors move the same distance against the surface normal, so the two labels share
      ' one offset.
      Dim dimBaseCorrect As Rhino.Geometry.Point3d = dimBase - textOffset * (DirectCast(ps, Rhino.Geometry.PlaneSurface).Plane.ZAxis)
      dotPlaneStart = New Rhino.Geometry.Plane(dimBaseCorrect, dir, DirectCast(ps, Rhino.Geometry.PlaneSurface).Plane.ZAxis)
      Dim dimBase2 As Rhino.Geometry.Point3d = pt_end_textVertical1_base
      If isOpenArrow2 OrElse (isArrow2 AndAlso hi1 > 0) Then
        dimBase2 = pt_end
      End If
      Dim dimBaseCorrect2 As Rhino.Geometry.Point3d = dimBase2 - textOffset * (DirectCast(ps, Rhino.Geometry.PlaneSurface).Plane.ZAxis)
      dotPlaneEnd = New Rhino.Geometry.Plane(dimBaseCorrect2, dir, DirectCast(ps, Rhino.Geometry.PlaneSurface).Plane.ZAxis)
    End Sub

#End Region

#Region "IGH_GooProxy Methods"

    ''' <summary>
    ''' The proxy wraps this instance directly, so edits made through it change this data.
    ''' </summary>
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_ClippingPlaneProxy(Of GH_ClippingPlane)(Me)
    End Function

    ''' <summary>
    ''' Exposes the owner's reference, styles and plane to a property grid; plane edits are written
    ''' back through callbacks.
    ''' </summary>
    Public Class GH_ClippingPlaneProxy(Of T As GH_ClippingPlane)
      Inherits GH_GooProxy(Of T)

      Public Sub New(Value As T)
        MyBase.New(Value)
      End Sub

      <Description("Object ID of referenced annotation"),
        Category("Reference"),
        DisplayName("Object ID"),
        RefreshProperties(RefreshProperties.All)>
      Public Property ObjectID As String
        Get
          ' Shows the reference id for referenced data and "none" otherwise.
          If Owner.IsReferencedGeometry Then
            Return String.Format("{0}", Owner.ReferenceID)
          Else
            Return "none"
          End If
        End Get
        Set(value As String)
          ' Only referenced data accepts a new id; a malformed string throws in the Guid
          ' constructor and is ignored, leaving the old id. Otherwise the id is set, which drops a
          ' mismatched ObjRef, and the geometry is then cleared and reloaded.
          If Owner.IsReferencedGeometry Then
            Try
              Dim ID As New Guid(value)
              Owner.ReferenceID = ID
              Owner.ClearCaches()
              Owner.LoadGeometry()
            Catch ex As Exception
            End Try
          End If
        End Set
      End Property

      <DisplayName("Annotation Style"), Description("Annotation Style"), Category("Style")>
      ReadOnly Property AnnotationStyle As String
        Get
          ' An invalid owner shows an empty string instead of a style path.
          If Not Owner.IsValid Then Return String.Empty
          Return CType(Owner.AnnotationStyle?.Path, Rhinoceros.ModelContentName)
        End Get
      End Property

      <DisplayName("Label Style"), Category("Style")>
      Public ReadOnly Property LabelStyle() As SectionLabelStyle
        Get
          ' For an invalid owner, Nothing converts to the type's default value: the first enum
          ' member here, 0 for Depth and False for CustomDepth.
          If Not Owner.IsValid Then
            Return Nothing
          Else
            Return Owner.LabelStyle
          End If
        End Get
      End Property

      <DisplayName("Depth"), Category("Geometry")>
      Public ReadOnly Property Depth() As Double
        Get
          If Owner.IsValid Then
            Return Owner.Value.PlaneDepth
          Else
            Return Nothing
          End If
        End Get
      End Property
      <DisplayName("Custom Depth"), Category("Geometry")>
      Public ReadOnly Property CustomDepth() As Boolean
        Get
          If Owner.IsValid Then
            Return Owner.Value.PlaneDepthEnabled
          Else
            Return Nothing
          End If
        End Get
      End Property

      <Description("Plane origin"),
       Category("Geometry"),
       RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property Origin() As GH_Point3d_Wrapper
        Get
          ' Plane is a structure, so the wrapper gets a copy of the origin plus a callback, and
          ' edits reach the surface only when the callback assigns a whole plane back.
          With Owner.Value.Plane
            Return New GH_Point3d_Wrapper(.Origin, AddressOf O_Changed)
          End With
        End Get
      End Property

      Private Sub O_Changed(ByVal sender As GH_Point3d_Wrapper, ByVal point As Point3d)
        Dim p = Owner.Value.Plane
        p.Origin = point
        Owner.Value.Plane = p
      End Sub

      <Description("Plane X-Axis"),
        Category("Geometry"),
        DisplayName("X Axis"),
        RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property XAxis() As GH_Vector3d_Wrapper
        Get
          With Owner.Value.Plane
            Return New GH_Vector3d_Wrapper(.XAxis, AddressOf X_Changed)
          End With
        End Get
      End Property

      Private Sub X_Changed(sender As GH_Vector3d_Wrapper, vector As Vector3d)
        Dim p = Owner.Value.Plane

        ' The modifier returns a plane with the new X axis, which is assigned back whole because
        ' the property returns a copy.
        Owner.Value.Plane = GH_PlaneModifier.Set_X(p, vector)
      End Sub

      <Description("Plane Y-Axis"),
        Category("Geometry"),
        DisplayName("Y Axis"),
        RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property YAxis() As GH_Vector3d_Wrapper
        Get
          With Owner.Value.Plane
            Return New GH_Vector3d_Wrapper(.YAxis, AddressOf Y_Changed)
          End With
        End Get
      End Property

      Private Sub Y_Changed(sender As GH_Vector3d_Wrapper, vector As Vector3d)
        Dim p = Owner.Value.Plane

        ' Same write-back pattern as the X axis, applied to the Y axis.
        Owner.Value.Plane = GH_PlaneModifier.Set_Y(p, vector)
      End Sub

      <Description("Plane Z-Axis"),
        Category("Geometry"),
        DisplayName("Z Axis"),
        RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property ZAxis() As GH_Vector3d_Wrapper
        Get
          With Owner.Value.Plane
            Return New GH_Vector3d_Wrapper(.ZAxis, AddressOf Z_Changed)
          End With
        End Get
      End Property

      Private Sub Z_Changed(sender As GH_Vector3d_Wrapper, vector As Vector3d)
        Dim p = Owner.Value.Plane

        ' Same write-back pattern as the X axis, applied to the Z axis.
        Owner.Value.Plane = GH_PlaneModifier.Set_Z(p, vector)
      End Sub

    End Class

#End Region

#Region "variables"
    ''' <summary>
    ''' Guid.Empty marks locally owned geometry; any other value names the referenced document
    ''' object.
    ''' </summary>
    Private m_ref_guid As Guid = Guid.Empty
#End Region
    ''' <summary>
    ''' Owned by this instance and disposed when replaced in LoadGeometry or when ReferenceID
    ''' changes to another id; it may be Nothing even for referenced data.
    ''' </summary>
    Private m_objref As ObjRef

  End Class

End Namespace
