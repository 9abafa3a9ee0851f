' Grasshopper data wrapper for a Rhino linear dimension, layered on GH_Dimension, so the
' TextFormula handling is inherited. The constructors forward up the chain to GH_AnnotationBase.
' Duplication uses the copy constructor. Text display and casting are delegated to GH_Format and
' GH_Convert.
Imports Grasshopper.Kernel

Namespace Grasshopper.Rhinoceros.Annotations

  Public Class GH_LinearDimension
    Inherits GH_Dimension

#Region "Construction"
    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(ByVal dimension As Rhino.Geometry.LinearDimension)
      MyBase.New(dimension)
    End Sub

    Public Sub New(ByVal dimension As Rhino.Geometry.LinearDimension, ByVal style As GH_ModelDimensionStyle)
      MyBase.New(dimension, style)
    End Sub

    Public Sub New(ByVal other As GH_LinearDimension)
      MyBase.New(other)
    End Sub

    Public Sub New(ByVal ref_guid As Guid)
      MyBase.New(ref_guid)
    End Sub

    Friend Sub New(ByVal objectReference As Rhino.DocObjects.ObjRef)
      MyBase.New(objectReference)
    End Sub
#End Region

    Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
      ' Keeps the concrete type when a copy is requested through the base-class API.
      Return DuplicateLinearDimension()
    End Function

    Public Function DuplicateLinearDimension() As GH_LinearDimension
      Return New GH_LinearDimension(Me)
    End Function

    ''' <summary>
    ''' Narrows the Dimension type reported by GH_Dimension to the linear subtype.
    ''' </summary>
    Protected Overrides ReadOnly Property ValueType() As Type
      Get
        Return GetType(Rhino.Geometry.LinearDimension)
      End Get
    End Property

    Public Shadows Property Value As Rhino.Geometry.LinearDimension
      Get
        ' Reads the stored field directly. Nothing stays Nothing, but a Dimension of another
        ' subtype makes CType throw.
        Return CType(m_value, Rhino.Geometry.LinearDimension)
      End Get
      Set(ByVal value As Rhino.Geometry.LinearDimension)
        ' Assigning through the base setter keeps all writes on one path.
        MyBase.Value = value
      End Set
    End Property

    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Rhino Linear Dimension"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Linear Dimension"
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatLinearDimension(Me)
    End Function

    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      ' On success, the converter fills this instance; the Boolean only reports whether the
      ' conversion worked.
      Return GH_Convert.ToGHLinearDimension(source, GH_Conversion.Both, Me)
    End Function

  End Class

End Namespace
