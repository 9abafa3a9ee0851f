' Wraps a Rhino TextEntity as Grasshopper annotation data with the same constructor, duplicate and
' typed Value pattern as the other annotation wrappers. It also treats the text itself as its
' payload. CastFrom writes an incoming string into an existing entity's Text. CastTo hands out the
' entity's plain text whenever a string is requested.
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Drafting
Imports Grasshopper.Rhinoceros.Annotations
Imports Rhino.Geometry
Imports Rhino.DocObjects

Imports System
Imports System.Drawing
Imports Rhino
Imports System.Runtime.InteropServices

Namespace Grasshopper.Rhinoceros.Annotations

  ''' <summary>
  ''' Represents a single text geometry Grasshopper goo from Grasshopper.
  ''' </summary>
  Public Class GH_TextEntity
    Inherits GH_AnnotationBase

#Region "Constructor"
    ''' <inheritdoc cref="GH_AnnotationBase.New()"/>
    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Create a new duplicate of an existing GH_TextEntity.
    ''' </summary>
    ''' <param name="textEntity">
    ''' A textEntity to duplicate
    ''' </param>
    Public Sub New(ByVal textEntity As TextEntity)
      Me.New
      ' The entity is duplicated so this wrapper and the caller each keep their own object.
      Value = textEntity.Duplicate()
    End Sub

    Public Sub New(ref_guid As Guid)
      ' The id is wrapped in an ObjRef, so the wrapper refers to a document object instead of
      ' holding a copy.
      MyBase.New(New ObjRef(ref_guid))
    End Sub

    ''' <summary>
    ''' <inheritdoc/>
    ''' </summary>
    ''' <param name="other"></param>
    Public Sub New(other As GH_TextEntity)
      MyBase.New(other)
    End Sub

    ''' <inheritdoc cref="GH_TextEntity.New(Guid)"/>
    Friend Sub New(objectReference As ObjRef)
      MyBase.New(objectReference)
    End Sub

#End Region

#Region "Methods"

    ''' <inheritdoc cref="GH_AnnotationBase.DuplicateAnnotation()"/>
    ''' <example>
    ''' See <see cref="GH_AnnotationBase.DuplicateAnnotation()"/> for examples.
    ''' </example>
    ''' <remarks>A <see cref="GH_TextEntity"/> is returned.</remarks>
    Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
      Return DuplicateTextEntity()
    End Function

    ''' <inheritdoc cref="GH_AnnotationBase.DuplicateAnnotation()"/>
    Public Function DuplicateTextEntity() As GH_TextEntity
      ' Built by the copy constructor, so duplication goes through whatever GH_AnnotationBase
      ' copies.
      Return New GH_TextEntity(Me)
    End Function

#End Region

#Region "Properties"

    ''' <inheritdoc/>
    Protected Overrides ReadOnly Property ValueType As Type
      Get
        Return GetType(TextEntity)
      End Get
    End Property

    ''' <inheritdoc cref="GH_AnnotationBase.Value"/>
    Public Shadows Property Value As TextEntity
      Get
        ' The helper converts the stored base value; anything that is not a text entity reads as
        ' Nothing.
        Return GH_Convert.ToTextEntity(MyBase.Value)
      End Get
      Set(value As TextEntity)
        MyBase.Value = value
      End Set
    End Property

#End Region

#Region "Abstract Members"

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "A Rhino text Grasshopper data type."
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Text"
      End Get
    End Property

    Public Overrides Function ToString() As String
      Dim name As String = Me.TypeName
      If Value IsNot Nothing Then
        name = Value.GetType.Name
      End If
      Return String.Format("Grasshopper {0}", name)
    End Function

#End Region

#Region "Casting"

    Public Overrides Function CastFrom(source As Object) As Boolean

      If source Is Nothing Then Return False

      ' Goo inputs are unwrapped to their script value, so a wrapped string and a raw string are
      ' treated the same.
      If TypeOf source Is IGH_Goo Then source = CType(source, IGH_Goo).ScriptVariable

      Dim str As String = ""
      ' A string is applied only when an entity already exists; a blank wrapper, or a source that
      ' does not convert under primary conversion, goes to the base rules. For example, an
      ' existing text "A" cast from the string "B" ends with Text "B" and keeps its other
      ' properties.
      If Value IsNot Nothing AndAlso GH_Convert.ToString(source, str, GH_Conversion.Primary) Then
        Value.Text = str
        Return True
      End If

      Return MyBase.CastFrom(source)
    End Function

    ''' <inheritdoc cref="GH_AnnotationBase.CastTo(Of T)(ByRef T)"/>
    Public Overrides Function CastTo(Of T)(<Out> ByRef target As T) As Boolean
      ' IsAssignableFrom(String) also holds when T is Object, so a request for Object yields the
      ' plain text string, not the entity or its geometry.
      If Value IsNot Nothing AndAlso GetType(T).IsAssignableFrom(GetType(String)) Then
        ' PlainText is used, so formatting carried in the rich text is not passed on.
        target = CType(CType(Value.PlainText, Object), T)
        Return True
      End If
      Return MyBase.CastTo(target)
    End Function

#End Region

  End Class

End Namespace
