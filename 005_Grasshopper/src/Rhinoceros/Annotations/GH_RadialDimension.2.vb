Imports System

Imports Grasshopper.Kernel

Imports Rhino.Geometry


Namespace Grasshopper.Rhinoceros.Annotations
  ''' <summary>
  ''' Goo for a radial dimension. Storage and references come from GH_Dimension, and this class only
  ''' adds the typed surface.
  ''' </summary>
  Public Class GH_RadialDimension
    Inherits GH_Dimension

#Region "Constructors"
    ''' <summary>
    ''' Create a new null radial dimension.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Create a new radial dimension that duplicates the input.
    ''' </summary>
    Public Sub New(dimension As RadialDimension)
      ' Wraps the given radial dimension; the base class handles the copy.
      MyBase.New(dimension)
    End Sub

    ''' <summary>
    ''' Copy constructor, used by DuplicateRadialDimension.
    ''' </summary>
    Public Sub New(ByVal other As GH_RadialDimension)
      MyBase.New(other)
    End Sub

    ''' <summary>
    ''' Creates an instance that refers to a document object by its id.
    ''' </summary>
    Public Sub New(ref_guid As Guid)
      MyBase.New(ref_guid)
    End Sub

    Friend Sub New(objectReference As Rhino.DocObjects.ObjRef)
      MyBase.New(objectReference)
    End Sub
    #End Region

    ''' <summary>
    ''' Duplicates this instance
    ''' </summary>
    ''' <returns>A clone of this instance.</returns>
    Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
      ' Returns the typed duplicate, so callers working with GH_AnnotationBase still get a
      ' GH_RadialDimension.
      Return Me.DuplicateRadialDimension()
    End Function

    Public Function DuplicateRadialDimension() As GH_RadialDimension
      Return New GH_RadialDimension(Me)
    End Function

    ''' <summary>
    ''' Gets the type of the underlying Value
    ''' </summary>
    Protected Overrides ReadOnly Property ValueType As Type
      Get
        ' The base class uses this type to decide which values this goo accepts.
        Return GetType(RadialDimension)
      End Get
    End Property

    ''' <summary>
    ''' Value of this GH_RadialDimension object.
    ''' </summary>
    Public Shadows Property Value As RadialDimension
      Get
        ' Reads the base field directly. CType throws if it holds something other than a
        ' RadialDimension.
        Return CType(MyBase.m_value, RadialDimension)
      End Get
      Set(value As RadialDimension)
        MyBase.Value = value
      End Set
    End Property

    ''' <summary>
    ''' Name of this GH_RadialDimension object.
    ''' </summary>
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Rhino Radial Dimension"
      End Get
    End Property

    ''' <summary>
    ''' Name of this GH_RadialDimension object.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Radial Dimension"
      End Get
    End Property

    ''' <summary>
    ''' Attempts to cast a non GH_RadialDimension object into a GH_RadialDimension object.
    ''' </summary>
    ''' <param name="source">An instance of a RadialDimension.</param>
    ''' <returns>True on success or False on failure.</returns>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      ' GH_Conversion.Both allows both primary and secondary conversions. Returns False when no
      ' conversion applies.
      Return GH_Convert.ToGHRadialDimension(source, GH_Conversion.Both, Me)
    End Function

    #Region "casting methods"
    ''' <summary>
    ''' Provides some text to describe this instance, mainly for UI purposes.
    ''' </summary>
    ''' <returns>A string representation of this instance.</returns>
    Public Overrides Function ToString() As String
      ' The text is built by GH_Format and is meant for display, not parsing.
      Return GH_Format.FormatRadialDimension(Me)
    End Function
    #End Region

  End Class
End Namespace
