' Wraps a Rhino Centermark as Grasshopper data on top of GH_Dimension, and each constructor
' forwards to the base, which keeps the style, reference id and ObjRef handling. Duplication goes
' through the copy constructor, Value shadows the base property with a Centermark-typed view of
' the same m_value, and conversion from other data is left to GH_Convert.
Imports Rhino.Geometry
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Annotations
  Public Class GH_Centermark
    Inherits GH_Dimension
    Public Sub New()
    End Sub
    Public Sub New(ByVal centermark As Centermark)
      MyBase.New(centermark)
    End Sub
    Public Sub New(ByVal centermark As Centermark, ByVal style As GH_ModelDimensionStyle)
      MyBase.New(centermark, style)
    End Sub
    Public Sub New(other As GH_Centermark)
      MyBase.New(other)
    End Sub
    Public Sub New(ref_guid As Guid)
      MyBase.New(ref_guid)
    End Sub
    Friend Sub New(objectReference As Rhino.DocObjects.ObjRef)
      MyBase.New(objectReference)
    End Sub
#Region "Base Functions"
    ''' <summary>
    ''' Returns a new GH_Centermark built by the copy constructor, so the duplicate keeps the
    ''' concrete type.
    ''' </summary>
    Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
      Return Me.DuplicateCentermark()
    End Function
    Public Function DuplicateCentermark() As GH_Centermark
      Return New GH_Centermark(Me)
    End Function
    Protected Overrides ReadOnly Property ValueType() As Type
      Get
        Return GetType(Centermark)
      End Get
    End Property
    ''' <summary>
    ''' Reads cast the shared m_value, while writes go through the base Value setter.
    ''' </summary>
    Public Shadows Property Value() As Centermark
      Get
        Return CType(MyBase.m_value, Centermark)
      End Get
      Set(value As Centermark)
        MyBase.Value = value
      End Set
    End Property
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Rhino Centermark"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Radial Centermark"
      End Get
    End Property
    Public Overrides Function ToString() As String
      Return GH_Format.FormatCentermark(Me)
    End Function
    ''' <summary>
    ''' Conversion uses secondary-level rules and fills this instance in place.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
      Return GH_Convert.ToGHCentermark(source, GH_Conversion.Secondary, Me)
    End Function
#End Region
  End Class
End Namespace
