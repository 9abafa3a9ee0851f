' Abstract goo base for Rhino annotations. It holds an annotation value, an optional model style,
' a reference id and a document ObjRef. Referenced data is pulled from the document by
' LoadGeometry, and every copy goes through DuplicateWithStyle, so the parent style and overrides
' travel with the geometry. Bounding-box corners, a styled display copy and a parent-style CRC are
' built lazily by Boundingbox and DrawViewportWires. ClearCaches drops them, and Read, Transform
' and LoadGeometry call it before changing the value. Baking and pushing resolve the style in the
' target context before duplicating the value.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.CompilerServices

Imports GH_IO.Serialization

Imports Rhino
Imports Rhino.Collections
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Runtime

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Annotations

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Defines a base class for Rhino Annotations.
  ''' </summary>
  Partial Public MustInherit Class GH_AnnotationBase
    Inherits GH_GeometricGoo(Of AnnotationBase)
    Implements IGH_GeometricGooWithObjRef, IGH_PreviewData, IGH_BakeAwareData, IGH_PushAwareContentGeometry

#Region "Constructors"

    Protected Sub New()
    End Sub
    ''' <summary>
    ''' The style defaults to the annotation's parent dimension style; a Nothing annotation is
    ''' tolerated through the null-conditional.
    ''' </summary>
    Protected Sub New(ByVal annotation As AnnotationBase)
      MyBase.New(annotation)

      m_style = annotation?.ParentDimensionStyle
    End Sub
    ''' <summary>
    ''' An explicit style wins; otherwise it falls back to the annotation's parent dimension style.
    ''' </summary>
    Protected Sub New(ByVal annotation As AnnotationBase, ByVal style As ModelAnnotationStyle)
      MyBase.New(annotation)

      m_style = If(style, annotation?.ParentDimensionStyle)
    End Sub
    ''' <summary>
    ''' Reference-only construction leaves the value empty until LoadGeometry resolves the id.
    ''' </summary>
    Protected Sub New(ByVal ref_guid As Guid)
      m_ref_guid = ref_guid
    End Sub
    ''' <summary>
    ''' The value is deep-copied with its style, while the style and reference id are shared. The
    ''' ObjRef is not carried over, so the copy resolves its document separately.
    ''' </summary>
    Protected Sub New(ByVal other As GH_AnnotationBase)
      MyBase.New(GH_AnnotationBase.DuplicateWithStyle(other.m_value))
      m_style = other.m_style
      m_ref_guid = other.m_ref_guid
    End Sub
    ''' <summary>
    ''' Stores a fresh ObjRef built from the document and id only; the value stays empty until
    ''' LoadGeometry.
    ''' </summary>
    Protected Sub New(ByVal objectReference As ObjRef)
      m_ref_guid = objectReference.ObjectId
      m_objref = New ObjRef(objectReference.Document, objectReference.ObjectId)
    End Sub

    ''' <summary>
    ''' Returns a new ObjRef rather than the stored one. Without a stored ObjRef it falls back to a
    ''' document-less ObjRef for ReferenceID, and returns Nothing when neither exists.
    ''' </summary>
    Private Overloads Function GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      If m_objref IsNot Nothing Then
        Return New ObjRef(m_objref)
      ElseIf ReferenceID <> Guid.Empty Then
        Return New ObjRef(CType(Nothing, RhinoDoc), ReferenceID)
      End If
      Return Nothing
    End Function

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateAnnotation()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateAnnotation()
    End Function

    ''' <summary>
    ''' Clones the annotation and attaches a parent style, chosen in order: the explicit argument,
    ''' then the original's parent style, then the active document's current style. Overrides are
    ''' reapplied from the original's DimensionStyle only when the original has property overrides.
    ''' When no style is found, the plain duplicate is returned.
    ''' </summary>
    Private Shared Function DuplicateWithStyle(ByVal annotation As AnnotationBase, Optional ByVal parentDimensionStyle As DimensionStyle = Nothing) As AnnotationBase
      If annotation Is Nothing Then Return Nothing
      Dim clone As AnnotationBase = DirectCast(annotation.Duplicate(), AnnotationBase)
      Dim source As DimensionStyle = If(parentDimensionStyle, If(annotation.ParentDimensionStyle, Instances.ActiveRhinoDoc?.DimStyles.Current))
      If source IsNot Nothing Then
        clone.ParentDimensionStyle = source
        If annotation.HasPropertyOverrides Then
          clone.SetOverrideDimStyle(annotation.DimensionStyle)
        End If
      End If
      Return clone
    End Function

#End Region

#Region "Members"


    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return (m_value IsNot Nothing) AndAlso m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Return GH_Format.FormatAnnotationValidity(m_value, TypeName)
      End Get
    End Property

    ''' <summary>
    ''' The value is assumed non-null; both bounding-box members check it first. A temporary copy is
    ''' moved into world XY so its box is aligned with the annotation plane. The corners are then
    ''' scaled by DimensionScale about the origin (t_ * s applies s first) and mapped back. An
    ''' invalid box caches an empty array, which stays until ClearCaches.
    ''' </summary>
    Private ReadOnly Property Corners As Point3d()
      Get
        If m_corners Is Nothing Then
          Using annotation As AnnotationBase = DuplicateWithStyle(m_value)
            Dim t As Transform = Rhino.Geometry.Transform.ChangeBasis(Plane.WorldXY, m_value.Plane)
            annotation.Transform(t)
            Dim bbox As BoundingBox = annotation.GetBoundingBox(True)

            Dim t_ As Transform = Rhino.Geometry.Transform.ChangeBasis(m_value.Plane, Plane.WorldXY)
            Dim s As Transform = Rhino.Geometry.Transform.Scale(Point3d.Origin, annotation.DimensionScale)

            m_corners = If(bbox.IsValid, bbox.GetCorners.Select(Of Point3d)(Function(x) t_ * s * x).ToArray, Array.Empty(Of Point3d))
          End Using
        End If
        Return m_corners
      End Get
    End Property
    Public Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        If m_value Is Nothing Then Return BoundingBox.Empty
        Return New BoundingBox(Me.Corners)
      End Get
    End Property
    ''' <summary>
    ''' Transforms the cached plane-aligned corners, so the box encloses the rotated annotation box
    ''' rather than the exact geometry.
    ''' </summary>
    Public Overloads Overrides Function GetBoundingBox(ByVal xform As Transform) As BoundingBox
      If m_value Is Nothing Then Return BoundingBox.Empty
      Return New BoundingBox(Me.Corners, xform)
    End Function

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Rhino Annotation"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Annotation"
      End Get
    End Property

    ''' <summary>
    ''' Builds a new DimensionStyle holding only the fields overridden on the value; returns Nothing
    ''' when there are no overrides.
    ''' </summary>
    Public Function GetOverrides() As DimensionStyle
      If (m_value IsNot Nothing) AndAlso m_value.HasPropertyOverrides Then
        Return ModelAnnotationStyle.FieldsCopy(m_value.DimensionStyle, New DimensionStyle, Function([field] As DimensionStyle.Field) m_value.IsPropertyOverridden([field]))
      End If
      Return Nothing
    End Function
    ''' <summary>
    ''' A value with no style id is first given the Unset style's id so the override call has an id
    ''' to attach to. The result comes from SetOverrideDimStyle.
    ''' </summary>
    Public Function SetOverrides(ByVal style As DimensionStyle) As Boolean
      If m_value Is Nothing Then Return False
      If style Is Nothing Then Return False
      'Match ids just in case
      If m_value.DimensionStyleId = Guid.Empty Then
        m_value.DimensionStyleId = ModelAnnotationStyle.Unset.Id.Value
      End If
      Return m_value.SetOverrideDimStyle(style)
    End Function

    Public Property Style As ModelAnnotationStyle
      Get
        Return m_style
      End Get
      Set(value As ModelAnnotationStyle)
        m_style = value
      End Set
    End Property

    ''' <summary>
    ''' The setter rewrites RichText only when the plain text actually differs, so assigning the
    ''' same text keeps existing formatting.
    ''' </summary>
    Friend Overridable Property PlainText As String
      Get
        Return m_value?.PlainTextWithFields
      End Get
      Set(value As String)
        If m_value IsNot Nothing AndAlso Not String.Equals(m_value.PlainTextWithFields, value) Then
          m_value.RichText = AnnotationBase.PlainTextToRtf(value)
        End If
      End Set
    End Property
    Public Overrides Function ToString() As String
      If Value Is Nothing Then Return "Null Annotation"
      Dim str As String = String.Empty
      If Me.IsReferencedGeometry Then
        str = "Referenced "
      End If
      Return String.Format("{0}Annotation", str)
    End Function

    ''' <summary>
    ''' The display copy is dropped only when it is a separate object from the value. Resetting the
    ''' CRC to zero makes the next draw compare the current document style against zero.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()
      If (Not Object.ReferenceEquals(m_value, m_display)) Then
        Me.m_display = Nothing
      End If
      Me.m_corners = Nothing
      Me.m_parent_crc = 0UI
    End Sub

#End Region

#Region "Public Interface"

    Public Overrides Property ReferenceID As Guid
      Get
        Return m_ref_guid
      End Get
      Set(ByVal id As Guid)
        ' Changing the id disposes an ObjRef that points at another object, so LoadGeometry cannot
        ' reuse a stale reference.
        m_ref_guid = id
        If (m_objref IsNot Nothing) AndAlso m_objref.ObjectId <> m_ref_guid Then
          m_objref.Dispose() : m_objref = Nothing
        End If
      End Set
    End Property
#End Region

#Region "Properties"

    ''' <summary>
    ''' Requires both a value and a style; a Nothing style reports not loaded even when geometry is
    ''' present. A referenced style must also have its data loaded.
    ''' </summary>
    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        If m_value Is Nothing Then Return False
        Return (m_style IsNot Nothing) AndAlso (Not m_style.IsReferencedData OrElse m_style.IsReferencedDataLoaded)
      End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' A stored ObjRef with a document is preferred over the base loading path.
    ''' </summary>
    Public Overrides Function LoadGeometry() As Boolean
      If m_objref?.Document IsNot Nothing Then
        Return LoadGeometry(m_objref)
      Else
        Return MyBase.LoadGeometry()
      End If
    End Function
    ''' <summary>
    ''' Only referenced goo reloads. The return value reflects IsGeometryLoaded, which also depends
    ''' on the style, not just whether the object was found.
    ''' </summary>
    Public Overrides Function LoadGeometry(ByVal doc As RhinoDoc) As Boolean
      If Me.IsReferencedGeometry Then
        LoadGeometry(New ObjRef(doc, Me.ReferenceID))
      End If
      Return Me.IsGeometryLoaded
    End Function
    ''' <summary>
    ''' Caches are cleared first so corners and the display copy of the old value do not survive.
    ''' The goo takes ownership of the reference and disposes a previous different one. It works on
    ''' a styled copy of the document geometry, and looks up the style in the reference's document
    ''' by style id. It returns False when the object is missing or is not an annotation.
    ''' </summary>
    Private Overloads Function LoadGeometry(ByVal reference As ObjRef) As Boolean
      ClearCaches()
      If (Not Object.ReferenceEquals(reference, m_objref)) Then
        m_objref?.Dispose()
        m_objref = reference
      End If
      Dim obj As RhinoObject = reference.Object
      m_value = DuplicateWithStyle(TryCast(If(obj Is Nothing, Nothing, obj.Geometry), AnnotationBase))
      If m_value IsNot Nothing Then
        m_style = reference.Document.DimStyles.FindId(m_value.DimensionStyleId)
      End If
      Return (m_value IsNot Nothing)
    End Function

    ''' <param name="xform">Transformation to apply.</param>
    ''' <returns>The transformed geometry or Nothing on error.</returns>
    Public Overrides Function Transform(ByVal xform As Transform) As IGH_GeometricGoo
      ' Transforms that are not similarities, such as non-uniform scaling, need MakeDeformable
      ' first. The value is modified in place and Me is returned. Clearing ReferenceID detaches
      ' the goo from its document object and disposes a stored ObjRef.
      If Not IsValid Then Return Nothing
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then
        m_value.MakeDeformable()
      End If
      m_value.Transform(xform)
      Me.ReferenceID = Guid.Empty
      ClearCaches()
      Return Me
    End Function
    ''' <summary>
    ''' Approximates the morph with a rigid plane-to-plane map: a world-XY plane at the bounding-box
    ''' center is morphed, and the annotation follows it. For example, a morph lifting that center
    ''' by 5 along Z moves the annotation up 5. A failed morph leaves the plane unchanged, giving an
    ''' identity transform.
    ''' </summary>
    Public Overrides Function Morph(ByVal xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      Dim bbox As BoundingBox = m_value.GetBoundingBox(True)

      Dim basePlane As Plane = Plane.WorldXY
      basePlane.Origin = bbox.Center
      Dim pullback As Plane = basePlane
      If Not xmorph.Morph(pullback) Then pullback = basePlane

      Return Me.Transform(Rhino.Geometry.Transform.PlaneToPlane(basePlane, pullback))
    End Function


    ''' <summary>
    ''' Both arguments must be non-null. The direct casts of right rely on the AnnotationType check
    ''' at the start. Dimensions compare user text plus type-specific points, and other annotations
    ''' compare text with fields plus leader points. After that, the parent style names and the
    ''' style attributes must match.
    ''' </summary>
    Friend Shared Function GeometryEquals(ByVal left As AnnotationBase, ByVal right As AnnotationBase) As Boolean
      If left.AnnotationType <> right.AnnotationType Then Return False
      If left.Plane <> right.Plane Then Return False

      If TypeOf left Is Dimension Then
        Dim d1 As Dimension = DirectCast(left, Dimension)
        Dim d2 As Dimension = DirectCast(right, Dimension)
        If d1.PlainUserText <> d2.PlainUserText Then Return False
        If TypeOf d1 Is LinearDimension Then
          'We know that right must be of the same type
          Dim ld1 As LinearDimension = DirectCast(left, LinearDimension)
          Dim ld2 As LinearDimension = DirectCast(right, LinearDimension)
          If ld1.ExtensionLine1End <> ld2.ExtensionLine1End Then Return False
          If ld1.ExtensionLine2End <> ld2.ExtensionLine2End Then Return False
          If ld1.Arrowhead1End <> ld2.Arrowhead1End Then Return False
          If ld1.Arrowhead2End <> ld2.Arrowhead2End Then Return False
          If ld1.DimensionLinePoint <> ld2.DimensionLinePoint Then Return False
        ElseIf TypeOf d1 Is AngularDimension Then
          'We know that right must be of the same type
          Dim ad1 As AngularDimension = DirectCast(left, AngularDimension)
          Dim ad2 As AngularDimension = DirectCast(right, AngularDimension)
          If ad1.CenterPoint <> ad2.CenterPoint Then Return False
          If ad1.DefPoint1 <> ad2.DefPoint1 Then Return False
          If ad1.DefPoint2 <> ad2.DefPoint2 Then Return False
          If ad1.DimlinePoint <> ad2.DimlinePoint Then Return False
          If ad1.ArrowPoint1 <> ad2.ArrowPoint1 Then Return False
          If ad1.ArrowPoint2 <> ad2.ArrowPoint2 Then Return False
        ElseIf TypeOf d1 Is RadialDimension Then
          'We know that right must be of the same type
          Dim rd1 As RadialDimension = DirectCast(left, RadialDimension)
          Dim rd2 As RadialDimension = DirectCast(right, RadialDimension)
          If rd1.CenterPoint <> rd2.CenterPoint Then Return False
          If rd1.RadiusPoint <> rd2.RadiusPoint Then Return False
          If rd1.DimlinePoint <> rd2.DimlinePoint Then Return False
          If rd1.KneePoint <> rd2.KneePoint Then Return False
        ElseIf TypeOf d1 Is OrdinateDimension Then
          'We know that right must be of the same type
          Dim od1 As OrdinateDimension = DirectCast(left, OrdinateDimension)
          Dim od2 As OrdinateDimension = DirectCast(right, OrdinateDimension)
          If od1.Direction <> od2.Direction Then Return False
          If od1.DefPoint <> od2.DefPoint Then Return False
          If od1.LeaderPoint <> od2.LeaderPoint Then Return False
          If od1.KinkPoint1 <> od2.KinkPoint1 Then Return False
          If od1.KinkPoint2 <> od2.KinkPoint2 Then Return False
          If od1.KinkOffset1 <> od2.KinkOffset1 Then Return False
          If od1.KinkOffset2 <> od2.KinkOffset2 Then Return False
        ElseIf TypeOf d1 Is Centermark Then
          'We know that right must be of the same type
          Dim cm1 As Centermark = DirectCast(left, Centermark)
          Dim cm2 As Centermark = DirectCast(right, Centermark)
          If cm1.Radius <> cm2.Radius Then Return False
        End If
      Else
        'Assert plain text with fields
        If left.PlainTextWithFields <> right.PlainTextWithFields Then Return False
        'Leader points
        If TypeOf left Is Leader Then
          'We know that right must be of the same type
          Dim p0 As Point2d() = DirectCast(left, Leader).Points2D
          Dim p1 As Point2d() = DirectCast(right, Leader).Points2D
          ' Leader points must agree in count and then pairwise in order.
          If p0.Length <> p1.Length Then Return False
          For i As Integer = 0 To p0.Length - 1
            If p0(i) <> p1(i) Then Return False
          Next
        End If
      End If

      ' Names compare case-insensitively, and two annotations without a parent style pass this
      ' check because both names are Nothing.
      If Not String.Equals(left.ParentDimensionStyle?.Name, right.ParentDimensionStyle?.Name, StringComparison.OrdinalIgnoreCase) Then Return False

      Dim av1 As ModelAnnotationStyle.Attributes = ModelAnnotationStyle.Attributes.From(left, Nothing)
      Dim av2 As ModelAnnotationStyle.Attributes = ModelAnnotationStyle.Attributes.From(right, Nothing)
      If Object.Equals(av1, av2) Then
        Return True
      End If
      Return False
    End Function

    ''' <summary>
    ''' Writes RefID, the annotation, then Style; Read consumes them in the same order.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      writer.SetGuid("RefID", m_ref_guid)
      GH_Convert.WriteCommonObject(Of AnnotationBase)(writer, m_value)
      ModelData.Write(writer, "Style", m_style)
      Return True
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ClearCaches()
      ' Assigning through the property disposes an ObjRef that no longer matches the stored id.
      Me.ReferenceID = reader.GetGuid("RefID")
      GH_Convert.ReadCommonObject(Of AnnotationBase)(reader, m_value)
      ModelData.Read(reader, "Style", m_style)
      Return True
    End Function

#End Region

#Region "Fields"

#End Region

#Region "Preview"

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Me.Boundingbox
      End Get
    End Property
    Public Sub DrawViewportMeshes(ByVal args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      'Does not draw Mesh
    End Sub
    ''' <summary>
    ''' The display copy is created lazily. It is restyled only when neither the value nor the goo
    ''' has a style and a document is available. A change is detected by style id or by the CRC of
    ''' the document's current style. Text fields are re-evaluated only after such a change, and a
    ''' failed TryFormat keeps the existing text.
    ''' </summary>
    Public Sub DrawViewportWires(ByVal args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If m_value Is Nothing OrElse Not m_value.IsValid Then Return

      Dim doc As RhinoDoc = If(m_objref?.Document, If(args.Document?.RhinoDocument, Instances.ActiveRhinoDoc))

      Dim dirty As Boolean = False
      If m_display Is Nothing Then
        m_display = Me.CreateDisplay(m_value)
        dirty = True
      End If
      If m_value.ParentDimensionStyle Is Nothing AndAlso Style Is Nothing AndAlso doc IsNot Nothing Then
        Using parentStyle As DimensionStyle = doc.DimStyles.Current
          Dim crc As UInteger = parentStyle.DataCRC(0UI)
          If m_display.DimensionStyleId <> parentStyle.Id OrElse m_parent_crc <> crc Then
            m_parent_crc = crc
            m_display.ParentDimensionStyle = parentStyle
            If m_value.HasPropertyOverrides Then
              ' The value's overridden fields are copied onto the display first, then
              ' FieldsOverrideAll is applied to the resulting display style.
              m_display.SetOverrideDimStyle(ModelAnnotationStyle.FieldsCopy(m_value.DimensionStyle, New DimensionStyle, Function([field] As DimensionStyle.Field) m_value.IsPropertyOverridden([field])))
              m_display.SetOverrideDimStyle(ModelAnnotationStyle.FieldsOverrideAll(m_display.DimensionStyle))
            End If
            dirty = True
          End If
        End Using
      End If
      If dirty AndAlso doc IsNot Nothing Then
        ' Dimensions format their TextFormula against the parent style, while other annotations
        ' format their RichText against their own style.
        Dim [dim] As Dimension = TryCast(m_display, Dimension)
        If [dim] IsNot Nothing Then
          Dim format As String = [dim].TextFormula
          If Not String.IsNullOrWhiteSpace(format) Then
            Dim result As String = format
            If TextFields.TryFormat(format, doc, result) Then
              m_display.SetRichText(result, m_display.ParentDimensionStyle)
            End If
          End If
        Else
          Dim format As String = m_display.RichText
          If Not String.IsNullOrWhiteSpace(format) Then
            Dim result As String = format
            If TextFields.TryFormat(format, doc, result) Then
              m_display.SetRichText(result, m_display.DimensionStyle)
            End If
          End If
        End If
      End If

      args.Pipeline.DrawAnnotation(m_display, args.Color)
    End Sub
    ''' <summary>
    ''' Uses a shallow duplicate. When a style source exists (the parent style, else the goo Style),
    ''' the copy's id is set to Unset. Every field the annotation does not override is then copied
    ''' from the source into the annotation's style and applied as an override.
    ''' </summary>
    Friend Function CreateDisplay(annotation As AnnotationBase) As AnnotationBase
      Dim copy As AnnotationBase = DirectCast(annotation.DuplicateShallow(), AnnotationBase)
      Dim source As DimensionStyle = If(annotation.ParentDimensionStyle, Style?.ToDimensionStyle(Nothing))
      If source IsNot Nothing Then
        copy.DimensionStyleId = ModelAnnotationStyle.Unset.Id.Value
        copy.SetOverrideDimStyle(ModelAnnotationStyle.FieldsCopy(source, annotation.DimensionStyle, Function([field] As DimensionStyle.Field) Not annotation.IsPropertyOverridden([field])))
      End If
      Return copy
    End Function

#End Region

#Region "Baking"

    ''' <summary>
    ''' Rejects a missing value. An invalid value is baked only if the user agrees. The style must
    ''' resolve in the bake context, and success means Objects.Add returned a non-empty id.
    ''' </summary>
    Public Overloads Function BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Value Is Nothing Then Return False
      If (Not Me.IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(Me.TypeName.ToLowerInvariant)) Then Return False
      Dim context As PushContentContext = PushContentContext.Bake.Content(doc, att)
      Dim geometry As GeometryBase = Nothing
      If Not PushGeometry(context, geometry) Then Return False

      obj_guid = doc.Objects.Add(geometry, att)
      Return (obj_guid <> Guid.Empty)
    End Function
    ''' <summary>
    ''' Fails when the style cannot be pushed to the context. Otherwise a fresh styled copy is
    ''' produced, so the pushed geometry is independent of this goo.
    ''' </summary>
    Private Function PushGeometry(context As PushContentContext, ByRef geometry As GeometryBase) As Boolean Implements IGH_PushAwareContentGeometry.PushGeometry
      Dim dimStyle As DimensionStyle = ModelAnnotationStyle.PushReference(context, m_style)
      If dimStyle Is Nothing Then Return False
      geometry = DuplicateWithStyle(m_value, dimStyle)
      Return True
    End Function

#End Region

#Region "Scripting"

    Public Overrides Function ScriptVariable() As Object
      ' Scripts receive a copy carrying the goo's style converted to a DimensionStyle.
      Return DuplicateWithStyle(m_value, m_style?.ToDimensionStyle(Nothing))
    End Function

#End Region

#Region "Proxies"

    Public Class GH_AnnotationBaseProxy(Of T As GH_AnnotationBase)
      Inherits GH_GooProxy(Of T)

      Public Sub New(Value As T)
        MyBase.New(Value)
      End Sub

      <Description("Object ID of referenced annotation")>
      <Category("Reference")>
      <DisplayName("Object ID")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property ObjectID As String
        Get
          If Owner.IsReferencedGeometry Then
            Return $"{Owner.ReferenceID}"
          Else
            Return "none"
          End If
        End Get
        Set(value As String)
          ' Only referenced goo accepts a new id. Text that is not a valid Guid throws before
          ' assignment and is swallowed, leaving the previous reference intact.
          If Owner.IsReferencedGeometry Then
            Try
              Dim referenceId As Guid = New Guid(value)
              Owner.ReferenceID = referenceId
              Owner.ClearCaches()
              Owner.LoadGeometry()
            Catch ex As Exception
            End Try
          End If
        End Set
      End Property

      <Description("Annotation Style")>
      <Category("Geometry")>
      Public ReadOnly Property Style As String
        Get
          ' Returns an empty string for invalid goo and Nothing when no style is assigned.
          If Not Owner.IsValid Then Return String.Empty
          If Owner.Style Is Nothing Then Return Nothing
          Return Owner.Style?.Path
        End Get
      End Property

      <Description("Annotation Text")>
      <Category("Geometry")>
      Public ReadOnly Property PlainText As String
        Get
          If Not Owner.IsValid Then Return String.Empty
          Return Owner.PlainText
        End Get
      End Property

      <Description("Annotation Type")>
      Public ReadOnly Property AnnotationType As AnnotationType
        Get
          ' Invalid goo reports Unset instead of reading from the value.
          If Not Owner.IsValid Then Return AnnotationType.[Unset]
          Return Owner.Value.AnnotationType
        End Get
      End Property

    End Class
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_AnnotationBaseProxy(Of GH_AnnotationBase)(Me)
    End Function

#End Region

  End Class

End Namespace
