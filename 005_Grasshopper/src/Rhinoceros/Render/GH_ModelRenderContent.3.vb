Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports System.ComponentModel

Imports GH_IO.Serialization

Imports Rhino.Render

Namespace Grasshopper.Rhinoceros.Render
  <TypeName("Render Content")>
  <TypeDescription("Rhino render content")>
  Public MustInherit Class GH_ModelRenderContent
    Inherits GH_ModelContent

#Region "accessors"

    ''' <summary>
    ''' Plug-in name falls back to "Rhino" and type to "(Unnamed)". For example, no plug-in, type
    ''' "Plaster" and name " Wall " gives "I[Rhino] T[Plaster] N[Wall]".
    ''' </summary>
    Public Overrides Function ToDetails() As String
      ' Each piece goes through ?. so a missing Content gives Nothing, after which the fallbacks
      ' below supply the plug-in and type parts; the name part gets no fallback.
      Dim name As String = Content?.LocalName
      ' Only a non-empty name is trimmed; Nothing or an empty name becomes String.Empty, so
      ' name.Length below never reads a null.
      If Not String.IsNullOrEmpty(name) Then name = name.Trim() Else name = String.Empty
      Dim category As String = Content?.PlugInName
      If String.IsNullOrEmpty(category) Then category = "Rhino"
      Dim type As String = Content?.TypeName
      If String.IsNullOrEmpty(type) Then type = "(Unnamed)"
      If category.Length > 0 OrElse type.Length > 0 OrElse name.Length > 0 Then
        Return String.Concat("I[", category, "] T[", type, "] N[", name, "]")
      Else
        Return Nothing
      End If
    End Function

    Public Overrides ReadOnly Property TypeName As String
      Get
        ' With a content type the name is decorated, e.g. base "Render Content" and type "Plaster"
        ' gives "Render Content<Plaster>".
        Return If(String.IsNullOrEmpty(ContentTypeName), MyBase.TypeName, String.Concat(MyBase.TypeName, "<", ContentTypeName, ">"))
      End Get
    End Property
    ''' <summary>
    ''' Shadows hides the base member rather than overriding it, so a call through a GH_ModelContent
    ''' reference reaches the base version, not this typed one.
    ''' </summary>
    Public Shadows Function ToAttributes() As Attributes
      Return Attribs
    End Function
    ''' <summary>
    ''' Both the getter and the setter go straight to the base property, so this class and
    ''' GH_ModelContent share one attributes value; only the declared type differs.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return MyBase.Attribs
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    ''' <summary>
    ''' Nothing when there are no attributes or no render content, and TypeName then shows the plain
    ''' base name.
    ''' </summary>
    Public ReadOnly Property ContentTypeName As String
      Get
        Return Attribs?.RenderContent?.TypeName
      End Get
    End Property

#End Region

#Region "nested types"

    Public MustInherit Class Attributes
      Inherits GH_ModelContent.Attributes

      ''' <summary>
      ''' Leaves the content unset; it can be assigned later through the RenderContent setter.
      ''' </summary>
      Protected Sub New()
      End Sub
      Friend Sub New(content As RenderContent)
        MyBase.New(content)
      End Sub

      ''' <summary>
      ''' Typed view of the base Content; reads and writes both go to the same base property.
      ''' </summary>
      Protected Friend Property RenderContent As RenderContent
        Get
          Return MyBase.Content
        End Get
        Set
          MyBase.Content = Value
        End Set
      End Property

      ''' <summary>
      ''' Hashes ContentId only.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Return (Me.ContentId).GetHashCode()
      End Function
      Public Overrides Function Equals(other As Object) As Boolean
        ' The type test comes first so that a non-Attributes object gives False instead of a cast
        ' exception; the typed overload then decides.
        Return TypeOf other Is Attributes AndAlso Equals(CType(other, Attributes))
      End Function
      ''' <summary>
      ''' Requires the same document instance, and then either the same RenderContent instance or
      ''' the same ContentId.
      ''' </summary>
      Public Overloads Function Equals(other As Attributes) As Boolean
        If other Is Nothing Then Return False
        ' The same instance is equal at once, without comparing documents or content.
        If Not Object.ReferenceEquals(Me, other) Then
          If Not Object.ReferenceEquals(Me.Document, other.Document) Then Return False
          ' For example, two attributes in one document that wrap distinct RenderContent objects
          ' with the same ContentId are equal, while distinct objects with different ids are not.
          If Me.RenderContent IsNot other.RenderContent AndAlso Me.ContentId <> other.ContentId Then Return False
        End If
        Return True
      End Function

      ''' <summary>
      ''' Adds nothing to the base serialization; a False from the base stops here and is passed on,
      ''' and ReadData below does the same.
      ''' </summary>
      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then Return False
        Return True
      End Function
      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False
        Return True
      End Function
      Public Overrides Function Clone() As GH_ModelData.Attributes
        ' DirectCast throws InvalidCastException if the base Clone returns some other attributes
        ' type.
        Return DirectCast(MyBase.Clone(), Attributes)
      End Function

    End Class
    ''' <summary>
    ''' Tracks render content through the document tracker, keyed by the content instance.
    ''' </summary>
    Friend Class ModelContentEnabler(Of TModelContent As GH_ModelRenderContent)
      Inherits GH_ModelContent.ModelContentEnabler(Of TModelContent)

      Public Sub New()
      End Sub

      ''' <summary>
      ''' The key passed on is a local Nothing, so this overload only reports whether TryGetKey
      ''' succeeds for the content.
      ''' </summary>
      Protected Overridable Function IsContentTracked(content As RenderContent) As Boolean
        Dim key As String = Nothing
        Return IsContentTracked(content, key)
      End Function
      Protected Overridable Function IsContentTracked(content As RenderContent, key As String) As Boolean
        Return TryGetKey(content, key)
      End Function
      Protected Overridable Sub TrackContent(content As RenderContent, key As String)
        ' Registration goes through the shared document tracker under the given key; any result
        ' from TryAddContent is discarded here.
        Super.DocumentTracker.TryAddContent(content, key)
      End Sub

    End Class

#End Region

  End Class
End Namespace
