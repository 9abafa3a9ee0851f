' Wraps a Rhino Centermark as Grasshopper data on top of GH_Dimension, which stores the
' annotation. The constructors forward to the base, and duplication runs through the copy
' constructor. The shadowing Value property reads the stored annotation as a Centermark. CastFrom
' accepts this wrapper or a bare Centermark before deferring to the inherited conversions.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Annotations
  Public Class GH_Centermark
    Inherits GH_Dimension


    '===============================================
    '=== Construction
    '===============================================
#Region "Construction"
    Public Sub New()
      MyBase.New()
    End Sub
    Public Sub New(centermark As Centermark)
      MyBase.New(centermark)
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
    ''' <summary>
    ''' Answers a generic duplication request with a concrete GH_Centermark built by the copy
    ''' constructor.
    ''' </summary>
    Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
      Return DuplicateCentermark()
    End Function
    Public Function DuplicateCentermark() As GH_Centermark
      Return New GH_Centermark(Me)
    End Function
#End Region


    '===============================================
    '=== TypeName and ToString adjustments
    '===============================================
#Region "Type Description"
    Protected Overrides ReadOnly Property ValueType As Type
      Get
        Return GetType(Centermark)
      End Get
    End Property
    ''' <summary>
    ''' Shadows the base Value. DirectCast lets Nothing through but throws if the stored annotation
    ''' is some other annotation type.
    ''' </summary>
    Public Shadows Property Value As Centermark
      Get
        Return DirectCast(MyBase.Value, Centermark)
      End Get
      Set(value As Centermark)
        MyBase.Value = value
      End Set
    End Property
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Represents a centermark grip in the Rhino scene."
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Centermark"
      End Get
    End Property
    Public Overrides Function ToString() As String
      Return "Centermark at " & MyBase.ToString()
    End Function
#End Region


    '===============================================
    '=== Casting
    '===============================================
#Region "Casting"
    ''' <summary>
    ''' The wrapper is tested first, so its inner Centermark is taken; a bare Centermark is tested
    ''' next. Other input, Nothing included, goes to the base cast.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
      If TypeOf source Is GH_Centermark Then
        Value = DirectCast(source, GH_Centermark).Value
        Return True
      ElseIf TypeOf source Is Centermark Then
        Value = DirectCast(source, Centermark)
        Return True
      End If
      Return MyBase.CastFrom(source)
    End Function

    ''' <summary>
    ''' Leaves every target conversion to the base.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      Return MyBase.CastTo(target)
    End Function
#End Region

  End Class
End Namespace
