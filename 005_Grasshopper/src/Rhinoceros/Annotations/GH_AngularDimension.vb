' Wraps a Rhino AngularDimension as Grasshopper data by adding a typed layer over GH_Dimension,
' which stores the annotation. The constructors only forward to the base, and duplication goes
' through the copy constructor. The shadowing Value property and the read-only geometry accessors
' read the stored base value as an AngularDimension. CastFrom accepts this wrapper or a bare
' AngularDimension and hands any other input to the inherited conversions.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Annotations
  Public Class GH_AngularDimension
    Inherits GH_Dimension


    '===============================================
    '=== Construction
    '===============================================
#Region "Construction"
    Public Sub New()
      MyBase.New()
    End Sub
    Public Sub New(dimension As AngularDimension)
      MyBase.New(dimension)
    End Sub
    Public Sub New(other As GH_AngularDimension)
      MyBase.New(other)
    End Sub
    Public Sub New(ref_guid As Guid)
      MyBase.New(ref_guid)
    End Sub
    Friend Sub New(objectReference As Rhino.DocObjects.ObjRef)
      MyBase.New(objectReference)
    End Sub
    ''' <summary>
    ''' Answers a generic GH_AnnotationBase duplication request with the concrete angular type,
    ''' built by the copy constructor.
    ''' </summary>
    Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
      Return DuplicateAngularDimension()
    End Function
    Public Function DuplicateAngularDimension() As GH_AngularDimension
      Return New GH_AngularDimension(Me)
    End Function
#End Region


    '===============================================
    '=== TypeName and ToString adjustments
    '===============================================
#Region "Type Description"
    ''' <summary>
    ''' Tells the base which Rhino geometry type this wrapper stores.
    ''' </summary>
    Protected Overrides ReadOnly Property ValueType As Type
      Get
        Return GetType(AngularDimension)
      End Get
    End Property
    ''' <summary>
    ''' Shadows the base Value rather than overriding it, so code typed as the base still sees
    ''' AnnotationBase. DirectCast passes Nothing through, but it throws if the stored annotation is
    ''' not an AngularDimension.
    ''' </summary>
    Public Shadows Property Value As AngularDimension
      Get
        Return DirectCast(MyBase.Value, AngularDimension)
      End Get
      Set(value As AngularDimension)
        MyBase.Value = value
      End Set
    End Property
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Represents an angular dimension grip in the Rhino scene."
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Angular Dimension"
      End Get
    End Property
    Public Overrides Function ToString() As String
      Return "Angular dimension at " & MyBase.ToString()
    End Function
#End Region


    '===============================================
    '=== Dimension Props
    '===============================================
#Region "Dimension Props"
    ''' <summary>
    ''' This accessor and the four below read straight from the stored AngularDimension. Value must
    ''' be set, because member access on Nothing throws.
    ''' </summary>
    Public ReadOnly Property Arc As Arc
      Get
        Return DirectCast(MyBase.Value, AngularDimension).Arc
      End Get
    End Property
    Public ReadOnly Property Offset As Double
      Get
        Return DirectCast(MyBase.Value, AngularDimension).Offset
      End Get
    End Property
    Public ReadOnly Property DimlinePoint As Point3d
      Get
        Return DirectCast(MyBase.Value, AngularDimension).DimlinePoint
      End Get
    End Property
    Public ReadOnly Property Line1 As Line
      Get
        Return DirectCast(MyBase.Value, AngularDimension).Line1
      End Get
    End Property
    Public ReadOnly Property Line2 As Line
      Get
        Return DirectCast(MyBase.Value, AngularDimension).Line2
      End Get
    End Property
#End Region


    '===============================================
    '=== Casting
    '===============================================
#Region "Casting"
    ''' <summary>
    ''' The wrapper type is tested before the raw Rhino type, so a GH_AngularDimension source hands
    ''' over its inner Value. Any other input, Nothing included, fails both TypeOf tests and goes to
    ''' the base cast.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
      If TypeOf source Is GH_AngularDimension Then
        Value = DirectCast(source, GH_AngularDimension).Value
        Return True
      ElseIf TypeOf source Is AngularDimension Then
        Value = DirectCast(source, AngularDimension)
        Return True
      End If
      Return MyBase.CastFrom(source)
    End Function

    ''' <summary>
    ''' Adds no angular-specific target types; every conversion is left to the base.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      Return MyBase.CastTo(target)
    End Function
#End Region

  End Class
End Namespace
