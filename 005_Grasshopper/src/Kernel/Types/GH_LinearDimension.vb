' Wraps a Rhino LinearDimension as Grasshopper data. Storage, references and styles all come from
' GH_Dimension. This class only narrows the types: ValueType reports LinearDimension, Value reads
' the shared m_value as a LinearDimension, and duplication, naming, formatting and casting into
' this type go through linear-dimension helpers.
Imports System.Drawing
Imports System.ComponentModel
Imports Grasshopper.GUI.Canvas
Imports System.Drawing.Drawing2D
Imports Grasshopper.Rhinoceros.Annotations
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports GH_IO

Imports Grasshopper.Kernel.Geometry.SpatialTrees
Imports GH_IO.Types

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Defines a Grasshopper type wrapper for a Rhino LinearDimension.
  ''' </summary>
  Public Class GH_LinearDimension
    Inherits GH_Dimension

#Region "Constructors"

    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(dimension As LinearDimension)
      MyBase.New(dimension)
    End Sub

    Public Sub New(dimension As LinearDimension, style As ModelAnnotationStyle)
      MyBase.New(dimension, style)
    End Sub

    ''' <summary>
    ''' Copy constructor; how deeply the dimension is copied is left to the base class.
    ''' </summary>
    Public Sub New(other As GH_LinearDimension)
      MyBase.New(other)
    End Sub

    Public Sub New(ref_guid As Guid)
      MyBase.New(ref_guid)
    End Sub

    Friend Sub New(objectReference As ObjRef)
      MyBase.New(objectReference)
    End Sub

#End Region

#Region "IGH_Goo Overrides"

    ''' <summary>
    ''' Overrides the base duplication hook so that copying through the base type still yields a
    ''' GH_LinearDimension.
    ''' </summary>
    Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
      Return DuplicateLinearDimension()
    End Function

    Public Function DuplicateLinearDimension() As GH_LinearDimension
      Return New GH_LinearDimension(Me)
    End Function

    Protected Overrides ReadOnly Property ValueType As Type
      Get
        Return GetType(LinearDimension)
      End Get
    End Property

    ''' <summary>
    ''' Gets or sets the internal data of the underlying Dimension object.
    ''' </summary>
    Public Shadows Property Value As LinearDimension
      Get
        ' DirectCast fails if m_value holds a different annotation type; Nothing passes through as
        ' Nothing.
        Return DirectCast(m_value, LinearDimension)
      End Get
      Set(value As LinearDimension)
        ' Assigning goes through the base Value, so whatever the base does on assignment applies
        ' here too.
        MyBase.Value = value
      End Set
    End Property

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Rhino Linear Dimension"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Linear Dimension"
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return GH_Format.FormatLinearDimension(Me)
    End Function

#End Region

#Region "IConverter Implementation"

    ''' <summary>
    ''' Casts data from a wrapped IGH_Goo instance.
    ''' </summary>
    ''' <returns>True on success or False on failure.</returns>
    Public Overrides Function CastFrom(source As Object) As Boolean
      ' Fills this instance in place, allowing both primary and secondary conversions.
      Return GH_Convert.ToGHLinearDimension(source, GH_Conversion.Both, Me)
    End Function

#End Region

  End Class

End Namespace
