' Grasshopper data wrapper for a Rhino leader annotation, built on GH_AnnotationBase. The
' constructors forward to the base class. Duplication goes through the copy constructor. Display
' text comes from GH_Format, and conversions come from GH_Convert.
Imports Grasshopper.Kernel

Namespace Grasshopper.Rhinoceros.Annotations

  Public Class GH_Leader
    Inherits GH_AnnotationBase

    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(ByVal leader As Rhino.Geometry.Leader)
      MyBase.New(leader)
    End Sub

    Public Sub New(ByVal leader As Rhino.Geometry.Leader, ByVal style As GH_ModelDimensionStyle)
      MyBase.New(leader, style)
    End Sub

    Public Sub New(ByVal ref_guid As Guid)
      MyBase.New(ref_guid)
    End Sub

    Public Sub New(ByVal other As GH_Leader)
      MyBase.New(other)
    End Sub

    Friend Sub New(ByVal objectReference As Rhino.DocObjects.ObjRef)
      MyBase.New(objectReference)
    End Sub

    Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
      ' Lets callers holding only a GH_AnnotationBase get a copy that is still a GH_Leader.
      Return DuplicateLeader()
    End Function

    Public Function DuplicateLeader() As GH_Leader
      Return New GH_Leader(Me)
    End Function

    Protected Overrides ReadOnly Property ValueType() As Type
      Get
        Return GetType(Rhino.Geometry.Leader)
      End Get
    End Property

    Public Shadows Property Value() As Rhino.Geometry.Leader
      Get
        ' Narrows the base value. It gives Nothing when the base value is empty and throws if the
        ' base value is some other, non-Leader type.
        Return CType(MyBase.Value, Rhino.Geometry.Leader)
      End Get
      Set(ByVal value As Rhino.Geometry.Leader)
        MyBase.Value = value
      End Set
    End Property

    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Rhino Leader"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Leader"
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatLeader(Me)
    End Function

    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      ' The converter writes into this instance as its target, and its success flag becomes the
      ' result, with GH_Conversion.Both passed through.
      Return GH_Convert.ToGHLeader(source, GH_Conversion.Both, Me)
    End Function

  End Class
End Namespace
