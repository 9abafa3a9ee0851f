' Provides the shared behaviour for Grasshopper wrappers around Rhino annotations, which hold
' either a local AnnotationBase or a document object id to load one from. Duplication stops here
' by returning Nothing, so Duplicate, Transform and Morph only produce results once a derived
' class supplies DuplicateGeometry. Validity, bounding boxes, display text and dimension-style
' access all read the stored Value and treat a missing one as empty or invalid. Baking and
' push-content hand that Value, or a copy of it, to the Rhino side, and LoadGeometry fills the
' stored value from the document for referenced data.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Annotations
  Public MustInherit Class GH_AnnotationBase
    Inherits GH_GeometricGoo(Of AnnotationBase)
    Implements IGH_GeometricGooWithObjRef,
               IGH_PreviewData,
               IGH_BakeAwareData,
               IGH_PushAwareContentGeometry

    '===============================================
    '=== IGH_GeometricGooWithObjectReference
    '===============================================
#Region "IGH_GeometricGooWithObjectReference"
    ''' <summary>
    ''' Builds a fresh ObjRef from the stored reference id on every call, whether or not that id has
    ''' been set.
    ''' </summary>
    Private Function GetObjRef() As ObjRef Implements IGH_GeometricGooWithObjRef.GetObjRef
      Return New ObjRef(m_ref_guid)
    End Function
#End Region


    '===============================================
    '=== IGH_GeometricGoo
    '===============================================
#Region "IGH_GeometricGoo"
    ''' <summary>
    ''' Delegates to DuplicateGeometry, so the result is Nothing unless a derived class overrides
    ''' that method.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Dim tp = DuplicateGeometry()
      Return tp
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return Nothing 'Second level will call.
    End Function

    ''' <summary>
    ''' Both a stored annotation and Rhino's own validity check on it are required.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return MyBase.Value IsNot Nothing AndAlso MyBase.Value.IsValid
      End Get
    End Property
    ''' <summary>
    ''' Gives one generic message for every invalid case and uses the base text only when the item
    ''' is valid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValidWhyNot As String
      Get
        If IsValid = False Then
          Return "Annotation is invalid."
        End If
        Return MyBase.IsValidWhyNot
      End Get
    End Property
    Public Overloads Overrides ReadOnly Property Boundingbox As BoundingBox
      Get
        Return GetBoundingBox(Rhino.Geometry.Transform.Identity)
      End Get
    End Property
    ''' <summary>
    ''' With no annotation this yields BoundingBox.Empty; otherwise Rhino computes the annotation's
    ''' box under xform. The Boundingbox property above is the identity case of this method.
    ''' </summary>
    Public Overloads Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      If MyBase.Value Is Nothing Then
        Return Rhino.Geometry.BoundingBox.Empty
      End If
      Return MyBase.Value.GetBoundingBox(xform)
    End Function
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Represents an annotation in the Rhino scene."
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Annotation"
      End Get
    End Property
#End Region

#Region "Annotation Properties"

    ''' <summary>
    ''' Returns the style object Rhino reports for the annotation; Value must be set or this throws.
    ''' </summary>
    Public Function GetOverrides() As DimensionStyle
      Return Value.DimensionStyle
    End Function
    ''' <summary>
    ''' Returns Rhino's success flag to the caller, unlike the Style setter, which discards it.
    ''' </summary>
    Public Function SetOverrides(style As DimensionStyle) As Boolean
      Return Me.Value.SetOverrideDimStyle(style)
    End Function

    Public Function MakeDeformable() As Boolean
      Return Value.MakeDeformable()
    End Function

#Region "Dimension Style"
    ''' <summary>
    ''' Each read wraps the current style in a new GH_ModelDimensionStyle, or returns Nothing when
    ''' there is no annotation. The setter needs both the annotation and the incoming value to be
    ''' non-null.
    ''' </summary>
    Public Property Style As GH_ModelDimensionStyle
      Get
        If Me.Value Is Nothing Then Return Nothing
        Return New GH_ModelDimensionStyle(Me.Value.DimensionStyle)
      End Get
      Set(value As GH_ModelDimensionStyle)
        Me.Value.SetOverrideDimStyle(value.Value)
      End Set
    End Property
#End Region

#Region "TextFormula"
    ''' <summary>
    ''' Reads and writes the annotation's text formula directly, so Value must be set.
    ''' </summary>
    Friend Overridable Property TextFormula As String
      Get
        Return Me.Value.TextFormula
      End Get
      Set(value As String)
        Me.Value.TextFormula = value
      End Set
    End Property
#End Region

#End Region


    '===============================================
    '=== ToString Overrides
    '===============================================
#Region "ToString overrides"
    ''' <summary>
    ''' Joins the Rhino object type and the centre of an accurate bounding box with " @ ". With no
    ''' annotation it reports a fixed null text instead.
    ''' </summary>
    Public Overrides Function ToString() As String
      If Value Is Nothing Then Return "Null annotation"
      Return Value.ObjectType.ToString & " @ " & Value.GetBoundingBox(True).Center.ToString()
    End Function
#End Region

    '======================================================
    '=== Reference Awareness interface
    '======================================================
#Region "Reference Awareness interface"
    Public Overrides Property ReferenceID As Guid
      Get
        Return MyBase.ReferenceID
      End Get
      Set(value As Guid)
        MyBase.ReferenceID = value
      End Set
    End Property
    Public Overrides Sub ClearCaches()
      MyBase.ClearCaches()
    End Sub
#End Region


    '======================================================
    '=== Geometry Awareness
    '======================================================
#Region "GeometryAwareness"
    '''<summary>
    '''Returns whether this Goo wraps geometry in the current style (local vs. referenced).
    '''</summary>
    Public Overrides ReadOnly Property IsGeometryLoaded As Boolean
      Get
        ' Only a held local copy counts, so a referenced item reports False until something fills
        ' m_value, for example LoadGeometry.
        Return m_value IsNot Nothing
      End Get
    End Property
    '''<summary>
    '''If it is relevant, LoadGeometry will pull out the geometry from the Rhino doc
    '''but the reference type will not be changed. Object will become invalid if referenced
    '''geometry is deleted from the document.
    '''</summary>
    Public Overrides Function LoadGeometry(doc As Rhino.RhinoDoc) As Boolean
      ' Local data needs no document; the result only says whether a value is already held.
      If Not IsReferencedGeometry Then Return m_value IsNot Nothing
      If doc Is Nothing Then Return False
      ' If the id is not found, the current value is left untouched and the method returns False.
      Dim obj = doc.Objects.FindId(ReferenceID)
      If obj Is Nothing Then Return False
      ' The document object's geometry is duplicated, so later edits here do not reach the
      ' document. If the object is not an annotation, TryCast yields Nothing, which clears the
      ' stored value and makes the method return False.
      m_value = TryCast(obj.DuplicateGeometry(), AnnotationBase)
      Return m_value IsNot Nothing
    End Function
#End Region


    '======================================================
    '=== Transformation functions
    '======================================================
#Region "MatrixFunctions"
    ''' <summary>
    ''' Works on a duplicate from DuplicateGeometry and returns it after applying xform to its
    ''' Value, whatever Transform reports. A missing duplicate, or a duplicate without a value,
    ''' gives Nothing.
    ''' </summary>
    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      Dim dpl = TryCast(DuplicateGeometry(), GH_AnnotationBase)
      If dpl Is Nothing OrElse dpl.Value Is Nothing Then Return Nothing
      dpl.Value.Transform(xform)
      Return dpl
    End Function
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      ' A null morph is rejected before any duplication happens. After that the flow matches
      ' Transform, with the morph applied to the duplicate's Value.
      If xmorph Is Nothing Then Throw New ArgumentNullException("xmorph")
      Dim dpl = TryCast(DuplicateGeometry(), GH_AnnotationBase)
      If dpl Is Nothing OrElse dpl.Value Is Nothing Then Return Nothing
      xmorph.Morph(dpl.Value)
      Return dpl
    End Function
#End Region


    '======================================================
    '=== Serialization
    '======================================================
#Region "Serialization"
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      Dim flag = MyBase.Write(writer)
      Return flag
    End Function
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      Dim flag = MyBase.Read(reader)
      Return flag
    End Function
#End Region


    '======================================================
    '=== Viewport Preview Methods and Properties
    '======================================================
#Region "Preview"
    ''' <summary>
    ''' VB's case-insensitive lookup makes this read the Boundingbox property: the box under the
    ''' identity transform, or Empty when there is no annotation.
    ''' </summary>
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return BoundingBox
      End Get
    End Property
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
    End Sub
#End Region


    '======================================================
    '=== Annotation Object Baking
    '======================================================
#Region "Baking"
    ''' <summary>
    ''' Returns a duplicate of the given annotation. The result is Nothing when the input is Nothing
    ''' or when its duplicate is not an AnnotationBase.
    ''' </summary>
    Public Shared Function CreateDisplay(annotation As AnnotationBase) As AnnotationBase
      If annotation Is Nothing Then Return Nothing
      Dim createdAnno As AnnotationBase = TryCast(annotation.Duplicate(), AnnotationBase)
      Return createdAnno
    End Function
    ''' <summary>
    ''' Copies only the fourteen listed fields for which predicate returns True, modifying target in
    ''' place and returning it. A null argument returns target unchanged. For example, a predicate
    ''' that accepts only TextHeight copies just the text height.
    ''' </summary>
    Friend Shared Function CopyDimensionStyleFields(source As DimensionStyle, target As DimensionStyle, predicate As Predicate(Of DimensionStyle.Field)) As DimensionStyle
      If predicate Is Nothing OrElse source Is Nothing OrElse target Is Nothing Then
        Return target
      End If

      ' The predicate is asked once per field in this fixed order, fourteen calls in all, so a
      ' predicate with side effects sees the fields in this sequence.
      If predicate(DimensionStyle.Field.LengthResolution) Then
        target.LengthResolution = source.LengthResolution
      End If
      If predicate(DimensionStyle.Field.AngleResolution) Then
        target.AngleResolution = source.AngleResolution
      End If
      If predicate(DimensionStyle.Field.LengthFactor) Then
        target.LengthFactor = source.LengthFactor
      End If
      If predicate(DimensionStyle.Field.Font) Then
        target.Font = source.Font
      End If
      If predicate(DimensionStyle.Field.TextHeight) Then
        target.TextHeight = source.TextHeight
      End If
      If predicate(DimensionStyle.Field.TextGap) Then
        target.TextGap = source.TextGap
      End If
      If predicate(DimensionStyle.Field.DimensionScale) Then
        target.DimensionScale = source.DimensionScale
      End If
      If predicate(DimensionStyle.Field.ArrowType1) Then
        target.ArrowType1 = source.ArrowType1
      End If
      If predicate(DimensionStyle.Field.ArrowType2) Then
        target.ArrowType2 = source.ArrowType2
      End If
      If predicate(DimensionStyle.Field.LeaderArrowType) Then
        target.LeaderArrowType = source.LeaderArrowType
      End If
      ' From here on, the Field names differ from the property names. Arrowsize copies
      ' ArrowLength, LeaderArrowsize copies LeaderArrowLength, ArrowFit copies FitArrow, and
      ' ForceDimLine copies ForceDimensionLineBetweenExtensionLines.
      If predicate(DimensionStyle.Field.Arrowsize) Then
        target.ArrowLength = source.ArrowLength
      End If
      If predicate(DimensionStyle.Field.LeaderArrowsize) Then
        target.LeaderArrowLength = source.LeaderArrowLength
      End If
      If predicate(DimensionStyle.Field.ArrowFit) Then
        target.FitArrow = source.FitArrow
      End If
      If predicate(DimensionStyle.Field.ForceDimLine) Then
        target.ForceDimensionLineBetweenExtensionLines = source.ForceDimensionLineBetweenExtensionLines
      End If
      Return target
    End Function

    ''' <summary>
    ''' Adds nothing and returns False when there is no annotation. Otherwise the annotation goes
    ''' into doc with att, the id from Add comes back through obj_guid, and True is returned
    ''' whatever that id is. doc must not be Nothing.
    ''' </summary>
    Public Function BakeGeometry(doc As Rhino.RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Value Is Nothing Then Return False

      obj_guid = doc.Objects.Add(Value, att)
      Return True
    End Function

    ''' <summary>
    ''' Tells a content push whether this item takes part and, when geometry is wanted, hands back a
    ''' copy of the annotation. geometry is cleared first, so every path out leaves it defined.
    ''' </summary>
    Private Function GetGeometryContent(context As PushContentContext, ByRef geometry As GeometryBase) As Boolean Implements IGH_PushAwareContentGeometry.GetGeometryContent
      geometry = Nothing

      Dim geo = True
      Dim att = True
      ' A missing context is taken to mean that both geometry and attributes apply.
      If context IsNot Nothing Then
        geo = context.PerformGeometryApplication
        att = context.PerformAttributeApplication
      End If

      ' The item opts out only when neither kind is requested. Example: geometry False with
      ' attributes True returns True and leaves geometry Nothing; both True with a set Value
      ' returns True and a duplicate.
      If geo = False AndAlso att = False Then Return False

      If geo AndAlso Value IsNot Nothing Then geometry = Value.Duplicate()

      Return True
    End Function

    ''' <summary>
    ''' Scripts receive the Rhino annotation itself, or Nothing when the item is empty.
    ''' </summary>
    Public Overrides Function ScriptVariable() As Object
      Return Value
    End Function
#End Region


    '===============================================
    '=== Casting
    '===============================================
#Region "Casting"
    ''' <summary>
    ''' Adds no target types of its own: the result is True exactly when the base cast succeeds.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If MyBase.CastTo(target) Then
        Return True
      End If
      If Me.IsValid = False Then Return False

      Return False
    End Function
#End Region

  End Class
End Namespace
