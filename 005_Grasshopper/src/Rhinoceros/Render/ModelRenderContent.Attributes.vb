' Holds the state of a render content model: its own copy of the Rhino render content, while the
' content's name, notes and tags are kept in the base Path, Notes and Tags. The RenderContent
' setter is the one way content comes in, from the constructor, ReadData and SubClone alike, and
' it keeps the held content detached and without that metadata. Equality and hashing add a content
' comparison through RenderContentComparer.NoIdentity to the base attributes' result. From
' dispatches a Rhino content to the material, environment or texture attributes, and WriteData and
' ReadData persist the content as XML under "ContentXML".
Imports Grasshopper.Kernel.Equivalence
Imports System
Imports System.Collections.Generic
Imports System.Collections
Imports System.Diagnostics

Namespace Grasshopper.Rhinoceros.Render

  Partial Public Class ModelRenderContent

    Public MustInherit Class Attributes
      Inherits ModelContent.Attributes
      Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)

      Public Overrides Function ToDetails() As String

        Dim messages As New List(Of String)()
        ' Blank entries are dropped and each remaining line is indented by two spaces before the
        ' join; with the list as built here, the result is an empty string.
        Dim clean As IEnumerable(Of String) = messages.Where(Function(x) Not String.IsNullOrWhiteSpace(x))
        Dim extra As IEnumerable(Of String) = clean.Select(Function(x) "  " & x)
        Return String.Join(Environment.NewLine, extra)

      End Function

      Protected Friend Sub New()
      End Sub

      Protected Sub New(ByVal content As Rhino.Render.RenderContent)

        ' Metadata is read before RenderContent is set, because the setter clears name, notes and
        ' tags on the content it keeps, which is the passed object itself unless a document owns
        ' it.
        _Path = CType(If(content.Name, String.Empty), ModelContentName)
        Notes = If(content.Notes, String.Empty)
        Tags = CType(If(content.Tags, String.Empty), ModelTags)
        RenderContent = content

      End Sub

      <DebuggerBrowsable(DebuggerBrowsableState.Never)>
      Protected Friend Property RenderContent As Rhino.Render.RenderContent
        Get
          Return _RenderContent
        End Get
        Set(ByVal value As Rhino.Render.RenderContent)
          ' Content owned by a document is replaced by a copy, so clearing its metadata below
          ' never touches the document's own content.
          _RenderContent = value
          If _RenderContent IsNot Nothing Then
            If _RenderContent.DocumentOwner IsNot Nothing Then
              _RenderContent = _RenderContent.MakeCopy()
            End If

            _RenderContent.DocumentAssoc = Nothing
            _RenderContent.Name = String.Empty
            _RenderContent.Notes = String.Empty
            _RenderContent.Tags = String.Empty
          End If
        End Set
      End Property
      Private _RenderContent As Rhino.Render.RenderContent = Nothing

      '''<summary>
      '''Gets a hash code for these attributes.
      '''</summary>
      Protected Overrides Function GetHashCode(ByVal comparer As IEqualityComparer) As Integer

        ' XORs the base hash with the content's hash from the same comparer that Equivalents uses.
        Return MyBase.GetHashCode(comparer) Xor
        RenderContentComparer.NoIdentity.GetHashCode(_RenderContent)

      End Function

      Protected Overrides Function Equals(ByVal other As Object, ByVal comparer As IEqualityComparer) As Boolean

        ' An other that is not Attributes reaches Equivalents as Nothing.
        Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))

      End Function

      Private Function IEquatable_Equals(ByVal other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals

        ' The plain IEquatable check uses DefaultEquivalence.
        Return Me.Equivalents(other, EquivalenceComparisons.DefaultEquivalence)

      End Function

      '''<summary>
      '''<para>
      '''  Checks if this instance and the given other
      '''  instance are equivalent.
      '''</para>
      '''</summary>
      '''<param name="other">The instance to check.</param>
      '''<param name="comparer">The logic that will provide all element comparers.</param>
      Friend Overloads Function Equivalents(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean

        ' Base attributes are compared first, and the content only when they match.
        If Not MyBase.Equivalents(other, comparer) Then Return False

        If Not RenderContentComparer.NoIdentity.Equals(_RenderContent, other._RenderContent) Then Return False

        Return True

      End Function

      Private Overloads Function IEquivatable_Equivalents(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents

        Return Me.Equivalents(other, comparer)

      End Function

      Friend Shared Function [FromId](ByVal document As Rhino.RhinoDoc, ByVal id As Guid) As Attributes
        ' Looks the content up by id in the document and hands it, with the document, to From.
        Return [From](Rhino.Render.RenderContent.FromId(document, id), document)
      End Function

      Friend Shared Function [From](ByVal component As Rhino.Render.RenderContent, Optional ByVal document As Rhino.RhinoDoc = Nothing) As Attributes
        If component Is Nothing Then Return Nothing
        ' Reference content yields no attributes.
        If component.IsReference() Then Return Nothing

        ' Checks run material, then environment, then texture; any other kind of content gives
        ' Nothing.
        If TypeOf component Is Rhino.Render.RenderMaterial Then
          Return ModelRenderMaterial.Attributes.From(CType(component, Rhino.Render.RenderMaterial), document)
        ElseIf TypeOf component Is Rhino.Render.RenderEnvironment Then
          Return ModelRenderEnvironment.Attributes.From(CType(component, Rhino.Render.RenderEnvironment), document)
        ElseIf TypeOf component Is Rhino.Render.RenderTexture Then
          Return ModelRenderTexture.Attributes.From(CType(component, Rhino.Render.RenderTexture), document)
        End If

        Return Nothing
      End Function

      Protected Overrides Function WriteData(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
        ' Writes the content as XML under "ContentXML" only when there is content, then lets the
        ' base write its data.
        If RenderContent IsNot Nothing Then ModelData.Write(writer, "ContentXML", RenderContent.Xml)
        Return MyBase.WriteData(writer)
      End Function

      Protected Overrides Function ReadData(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
        Dim xml As String = Nothing
        ModelData.Read(reader, "ContentXML", xml)
        ' The rebuilt content goes through the setter and so comes back detached and without name,
        ' notes or tags.
        RenderContent = Rhino.Render.RenderContent.FromXml(xml, Nothing)
        Return MyBase.ReadData(reader)
      End Function

      Protected Overrides Function SubClone() As ModelData.Attributes
        Dim clone = CType(MyBase.SubClone(), Attributes)
        ' The copy goes through the setter, so the clone holds its own content object rather than
        ' this instance's.
        clone.RenderContent = RenderContent?.MakeCopy()
        Return clone
      End Function
    End Class
  End Class
End Namespace
