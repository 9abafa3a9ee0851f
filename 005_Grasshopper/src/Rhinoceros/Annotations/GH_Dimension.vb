' Abstract base for dimension annotations that wraps a Rhino.Geometry.Dimension. Each constructor
' forwards directly to GH_AnnotationBase. Value re-exposes the stored value typed as a Dimension,
' and TextFormula reads and writes the formula on that geometry.
Imports Grasshopper.Kernel

Namespace Grasshopper.Rhinoceros.Annotations
  Public MustInherit Class GH_Dimension
    Inherits GH_AnnotationBase

#Region "Construction"
    Public Sub New()
      MyBase.New()
    End Sub

    Protected Sub New(ByVal dimension As Rhino.Geometry.Dimension)
      MyBase.New(dimension)
    End Sub

    Protected Sub New(ByVal dimension As Rhino.Geometry.Dimension, ByVal style As GH_ModelDimensionStyle)
      MyBase.New(dimension, style)
    End Sub

    Protected Sub New(ByVal other As GH_Dimension)
      MyBase.New(other)
    End Sub

    Public Sub New(ByVal ref_guid As Guid)
      MyBase.New(ref_guid)
    End Sub

    Protected Sub New(ByVal objectReference As Rhino.DocObjects.ObjRef)
      MyBase.New(objectReference)
    End Sub
#End Region

    Protected Overrides ReadOnly Property ValueType() As Type
      Get
        Return GetType(Rhino.Geometry.Dimension)
      End Get
    End Property

    Public Shadows Property Value As Rhino.Geometry.Dimension
      Get
        ' CType leaves Nothing as Nothing, but it throws if the stored value is some other,
        ' non-Dimension type.
        Return CType(m_value, Rhino.Geometry.Dimension)
      End Get
      Set(ByVal value As Rhino.Geometry.Dimension)
        MyBase.Value = value
      End Set
    End Property

    '' <summary>
    '' Dimension text.
    '' </summary>
    Friend Overrides Property TextFormula() As String
      Get
        ' Returns Nothing when no geometry is held.
        Return Value?.TextFormula
      End Get
      Set(ByVal ValueRHS As String)
        ' Without geometry, the assignment is silently dropped.
        If Value IsNot Nothing Then
          Value.TextFormula = ValueRHS
        End If
      End Set
    End Property

  End Class
End Namespace
