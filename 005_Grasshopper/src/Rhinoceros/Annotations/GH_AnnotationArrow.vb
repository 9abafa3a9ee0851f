' Wraps an optional Rhino dimension-style arrowhead type as Grasshopper model data. The value
' lives in the nested Attributes object, which the outer class reaches through a typed Attribs
' property and rebuilds itself from via ToModelData. Instances come from a shared default, from an
' existing Attributes object, or from a bare arrow type through From. Persistence runs through the
' Attributes Write and Read overrides, which handle the base fields first and then the single
' ArrowType entry.
Imports GH_IO.Serialization

Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Annotations
  ''' <summary>
  ''' Represents a Rhino Arrow Type.
  ''' </summary>
  <Grasshopper.Kernel.Types.TypeName("Arrow Type")>
  <Grasshopper.Kernel.Types.TypeDescription("Arrowhead Type")>
  Public NotInheritable Class GH_AnnotationArrow
    Inherits GH_ModelData
#Region "Default Content"
    ''' <summary>
    ''' Every default-constructed instance is handed this same object, so it is also what
    ''' DefaultAttributes reports.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes
#End Region
#Region "Protected Properties"
    ''' <summary>
    ''' Shadows the base property with a typed view; DirectCast throws if the base ever holds
    ''' attributes of another type.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(ByVal value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property
    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property
#End Region
#Region "Public Properties"
    ''' <summary>
    ''' Nothing when no arrow type has been set, as with the default attributes.
    ''' </summary>
    Public ReadOnly Property ArrowType As DimensionStyle.ArrowType?
      Get
        Return Attribs.ArrowType
      End Get
    End Property
#End Region
#Region "Initialisation Methods"
    ''' <summary>
    ''' Initialises a new instance of the <see cref="GH_AnnotationArrow"/> class
    ''' with the default attributes.
    ''' </summary>
    Public Sub New()
      MyBase.new(_DefaultAttribs)
    End Sub
    ''' <summary>
    ''' Initialises a new instance of the <see cref="GH_AnnotationArrow"/> class.
    ''' </summary>
    ''' <param name="attributes">
    ''' The attributes.
    ''' </param>
    Public Sub New(ByVal attributes As Attributes)
      MyBase.new(attributes)
    End Sub
    ''' <summary>
    ''' Initialises a new instance of the <see cref="GH_AnnotationArrow"/> class.
    ''' </summary>
    ''' <param name="arrowType">
    ''' The arrow type.
    ''' </param>
    Public Sub New(ByVal arrowType As DimensionStyle.ArrowType)
      MyBase.new(Attributes.From(arrowType))
    End Sub
#End Region
#Region "Casting Structures"
    Public Shared Widening Operator CType(ByVal attributes As Attributes) As GH_AnnotationArrow
      ' A null Attributes gives Nothing rather than an instance built on null attributes.
      Return If(attributes Is Nothing, Nothing, New GH_AnnotationArrow(attributes))
    End Operator
    Public Shared Widening Operator CType(ByVal arrowType As DimensionStyle.ArrowType) As GH_AnnotationArrow
      ' From never returns Nothing, so this conversion always yields an instance, routed through
      ' the Attributes conversion above.
      Return CType(Attributes.From(arrowType), GH_AnnotationArrow)
    End Operator
#End Region
    ''' <summary>
    ''' Represents the attributes associated with the <see cref="GH_AnnotationArrow"/> class.
    ''' </summary>
    Public Class Attributes
      Inherits GH_ModelData.Attributes
      Public Sub New()
      End Sub
#Region "ToString()"
      Public Overrides Function ToString() As String
        ' The null-conditional operator makes this return Nothing, not an empty string, when
        ' ArrowType is unset.
        Return ArrowType?.ToString()
      End Function
#End Region
#Region "Public Properties"
      Public Property ArrowType As DimensionStyle.ArrowType?
#End Region
      Public Overrides Function ToModelData() As GH_ModelData
        Return New GH_AnnotationArrow(Me)
      End Function

      Public Shared Function From(ByVal arrowType As DimensionStyle.ArrowType) As Attributes
        Return New Attributes With {
          .ArrowType = arrowType
        }
      End Function
      Protected Friend Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
        ' Base fields are written first and failure stops at once, so the order must match Read.
        If Not MyBase.Write(writer) Then Return False
        GH_ModelData.Write(Of DimensionStyle.ArrowType)(writer, "ArrowType", ArrowType)
        Return True
      End Function
      Protected Friend Overrides Function Read(ByVal reader As GH_IReader) As Boolean
        If Not MyBase.Read(reader) Then Return False
        ' ArrowType is a property passed by reference, so VB copies the value back into it after
        ' the call returns.
        GH_ModelData.Read(Of DimensionStyle.ArrowType)(reader, "ArrowType", ArrowType)
        Return True
      End Function

    End Class
  End Class
End Namespace
