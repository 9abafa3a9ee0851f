Imports System

Imports Grasshopper.Kernel

Imports Rhino.DocObjects
Imports Rhino.Geometry


Namespace Grasshopper.Rhinoceros.Annotations
  ''' <summary>
  ''' Text entity goo.
  ''' </summary>
  Public Class GH_TextEntity
    Inherits GH_AnnotationBase

    #Region "constructors"
    ''' <summary>
    ''' Create a new null text entity.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Create a new text entity that duplicates the input.
    ''' </summary>
    Public Sub New(ByVal textEntity As TextEntity)
      ' Wraps the given text entity; the base class handles the copy.
      MyBase.New(textEntity)
    End Sub

  ''' <summary>
  ''' Creates an instance that refers to a document object by its id.
  ''' </summary>
  Public Sub New(ref_guid As Guid)
    MyBase.New(ref_guid)
  End Sub
  ''' <summary>
  ''' Copy constructor, used by DuplicateTextEntity.
  ''' </summary>
  Public Sub New(ByVal other As GH_TextEntity)
    MyBase.New(other)
  End Sub
  Friend Sub New(objectReference As ObjRef)
    MyBase.New(objectReference)
  End Sub
#End Region

    ''' <summary>
    ''' Duplicates this instance
    ''' </summary>
    ''' <returns>A clone of this instance.</returns>
    Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
    ' Returns the typed duplicate, so callers working with GH_AnnotationBase still get a
    ' GH_TextEntity.
    Return Me.DuplicateTextEntity()
  End Function

  Public Function DuplicateTextEntity() As GH_TextEntity
    Return New GH_TextEntity(Me)
  End Function

  ''' <summary>
  ''' Gets the type of the underlying Value
  ''' </summary>
  Protected Overrides ReadOnly Property ValueType As Type
    Get
      ' The base class uses this type to decide which values this goo accepts.
      Return GetType(TextEntity)
    End Get
  End Property

  ''' <summary>
  ''' Value of this GH_TextEntity object.
  ''' </summary>
  Public Shadows Property Value As TextEntity
    Get
      ' Shadows the base Value to give typed access. CType throws if the base value is not a
      ' TextEntity.
      Return CType(MyBase.Value, TextEntity)
    End Get
    Set(value As TextEntity)
      MyBase.Value = value
    End Set
  End Property

  ''' <summary>
  ''' Name of this GH_TextEntity object.
  ''' </summary>
  Public Overrides ReadOnly Property TypeDescription As String
    Get
      Return "Rhino text entity"
    End Get
  End Property

  ''' <summary>
  ''' Name of this GH_TextEntity object.
  ''' </summary>
  Public Overrides ReadOnly Property TypeName As String
    Get
      Return "Text Entity"
    End Get
  End Property

  ''' <summary>
  ''' Attempts to cast a non GH_TextEntity object into a GH_TextEntity object.
  ''' </summary>
  ''' <param name="source">An instance of a TextEntity.</param>
  ''' <returns>True on success or False on failure.</returns>
  Public Overrides Function CastFrom(ByVal source As Object) As Boolean
    ' GH_Conversion.Both allows both primary and secondary conversions. Returns False when no
    ' conversion applies.
    Return GH_Convert.ToGHTextEntity(source, GH_Conversion.Both, Me)
  End Function

  #Region "casting methods"
  ''' <summary>
  ''' Provides some text to describe this instance, mainly for UI purposes.
  ''' </summary>
  ''' <returns>A string representation of this instance.</returns>
  Public Overrides Function ToString() As String
    ' The text is built by GH_Format and is meant for display, not parsing.
    Return GH_Format.FormatTextEntity(Me)
  End Function
  #End Region
  End Class
End Namespace
