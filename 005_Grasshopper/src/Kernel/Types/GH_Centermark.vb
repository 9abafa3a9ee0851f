' Wraps a Rhino Centermark annotation as a Grasshopper value. GH_Dimension holds the object and
' style, while this class adds typed access and copying, and hands display text and conversion to
' GH_Format and GH_Convert.
Option Strict On
Imports Rhino.Geometry
Imports Grasshopper.Rhinoceros.Annotations

Namespace Grasshopper.Kernel.Types
  Public Class GH_Centermark
    Inherits GH_Dimension

#Region "Constructors"
    Public Sub New()
    End Sub
    Public Sub New(centermark As Centermark)
      MyBase.New(centermark)
    End Sub
    Public Sub New(centermark As Centermark, style As ModelAnnotationStyle)
      MyBase.New(centermark, style)
    End Sub

    Public Sub New(other As GH_Centermark)
      MyBase.New(other)
    End Sub
    Public Sub New(ref_guid As Guid)
      MyBase.New(ref_guid)
    End Sub
    ''' <summary>
    ''' Friend keeps construction from a document object reference inside this assembly.
    ''' </summary>
    Friend Sub New(objectReference As Rhino.DocObjects.ObjRef)
      MyBase.New(objectReference)
    End Sub

    ''' <summary>
    ''' Overriding the base copy keeps duplicates made through a GH_AnnotationBase reference typed
    ''' as GH_Centermark.
    ''' </summary>
    Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
      Return DuplicateCentermark()
    End Function
    Public Function DuplicateCentermark() As GH_Centermark
      Return New GH_Centermark(Me)
    End Function
#End Region

#Region "Properties"
    Protected Overrides ReadOnly Property ValueType() As Type
      Get
        Return GetType(Centermark)
      End Get
    End Property
    ''' <summary>
    ''' Because the property is declared Shadows, only callers typed as GH_Centermark see this
    ''' Centermark-typed property.
    ''' </summary>
    Public Shadows Property Value As Centermark
      Get
        ' DirectCast raises InvalidCastException if the stored value is not a Centermark, and
        ' Nothing is returned unchanged.
        Return DirectCast(m_value, Centermark)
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
#End Region

#Region "Methods"
    Public Overrides Function ToString() As String
      Return GH_Format.FormatCentermark(Me)
    End Function

    Public Overrides Function CastFrom(source As Object) As Boolean
      Return GH_Convert.ToGHCentermark(source, GH_Conversion.Both, Me)
    End Function
#End Region

  End Class
End Namespace
