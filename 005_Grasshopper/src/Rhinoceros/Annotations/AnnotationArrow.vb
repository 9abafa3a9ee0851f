' Wraps an annotation arrowhead as Grasshopper model data. The arrowhead is either a built-in
' DimensionStyle.ArrowType or a user block, which is a ModelInstanceDefinition. The outer class
' keeps no state of its own and reads everything from a nested Attributes object held by the base
' class. Built-in types are served as shared cached instances, and conversion operators plus Cast
' turn integers, numbers, strings and block definitions into arrows. Attributes supplies equality,
' the display labels that Cast parses back, and GH_IO serialization of both values.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Model
Imports Rhino
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Annotations
  ''' <summary>
  ''' Represents an annotation arrowhead.
  ''' </summary>
  <TypeName("Annotation Arrow")>
  <TypeDescription("Annotation Arrowhead")>
  Public NotInheritable Class AnnotationArrow : Inherits ModelData

#Region "Overridden Properties"

    ''' <summary>
    ''' Shadows the base property with the nested Attributes type. The DirectCast assumes the base
    ''' holds this class's Attributes, which every constructor here supplies.
    ''' </summary>
    Protected Overloads Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    ''' <summary>
    ''' One shared instance backs both the parameterless constructor and DefaultAttributes, so every
    ''' default arrow points to the same object. Both of its values are Nothing, so ToString reports
    ''' "(Unknown)".
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes()
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property
#End Region

#Region "Properties"

    ''' <summary>
    ''' Nullable; Nothing means no arrow type has been set, as in the default attributes.
    ''' </summary>
    Public ReadOnly Property ArrowType As DimensionStyle.ArrowType?
      Get
        Return Attribs.ArrowType
      End Get
    End Property

    ''' <summary>
    ''' Only filled in for UserBlock arrows built by From(block), the InstanceDefinition conversion,
    ''' the document lookup in From, or a block name passed to Cast.
    ''' </summary>
    Public ReadOnly Property ArrowBlock As ModelInstanceDefinition
      Get
        Return Attribs.ArrowBlock
      End Get
    End Property
#End Region

#Region "Constructors & Conversion"

    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub

    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    Public Sub New(arrowType As DimensionStyle.ArrowType)
      MyBase.New(Attributes.From(arrowType))
    End Sub

    ''' <summary>
    ''' Maps a style's arrow type and block id to an arrow. Every named built-in type returns its
    ''' shared cached instance, so equal built-in types give the same object.
    ''' </summary>
    Friend Shared Function From(type As DimensionStyle.ArrowType, block As Guid, document As RhinoDoc) As AnnotationArrow
      ' IsDefined keeps out-of-range integers away from the Select. Such values, and UserBlock,
      ' fall through to a new Attributes that keeps the raw type.
      If type <> DimensionStyle.ArrowType.UserBlock AndAlso System.Enum.IsDefined(GetType(DimensionStyle.ArrowType), type) Then
        Select Case type
          Case DimensionStyle.ArrowType.None
            Return None
          Case DimensionStyle.ArrowType.SolidTriangle
            Return Arrow
          Case DimensionStyle.ArrowType.Dot
            Return Dot
          Case DimensionStyle.ArrowType.Tick
            Return Tick
          Case DimensionStyle.ArrowType.OpenArrow
            Return OpenArrow
          Case DimensionStyle.ArrowType.ShortTriangle
            Return ShortArrow
          Case DimensionStyle.ArrowType.Rectangle
            Return Rectangle
          Case DimensionStyle.ArrowType.LongTriangle
            Return ThinArrow
          Case DimensionStyle.ArrowType.LongerTriangle
            Return ThinnerArrow
          Case DimensionStyle.ArrowType.DatumTriangle
            Return DatumArrow
        End Select
      End If

      ' The block is resolved by id in the document's instance definitions; with no document it
      ' stays Nothing. The Attributes result becomes an AnnotationArrow through the widening
      ' operator below.
      Return New Attributes() With {
        .ArrowType = type,
        .ArrowBlock = document?.InstanceDefinitions.FindId(block)
      }
    End Function

    ''' <summary>
    ''' Any block definition becomes a UserBlock arrow referencing that definition.
    ''' </summary>
    Public Shared Widening Operator CType(block As ModelInstanceDefinition) As AnnotationArrow
      Return Attributes.From(block)
    End Operator

    Friend Shared ReadOnly Property None As AnnotationArrow
      Get
        Return _None
      End Get
    End Property
    ''' <summary>
    ''' These cached instances are created through the Attributes-to-arrow conversion, and From and
    ''' Cast hand out the same objects. Their Attributes have public setters, so changing one would
    ''' change every arrow that shares it.
    ''' </summary>
    Private Shared _None As AnnotationArrow = New Attributes() With {.ArrowType = DimensionStyle.ArrowType.None}

    Friend Shared ReadOnly Property Arrow As AnnotationArrow
      Get
        Return _Arrow
      End Get
    End Property
    Private Shared _Arrow As AnnotationArrow = New Attributes() With {.ArrowType = DimensionStyle.ArrowType.SolidTriangle}

    Friend Shared ReadOnly Property Dot As AnnotationArrow
      Get
        Return _Dot
      End Get
    End Property
    Private Shared _Dot As AnnotationArrow = New Attributes() With {.ArrowType = DimensionStyle.ArrowType.Dot}

    Friend Shared ReadOnly Property Tick As AnnotationArrow
      Get
        Return _Tick
      End Get
    End Property
    Private Shared _Tick As AnnotationArrow = New Attributes() With {.ArrowType = DimensionStyle.ArrowType.Tick}

    Friend Shared ReadOnly Property ShortArrow As AnnotationArrow
      Get
        Return _ShortArrow
      End Get
    End Property
    Private Shared _ShortArrow As AnnotationArrow = New Attributes() With {.ArrowType = DimensionStyle.ArrowType.ShortTriangle}

    Friend Shared ReadOnly Property OpenArrow As AnnotationArrow
      Get
        Return _OpenArrow
      End Get
    End Property
    Private Shared _OpenArrow As AnnotationArrow = New Attributes() With {.ArrowType = DimensionStyle.ArrowType.OpenArrow}

    Friend Shared ReadOnly Property Rectangle As AnnotationArrow
      Get
        Return _Rectangle
      End Get
    End Property
    Private Shared _Rectangle As AnnotationArrow = New Attributes() With {.ArrowType = DimensionStyle.ArrowType.Rectangle}

    Friend Shared ReadOnly Property ThinArrow As AnnotationArrow
      Get
        Return _ThinArrow
      End Get
    End Property
    Private Shared _ThinArrow As AnnotationArrow = New Attributes() With {.ArrowType = DimensionStyle.ArrowType.LongTriangle}

    Friend Shared ReadOnly Property ThinnerArrow As AnnotationArrow
      Get
        Return _ThinnerArrow
      End Get
    End Property
    Private Shared _ThinnerArrow As AnnotationArrow = New Attributes() With {.ArrowType = DimensionStyle.ArrowType.LongerTriangle}

    Friend Shared ReadOnly Property DatumArrow As AnnotationArrow
      Get
        Return _DatumArrow
      End Get
    End Property
    Private Shared _DatumArrow As AnnotationArrow = New Attributes() With {.ArrowType = DimensionStyle.ArrowType.DatumTriangle}

    ''' <summary>
    ''' A Nothing Attributes converts to Nothing rather than to an empty arrow.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Attributes) As AnnotationArrow
      Return If(attributes Is Nothing, Nothing, New AnnotationArrow(attributes))
    End Operator

    Public Shared Widening Operator CType(arrowType As DimensionStyle.ArrowType) As AnnotationArrow
      Return Attributes.From(arrowType)
    End Operator

    ''' <summary>
    ''' The Rhino definition is first converted to ModelInstanceDefinition, then wrapped as a
    ''' UserBlock arrow.
    ''' </summary>
    Public Shared Widening Operator CType(idef As InstanceDefinition) As AnnotationArrow
      Return Attributes.From(CType(idef, ModelInstanceDefinition))
    End Operator
#End Region

#Region "Static Methods"

    ''' <summary>
    ''' Tries Attributes, integer, number, block definition and string in that order, and returns
    ''' Nothing for any other source.
    ''' </summary>
    Public Shared Function Cast(source As Object) As AnnotationArrow
      If TypeOf source Is Attributes Then
        Return TryCast(source, Attributes)
      End If
      If TypeOf source Is GH_Integer Then
        ' Integers outside the enum fall back to 0 cast to ArrowType, so 999 does not fail but
        ' yields that fallback type. A defined UserBlock value yields a UserBlock arrow with no
        ' block.
        Return New Attributes() With {.ArrowType = CType(If(System.Enum.IsDefined(GetType(DimensionStyle.ArrowType), CType(source, GH_Integer).Value), CType(source, GH_Integer).Value, 0), DimensionStyle.ArrowType)}
      End If
      If TypeOf source Is GH_Number Then
        ' CInt rounds to the nearest integer with halves going to even, so 2.5 becomes 2 and 3.5
        ' becomes 4 before the enum check.
        Return New Attributes() With {.ArrowType = CType(If(System.Enum.IsDefined(GetType(DimensionStyle.ArrowType), CInt(CType(source, GH_Number).Value)), CInt(CType(source, GH_Number).Value), 0), DimensionStyle.ArrowType)}
      End If
      If TypeOf source Is ModelInstanceDefinition Then
        Return Attributes.From(CType(source, ModelInstanceDefinition))
      End If
      If TypeOf source Is GH_String Then
        Dim str = CType(source, GH_String).Value
        ' Valid component names are taken as block names before the built-in labels are tried. A
        ' label like "(Dot)" therefore only reaches the comparisons below when
        ' IsValidComponentName rejects it.
        If ModelComponent.IsValidComponentName(str) Then
          Return New Attributes() With {.ArrowType = DimensionStyle.ArrowType.UserBlock, .ArrowBlock = CType(str, ModelInstanceDefinition)}
        End If
        ' An empty or Nothing string gives a UserBlock arrow whose block is unset.
        If String.IsNullOrEmpty(str) Then
          Return New Attributes() With {.ArrowType = DimensionStyle.ArrowType.UserBlock}
        End If

        ' Compares against the labels produced by Attributes.ToString, ignoring case, so "(dot)"
        ' returns the shared Dot instance.
        If String.Equals(str, None.Attribs.ToString(), StringComparison.OrdinalIgnoreCase) Then Return None
        If String.Equals(str, Arrow.Attribs.ToString(), StringComparison.OrdinalIgnoreCase) Then Return Arrow
        If String.Equals(str, Dot.Attribs.ToString(), StringComparison.OrdinalIgnoreCase) Then Return Dot
        If String.Equals(str, Tick.Attribs.ToString(), StringComparison.OrdinalIgnoreCase) Then Return Tick
        If String.Equals(str, ShortArrow.Attribs.ToString(), StringComparison.OrdinalIgnoreCase) Then Return ShortArrow
        If String.Equals(str, OpenArrow.Attribs.ToString(), StringComparison.OrdinalIgnoreCase) Then Return OpenArrow
        If String.Equals(str, Rectangle.Attribs.ToString(), StringComparison.OrdinalIgnoreCase) Then Return Rectangle
        If String.Equals(str, ThinArrow.Attribs.ToString(), StringComparison.OrdinalIgnoreCase) Then Return ThinArrow
        If String.Equals(str, ThinnerArrow.Attribs.ToString(), StringComparison.OrdinalIgnoreCase) Then Return ThinnerArrow
        If String.Equals(str, DatumArrow.Attribs.ToString(), StringComparison.OrdinalIgnoreCase) Then Return DatumArrow
      End If
      Return Nothing
    End Function
#End Region

#Region "Nested Types"

    ''' <summary>
    ''' Holds the arrow type and optional block, and is the object the outer class reads and
    ''' serializes.
    ''' </summary>
    Public NotInheritable Class Attributes : Inherits ModelData.Attributes : Implements IStructuralEquatable, IEquatable(Of Attributes), IEquivatable(Of Attributes)

      Public Property ArrowType As DimensionStyle.ArrowType?

      Public Property ArrowBlock As ModelInstanceDefinition

      ''' <summary>
      ''' Object equality goes through DefaultEquality, while the typed IEquatable overload uses
      ''' DefaultEquivalence, so the two can disagree on the same pair.
      ''' </summary>
      Public Overrides Function Equals(other As Object) As Boolean
        Return Equals(other, EquivalenceComparisons.DefaultEquality)
      End Function
      Public Overrides Function GetHashCode() As Integer
        Return GetHashCode(EquivalenceComparisons.DefaultEquality)
      End Function
      ''' <summary>
      ''' Only ArrowType is hashed. Two UserBlock arrows with different blocks share a hash but are
      ''' still told apart by Equivalents.
      ''' </summary>
      Protected Overloads Function GetHashCode(comparer As IEqualityComparer) As Integer Implements IStructuralEquatable.GetHashCode
        Return comparer.GetHashCode(ArrowType)
      End Function
      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function
      Protected Overloads Function Equals(other As Object, comparer As IEqualityComparer) As Boolean Implements IStructuralEquatable.Equals
        Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function
      ''' <summary>
      ''' A Nothing or non-Attributes other compares False; otherwise both the type and the block
      ''' must be equivalent.
      ''' </summary>
      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        If other Is Nothing Then Return False
        Return comparer.Equivalents(ArrowType, other.ArrowType) AndAlso comparer.Equivalents(ArrowBlock, other.ArrowBlock)
      End Function

      ''' <summary>
      ''' These labels are also what Cast matches strings against, so changing one here changes
      ''' which strings Cast accepts.
      ''' </summary>
      Public Overrides Function ToString() As String
        If ArrowType.HasValue Then
          If ArrowType.Value = DimensionStyle.ArrowType.UserBlock Then
            ' For user blocks, shows the block path, or ModelContentName.Empty when no block is
            ' set.
            Return If(ArrowBlock?.Path, ModelContentName.Empty)
          ElseIf ArrowType.Value = DimensionStyle.ArrowType.None Then
            Return "(None)"
          ElseIf ArrowType.Value = DimensionStyle.ArrowType.SolidTriangle Then
            Return "(Arrow)"
          ElseIf ArrowType.Value = DimensionStyle.ArrowType.Dot Then
            Return "(Dot)"
          ElseIf ArrowType.Value = DimensionStyle.ArrowType.Tick Then
            Return "(Tick)"
          ElseIf ArrowType.Value = DimensionStyle.ArrowType.ShortTriangle Then
            Return "(Short Arrow)"
          ElseIf ArrowType.Value = DimensionStyle.ArrowType.OpenArrow Then
            Return "(Open Arrow)"
          ElseIf ArrowType.Value = DimensionStyle.ArrowType.Rectangle Then
            Return "(Rectangle)"
          ElseIf ArrowType.Value = DimensionStyle.ArrowType.LongTriangle Then
            Return "(Thin Arrow)"
          ElseIf ArrowType.Value = DimensionStyle.ArrowType.LongerTriangle Then
            Return "(Thinner Arrow)"
          ElseIf ArrowType.Value = DimensionStyle.ArrowType.DatumTriangle Then
            Return "(Datum Arrow)"
          End If
        End If

        ' Reached when ArrowType is Nothing or holds a value not listed above.
        Return "(Unknown)"
      End Function

      ''' <summary>
      ''' Wraps this same Attributes object rather than a copy.
      ''' </summary>
      Public Overrides Function ToModelData() As ModelData
        Return New AnnotationArrow(Me)
      End Function

      Public Shared Function From(arrowType As DimensionStyle.ArrowType) As Attributes
        Return New Attributes() With {
          .ArrowType = arrowType
        }
      End Function

      Public Shared Function From(block As ModelInstanceDefinition) As Attributes
        Return New Attributes() With {
          .ArrowType = DimensionStyle.ArrowType.UserBlock,
          .ArrowBlock = block
        }
      End Function

      ''' <summary>
      ''' The base data is written first, and a base failure stops before the arrow fields are
      ''' written. Read uses the same keys, so the names must stay paired.
      ''' </summary>
      Protected Friend Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If Not MyBase.Write(writer) Then Return False

        ModelData.Write(writer, "ArrowType", ArrowType)
        ModelData.Write(writer, "ArrowBlock", ArrowBlock)

        Return True
      End Function

      ''' <summary>
      ''' Mirrors Write: the base is read first, then ArrowType and ArrowBlock under the keys Write
      ''' used.
      ''' </summary>
      Protected Friend Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.Read(reader) Then Return False

        ModelData.Read(reader, "ArrowType", ArrowType)
        ModelData.Read(reader, "ArrowBlock", ArrowBlock)

        Return True
      End Function
    End Class
#End Region
  End Class
End Namespace
