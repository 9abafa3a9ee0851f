' Wraps a clipping arrowhead choice as model data. The chosen ClippingArrowType lives in a nested
' Attributes class, which also supplies equality, hashing, display text and serialization. Arrows
' come from attributes, from an enum value through widening conversions, or from Cast, which
' accepts attributes, integers, numbers and display names. Nine shared instances, one per named
' arrow kind, back the Friend properties, and Cast returns them for recognized names. Text
' comparison is case-insensitive for the whole file, so every string match in Cast ignores letter
' case.
Option Compare Text

Imports Grasshopper.Kernel.Types
Imports Rhino.DocObjects.DimensionStyle
Imports Rhino.Commands

Imports GH_IO.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Rhinoceros.Annotations

#Region "AnnotationStyles"

  ''' <summary>
  ''' Holds no state of its own; everything it reports comes from the Attributes instance passed to
  ''' the base class.
  ''' </summary>
  <TypeName("Clipping Arrow")>
  <TypeDescription("Clipping Arrowhead")>
  Public NotInheritable Class ClippingArrow
    Inherits ModelData

    ''' <summary>
    ''' Narrows the base attributes to this type; the cast holds because every constructor passes a
    ''' ClippingArrow.Attributes to the base.
    ''' </summary>
    Protected Shadows Property Attribs As ClippingArrow.Attributes
      Get
        Return DirectCast(MyBase.Attribs, ClippingArrow.Attributes)
      End Get
      Set(value As ClippingArrow.Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    ''' <summary>
    ''' The default attributes have no arrow type set, so IsValid is False for them and ArrowType
    ''' reads Nothing.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    ''' <summary>
    ''' Reads Nothing when the arrow was built with default attributes, since the nullable value is
    ''' passed through unchanged.
    ''' </summary>
    Public ReadOnly Property ArrowType As ClippingArrowType?
      Get
        Return Attribs.ArrowType
      End Get
    End Property

#Region "Properties"
    ''' <summary>
    ''' Each field is built from fresh attributes and widened to an arrow by the attributes
    ''' conversion operator. Cast returns these same instances for matching names, so callers share
    ''' them.
    ''' </summary>
    Private Shared _None As ClippingArrow = New ClippingArrow.Attributes() With {.ArrowType = ClippingArrowType.None}
    Private Shared _Triangle As ClippingArrow = New ClippingArrow.Attributes() With {.ArrowType = ClippingArrowType.Triangle}
    Private Shared _OffsetTriangle As ClippingArrow = New ClippingArrow.Attributes() With {.ArrowType = ClippingArrowType.OffsetTriangle}
    Private Shared _Arrow As ClippingArrow = New ClippingArrow.Attributes() With {.ArrowType = ClippingArrowType.Arrow}
    Private Shared _OffsetArrow As ClippingArrow = New ClippingArrow.Attributes() With {.ArrowType = ClippingArrowType.OffsetArrow}
    Private Shared _OpenArrow As ClippingArrow = New ClippingArrow.Attributes() With {.ArrowType = ClippingArrowType.OpenArrow}
    Private Shared _Rectangle As ClippingArrow = New ClippingArrow.Attributes() With {.ArrowType = ClippingArrowType.Rectangle}
    Private Shared _Ribbon As ClippingArrow = New ClippingArrow.Attributes() With {.ArrowType = ClippingArrowType.Ribbon}
    Private Shared _Line As ClippingArrow = New ClippingArrow.Attributes() With {.ArrowType = ClippingArrowType.Line}

    Friend Shared ReadOnly Property None As ClippingArrow
      Get
        Return _None
      End Get
    End Property
    Friend Shared ReadOnly Property Triangle As ClippingArrow
      Get
        Return _Triangle
      End Get
    End Property
    Friend Shared ReadOnly Property OffsetTriangle As ClippingArrow
      Get
        Return _OffsetTriangle
      End Get
    End Property
    Friend Shared ReadOnly Property Arrow As ClippingArrow
      Get
        Return _Arrow
      End Get
    End Property
    Friend Shared ReadOnly Property OffsetArrow As ClippingArrow
      Get
        Return _OffsetArrow
      End Get
    End Property
    Friend Shared ReadOnly Property OpenArrow As ClippingArrow
      Get
        Return _OpenArrow
      End Get
    End Property
    Friend Shared ReadOnly Property Rectangle As ClippingArrow
      Get
        Return _Rectangle
      End Get
    End Property
    Friend Shared ReadOnly Property Ribbon As ClippingArrow
      Get
        Return _Ribbon
      End Get
    End Property
    Friend Shared ReadOnly Property Line As ClippingArrow
      Get
        Return _Line
      End Get
    End Property

#End Region


#Region "Constructors"
    ''' <summary>
    ''' The parameterless constructor and DefaultAttributes both hand out this one attributes
    ''' object, so every default-built arrow refers to the same instance.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New ClippingArrow.Attributes
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub
    Public Sub New(attributes As ClippingArrow.Attributes)
      MyBase.New(attributes)
    End Sub

    ''' <summary>
    ''' Wraps the enum value in new attributes through Attributes.From, so the result always has an
    ''' arrow type set.
    ''' </summary>
    Public Sub New(arrowType As ClippingArrowType)
      MyBase.New(ClippingArrow.Attributes.From(arrowType))
    End Sub

#End Region

#Region "Conversions"

    ''' <summary>
    ''' A null attributes reference converts to Nothing rather than to an arrow holding null
    ''' attributes.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As ClippingArrow.Attributes) As ClippingArrow
      Return If(attributes Is Nothing, Nothing, New ClippingArrow(attributes))
    End Operator

    ''' <summary>
    ''' Goes through Attributes.From and then the attributes conversion above, so each call gives a
    ''' new arrow rather than a shared instance.
    ''' </summary>
    Public Shared Widening Operator CType(arrowType As ClippingArrowType) As ClippingArrow
      Return ClippingArrow.Attributes.From(arrowType)
    End Operator

    ''' <summary>
    ''' Returns Nothing for any source it cannot use: attributes without an arrow type, text
    ''' matching no name, or any other source type.
    ''' </summary>
    Public Shared Shadows Function Cast(source As Object) As ClippingArrow

      If TypeOf source Is ClippingArrow.Attributes Then
        With DirectCast(source, ClippingArrow.Attributes)
          ' Attributes without an arrow type are rejected; valid ones become a new arrow through
          ' ToModelData.
          Return If(.IsValid, DirectCast(.ToModelData, ClippingArrow), DirectCast(Nothing, ClippingArrow))
        End With

      ElseIf TypeOf source Is GH_Integer Then
        ' An integer that names no defined enum member falls back to None rather than failing.
        Return New ClippingArrow.Attributes() With {.ArrowType = If([Enum].IsDefined(GetType(ClippingArrowType), DirectCast(source, GH_Integer).Value), CType(DirectCast(source, GH_Integer).Value, ClippingArrowType), ClippingArrowType.None)}

      ElseIf TypeOf source Is GH_Number Then

        ' CInt rounds the number to Integer before the defined-value check, with halves going to
        ' even, so 2.5 becomes 2 and 3.5 becomes 4. A value beyond the Integer range makes CInt
        ' throw.
        Return New ClippingArrow.Attributes() With {.ArrowType = If([Enum].IsDefined(GetType(ClippingArrowType),
                                                                    CInt(DirectCast(source, GH_Number).Value)),
                                                                      CType(CInt(DirectCast(source, GH_Number).Value),
                                                                            ClippingArrowType),
                                                                      ClippingArrowType.None)}

      ElseIf TypeOf source Is GH_String Then
        ' Names are compared with the display text of the shared instances. Because of Option
        ' Compare Text, "open arrow" matches "Open Arrow", while text matching no case falls
        ' through to the final Nothing.
        Select Case CType(source, GH_String).Value

          ' Empty text gives new None attributes rather than the shared None instance.
          Case Is = String.Empty
            Return New ClippingArrow.Attributes() With {.ArrowType = ClippingArrowType.None}

          Case Is = None.Attribs.ToString
            Return None

          Case Is = Triangle.Attribs.ToString
            Return Triangle

          Case Is = OffsetTriangle.Attribs.ToString
            Return OffsetTriangle

          Case Is = Arrow.Attribs.ToString
            Return Arrow

          Case Is = OffsetArrow.Attribs.ToString
            Return OffsetArrow

          Case Is = OpenArrow.Attribs.ToString
            Return OpenArrow

          Case Is = Rectangle.Attribs.ToString
            Return Rectangle

          Case Is = Ribbon.Attribs.ToString
            Return Ribbon

          Case Is = Line.Attribs.ToString
            Return Line

        End Select
      End If

      Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Holds the single nullable arrow type and defines how arrows compare, hash, print and
    ''' persist.
    ''' </summary>
    Public NotInheritable Class Attributes
      Inherits ModelData.Attributes
      Implements IEquatable(Of ClippingArrow.Attributes), IEquivatable(Of ClippingArrow.Attributes), IStructuralEquatable

      Public Property ArrowType As ClippingArrowType?

      ''' <summary>Attributes make an arrow only once the arrow type is set.</summary>
      Friend ReadOnly Property IsValid As Boolean
        Get
          Return ArrowType.HasValue
        End Get
      End Property

      ''' <summary>
      ''' Routes through the structural Equals with default equality, so any object that is not
      ''' ClippingArrow.Attributes compares unequal.
      ''' </summary>
      Public Overrides Function Equals(other As Object) As Boolean
        Return Me.Equals(other, EquivalenceComparisons.DefaultEquality)
      End Function

      ''' <summary>
      ''' Hashes only ArrowType, which is the only value the equality methods compare.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Return Me.GetHashCode(EquivalenceComparisons.DefaultEquality)
      End Function

      Protected Overloads Function GetHashCode(comparer As IEqualityComparer) As Integer Implements IStructuralEquatable.GetHashCode
        Return comparer.GetHashCode(Me.ArrowType)
      End Function

      ''' <summary>
      ''' Uses default equivalence, unlike the Object overload, which uses default equality.
      ''' </summary>
      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Me.Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function

      Protected Overloads Function Equals(other As Object, comparer As IEqualityComparer) As Boolean Implements IStructuralEquatable.Equals
        Return Me.Equivalents(TryCast(other, ClippingArrow.Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function

      ''' <summary>
      ''' A null other is always unequal; otherwise only the two arrow types are passed to the given
      ''' comparer.
      ''' </summary>
      Friend Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean
        If other Is Nothing Then Return False
        Return comparer.Equivalents(ArrowType, other.ArrowType)
      End Function

      Private Function IEquivatable_Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return Me.Equivalents(other, comparer)
      End Function

      ''' <summary>
      ''' Cast matches names against this text, so changing a returned string changes which names
      ''' Cast accepts. An unset or undefined arrow type gives "(Unknown)".
      ''' </summary>
      Public Overrides Function ToString() As String
        Select Case ArrowType

          Case Is = ClippingArrowType.None
            Return "None"

          Case Is = ClippingArrowType.Triangle
            Return "Triangle"

          Case Is = ClippingArrowType.OffsetTriangle
            Return "Offset Triangle"

          Case Is = ClippingArrowType.Arrow
            Return "Arrow"

          Case Is = ClippingArrowType.OffsetArrow
            Return "Offset Arrow"

          Case Is = ClippingArrowType.OpenArrow
            Return "Open Arrow"

          Case Is = ClippingArrowType.Rectangle
            Return "Rectangle"

          Case Is = ClippingArrowType.Ribbon
            Return "Ribbon"

          Case Is = ClippingArrowType.Line
            Return "Line"

          Case Else
            Return "(Unknown)"
        End Select

      End Function

#Region "Conversions"

      ''' <summary>
      ''' Returns a new arrow wrapping these attributes even when ArrowType is unset; Cast checks
      ''' IsValid before calling it.
      ''' </summary>
      Public Overrides Function ToModelData() As ModelData
        Return New ClippingArrow(Me)
      End Function

      ''' <summary>
      ''' Used by the enum constructor and the enum conversion; each call returns new attributes.
      ''' </summary>
      Public Shared Function From(arrowType As ClippingArrowType) As ClippingArrow.Attributes
        Return New Attributes With {.ArrowType = arrowType}
      End Function

#End Region

      ''' <summary>
      ''' Writes the base data first and then the arrow type under the "ArrowType" key. If the base
      ''' write fails, nothing more is written.
      ''' </summary>
      Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean
        If Not MyBase.Write(writer) Then Return False
        Call ModelData.Write(writer, "ArrowType", Me.ArrowType)
        Return True
      End Function

      ''' <summary>
      ''' Reads in the same order and under the same key as Write. If the base read fails, it stops
      ''' without reading the arrow type.
      ''' </summary>
      Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean
        If Not MyBase.Read(reader) Then Return False
        Call ModelData.Read(reader, "ArrowType", Me.ArrowType)
        Return True
      End Function

    End Class

  End Class


#End Region

End Namespace
