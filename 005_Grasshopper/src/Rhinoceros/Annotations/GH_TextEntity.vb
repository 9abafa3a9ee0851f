Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports System

Namespace Grasshopper.Rhinoceros.Annotations
  ''' <summary>
  ''' Wrapper for a Rhino TextEntity. It derives directly from GH_AnnotationBase, not GH_Dimension.
  ''' </summary>
  Public Class GH_TextEntity

    Inherits GH_AnnotationBase

    ''' <summary> Initializes a new instance of the GH_TextEntity class. </summary>
    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(textEntity As TextEntity)
      MyBase.New(textEntity)
    End Sub

    Public Sub New(textEntity As TextEntity, style As GH_ModelDimensionStyle)
      MyBase.New(textEntity, style)
    End Sub

    ''' <summary> Initializes a new instance of the GH_TextEntity class as a reference to existing text entity.</summary>
    ''' <param name="ref_guid">Guid of text entity in InstanceGuid.</param>
    Public Sub New(ref_guid As Guid)
      MyBase.New(ref_guid)
    End Sub

    ''' <summary> Initializes a new instance of the GH_TextEntity class as a duplicate of an existing other instance.</summary>
    ''' <param name="other">Text entity to duplicate from.</param>
    Public Sub New(other As GH_TextEntity)
      MyBase.New(other)
    End Sub

    Friend Sub New(objectReference As ObjRef)
      MyBase.New(objectReference)
    End Sub

    ''' <summary>
    ''' Returns the typed copy, so base-class callers receive a GH_TextEntity.
    ''' </summary>
    Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
      Return DuplicateTextEntity()
    End Function

    Public Function DuplicateTextEntity() As GH_TextEntity
      Return New GH_TextEntity(Me)
    End Function

    ''' <summary>
    ''' The Rhino geometry type this wrapper holds.
    ''' </summary>
    Protected Overrides ReadOnly Property ValueType As System.Type
      Get
        Return GetType(Rhino.Geometry.TextEntity)
      End Get
    End Property

    ''' <summary>
    ''' Unlike the dimension wrappers, the getter reads through MyBase.Value rather than the field.
    ''' CType gives Nothing for an empty value and throws InvalidCastException for a non-text
    ''' annotation.
    ''' </summary>
    Public Shadows Property Value As TextEntity
      Get
        Return CType(MyBase.Value, TextEntity)
      End Get
      Set
        MyBase.Value = Value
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

    Public Overrides Function ToString() As String
      Return GH_Format.FormatTextEntity(Me)
    End Function

    ''' <summary>
    ''' Attempts to convert a given object to a Rhino text entity.
    ''' </summary>
    ''' <param name="source">Instance to convert.</param>
    ''' <returns>True on success, false on failure.</returns>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      ' gh_ent is Me, so object edits made by the converter reach this instance, but reassigning
      ' gh_ent does not. Both primary and secondary conversions are allowed.
      Dim gh_ent As GH_TextEntity = Me
      Return GH_Convert.ToGHTextEntity(source, GH_Conversion.Both, gh_ent)
    End Function
  End Class
End Namespace
