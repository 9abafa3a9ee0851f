Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports System

Namespace Grasshopper.Rhinoceros.Annotations
  ''' <summary>
  ''' Wrapper for a Rhino OrdinateDimension. Construction, copying and referencing by Guid or ObjRef
  ''' are all handled by GH_Dimension.
  ''' </summary>
  Public Class GH_OrdinateDimension

    Inherits GH_Dimension

    ''' <summary> Initializes a new instance of the GH_OrdinateDimension class. </summary>
    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(dimension As OrdinateDimension)
      MyBase.New(dimension)
    End Sub

    Public Sub New(dimension As OrdinateDimension, style As GH_ModelDimensionStyle)
      MyBase.New(dimension, style)
    End Sub

    ''' <summary> Initializes a new instance of the GH_OrdinateDimension class as a duplicate of an existing other instance. </summary>
    ''' <param name="other">Source to duplicate from.</param>
    Public Sub New(other As GH_OrdinateDimension)
      MyBase.New(other)
    End Sub

    ''' <summary> Initializes a new instance of the GH_OrdinateDimension class as a reference to existing dimension.</summary>
    ''' <param name="ref_guid">Guid of dimension in InstanceGuid.</param>
    Public Sub New(ref_guid As Guid)
      MyBase.New(ref_guid)
    End Sub

    Friend Sub New(objectReference As ObjRef)
      MyBase.New(objectReference)
    End Sub

    ''' <summary>
    ''' Returns the typed copy, so callers that only know GH_AnnotationBase still get a
    ''' GH_OrdinateDimension back.
    ''' </summary>
    Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
      Return DuplicateOrdinateDimension()
    End Function

    Public Function DuplicateOrdinateDimension() As GH_OrdinateDimension
      Return New GH_OrdinateDimension(Me)
    End Function

    ''' <summary>
    ''' The Rhino geometry type this wrapper holds.
    ''' </summary>
    Protected Overrides ReadOnly Property ValueType As System.Type
      Get
        Return GetType(Rhino.Geometry.OrdinateDimension)
      End Get
    End Property

    ''' <summary>
    ''' Shadows the base property so the getter can return OrdinateDimension. The setter still goes
    ''' through the base property. CType returns Nothing for an empty value and throws
    ''' InvalidCastException if m_value holds any other annotation type.
    ''' </summary>
    Public Shadows Property Value As OrdinateDimension
      Get
        Return CType(m_value, OrdinateDimension)
      End Get
      Set
        MyBase.Value = Value
      End Set
    End Property

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Rhino Ordinate Dimension"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Ordinate Dimension"
      End Get
    End Property

    Public Overrides Function ToString() As String
      ' Formatting lives in GH_Format so that all annotation types are shown the same way.
      Return GH_Format.FormatOrdinateDimension(Me)
    End Function

    ''' <summary>
    ''' Attempts to convert a given object to a GH_OrdinateDimension.
    ''' </summary>
    ''' <param name="source">Instance to convert.</param>
    ''' <returns>True on success, false on failure.</returns>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      ' gh_dim starts as Me, so any change the converter makes to that object lands on this
      ' instance. If the converter assigns a new object to gh_dim instead, this instance stays
      ' unchanged. GH_Conversion.Both allows both primary and secondary conversions.
      Dim gh_dim As GH_OrdinateDimension = Me
      Return GH_Convert.ToGHOrdinateDimension(source, GH_Conversion.Both, gh_dim)
    End Function
  End Class
End Namespace
