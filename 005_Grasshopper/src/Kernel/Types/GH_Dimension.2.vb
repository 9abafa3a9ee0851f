' Wraps a Rhino dimension as an abstract annotation data type. Every constructor passes its
' argument straight to the annotation base, which stores the geometry. The Value property views
' that stored geometry as a Dimension. Plain text is read from the dimension's user text and
' written back as rich text only when it actually changes.
Option Strict On
Imports Rhino.Geometry
Imports Grasshopper.Rhinoceros.Annotations

Namespace Grasshopper.Kernel.Types
  Public MustInherit Class GH_Dimension
    Inherits GH_AnnotationBase

#Region "Constructors"
    Public Sub New()
    End Sub
    Protected Sub New(dimension As Dimension)
      MyBase.New(dimension)
    End Sub
    Protected Sub New(dimension As Dimension, style As ModelAnnotationStyle)
      MyBase.New(dimension, style)
    End Sub

    Protected Sub New(other As GH_Dimension)
      MyBase.New(other)
    End Sub
    Public Sub New(ref_guid As Guid)
      MyBase.New(ref_guid)
    End Sub
    Protected Sub New(objectReference As Rhino.DocObjects.ObjRef)
      MyBase.New(objectReference)
    End Sub
#End Region

#Region "Properties"
    Protected Overrides ReadOnly Property ValueType() As Type
      Get
        Return GetType(Dimension)
      End Get
    End Property
    Public Shadows Property Value As Dimension
      Get
        Return DirectCast(m_value, Dimension)
      End Get
      Set(value As Dimension)
        MyBase.Value = value
      End Set
    End Property

    Friend Overrides Property PlainText As String
      Get
        Return If(Value Is Nothing, Nothing, Value.PlainUserText)
      End Get
      Set(value As String)
        ' Ordinal comparison skips the RTF rewrite when the text is identical, so an unchanged
        ' assignment leaves the existing rich text alone; with no stored value the setter does
        ' nothing.
        If m_value IsNot Nothing AndAlso Not String.Equals(Me.Value.PlainUserText, value, StringComparison.Ordinal) Then
          m_value.RichText = AnnotationBase.PlainTextToRtf(value)
        End If
      End Set
    End Property
#End Region

  End Class
End Namespace
