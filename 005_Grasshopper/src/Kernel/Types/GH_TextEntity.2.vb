' Wraps a Rhino TextEntity in the annotation goo base class. The value is read back through the
' inherited GetModelAnnotation and written through SetValue, while ValueType tells the base which
' geometry type it holds. The constructors either pass a value on to the Value setter or only
' record a reference ID. Printing prefers the base text, and casting goes through GH_Convert on
' the text entity.
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Annotations
Imports Rhino.Geometry
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel.Types
''' <summary>
''' Represents Text data.
''' </summary>
Partial Public Class GH_TextEntity
  Inherits GH_AnnotationBase

#Region "Constructors"

  ''' <summary>
  ''' Default constructor.
  ''' </summary>
  Public Sub New()
    Me.New(Nothing, Nothing)
  End Sub
  Public Sub New(ByVal textEntity As TextEntity)
    Me.New(textEntity, Nothing)
  End Sub
  Public Sub New(ByVal textEntity As TextEntity, ByVal style As ModelAnnotationStyle)
    If style Is Nothing Then
      style = New ModelAnnotationStyle()
    End If
    ' The value goes through the Value setter, and so through SetValue, rather than being stored
    ' directly.
    Value = textEntity
  End Sub
  Public Sub New(ByVal ref_guid As Guid)
    ' Only the ID is recorded here, and no geometry is loaded.
    ReferenceID = ref_guid
  End Sub
  Public Sub New(ByVal other As GH_TextEntity)
    ' The copy takes the other goo's text entity, or Nothing when other is Nothing, but not its
    ' reference ID.
    Me.New(If(other Is Nothing, Nothing, other.Value), Nothing)
  End Sub
  Friend Sub New(ByVal objectReference As Rhino.DocObjects.ObjRef)
    ReferenceID = objectReference.ObjectId
  End Sub

#End Region

#Region "Utility functions"

  Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
    Return DuplicateTextEntity()
  End Function

  Public Function DuplicateTextEntity() As GH_TextEntity
    Return New GH_TextEntity(Me)
  End Function

  Protected Overrides ReadOnly Property ValueType As Type
    Get
      Return GetType(TextEntity)
    End Get
  End Property

  ''' <summary>
  ''' Get/Set value associated with this goo holder.
  ''' </summary>
  Public Property Value As TextEntity
    Get
      Dim mdl As ModelAnnotation = GetModelAnnotation()
      If mdl Is Nothing Then
        Return Nothing
      Else
        ' With no model annotation the value is Nothing. Otherwise the annotation's Text is cast
        ' to TextEntity.
        Return CType(mdl.Text, TextEntity)
      End If
    End Get
    Set(ByVal value As TextEntity)
      SetValue(value)
    End Set
  End Property

  Public Overrides ReadOnly Property TypeDescription() As String
    Get
      Return "Represents a single text entity."
    End Get
  End Property

  Public Overrides ReadOnly Property TypeName() As String
    Get
      Return "TextEntity"
    End Get
  End Property

#End Region

#Region "Simple methods"

  ''' <summary>
  ''' Strict print function.
  ''' </summary>
  Public Overrides Function ToString() As String
    Dim text As String = MyBase.ToString()
    ' Non-empty text from the base takes priority. The local fallbacks apply only when the base
    ' gives Nothing or an empty string.
    If text IsNot Nothing AndAlso text.Length > 0 Then
      Return text
    End If
    If Value Is Nothing Then
      Return "Null TextEntity"
    End If

    Dim DOM As String = ToPrettyDisplayString(Value)
    Return DOM
  End Function

#End Region

#Region "Casting methods"

  ''' <summary>
  ''' Attempts to convert a given object to this class.
  ''' </summary>
  Public Overrides Function CastFrom(ByVal source As Object) As Boolean
    If source Is Nothing Then
      Return False
    End If

    ' The conversion target is the Value property. A Warning_HandlerFailed result still counts as
    ' success.
    Select Case GH_Convert.CommonCastFrom(source, Value)
      Case GH_CastResult.Success, GH_CastResult.Warning_HandlerFailed
        Return True
      Case Else
        Return False

    End Select
  End Function

  ''' <summary>
  ''' Attempts to convert this object to a given type.
  ''' </summary>
  Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
    If GH_Convert.CommonCastTo(Value, target) Then
      Return True
    End If

    Return False
  End Function

#End Region

End Class
End Namespace
