' Wraps a single Rhino Leader annotation as Grasshopper data on top of GH_AnnotationBase, which
' holds the value, style and reference state. Every member here forwards to the base or narrows
' its type to Leader.
Imports Grasshopper.Rhinoceros.Annotations
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports System

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' GH_Leader represents a single Rhino Leader in the Grasshopper type system.
  ''' </summary>
  Public Class GH_Leader
    Inherits GH_AnnotationBase

    Public Sub New()
      MyBase.New()
    End Sub
    Public Sub New(leader As Rhino.Geometry.Leader)
      MyBase.New(leader)
    End Sub
    Public Sub New(leader As Leader, style As ModelAnnotationStyle)
      MyBase.New(leader, style)
    End Sub
    Public Sub New(ref_guid As Guid)
      MyBase.New(ref_guid)
    End Sub
    Public Sub New(other As GH_Leader)
      MyBase.New(other)
    End Sub

    Friend Sub New(objectReference As ObjRef)
      MyBase.New(objectReference)
    End Sub

    ''' <summary>
    ''' The duplicate comes from the copy constructor, so copying behavior is whatever
    ''' GH_AnnotationBase does for its other argument.
    ''' </summary>
    Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
      Return DuplicateLeader()
    End Function
    Public Function DuplicateLeader() As GH_Leader
      Return New GH_Leader(Me)
    End Function

    Protected Overrides ReadOnly Property ValueType As Type
      Get
        ' Tells the base class which annotation type this wrapper holds.
        Return GetType(Leader)
      End Get
    End Property
    Public Overloads Property Value As Leader
      Get
        ' The base value is cast to Leader with DirectCast, so it is returned as a Leader rather
        ' than converted.
        Return DirectCast(MyBase.Value, Leader)
      End Get
      Set(new_value As Leader)
        MyBase.Value = new_value
      End Set
    End Property

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Rhino Leader"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Leader"
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatLeader(Me)
    End Function

    ''' <summary>
    ''' Conversion is handled by GH_Convert.ToGHLeader with both conversion modes, filling this
    ''' instance.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
      Return GH_Convert.ToGHLeader(source, GH_Conversion.Both, Me)
    End Function

  End Class
End Namespace
