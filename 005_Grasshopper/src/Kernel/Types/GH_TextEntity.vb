Imports System.Drawing
Imports System.ComponentModel
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Rhinoceros.Annotations
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports GH_IO
Imports Grasshopper.Kernel.Geometry.SpatialTrees
Imports GH_IO.Types

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Defines a Grasshopper type wrapper for a Rhino TextEntity.
  ''' </summary>
  Public Class GH_TextEntity
    Inherits GH_AnnotationBase

#Region "Constructors"

    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Wraps the given text entity; the base class decides whether it is duplicated.
    ''' </summary>
    Public Sub New(textEntity As TextEntity)
      MyBase.New(textEntity)
    End Sub

    Public Sub New(textEntity As TextEntity, style As ModelAnnotationStyle)
      MyBase.New(textEntity, style)
    End Sub

    Public Sub New(ref_guid As Guid)
      MyBase.New(ref_guid)
    End Sub

    Public Sub New(other As GH_TextEntity)
      MyBase.New(other)
    End Sub

    Friend Sub New(objectReference As ObjRef)
      MyBase.New(objectReference)
    End Sub

#End Region

#Region "IGH_Goo Overrides"

    ''' <summary>
    ''' All duplication paths go through the copy constructor, so the result is always a
    ''' GH_TextEntity.
    ''' </summary>
    Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
      Return DuplicateTextEntity()
    End Function

    Public Function DuplicateTextEntity() As GH_TextEntity
      Return New GH_TextEntity(Me)
    End Function

    Protected Overrides ReadOnly Property ValueType As Type
      Get
        ' Tells the base class which annotation type this wrapper holds.
        Return GetType(TextEntity)
      End Get
    End Property

    ''' <summary>
    ''' Gets or sets the internal data of the underlying TextEntity object.
    ''' </summary>
    Public Shadows Property Value As TextEntity
      Get
        ' Shadows rather than overrides, so code typed as GH_AnnotationBase sees the base property
        ' type. Reads go through MyBase.Value; DirectCast passes Nothing through unchanged.
        Return DirectCast(MyBase.Value, TextEntity)
      End Get
      Set(value As TextEntity)
        ' The setter goes through the base property, so its reference handling applies here too.
        MyBase.Value = value
      End Set
    End Property
    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Rhino text entity"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Text Entity"
      End Get
    End Property

    ''' <summary>
    ''' Formats the Text and the Value of the annotation.
    ''' </summary>
    Public Overrides Function ToString() As String
      Return GH_Format.FormatTextEntity(Me)
    End Function

#End Region

#Region "IConverter Implementation"

    ''' <summary>
    ''' Casts data from a wrapped IGH_Goo instance.
    ''' </summary>
    ''' <returns>True on success or False on failure.</returns>
    Public Overrides Function CastFrom(source As Object) As Boolean
      ' Conversion rules live in GH_Convert; both primary and secondary conversions are allowed.
      Return GH_Convert.ToGHTextEntity(source, GH_Conversion.Both, Me)
    End Function
#End Region

  End Class

End Namespace
