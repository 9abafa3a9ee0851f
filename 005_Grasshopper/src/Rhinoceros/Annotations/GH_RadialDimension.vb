Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports System

Namespace Grasshopper.Rhinoceros.Annotations
  ''' <summary>
  ''' Wrapper for a Rhino RadialDimension. Storage, copying and referencing are handled by
  ''' GH_Dimension.
  ''' </summary>
  Public Class GH_RadialDimension

    Inherits GH_Dimension

    ''' <summary> Initializes a new instance of the GH_RadialDimension class. </summary>
    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(dimension As RadialDimension)
      MyBase.New(dimension)
    End Sub

    Public Sub New(dimension As RadialDimension, style As GH_ModelDimensionStyle)
      MyBase.New(dimension, style)
    End Sub

    ''' <summary> Initializes a new instance of the GH_RadialDimension class as a duplicate of an existing other instance. </summary>
    ''' <param name="other">Radial dimension to duplicate from.</param>
    Public Sub New(other As GH_RadialDimension)
      MyBase.New(other)
    End Sub

    ''' <summary> Initializes a new instance of the GH_RadialDimension class as a reference to existing dimension.</summary>
    ''' <param name="ref_guid">Guid of dimension in InstanceGuid.</param>
    Public Sub New(ref_guid As Guid)
      MyBase.New(ref_guid)
    End Sub

    Friend Sub New(objectReference As ObjRef)
      MyBase.New(objectReference)
    End Sub

    ''' <summary>
    ''' Returns the typed copy, so callers that only know GH_AnnotationBase still get a
    ''' GH_RadialDimension.
    ''' </summary>
    Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
      Return DuplicateRadialDimension()
    End Function

    Public Function DuplicateRadialDimension() As GH_RadialDimension
      Return New GH_RadialDimension(Me)
    End Function

    ''' <summary>
    ''' The Rhino geometry type this wrapper holds.
    ''' </summary>
    Protected Overrides ReadOnly Property ValueType As System.Type
      Get
        Return GetType(Rhino.Geometry.RadialDimension)
      End Get
    End Property

    ''' <summary>
    ''' Shadows rather than overrides, so the getter can be typed as RadialDimension. CType yields
    ''' Nothing for an empty value and throws InvalidCastException when m_value holds a different
    ''' annotation type. Assignments go through the base setter.
    ''' </summary>
    Public Shadows Property Value As RadialDimension
      Get
        Return CType(m_value, RadialDimension)
      End Get
      Set
        MyBase.Value = Value
      End Set
    End Property

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Rhino Radial Dimension"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Radial Dimension"
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatRadialDimension(Me)
    End Function

    ''' <summary>
    ''' Attempts to convert a given object to a GH_RadialDimension.
    ''' </summary>
    ''' <param name="source">Instance to convert.</param>
    ''' <returns>True on success, false on failure.</returns>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      ' gh_dim is Me, so edits the converter makes to the object apply to this instance. Rebinding
      ' gh_dim to a new object leaves this instance untouched. Both primary and secondary
      ' conversions are allowed.
      Dim gh_dim As GH_RadialDimension = Me
      Return GH_Convert.ToGHRadialDimension(source, GH_Conversion.Both, gh_dim)
    End Function
  End Class
End Namespace
