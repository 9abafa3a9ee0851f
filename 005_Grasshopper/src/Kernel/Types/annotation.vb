' Wraps Rhino annotations, clipping planes, hatches, block instances and lights as Grasshopper
' geometric goo. Each class keeps one RhinoCommon object in m_value, duplicates it when the goo is
' copied, and adds preview drawing, baking into a RhinoDoc, pushing, casting and a property-grid
' proxy. GH_AnnotationBase holds the shared annotation logic. GH_Leader and the abstract
' GH_Dimension build on it, and the centermark, linear, ordinate and radial classes narrow Value
' further with Shadows properties; their copy constructors are what DuplicateAnnotation calls.
' Hatch, instance reference and light goo can be tied to a document object through ReferenceID.
' For those, ClearCaches drops the geometry and LoadGeometry duplicates it back from the document,
' the order each proxy's ObjectID setter follows.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.InteropServices

Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Display

Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Utility
Imports Grasshopper.Rhinoceros.Annotations
Imports Grasshopper.Rhinoceros.Drafting
Imports Grasshopper.Rhinoceros.Model

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Holds one annotation in m_value and its style in m_style. Subclasses supply
  ''' DuplicateAnnotation and shadow Value with a narrower type; bounding boxes, drawing, baking and
  ''' casting stay here at the AnnotationBase level.
  ''' </summary>
  Public MustInherit Class GH_AnnotationBase
    Inherits GH_GeometricGoo(Of AnnotationBase)
    Implements IGH_GeometricGooWithObjRef
    Implements IGH_PreviewData
    Implements IGH_BakeAwareData
    Implements Grasshopper.Rhinoceros.IGH_PushAwareContentGeometry

    ''' <summary>
    ''' Backs both the Overrides and the Style property, so setting either one changes what the
    ''' other returns.
    ''' </summary>
    Private m_style As ModelAnnotationStyle

    Private Function GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      Return Nothing
    End Function

#Region "operators & methods"

    ''' <summary>
    ''' Duplicate and DuplicateGeometry both end in the subclass's DuplicateAnnotation. Each shown
    ''' subclass answers that with its own copy constructor, so a copy keeps the concrete wrapper
    ''' type instead of this abstract base.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateGeometry()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateAnnotation()
    End Function
    Public MustOverride Function DuplicateAnnotation() As GH_AnnotationBase

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return True
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        Return String.Empty
      End Get
    End Property
    ''' <summary>
    ''' Measures a duplicate from CreateDisplay rather than m_value itself. With no annotation the
    ''' box stays BoundingBox.Unset; the True argument asks for an accurate box rather than a quick
    ''' estimate.
    ''' </summary>
    Public Overrides ReadOnly Property Boundingbox() As BoundingBox
      Get
        Dim bbox As BoundingBox = BoundingBox.Unset
        Dim ann As AnnotationBase = CreateDisplay(m_value, Nothing)
        If ann IsNot Nothing Then
          bbox = ann.GetBoundingBox(True)
        End If
        Return bbox
      End Get
    End Property
    ''' <summary>
    ''' Also measures through a CreateDisplay duplicate, so xform only affects the measurement and
    ''' m_value is not moved. With no annotation it returns BoundingBox.Empty.
    ''' </summary>
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      Dim ann As AnnotationBase = CreateDisplay(m_value, Nothing)
      If ann Is Nothing Then Return BoundingBox.Empty
      Return ann.GetBoundingBox(xform)
    End Function

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Represents a drawing annotation"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "RhinoAnnotation"
      End Get
    End Property

    ''' <summary>
    ''' EditorBrowsableState.Never hides this and SetOverrides from code completion. The style this
    ''' wrapper carries is read and written through the Overrides or Style property.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function GetOverrides() As DimensionStyle
      Return Nothing
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Function SetOverrides(style As DimensionStyle) As Boolean
      Return False
    End Function

    ''' <summary>
    ''' Returns and stores m_value with no copy, so a caller that edits the returned annotation
    ''' edits this goo's data; call Duplicate first when a separate value is needed.
    ''' </summary>
    Public Overrides Property Value() As AnnotationBase
      Get
        Return m_value
      End Get
      Set(value As AnnotationBase)
        m_value = value
      End Set
    End Property

    ''' <summary>
    ''' The brackets are needed because Overrides is a VB keyword. It shares the m_style field with
    ''' Style.
    ''' </summary>
    Public Property [Overrides] As ModelAnnotationStyle
      Get
        Return m_style
      End Get
      Set(value As ModelAnnotationStyle)
        m_style = value
      End Set
    End Property

    Public Property Style As ModelAnnotationStyle
      Get
        Return m_style
      End Get
      Set(value As ModelAnnotationStyle)
        m_style = value
      End Set
    End Property

    ''' <summary>
    ''' Reading goes straight to m_value.PlainText, so it needs an annotation to be present. Writing
    ''' is applied only when the value is a Leader or a TextEntity and is skipped for any other
    ''' annotation kind. GH_Dimension overrides both sides to handle dimensions with null checks.
    ''' </summary>
    Friend Overridable Property PlainText As String
      Get
        Return m_value.PlainText
      End Get
      Set
        ' Attempt to set the annotation text
        Dim leaderValue As Leader = TryCast(m_value, Leader)
        If leaderValue IsNot Nothing Then
          leaderValue.PlainText = Value
          Exit Property
        End If
        Dim textValue As TextEntity = TryCast(m_value, TextEntity)
        If textValue IsNot Nothing Then
          textValue.PlainText = Value
          Exit Property
        End If
      End Set
    End Property

    ''' <summary>
    ''' Builds "Rhino " followed by TypeName, e.g. "Rhino RhinoAnnotation" for this base class's
    ''' TypeName. The concrete subclasses shown replace it with short fixed names such as "Leader".
    ''' </summary>
    Public Overrides Function ToString() As String
      If Not IsValid Then Return "Invalid Annotation"
      Return "Rhino " & TypeName
    End Function

#End Region

#Region "properties"

    Public Overrides Property ReferenceID As Guid
      Get
        Return Guid.Empty
      End Get
      Set
        Return
      End Set
    End Property
    Public Overrides Sub ClearCaches()
      Return
    End Sub
    ''' <summary>
    ''' Loaded only means m_value is set.
    ''' </summary>
    Public Overrides ReadOnly Property IsGeometryLoaded() As Boolean
      Get
        Return m_value IsNot Nothing
      End Get
    End Property
    Public Overrides Function LoadGeometry() As Boolean
      Return False
    End Function
    Public Overrides Function LoadGeometry(ByVal doc As RhinoDoc) As Boolean
      Return False
    End Function

#End Region

#Region "transformation methods"

    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      Return Nothing
    End Function
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      Return Nothing
    End Function

#End Region

#Region "unique functionality"

    Friend Shared Function GeometryEquals(left As AnnotationBase, right As AnnotationBase) As Boolean
      Return left Is Nothing AndAlso right Is Nothing
    End Function

    ''' <summary>
    ''' Crosses value with world Z, then falls back to X and then Y when the result is nearly zero,
    ''' which happens when value lies almost along the axis just tried. The tolerance is compared
    ''' with the squared length, so the default 1e-9 rejects results shorter than about 3.2e-5.
    ''' Example: (0,0,1) cross Z is (0,0,0), so X is tried and (0,1,0) comes back; (1,0,0) cross Z
    ''' gives (0,-1,0) straight away. The result is not unitized.
    ''' </summary>
    Friend Shared Function PerpVector(value As Vector3d, Optional tolerance As Double = 0.000000001) As Vector3d
      Dim cross As Vector3d = Vector3d.CrossProduct(value, Vector3d.ZAxis)
      If Not (cross.SquareLength < tolerance) Then Return cross
      cross = Vector3d.CrossProduct(value, Vector3d.XAxis)
      If Not (cross.SquareLength < tolerance) Then Return cross
      ' Reached only when both earlier products fall under the tolerance. Since no nonzero
      ' direction is parallel to both Z and X, that means value itself is very short, and this
      ' product is just as short; a zero input returns the zero vector.
      Return Vector3d.CrossProduct(value, Vector3d.YAxis)
    End Function

#End Region

#Region "serialization methods"

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      Return True
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Return True
    End Function

#End Region

#Region "rendering"

    ''' <summary>
    ''' Preview clipping uses the same duplicate-based box as Boundingbox.
    ''' </summary>
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Boundingbox
      End Get
    End Property
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      ' Annotations do not draw meshes.
    End Sub
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If Not IsValid Then Return

      ' Draws a duplicate, so the display pipeline never touches m_value. RhinoDoc.ActiveDoc is
      ' passed along and can be Nothing when no document is open.
      Dim display As AnnotationBase = CreateDisplay(Value, RhinoDoc.ActiveDoc)
      If display Is Nothing Then
        Return
      End If

      ' Annotations are drawn in the wire pass in the preview colour; the mesh pass draws nothing
      ' for them.
      args.Pipeline.DrawAnnotation(display, args.Color)
    End Sub
    ''' <summary>
    ''' Returns a duplicate of annotation, or Nothing for a Nothing input. TryCast yields Nothing
    ''' rather than throwing if Duplicate returns some other geometry type. Boundingbox,
    ''' GetBoundingBox and DrawViewportWires all go through here, so none of them act on the stored
    ''' value.
    ''' </summary>
    Friend Function CreateDisplay(annotation As AnnotationBase, document As RhinoDoc) As AnnotationBase
      If annotation Is Nothing Then
        Return Nothing
      End If

      Dim ann As AnnotationBase = TryCast(annotation.Duplicate(), AnnotationBase)
      Return ann
    End Function
    ''' <summary>
    ''' Bakes a duplicate, so later edits to this goo do not reach the baked object. Missing
    ''' attributes are replaced by the document defaults. Success is judged by the returned id,
    ''' which Objects.Add sets to Guid.Empty on failure.
    ''' </summary>
    Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If doc Is Nothing OrElse m_value Is Nothing Then
        Return False
      End If

      ' DirectCast throws if the duplicate is not an AnnotationBase, where CreateDisplay would
      ' return Nothing instead.
      Dim annotation As AnnotationBase = DirectCast(m_value.Duplicate(), AnnotationBase)
      If att Is Nothing Then
        att = doc.CreateDefaultAttributes()
      End If

      obj_guid = doc.Objects.Add(annotation, att)
      Return obj_guid <> Guid.Empty
    End Function

#End Region

    ''' <summary>
    ''' Hands out the stored annotation itself, not a copy. The out value is written even when it is
    ''' Nothing, and the return value tells the caller whether anything was produced.
    ''' </summary>
    Private Function PushGeometry(context As Rhinoceros.PushContentContext, <Out> ByRef geometry As GeometryBase) As Boolean Implements Rhinoceros.IGH_PushAwareContentGeometry.PushGeometry
      geometry = Value
      Return Value IsNot Nothing
    End Function

    ''' <summary>
    ''' Scripts receive the raw annotation object, not this wrapper and not a copy.
    ''' </summary>
    Public Overrides Function ScriptVariable() As Object
      Return Value
    End Function

    ''' <summary>
    ''' With no value this fails at once, without asking the base class. If the annotation already
    ''' is a T (e.g. T is Leader and the value is a Leader), it is returned as is. Any other target
    ''' type is left to the base conversion.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If Value Is Nothing Then
        Return False
      End If

      ' Boxing through CObj is needed because VB cannot convert an AnnotationBase directly to an
      ' unconstrained generic T.
      If TypeOf Value Is T Then
        target = CType(CObj(Value), T)
        Return True
      End If
      Return MyBase.CastTo(Of T)(target)
    End Function

    ''' <summary>
    ''' The proxy is built on this goo, so the property grid reads live values from it through
    ''' Parent.
    ''' </summary>
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_AnnotationBaseProxy(Of GH_AnnotationBase)(Me)
    End Function

    ''' <summary>
    ''' Generic over the goo type so that subclass proxies such as GH_DimensionProxy reuse these
    ''' properties while Parent keeps its narrower type. The ComponentModel attributes set the grid
    ''' label, tooltip and group, and RefreshProperties.All makes the grid re-read every property
    ''' after this one changes.
    ''' </summary>
    Public Class GH_AnnotationBaseProxy(Of T As {GH_AnnotationBase})
      Inherits GH_GooProxy(Of T)

      <Description("Object ID of referenced annotation")>
      <Category("Reference")>
      <DisplayName("Object ID")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property ObjectID As String
        Get
          Return Parent.ReferenceID.ToString()
        End Get
        Set
          ' Text that Guid.TryParse rejects is ignored and the current reference stays as it was.
          ' Otherwise the id is stored before ClearCaches and LoadGeometry run, because both of
          ' them work from the current ReferenceID.
          Dim id As Guid = Guid.Empty
          If Not Guid.TryParse(Value, id) Then
            Return
          End If

          Parent.ReferenceID = id
          Parent.ClearCaches()
          Parent.LoadGeometry()
        End Set
      End Property

      <DisplayName("Annotation Style")>
      <Description("Annotation Style")>
      <Category("Style")>
      Public ReadOnly Property AnnotationStyle As String
        Get
          ' A missing style shows as an empty string, so the grid gets a blank cell rather than an
          ' exception.
          If Parent.Style Is Nothing Then Return String.Empty
          Return Parent.Style.ToString()
        End Get
      End Property

      <DisplayName("Annotation Type")>
      <Description("Annotation Type")>
      <Category("Style")>
      Public ReadOnly Property AnnotationType As AnnotationType
        Get
          Return Parent.Value.AnnotationType
        End Get
      End Property

      <Description("Annotation Text")>
      <Category("Geometry")>
      Public ReadOnly Property PlainText As String
        Get
          ' Goes through the overridable PlainText, so a dimension's proxy shows GH_Dimension's
          ' null-checked text.
          Return Parent.PlainText
        End Get
      End Property
    End Class
  End Class


  ''' <summary>
  ''' Narrows GH_Dimension to Centermark. The constructors take a centermark with an optional style,
  ''' copy another GH_Centermark, or pass an id or object reference on to GH_Dimension.
  ''' </summary>
  Public Class GH_Centermark
    Inherits GH_Dimension

    Public Sub New()
    End Sub
    Public Sub New(centermark As Centermark)
      Me.New(centermark, Nothing)
    End Sub
    ''' <summary>
    ''' A Nothing style is skipped, so m_style keeps what it already holds, which for a new object
    ''' is Nothing.
    ''' </summary>
    Public Sub New(centermark As Centermark, style As ModelAnnotationStyle)
      Value = centermark
      If style IsNot Nothing Then
        Me.Style = style
      End If
    End Sub
    ''' <summary>
    ''' Duplicates the other goo's centermark so the two wrappers never share one geometry object; a
    ''' source with no value gives a copy with no value. Value here is the Centermark-typed shadow,
    ''' so DirectCast throws if the duplicate is some other type.
    ''' </summary>
    Public Sub New(other As GH_Centermark)
      If other.Value IsNot Nothing Then
        Value = DirectCast(other.Value.Duplicate(), Centermark)
      End If
      Style = other.Style
    End Sub

    Public Sub New(ref_guid As Guid)
      MyBase.New(ref_guid)
    End Sub
    Friend Sub New(objectReference As ObjRef)
      MyBase.New(objectReference)
    End Sub

    ''' <summary>
    ''' Both duplicate methods use the copy constructor. DuplicateAnnotation serves the base
    ''' Duplicate chain, and DuplicateCentermark returns the concrete type.
    ''' </summary>
    Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
      Return New GH_Centermark(Me)
    End Function
    Public Function DuplicateCentermark() As GH_Centermark
      Return New GH_Centermark(Me)
    End Function

    ''' <summary>
    ''' Reports Centermark as the held type, narrower than the Dimension reported by GH_Dimension.
    ''' </summary>
    Protected Overrides ReadOnly Property ValueType() As Type
      Get
        Return GetType(Centermark)
      End Get
    End Property
    ''' <summary>
    ''' Shadows, not Overrides. Through a GH_Centermark reference this returns a Centermark, or
    ''' Nothing if m_value holds another annotation kind. Code holding a GH_Dimension or
    ''' GH_AnnotationBase reference reaches the wider property of that class instead.
    ''' </summary>
    Public Shadows Property Value As Centermark
      Get
        Return TryCast(MyBase.Value, Centermark)
      End Get
      Set(value As Centermark)
        MyBase.Value = value
      End Set
    End Property
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Represents a drawing centermark annotation"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "RhinoCenterMark"
      End Get
    End Property
    Public Overrides Function ToString() As String
      Return "Centermark"
    End Function
    ''' <summary>
    ''' Both casts defer entirely to the base classes.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
      Return MyBase.CastFrom(source)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      Return MyBase.CastTo(Of T)(target)
    End Function
  End Class

  ''' <summary>
  ''' Wraps a ClippingPlaneSurface and keeps a ModelAnnotationStyle beside it. Validity only needs a
  ''' surface to be present, and LabelStyle is read and written straight through to the surface
  ''' geometry.
  ''' </summary>
  Public Class GH_ClippingPlane
    Inherits GH_GeometricGoo(Of ClippingPlaneSurface)
    Implements IGH_BakeAwareData
    Implements IGH_PreviewData
    Implements IGH_GeometricGooWithObjRef
    Implements Rhinoceros.IGH_PushAwareContentGeometry

    ''' <summary>
    ''' Stored only on this wrapper, not on the surface. DuplicateClippingPlane copies it along, and
    ''' the proxy shows it as text.
    ''' </summary>
    Private m_annotationStyle As ModelAnnotationStyle

    Private Function GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      Return Nothing
    End Function

#Region "Operators"

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateClippingPlane()
    End Function

    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateClippingPlane()
    End Function
    ''' <summary>
    ''' Duplicates the surface so the copy can be changed on its own, then carries the annotation
    ''' style over.
    ''' </summary>
    Public Function DuplicateClippingPlane() As GH_ClippingPlane
      Dim dup As New GH_ClippingPlane()
      If m_value IsNot Nothing Then
        dup.Value = DirectCast(m_value.Duplicate(), ClippingPlaneSurface)
      End If
      dup.AnnotationStyle = m_annotationStyle
      Return dup
    End Function

    ''' <summary>
    ''' Only the presence of a surface counts; the surface's own IsValid is not consulted, unlike in
    ''' GH_Hatch.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return m_value IsNot Nothing
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        If Not IsValid Then
          Return "No data on clipping plane"
        End If
        Return String.Empty
      End Get
    End Property

    ''' <summary>
    ''' Unset for a missing surface; otherwise the accurate box of the surface geometry.
    ''' </summary>
    Public Overrides ReadOnly Property Boundingbox() As BoundingBox
      Get
        If Not IsValid Then Return BoundingBox.Unset
        Return m_value.GetBoundingBox(True)
      End Get
    End Property
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If Not IsValid Then Return BoundingBox.Unset
      Return m_value.GetBoundingBox(xform)
    End Function

#End Region

#Region "Standard Properties"

    Public Overrides Property Value() As ClippingPlaneSurface
      Get
        Return m_value
      End Get
      Set(value As ClippingPlaneSurface)
        m_value = value
      End Set
    End Property

    ''' <summary>
    ''' Reads and writes the label style stored on the surface itself, so it needs a surface to be
    ''' present. A change reaches every holder of that same surface object.
    ''' </summary>
    Public Property LabelStyle As SectionLabelStyle
      Get
        Return m_value.LabelStyle
      End Get
      Set
        m_value.LabelStyle = Value
      End Set
    End Property

    ''' <summary>
    ''' Independent of the surface geometry.
    ''' </summary>
    Public Property AnnotationStyle As ModelAnnotationStyle
      Get
        Return m_annotationStyle
      End Get
      Set
        m_annotationStyle = Value
      End Set
    End Property

    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Represents a rhino clipping plane"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "RhinoClippingPlane"
      End Get
    End Property
    Public Overrides Function ToString() As String
      If m_value Is Nothing Then Return "Null Clipping Plane"
      Return "Clipping Plane"
    End Function

#End Region

#Region "Standard geometry interface"

    Public Overrides Property ReferenceID() As Guid
      Get
        Return Guid.Empty
      End Get
      Set
        Return
      End Set
    End Property
    Public Overrides Sub ClearCaches()
      Return
    End Sub
    Public Overrides ReadOnly Property IsGeometryLoaded() As Boolean
      Get
        Return m_value IsNot Nothing
      End Get
    End Property
    Public Overrides Function LoadGeometry() As Boolean
      Return False
    End Function
    Public Overrides Function LoadGeometry(ByVal doc As RhinoDoc) As Boolean
      Return False
    End Function

#End Region

#Region "Standard Transformation"

    ''' <summary>
    ''' Transforms a duplicate and wraps it in a new goo, leaving this one unchanged. Nothing comes
    ''' back when there is no surface, when Duplicate gives Nothing, or when the geometry's
    ''' Transform reports failure. Only Value is set on the new goo.
    ''' </summary>
    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      Dim result = DirectCast(m_value.Duplicate(), ClippingPlaneSurface)
      If result Is Nothing Then
        Return Nothing
      End If

      ' RhinoCommon's Transform returns False instead of throwing when it cannot apply xform,
      ' which is why the result is tested here.
      If Not result.Transform(xform) Then
        Return Nothing
      End If
      Return New GH_ClippingPlane With {.Value = result}
    End Function
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      Return Nothing
    End Function

#End Region

#Region "Casting"

    ''' <summary>
    ''' Accepts anything GH_Convert can turn into a plane; GH_Conversion.Both allows both primary
    ''' and secondary conversions. A new ClippingPlaneSurface is built on that plane, replacing the
    ''' old value, while the annotation style is left as it was.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
      Dim pln As Plane
      If GH_Convert.ToPlane(source, pln, GH_Conversion.Both) Then
        Value = New ClippingPlaneSurface(pln)
        Return True
      End If

      Return False
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      Return MyBase.CastTo(Of T)(target)
    End Function

#End Region

#Region "Interface overrides"

    Public Overrides Function ScriptVariable() As Object
      Return Value
    End Function

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      MyBase.Write(writer)
      Return True
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      MyBase.Read(reader)
      Return True
    End Function

    ''' <summary>
    ''' Adds m_value without duplicating it first, unlike GH_AnnotationBase.BakeGeometry. A returned
    ''' Guid.Empty means the document refused the object.
    ''' </summary>
    Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If doc Is Nothing OrElse m_value Is Nothing Then Return False
      If att Is Nothing Then att = doc.CreateDefaultAttributes()
      obj_guid = doc.Objects.Add(m_value, att)
      Return obj_guid <> Guid.Empty
    End Function

    Private Function PushGeometry(context As Rhinoceros.PushContentContext, <Out> ByRef geometry As GeometryBase) As Boolean Implements Rhinoceros.IGH_PushAwareContentGeometry.PushGeometry
      geometry = Value
      Return Value IsNot Nothing
    End Function
#End Region

#Region "Rendering"

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Boundingbox
      End Get
    End Property
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      Return
    End Sub
    ''' <summary>
    ''' Draws the surface as a wireframe in the preview colour; the final argument 1 is the wire
    ''' density.
    ''' </summary>
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If Not IsValid Then Return

      args.Pipeline.DrawSurface(m_value, args.Color, 1)
    End Sub

    ''' <summary>
    ''' Draw a text label at the centre of the geometry.
    ''' </summary>
    Friend Shared Sub DrawLabel(args As GH_PreviewWireArgs, geometry As IGH_GeometricGoo, name As String)
      ' Nothing is drawn for missing geometry or a null or empty name. An invalid box, such as
      ' Unset from an empty goo, also ends it before drawing.
      If geometry Is Nothing OrElse String.IsNullOrEmpty(name) Then
        Return
      End If

      Dim box As BoundingBox = geometry.Boundingbox
      If Not box.IsValid Then
        Return
      End If

      ' Draws the text in screen space at the box centre; True asks for the text to be centred on
      ' that point.
      args.Pipeline.Draw2dText(name, args.Color, box.Center, True)
    End Sub

#End Region

#Region "declarations"

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_ClippingPlaneProxy(Of GH_ClippingPlane)(Me)
    End Function

    ''' <summary>
    ''' Offers the same reference editing and style display as the annotation proxy, plus the
    ''' surface's depth settings and its plane frame.
    ''' </summary>
    Public Class GH_ClippingPlaneProxy(Of T As {GH_ClippingPlane})
      Inherits GH_GooProxy(Of T)

      <Description("Object ID of referenced annotation")>
      <Category("Reference")>
      <DisplayName("Object ID")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property ObjectID As String
        Get
          Return Parent.ReferenceID.ToString()
        End Get
        Set
          ' Unparseable text is ignored. Otherwise the id is stored first, because ClearCaches and
          ' LoadGeometry both act on the current ReferenceID.
          Dim id As Guid = Guid.Empty
          If Not Guid.TryParse(Value, id) Then
            Return
          End If

          Parent.ReferenceID = id
          Parent.ClearCaches()
          Parent.LoadGeometry()
        End Set
      End Property

      <DisplayName("Annotation Style")>
      <Description("Annotation Style")>
      <Category("Style")>
      Public ReadOnly Property AnnotationStyle As String
        Get
          ' A missing style becomes an empty string for the grid.
          If Parent.AnnotationStyle Is Nothing Then Return String.Empty
          Return Parent.AnnotationStyle.ToString()
        End Get
      End Property

      <DisplayName("Label Style")>
      <Category("Style")>
      Public ReadOnly Property LabelStyle As SectionLabelStyle
        Get
          Return Parent.LabelStyle
        End Get
      End Property

      <DisplayName("Depth")>
      <Category("Geometry")>
      Public ReadOnly Property Depth() As Double
        Get
          ' Shows PlaneDepth whether or not CustomDepth (PlaneDepthEnabled) reports it as being in
          ' use.
          Return Parent.Value.PlaneDepth
        End Get
      End Property

      <DisplayName("Custom Depth")>
      <Category("Geometry")>
      Public ReadOnly Property CustomDepth() As Boolean
        Get
          Return Parent.Value.PlaneDepthEnabled
        End Get
      End Property

      <Description("Plane origin")>
      <Category("Geometry")>
      <RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property Origin As GH_Point3d_Wrapper
        Get
          ' Converted to GH_Point3d_Wrapper through GH_Convert.ToWrapper for display in the grid;
          ' the three axis properties below do the same with GH_Vector3d_Wrapper.
          Return GH_Convert.ToWrapper(Of GH_Point3d_Wrapper, GH_Point3d)(Parent.Value.Plane.Origin)
        End Get
      End Property

      <Description("Plane X-Axis")>
      <Category("Geometry")>
      <DisplayName("X Axis")>
      <RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property XAxis As GH_Vector3d_Wrapper
        Get
          Return GH_Convert.ToWrapper(Of GH_Vector3d_Wrapper, GH_Vector3d)(Parent.Value.Plane.XAxis)
        End Get
      End Property

      <Description("Plane Y-Axis")>
      <Category("Geometry")>
      <DisplayName("Y Axis")>
      <RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property YAxis As GH_Vector3d_Wrapper
        Get
          Return GH_Convert.ToWrapper(Of GH_Vector3d_Wrapper, GH_Vector3d)(Parent.Value.Plane.YAxis)
        End Get
      End Property

      <Description("Plane Z-Axis")>
      <Category("Geometry")>
      <DisplayName("Z Axis")>
      <RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property ZAxis As GH_Vector3d_Wrapper
        Get
          Return GH_Convert.ToWrapper(Of GH_Vector3d_Wrapper, GH_Vector3d)(Parent.Value.Plane.ZAxis)
        End Get
      End Property
    End Class

#End Region
  End Class

  ''' <summary>
  ''' Narrows GH_AnnotationBase to Dimension values. It gives the concrete dimension classes shared
  ''' constructors, a null-checked PlainText and a proxy that adds the measured value. It stays
  ''' MustInherit because DuplicateAnnotation is left to each concrete class.
  ''' </summary>
  Public MustInherit Class GH_Dimension
    Inherits GH_AnnotationBase

    Public Sub New()
    End Sub
    Protected Sub New(dimension As Dimension)
      Me.New(dimension, Nothing)
    End Sub
    ''' <summary>
    ''' Sets m_value directly instead of going through Value, so no subclass shadow of Value is
    ''' involved. A Nothing style keeps m_style as it is.
    ''' </summary>
    Protected Sub New(dimension As Dimension, style As ModelAnnotationStyle)
      m_value = dimension
      If style IsNot Nothing Then
        Me.Style = style
      End If
    End Sub
    ''' <summary>
    ''' Duplicates the other's dimension so the wrappers do not share geometry, then takes the other
    ''' wrapper's style.
    ''' </summary>
    Protected Sub New(other As GH_Dimension)
      If other.Value IsNot Nothing Then
        m_value = DirectCast(other.Value.Duplicate(), Dimension)
      End If
      Style = other.Style
    End Sub
    Public Sub New(ref_guid As Guid)
      ReferenceID = ref_guid
    End Sub
    ''' <summary>
    ''' The ?. operator turns a Nothing ObjRef into no value instead of an exception. Geometry that
    ''' is not a Dimension also leaves no value, because TryCast yields Nothing. Duplicating keeps
    ''' this goo apart from the geometry the ObjRef returned.
    ''' </summary>
    Protected Sub New(objectReference As ObjRef)
      Dim geometry As GeometryBase = objectReference?.Geometry()
      If geometry IsNot Nothing Then
        m_value = TryCast(geometry.Duplicate(), Dimension)
      End If
    End Sub

    ''' <summary>
    ''' Reports Dimension as the held type; each concrete subclass narrows this further.
    ''' </summary>
    Protected Overrides ReadOnly Property ValueType() As Type
      Get
        Return GetType(Dimension)
      End Get
    End Property
    ''' <summary>
    ''' Shadows the base Value with a Dimension-typed view. TryCast makes a non-dimension m_value
    ''' read as Nothing rather than throwing, and only a Dimension can be assigned through this
    ''' reference.
    ''' </summary>
    Public Shadows Property Value As Dimension
      Get
        Return TryCast(MyBase.Value, Dimension)
      End Get
      Set(value As Dimension)
        MyBase.Value = value
      End Set
    End Property

    ''' <summary>
    ''' Replaces the Leader and TextEntity handling in GH_AnnotationBase: dimension text is read and
    ''' written through Dimension.PlainText. A missing value reads as an empty string and ignores
    ''' writes.
    ''' </summary>
    Friend Overrides Property PlainText As String
      Get
        If Value Is Nothing Then Return String.Empty
        Return Value.PlainText
      End Get
      Set(text As String)
        If Value Is Nothing Then Return
        Value.PlainText = text
      End Set
    End Property

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      Return MyBase.CastTo(Of T)(target)
    End Function

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_DimensionProxy(Me)
    End Function

    ''' <summary>
    ''' Inherits the annotation proxy with Parent typed as GH_Dimension, which lets Measure reach
    ''' Dimension.NumericValue through the shadowed Value.
    ''' </summary>
    Public Class GH_DimensionProxy
      Inherits GH_AnnotationBase.GH_AnnotationBaseProxy(Of GH_Dimension)

      Public Overrides Sub Construct()
        MyBase.Construct()
      End Sub

      <Description("Annotation Text")>
      <Category("Geometry")>
      Public ReadOnly Property Measure As String
        Get
          If Parent.Value Is Nothing Then Return String.Empty
          ' NumericValue.ToString() formats with the current culture, so the decimal separator
          ' follows the user's settings. A missing dimension shows as an empty string.
          Return Parent.Value.NumericValue.ToString()
        End Get
      End Property
    End Class
  End Class

  ''' <summary>
  ''' Holds a Hatch plus a pattern, background and boundary colours, colour sources, boundary
  ''' visibility and a plot weight, all stored only on this wrapper. The geometry can also be tied
  ''' to a document object through ReferenceID and reloaded from it.
  ''' </summary>
  Public Class GH_Hatch
    Inherits GH_GeometricGoo(Of Hatch)
    Implements IGH_GeometricGooWithObjRef
    Implements IGH_BakeAwareData
    Implements Rhinoceros.IGH_PushAwareContentGeometry
    Implements IGH_PreviewData

    Private m_pattern As ModelHatchPattern
    ''' <summary>
    ''' Colours start as Color.Empty, BoundaryVisible as False and the plot weight as 0, until set
    ''' through the matching properties or copied by DuplicateHatch.
    ''' </summary>
    Private m_backgroundColor As Color = Color.Empty
    Private m_backgroundPlotColor As Color = Color.Empty
    Private m_boundaryVisible As Boolean
    Private m_boundaryColor As Color = Color.Empty
    Private m_boundaryColorSource As ItemColorSource
    Private m_boundaryPlotColor As Color = Color.Empty
    Private m_boundaryPlotColorSource As ItemColorSource
    ''' <summary>
    ''' Exposed as BoundaryPlotWeightMillimeters; the field name leaves the unit out.
    ''' </summary>
    Private m_boundaryPlotWeight As Double

    ''' <summary>
    ''' Builds an ObjRef only for a referenced hatch; an unreferenced one gives Nothing.
    ''' </summary>
    Private Function GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      If ReferenceID = Guid.Empty Then Return Nothing
      Return New ObjRef(ReferenceID)
    End Function

#Region "Operators"

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateHatch()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateHatch()
    End Function
    ''' <summary>
    ''' Copies every field, including ReferenceID, so the copy stays tied to the same document
    ''' object and shows the same styling. Only the hatch geometry is duplicated; the pattern is
    ''' assigned as it is.
    ''' </summary>
    Public Function DuplicateHatch() As GH_Hatch
      Dim dup As New GH_Hatch()
      If m_value IsNot Nothing Then
        dup.Value = DirectCast(m_value.Duplicate(), Hatch)
      End If
      dup.ReferenceID = ReferenceID
      dup.m_pattern = m_pattern
      dup.m_backgroundColor = m_backgroundColor
      dup.m_backgroundPlotColor = m_backgroundPlotColor
      dup.m_boundaryVisible = m_boundaryVisible
      dup.m_boundaryColor = m_boundaryColor
      dup.m_boundaryColorSource = m_boundaryColorSource
      dup.m_boundaryPlotColor = m_boundaryPlotColor
      dup.m_boundaryPlotColorSource = m_boundaryPlotColorSource
      dup.m_boundaryPlotWeight = m_boundaryPlotWeight
      Return dup
    End Function

    ''' <summary>
    ''' Needs both a hatch and the hatch's own IsValid to pass; IsValidWhyNot reports which of the
    ''' two checks failed.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return m_value IsNot Nothing AndAlso m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        If m_value Is Nothing Then Return "No data on hatch"
        If Not m_value.IsValid Then Return "Hatch is not valid"
        Return String.Empty
      End Get
    End Property
    Public Overrides ReadOnly Property Boundingbox() As BoundingBox
      Get
        ' Unset for an invalid hatch, so callers such as DrawLabel skip it.
        If Not IsValid Then Return BoundingBox.Unset
        Return m_value.GetBoundingBox(True)
      End Get
    End Property
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If Not IsValid Then Return BoundingBox.Unset
      Return m_value.GetBoundingBox(xform)
    End Function

#End Region

#Region "Standard Properties"

    Public Overrides Property Value() As Hatch
      Get
        Return m_value
      End Get
      Set(value As Hatch)
        m_value = value
      End Set
    End Property
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Represents a rhino hatch"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "RhinoHatch"
      End Get
    End Property

    Public Property Pattern As ModelHatchPattern
      Get
        Return m_pattern
      End Get
      Set
        m_pattern = Value
      End Set
    End Property
    Public Property BackgroundColor As Color
      Get
        Return m_backgroundColor
      End Get
      Set
        m_backgroundColor = Value
      End Set
    End Property
    Public Property BackgroundPlotColor As Color
      Get
        Return m_backgroundPlotColor
      End Get
      Set
        m_backgroundPlotColor = Value
      End Set
    End Property
    Public Property BoundaryVisible As Boolean
      Get
        Return m_boundaryVisible
      End Get
      Set
        m_boundaryVisible = Value
      End Set
    End Property
    Public Property BoundaryColor As Color
      Get
        Return m_boundaryColor
      End Get
      Set
        m_boundaryColor = Value
      End Set
    End Property
    Public Property BoundaryColorSource As ItemColorSource
      Get
        Return m_boundaryColorSource
      End Get
      Set
        m_boundaryColorSource = Value
      End Set
    End Property
    Public Property BoundaryPlotColor As Color
      Get
        Return m_boundaryPlotColor
      End Get
      Set
        m_boundaryPlotColor = Value
      End Set
    End Property
    Public Property BoundaryPlotColorSource As ItemColorSource
      Get
        Return m_boundaryPlotColorSource
      End Get
      Set
        m_boundaryPlotColorSource = Value
      End Set
    End Property
    Public Property BoundaryPlotWeightMillimeters As Double
      Get
        Return m_boundaryPlotWeight
      End Get
      Set
        m_boundaryPlotWeight = Value
      End Set
    End Property

    Public Overrides Function ToString() As String
      If m_value Is Nothing Then Return "Null Hatch"
      Return "Hatch"
    End Function

#End Region

#Region "Standard geometry interface"

    Public Overrides Property ReferenceID() As Guid
      Get
        Return MyBase.ReferenceID
      End Get
      Set(value As Guid)
        MyBase.ReferenceID = value
      End Set
    End Property
    ''' <summary>
    ''' When IsReferencedGeometry reports a reference, the hatch is dropped so the next LoadGeometry
    ''' re-reads it from the document. Otherwise the stored hatch is kept, since there is nothing to
    ''' reload it from.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      If IsReferencedGeometry Then m_value = Nothing
    End Sub
    Public Overrides ReadOnly Property IsGeometryLoaded() As Boolean
      Get
        Return m_value IsNot Nothing
      End Get
    End Property
    ''' <summary>
    ''' Uses the active document, which can be Nothing; the overload below then returns False.
    ''' </summary>
    Public Overrides Function LoadGeometry() As Boolean
      Return LoadGeometry(RhinoDoc.ActiveDoc)
    End Function
    ''' <summary>
    ''' Returns False without touching m_value when there is no document, no reference, no object
    ''' with that id, or no geometry on it. Otherwise m_value becomes a duplicate of the object's
    ''' geometry, or Nothing if that geometry is not a Hatch, and the return value reports which.
    ''' </summary>
    Public Overrides Function LoadGeometry(ByVal doc As RhinoDoc) As Boolean
      If doc Is Nothing OrElse ReferenceID = Guid.Empty Then Return False
      Dim obj As RhinoObject = doc.Objects.FindId(ReferenceID)
      If obj Is Nothing OrElse obj.Geometry Is Nothing Then Return False
      m_value = TryCast(obj.Geometry.Duplicate(), Hatch)
      Return m_value IsNot Nothing
    End Function

#End Region

#Region "Standard Transformation"

    ''' <summary>
    ''' Works on a duplicate and returns a new goo, leaving this one unchanged. The new goo is built
    ''' with only Value set, so its pattern, colours and ReferenceID start at their defaults.
    ''' Nothing comes back for an invalid hatch or a failed transform.
    ''' </summary>
    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      Dim result = DirectCast(m_value.Duplicate(), Hatch)
      If Not result.Transform(xform) Then Return Nothing
      Return New GH_Hatch With {.Value = result}
    End Function
    ''' <summary>
    ''' Same pattern as Transform, but deforms the duplicate with the SpaceMorph; a False from Morph
    ''' gives Nothing.
    ''' </summary>
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      Dim result = DirectCast(m_value.Duplicate(), Hatch)
      If Not xmorph.Morph(result) Then Return Nothing
      Return New GH_Hatch With {.Value = result}
    End Function

#End Region

#Region "Casting"

    ''' <summary>
    ''' Only an actual Hatch is accepted, and it is duplicated so the source object stays
    ''' independent of this goo. Any other input returns False and leaves the current value alone.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
      Dim hatchValue As Hatch = TryCast(source, Hatch)
      If hatchValue Is Nothing Then Return False
      Value = DirectCast(hatchValue.Duplicate(), Hatch)
      Return True
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' TypeOf on a Nothing m_value is False, so an empty goo falls through to the base
      ' conversion. A hatch that already is a T is handed out without copying, boxed through CObj
      ' for the generic conversion.
      If TypeOf m_value Is T Then
        target = CType(CObj(m_value), T)
        Return True
      End If
      Return MyBase.CastTo(Of T)(target)
    End Function

#End Region

#Region "Interface overrides"

    Public Overrides Function ScriptVariable() As Object
      Return Value
    End Function

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      MyBase.Write(writer)
      Return True
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      MyBase.Read(reader)
      Return True
    End Function

#End Region

#Region "Rendering"

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Boundingbox
      End Get
    End Property
    ''' <summary>
    ''' Fills the hatch with the preview material's diffuse colour and passes Color.Empty as the
    ''' boundary colour; the boundary curves are drawn in the wire pass instead.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      If Not IsValid Then Return
      args.Pipeline.DrawHatch(m_value, args.Material.Diffuse, Color.Empty)
    End Sub
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If Not IsValid Then Return
      ' Get3dCurves(True) returns the outer boundary loops and Get3dCurves(False) the inner ones,
      ' so the two loops together draw every boundary in the wire colour and thickness.
      For Each crv As Curve In m_value.Get3dCurves(True)
        args.Pipeline.DrawCurve(crv, args.Color, args.Thickness)
      Next
      For Each crv As Curve In m_value.Get3dCurves(False)
        args.Pipeline.DrawCurve(crv, args.Color, args.Thickness)
      Next
    End Sub

    ''' <summary>
    ''' AddHatch receives m_value without a duplicate here. A returned Guid.Empty means the document
    ''' did not add it.
    ''' </summary>
    Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If doc Is Nothing OrElse m_value Is Nothing Then Return False
      If att Is Nothing Then att = doc.CreateDefaultAttributes()
      obj_guid = doc.Objects.AddHatch(m_value, att)
      Return obj_guid <> Guid.Empty
    End Function

    Private Function PushGeometry(context As Rhinoceros.PushContentContext, <Out> ByRef geometry As GeometryBase) As Boolean Implements Rhinoceros.IGH_PushAwareContentGeometry.PushGeometry
      geometry = Value
      Return Value IsNot Nothing
    End Function

#End Region

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_HatchProxy(Me)
    End Function

    ''' <summary>
    ''' Grid view of a hatch: the reference id can be edited, and everything else is read-only.
    ''' Pattern comes from the wrapper's field, while scale, rotation and base point come from the
    ''' hatch geometry.
    ''' </summary>
    Public Class GH_HatchProxy
      Inherits GH_GooProxy(Of GH_Hatch)

      Public Overrides Sub Construct()
        MyBase.Construct()
      End Sub

      <Description("Object ID of referenced hatch")>
      <Category("Reference")>
      <DisplayName("Object ID")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property ObjectID As String
        Get
          Return Parent.ReferenceID.ToString()
        End Get
        Set
          ' Unparseable text is ignored. Otherwise the order matters: ReferenceID is set first
          ' because both later calls read it, ClearCaches then drops a referenced hatch, and
          ' LoadGeometry fetches the new object from the active document. If that load fails after
          ' the cache was cleared, the goo is left without a hatch.
          Dim id As Guid = Guid.Empty
          If Not Guid.TryParse(Value, id) Then
            Return
          End If

          Parent.ReferenceID = id
          Parent.ClearCaches()
          Parent.LoadGeometry()
        End Set
      End Property

      <Description("Hatch Pattern")>
      <Category("Style")>
      Public ReadOnly Property Pattern As String
        Get
          ' A missing pattern shows as an empty string.
          If Parent.Pattern Is Nothing Then Return String.Empty
          Return Parent.Pattern.ToString()
        End Get
      End Property

      <Description("Pattern Scale")>
      <Category("Geometry")>
      Public ReadOnly Property PatternScale As Double
        Get
          ' Read from the hatch geometry itself, so it needs a hatch to be loaded; the same holds
          ' for PatternRotation and BasePoint.
          Return Parent.Value.PatternScale
        End Get
      End Property

      <Description("Pattern Rotation")>
      <Category("Geometry")>
      Public ReadOnly Property PatternRotation As Double
        Get
          Return Parent.Value.PatternRotation
        End Get
      End Property

      <Description("Patternn Base Point")>
      <Category("Geometry")>
      <RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property BasePoint As GH_Point3d_Wrapper
        Get
          ' Wrapped through GH_Convert.ToWrapper so the grid can show the point.
          Return GH_Convert.ToWrapper(Of GH_Point3d_Wrapper, GH_Point3d)(Parent.Value.BasePoint)
        End Get
      End Property
    End Class
  End Class

  ''' <summary>
  ''' Wraps an InstanceReferenceGeometry, which carries the parent definition's id and a placement
  ''' transform, together with an optional ModelInstanceDefinition. It supports document references,
  ''' composes transforms onto the placement and previews as a bounding box.
  ''' </summary>
  Public Class GH_InstanceReference
    Inherits GH_GeometricGoo(Of InstanceReferenceGeometry)
    Implements IGH_GeometricGooWithObjRef
    Implements IGH_BakeAwareData
    Implements Rhinoceros.IGH_PushAwareContentGeometry
    Implements IGH_PreviewData
    Implements IGH_PreviewMeshData
    Implements IGH_RenderAwareData

    ''' <summary>
    ''' Kept beside the geometry for display, and copied by DuplicateInstanceReference and
    ''' Transform. Baking does not use it: it looks the definition up in the document by
    ''' ParentIdefId.
    ''' </summary>
    Private m_definition As ModelInstanceDefinition

    Private Function GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      If ReferenceID = Guid.Empty Then Return Nothing
      Return New ObjRef(ReferenceID)
    End Function

#Region "Operators"

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateInstanceReference()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateInstanceReference()
    End Function
    ''' <summary>
    ''' Copies the geometry, the ReferenceID and the definition, so the copy stays tied to the same
    ''' document object.
    ''' </summary>
    Public Function DuplicateInstanceReference() As GH_InstanceReference
      Dim dup As New GH_InstanceReference()
      If m_value IsNot Nothing Then
        dup.Value = DirectCast(m_value.Duplicate(), InstanceReferenceGeometry)
      End If
      dup.ReferenceID = ReferenceID
      dup.InstanceDefinition = m_definition
      Return dup
    End Function

    ''' <summary>
    ''' Presence of the geometry is enough; no deeper validity check is made.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return m_value IsNot Nothing
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        If Not IsValid Then Return "No data on block instance"
        Return String.Empty
      End Get
    End Property
    Public Overrides ReadOnly Property Boundingbox() As BoundingBox
      Get
        If Not IsValid Then Return BoundingBox.Unset
        Return m_value.GetBoundingBox(True)
      End Get
    End Property
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If Not IsValid Then Return BoundingBox.Unset
      Return m_value.GetBoundingBox(xform)
    End Function

#End Region

#Region "Standard Properties"

    ''' <summary>
    ''' Reads as Identity when there is no geometry. Setting it builds a new
    ''' InstanceReferenceGeometry with the same parent definition id and the given transform,
    ''' replacing the old object rather than editing it. The setter does nothing when there is no
    ''' geometry.
    ''' </summary>
    Public Property ModelTransform As Transform
      Get
        ' Global.Rhino is spelled out because, inside this class, the bare name Transform would
        ' refer to its Transform method.
        If m_value Is Nothing Then Return Global.Rhino.Geometry.Transform.Identity
        Return m_value.Xform
      End Get
      Set(xform As Transform)
        If m_value Is Nothing Then Return
        ' Anyone still holding the previous InstanceReferenceGeometry keeps the old transform,
        ' because a new object is created here.
        m_value = New InstanceReferenceGeometry(m_value.ParentIdefId, xform)
      End Set
    End Property

    ''' <summary>
    ''' Plain storage. Nothing here checks that it matches the geometry's ParentIdefId.
    ''' </summary>
    Public Property InstanceDefinition As ModelInstanceDefinition
      Get
        Return m_definition
      End Get
      Set
        m_definition = Value
      End Set
    End Property

    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Represents a rhino block instance"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "RhinoInstanceReference"
      End Get
    End Property
    Public Overrides Function ToString() As String
      If m_value Is Nothing Then Return "Null Block Instance"
      Return "Block Instance"
    End Function

#End Region

#Region "Standard geometry interface"

    Public Overrides Property ReferenceID() As Guid
      Get
        Return MyBase.ReferenceID
      End Get
      Set(value As Guid)
        MyBase.ReferenceID = value
      End Set
    End Property
    ''' <summary>
    ''' Any non-empty ReferenceID counts as a reference; ClearCaches depends on this test.
    ''' </summary>
    Public Overrides ReadOnly Property IsReferencedGeometry() As Boolean
      Get
        Return ReferenceID <> Guid.Empty
      End Get
    End Property
    ''' <summary>
    ''' With a reference, the geometry is dropped so LoadGeometry can re-read it. Instances without
    ''' one keep their geometry.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      If IsReferencedGeometry Then m_value = Nothing
    End Sub
    Public Overrides ReadOnly Property IsGeometryLoaded() As Boolean
      Get
        Return m_value IsNot Nothing
      End Get
    End Property
    Public Overrides Function LoadGeometry() As Boolean
      Return LoadGeometry(RhinoDoc.ActiveDoc)
    End Function
    ''' <summary>
    ''' Returns False without touching m_value for a missing document, reference, object or
    ''' geometry. Otherwise it stores a duplicate, or Nothing when the object's geometry is not a
    ''' block instance.
    ''' </summary>
    Public Overrides Function LoadGeometry(ByVal doc As RhinoDoc) As Boolean
      If doc Is Nothing OrElse ReferenceID = Guid.Empty Then Return False
      Dim obj As RhinoObject = doc.Objects.FindId(ReferenceID)
      If obj Is Nothing OrElse obj.Geometry Is Nothing Then Return False
      m_value = TryCast(obj.Geometry.Duplicate(), InstanceReferenceGeometry)
      Return m_value IsNot Nothing
    End Function

#End Region

#Region "Standard Transformation"

    ''' <summary>
    ''' Composes rather than moving in place: xform * Xform applies the existing placement first and
    ''' xform after it. Example: a block placed by a translation of (10,0,0) and then scaled by 2
    ''' about the origin has its definition origin mapped to (10,0,0) and then (20,0,0). The new goo
    ''' keeps the definition but not the ReferenceID.
    ''' </summary>
    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      Dim result As New InstanceReferenceGeometry(m_value.ParentIdefId, xform * m_value.Xform)
      Return New GH_InstanceReference With {.Value = result, .InstanceDefinition = m_definition}
    End Function
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      Return Nothing
    End Function

#End Region

#Region "Casting"

    ''' <summary>
    ''' Only an actual InstanceReferenceGeometry is accepted, and it is duplicated before being
    ''' stored.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
      Dim instance As InstanceReferenceGeometry = TryCast(source, InstanceReferenceGeometry)
      If instance Is Nothing Then Return False
      Value = DirectCast(instance.Duplicate(), InstanceReferenceGeometry)
      Return True
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' An empty goo fails the TypeOf test and goes to the base conversion; otherwise a matching T
      ' gets the stored object itself.
      If TypeOf m_value Is T Then
        target = CType(CObj(m_value), T)
        Return True
      End If
      Return MyBase.CastTo(Of T)(target)
    End Function

#End Region

#Region "Interface overrides"

    Public Overrides Function ScriptVariable() As Object
      Return Value
    End Function

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      MyBase.Write(writer)
      Return True
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      MyBase.Read(reader)
      Return True
    End Function

#End Region

#Region "Rendering"

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Boundingbox
      End Get
    End Property
    ''' <summary>
    ''' Previews the block as its bounding box drawn as wires in the preview colour. A box that is
    ''' not valid is skipped.
    ''' </summary>
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If Not IsValid Then Return
      Dim box As BoundingBox = Boundingbox
      If box.IsValid Then
        args.Pipeline.DrawBox(box, args.Color)
      End If
    End Sub
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      Return
    End Sub
    Private Function GetPreviewMeshes() As Mesh() Implements IGH_PreviewMeshData.GetPreviewMeshes
      Return Nothing
    End Function
    Private Sub DestroyPreviewMeshes() Implements IGH_PreviewMeshData.DestroyPreviewMeshes
      Return
    End Sub
    Private Sub AppendRenderGeometry(args As GH_RenderArgs, material As Global.Rhino.Render.RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
      Return
    End Sub

    ''' <summary>
    ''' A block instance is not added as loose geometry. The parent definition is found in the
    ''' target document by ParentIdefId, and the instance is added by that definition's index with
    ''' the stored transform.
    ''' </summary>
    Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If doc Is Nothing OrElse m_value Is Nothing Then Return False
      ' A document that lacks this definition cannot take the instance, so baking returns False
      ' there.
      Dim definition = doc.InstanceDefinitions.FindId(m_value.ParentIdefId)
      If definition Is Nothing Then Return False
      If att Is Nothing Then att = doc.CreateDefaultAttributes()
      ' AddInstanceObject takes the definition's table index, not its id, which is why the
      ' definition was looked up first.
      obj_guid = doc.Objects.AddInstanceObject(definition.Index, m_value.Xform, att)
      Return obj_guid <> Guid.Empty
    End Function

    Private Function PushGeometry(context As Rhinoceros.PushContentContext, <Out> ByRef geometry As GeometryBase) As Boolean Implements Rhinoceros.IGH_PushAwareContentGeometry.PushGeometry
      geometry = Value
      Return Value IsNot Nothing
    End Function

#End Region

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_InstanceReferenceProxy(Me)
    End Function

    ''' <summary>
    ''' Grid view of a block instance: an editable reference id and the definition shown as text.
    ''' </summary>
    Public Class GH_InstanceReferenceProxy
      Inherits GH_GooProxy(Of GH_InstanceReference)

      Public Overrides Sub Construct()
        MyBase.Construct()
      End Sub

      <Description("Object ID of referenced block")>
      <Category("Reference")>
      <DisplayName("Object ID")>
      <RefreshProperties(RefreshProperties.All)>
      Public Property ObjectID As String
        Get
          Return Parent.ReferenceID.ToString()
        End Get
        Set
          ' Parsed, stored, cleared and reloaded in the same order as the hatch proxy. Because any
          ' non-empty id counts as a reference here, a failed load leaves the instance without
          ' geometry. An empty GUID keeps the current geometry, and the reload then returns False.
          Dim id As Guid = Guid.Empty
          If Not Guid.TryParse(Value, id) Then
            Return
          End If

          Parent.ReferenceID = id
          Parent.ClearCaches()
          Parent.LoadGeometry()
        End Set
      End Property

      <DisplayName("Block")>
      <Description("Instance Definition")>
      <Category("Style")>
      Public ReadOnly Property Definition As String
        Get
          ' A missing definition shows as an empty string.
          If Parent.InstanceDefinition Is Nothing Then Return String.Empty
          Return Parent.InstanceDefinition.ToString()
        End Get
      End Property
    End Class
  End Class

  ''' <summary>
  ''' Leaders sit directly under GH_AnnotationBase rather than GH_Dimension, so their text goes
  ''' through the base PlainText, whose Leader branch handles them.
  ''' </summary>
  Public Class GH_Leader
    Inherits GH_AnnotationBase

    Public Sub New()
    End Sub
    Public Sub New(leader As Leader)
      Me.New(leader, Nothing)
    End Sub
    ''' <summary>
    ''' A Nothing style is skipped, so m_style keeps its current value.
    ''' </summary>
    Public Sub New(leader As Leader, style As ModelAnnotationStyle)
      Value = leader
      If style IsNot Nothing Then
        Me.Style = style
      End If
    End Sub
    Public Sub New(ref_guid As Guid)
      ReferenceID = ref_guid
    End Sub
    ''' <summary>
    ''' Duplicates the other leader so the two wrappers do not share geometry; a source with no
    ''' value gives a copy with no value.
    ''' </summary>
    Public Sub New(other As GH_Leader)
      If other.Value IsNot Nothing Then
        Value = DirectCast(other.Value.Duplicate(), Leader)
      End If
      Style = other.Style
    End Sub
    ''' <summary>
    ''' Same pattern as GH_Dimension's ObjRef constructor: a Nothing ObjRef or geometry that is not
    ''' a Leader leaves no value, and the geometry is duplicated before it is stored.
    ''' </summary>
    Friend Sub New(objectReference As ObjRef)
      Dim geometry As GeometryBase = objectReference?.Geometry()
      If geometry IsNot Nothing Then
        Value = TryCast(geometry.Duplicate(), Leader)
      End If
    End Sub

    ''' <summary>
    ''' Both duplicate methods use the copy constructor; DuplicateLeader returns the concrete type.
    ''' </summary>
    Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
      Return New GH_Leader(Me)
    End Function
    Public Function DuplicateLeader() As GH_Leader
      Return New GH_Leader(Me)
    End Function

    Protected Overrides ReadOnly Property ValueType() As Type
      Get
        Return GetType(Leader)
      End Get
    End Property
    ''' <summary>
    ''' Shadows the base Value with a Leader-typed view. A non-leader m_value reads as Nothing
    ''' through this reference.
    ''' </summary>
    Public Shadows Property Value As Leader
      Get
        Return TryCast(MyBase.Value, Leader)
      End Get
      Set(value As Leader)
        MyBase.Value = value
      End Set
    End Property
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Represents a drawing leader annotation"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "RhinoLeader"
      End Get
    End Property
    Public Overrides Function ToString() As String
      Return "Leader"
    End Function
    Public Overrides Function CastFrom(source As Object) As Boolean
      Return MyBase.CastFrom(source)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      Return MyBase.CastTo(Of T)(target)
    End Function
  End Class

  ''' <summary>
  ''' Wraps a Light that can be tied to a document object through ReferenceID. It previews as its
  ''' location point and bakes through the document's light table rather than its object table.
  ''' </summary>
  Public Class GH_Light
    Inherits GH_GeometricGoo(Of Light)
    Implements IGH_GeometricGooWithObjRef
    Implements IGH_PreviewData
    Implements IGH_BakeAwareData

    ''' <summary>
    ''' Builds an ObjRef only when a reference id is set.
    ''' </summary>
    Private Function GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      If ReferenceID = Guid.Empty Then Return Nothing
      Return New ObjRef(ReferenceID)
    End Function

#Region "Operators"

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateLight()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateLight()
    End Function
    ''' <summary>
    ''' Duplicates the light and keeps the ReferenceID, so the copy still points at the same
    ''' document object.
    ''' </summary>
    Public Function DuplicateLight() As GH_Light
      Dim dup As New GH_Light()
      If m_value IsNot Nothing Then
        dup.Value = DirectCast(m_value.Duplicate(), Light)
      End If
      dup.ReferenceID = ReferenceID
      Return dup
    End Function

    ''' <summary>
    ''' Needs both a light and the light's own IsValid to pass.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return m_value IsNot Nothing AndAlso m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        If m_value Is Nothing Then Return "No data on light"
        If Not m_value.IsValid Then Return "Light is not valid"
        Return String.Empty
      End Get
    End Property
    Public Overrides ReadOnly Property Boundingbox() As BoundingBox
      Get
        If Not IsValid Then Return BoundingBox.Unset
        Return m_value.GetBoundingBox(True)
      End Get
    End Property
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If Not IsValid Then Return BoundingBox.Unset
      Return m_value.GetBoundingBox(xform)
    End Function

#End Region

#Region "Standard Properties"

    Public Overrides Property Value() As Light
      Get
        Return m_value
      End Get
      Set(value As Light)
        m_value = value
      End Set
    End Property
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Represents a rhino light"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "RhinoLight"
      End Get
    End Property
    Public Overrides Function ToString() As String
      If m_value Is Nothing Then Return "Null Light"
      Return "Light"
    End Function

#End Region

#Region "Standard geometry interface"

    Public Overrides Property ReferenceID() As Guid
      Get
        Return MyBase.ReferenceID
      End Get
      Set(value As Guid)
        MyBase.ReferenceID = value
      End Set
    End Property
    ''' <summary>
    ''' Only a referenced light drops its geometry, so LoadGeometry can re-read it.
    ''' </summary>
    Public Overrides Sub ClearCaches()
      If IsReferencedGeometry Then m_value = Nothing
    End Sub
    Public Overrides ReadOnly Property IsGeometryLoaded() As Boolean
      Get
        Return m_value IsNot Nothing
      End Get
    End Property
    Public Overrides Function LoadGeometry() As Boolean
      Return LoadGeometry(RhinoDoc.ActiveDoc)
    End Function
    ''' <summary>
    ''' Returns False without touching m_value for a missing document, reference, object or
    ''' geometry. Otherwise it stores a duplicate, or Nothing when the geometry is not a Light.
    ''' </summary>
    Public Overrides Function LoadGeometry(ByVal doc As RhinoDoc) As Boolean
      If doc Is Nothing OrElse ReferenceID = Guid.Empty Then Return False
      Dim obj As RhinoObject = doc.Objects.FindId(ReferenceID)
      If obj Is Nothing OrElse obj.Geometry Is Nothing Then Return False
      m_value = TryCast(obj.Geometry.Duplicate(), Light)
      Return m_value IsNot Nothing
    End Function

#End Region

#Region "Standard Transformation"

    ''' <summary>
    ''' Transforms a duplicate and returns a new goo holding only that light; an invalid light or a
    ''' failed transform gives Nothing.
    ''' </summary>
    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      Dim result = DirectCast(m_value.Duplicate(), Light)
      If Not result.Transform(xform) Then Return Nothing
      Return New GH_Light With {.Value = result}
    End Function
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      Return Nothing
    End Function

#End Region

#Region "Casting"

    ''' <summary>
    ''' Only an actual Light is accepted, and it is duplicated before being stored.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
      Dim lightValue As Light = TryCast(source, Light)
      If lightValue Is Nothing Then Return False
      Value = DirectCast(lightValue.Duplicate(), Light)
      Return True
    End Function

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' An empty goo fails the TypeOf test and falls through to the base; otherwise a matching T
      ' receives the stored light.
      If TypeOf m_value Is T Then
        target = CType(CObj(m_value), T)
        Return True
      End If
      Return MyBase.CastTo(Of T)(target)
    End Function

#End Region

#Region "Interface overrides"

    Public Overrides Function ScriptVariable() As Object
      Return Value
    End Function

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      MyBase.Write(writer)
      Return True
    End Function

    Public Overrides Function Read(reader As GH_IReader) As Boolean
      MyBase.Read(reader)
      Return True
    End Function

#End Region

#Region "Rendering"

    ''' <summary>
    ''' The rendering members here are Overridable, unlike the other goo classes, so a derived class
    ''' can change how a light is previewed and baked.
    ''' </summary>
    Public Overridable ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Boundingbox
      End Get
    End Property
    Public Overridable Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      Return
    End Sub
    ''' <summary>
    ''' A light is previewed only as a point at its Location, in the preview colour.
    ''' </summary>
    Public Overridable Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If Not IsValid Then Return
      args.Pipeline.DrawPoint(m_value.Location, args.Color)
    End Sub
    ''' <summary>
    ''' Missing attributes are replaced by the document defaults.
    ''' </summary>
    Public Overridable Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If doc Is Nothing OrElse m_value Is Nothing Then Return False
      If att Is Nothing Then att = doc.CreateDefaultAttributes()
      ' Lights.Add returns a table index, and a negative index means failure. The id is then read
      ' from the entry at that index, so obj_guid is written only on success.
      Dim index As Integer = doc.Lights.Add(m_value, att)
      If index < 0 Then Return False
      obj_guid = doc.Lights(index).Id
      Return True
    End Function

#End Region
  End Class

  ''' <summary>
  ''' Narrows GH_Dimension to LinearDimension, with the same constructor set as GH_Centermark.
  ''' </summary>
  Public Class GH_LinearDimension
    Inherits GH_Dimension

    Public Sub New()
    End Sub
    Public Sub New(dimension As LinearDimension)
      Me.New(dimension, Nothing)
    End Sub
    ''' <summary>
    ''' A Nothing style is skipped, so m_style keeps its current value.
    ''' </summary>
    Public Sub New(dimension As LinearDimension, style As ModelAnnotationStyle)
      Value = dimension
      If style IsNot Nothing Then
        Me.Style = style
      End If
    End Sub
    ''' <summary>
    ''' Duplicates the other dimension so the two wrappers do not share geometry; DirectCast throws
    ''' if the duplicate is not a LinearDimension.
    ''' </summary>
    Public Sub New(other As GH_LinearDimension)
      If other.Value IsNot Nothing Then
        Value = DirectCast(other.Value.Duplicate(), LinearDimension)
      End If
      Style = other.Style
    End Sub
    Public Sub New(ref_guid As Guid)
      MyBase.New(ref_guid)
    End Sub
    Friend Sub New(objectReference As ObjRef)
      MyBase.New(objectReference)
    End Sub

    ''' <summary>
    ''' Both duplicate methods use the copy constructor; DuplicateLinearDimension returns the
    ''' concrete type.
    ''' </summary>
    Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
      Return New GH_LinearDimension(Me)
    End Function
    Public Function DuplicateLinearDimension() As GH_LinearDimension
      Return New GH_LinearDimension(Me)
    End Function

    Protected Overrides ReadOnly Property ValueType() As Type
      Get
        Return GetType(LinearDimension)
      End Get
    End Property
    ''' <summary>
    ''' Shadows Value again: through a GH_LinearDimension reference, any other dimension kind reads
    ''' as Nothing.
    ''' </summary>
    Public Shadows Property Value As LinearDimension
      Get
        Return TryCast(MyBase.Value, LinearDimension)
      End Get
      Set(value As LinearDimension)
        MyBase.Value = value
      End Set
    End Property
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Represents a drawing linear dimension annotation"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "RhinoLinearDimension"
      End Get
    End Property
    Public Overrides Function ToString() As String
      Return "Linear Dimension"
    End Function
    Public Overrides Function CastFrom(source As Object) As Boolean
      Return MyBase.CastFrom(source)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      Return MyBase.CastTo(Of T)(target)
    End Function
  End Class

  ''' <summary>
  ''' Narrows GH_Dimension to OrdinateDimension, with the same constructor set as the other
  ''' dimension wrappers.
  ''' </summary>
  Public Class GH_OrdinateDimension
    Inherits GH_Dimension

    Public Sub New()
    End Sub
    Public Sub New(dimension As OrdinateDimension)
      Me.New(dimension, Nothing)
    End Sub
    ''' <summary>
    ''' A Nothing style is skipped, so m_style keeps its current value.
    ''' </summary>
    Public Sub New(dimension As OrdinateDimension, style As ModelAnnotationStyle)
      Value = dimension
      If style IsNot Nothing Then
        Me.Style = style
      End If
    End Sub
    ''' <summary>
    ''' Duplicates the other dimension so the two wrappers do not share geometry; DirectCast throws
    ''' if the duplicate is not an OrdinateDimension.
    ''' </summary>
    Public Sub New(other As GH_OrdinateDimension)
      If other.Value IsNot Nothing Then
        Value = DirectCast(other.Value.Duplicate(), OrdinateDimension)
      End If
      Style = other.Style
    End Sub
    Public Sub New(ref_guid As Guid)
      MyBase.New(ref_guid)
    End Sub
    Friend Sub New(objectReference As ObjRef)
      MyBase.New(objectReference)
    End Sub

    Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
      Return New GH_OrdinateDimension(Me)
    End Function
    Public Function DuplicateOrdinateDimension() As GH_OrdinateDimension
      Return New GH_OrdinateDimension(Me)
    End Function

    Protected Overrides ReadOnly Property ValueType() As Type
      Get
        Return GetType(OrdinateDimension)
      End Get
    End Property
    ''' <summary>
    ''' Through a GH_OrdinateDimension reference, any other dimension kind reads as Nothing.
    ''' </summary>
    Public Shadows Property Value As OrdinateDimension
      Get
        Return TryCast(MyBase.Value, OrdinateDimension)
      End Get
      Set(value As OrdinateDimension)
        MyBase.Value = value
      End Set
    End Property
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Represents a drawing ordinate dimension annotation"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "RhinoOrdinateDimension"
      End Get
    End Property
    Public Overrides Function ToString() As String
      Return "Ordinate Dimension"
    End Function
    Public Overrides Function CastFrom(source As Object) As Boolean
      Return MyBase.CastFrom(source)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      Return MyBase.CastTo(Of T)(target)
    End Function
  End Class

  ''' <summary>
  ''' Narrows GH_Dimension to RadialDimension, following the same pattern as the linear and ordinate
  ''' wrappers.
  ''' </summary>
  Public Class GH_RadialDimension
    Inherits GH_Dimension

    Public Sub New()
    End Sub
    Public Sub New(dimension As RadialDimension)
      Me.New(dimension, Nothing)
    End Sub
    ''' <summary>
    ''' A Nothing style is skipped, so m_style keeps its current value.
    ''' </summary>
    Public Sub New(dimension As RadialDimension, style As ModelAnnotationStyle)
      Value = dimension
      If style IsNot Nothing Then
        Me.Style = style
      End If
    End Sub
    ''' <summary>
    ''' Duplicates the other dimension so the two wrappers do not share geometry; DirectCast throws
    ''' if the duplicate is not a RadialDimension.
    ''' </summary>
    Public Sub New(other As GH_RadialDimension)
      If other.Value IsNot Nothing Then
        Value = DirectCast(other.Value.Duplicate(), RadialDimension)
      End If
      Style = other.Style
    End Sub
    Public Sub New(ref_guid As Guid)
      MyBase.New(ref_guid)
    End Sub
    Friend Sub New(objectReference As ObjRef)
      MyBase.New(objectReference)
    End Sub

    Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
      Return New GH_RadialDimension(Me)
    End Function
    Public Function DuplicateRadialDimension() As GH_RadialDimension
      Return New GH_RadialDimension(Me)
    End Function

    Protected Overrides ReadOnly Property ValueType() As Type
      Get
        Return GetType(RadialDimension)
      End Get
    End Property
    ''' <summary>
    ''' Through a GH_RadialDimension reference, any other dimension kind reads as Nothing.
    ''' </summary>
    Public Shadows Property Value As RadialDimension
      Get
        Return TryCast(MyBase.Value, RadialDimension)
      End Get
      Set(value As RadialDimension)
        MyBase.Value = value
      End Set
    End Property
    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Represents a drawing radial dimension annotation"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "RhinoRadialDimension"
      End Get
    End Property
    ''' <summary>
    ''' A fixed label; unlike the hatch and light wrappers, it does not change when there is no
    ''' value.
    ''' </summary>
    Public Overrides Function ToString() As String
      Return "Radial Dimension"
    End Function
    Public Overrides Function CastFrom(source As Object) As Boolean
      Return MyBase.CastFrom(source)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      Return MyBase.CastTo(Of T)(target)
    End Function
  End Class

End Namespace
