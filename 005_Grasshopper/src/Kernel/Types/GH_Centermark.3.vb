' Wraps a Rhino Centermark annotation as a Grasshopper value. GH_Dimension does the construction,
' storage and style handling, and this class adds only typed access, copying, display text and
' casting.
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino

Namespace Grasshopper.Kernel.Types
  Public Class GH_Centermark
    Inherits GH_Dimension

#Region " Constructors "
    Public Sub New()
    End Sub
    Public Sub New(centermark As Centermark)
      MyBase.New(centermark)
    End Sub
    Public Sub New(centermark As Centermark, style As Grasshopper.Rhinoceros.Annotations.ModelAnnotationStyle)
      MyBase.New(centermark, style)
    End Sub
    Public Sub New(other As GH_Centermark)
      MyBase.New(other)
    End Sub
    Public Sub New(ref_guid As Guid)
      MyBase.New(ref_guid)
    End Sub
    Friend Sub New(objectReference As ObjRef)
      MyBase.New(objectReference)
    End Sub

#End Region

#Region " Properties and Methods "

    ''' <summary>
    ''' Routes the base duplication through the typed copy, so a duplicate taken through a
    ''' GH_AnnotationBase reference is still a GH_Centermark.
    ''' </summary>
    Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
      Return DuplicateCentermark()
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
    ''' This property shadows the base Value rather than overriding it, so code holding a base-typed
    ''' reference reaches the base property, not this typed one.
    ''' </summary>
    Public Shadows Property Value() As Centermark
      Get
        ' CType throws InvalidCastException if the stored value is some other type, while Nothing
        ' passes through as Nothing.
        Return CType(MyBase.m_value, Centermark)
      End Get
      Set(ByVal value As Centermark)
        MyBase.Value = value
      End Set
    End Property

    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Rhino Centermark"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Radial Centermark"
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatCentermark(Me)
    End Function
    ''' <summary>
    ''' Fills this instance from source through GH_Convert and returns that call's Boolean result.
    ''' </summary>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      Return GH_Convert.ToGHCentermark(source, GH_Conversion.Both, Me)
    End Function
#End Region

  End Class
End Namespace
