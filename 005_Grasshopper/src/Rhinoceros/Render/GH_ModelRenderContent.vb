' Wraps a Rhino render content as Grasshopper model content, and keeps its name, notes and tags on
' the attributes instead of on the content. The nested Attributes class clears those fields on the
' content when it is built from one. Its Clone writes them back onto a copied content. Equality
' and hashing go through the content's render hash and XML, and serialization stores the XML. The
' nested enabler marks contents with a tracking key in their field collection, so they can later
' be recognised by that key.
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Render


Namespace Grasshopper.Rhinoceros.Render

  <TypeName("Render Content")>
  <TypeDescription("Rhino render content")>
  Public MustInherit Class GH_ModelRenderContent
    Inherits GH_ModelContent

    Public Function ToAttributes() As Attributes
      ' Hands out a clone that holds its own MakeCopy of the content, with name, notes and tags
      ' written back onto it. Changes the caller makes to it don't reach this instance's
      ' attributes.
      Return DirectCast(Attribs.Clone(), Attributes)
    End Function


    Protected Shadows Property Attribs As Attributes
      Get
        ' DirectCast throws InvalidCastException if the stored base attributes are of another
        ' kind.
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set
        MyBase.Attribs = Value
      End Set
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        ' This is null when no content is attached. For example, a content type name "Material"
        ' gives "Model Material", while a null or empty name falls back to the base type name.
        Dim renderContentTypeName As String = Attribs.RenderContent?.TypeName
        Return If(String.IsNullOrEmpty(renderContentTypeName),
          MyBase.TypeName,
          $"Model {renderContentTypeName}")
      End Get
    End Property

    ''' <inheritdoc />
    ''' <param name="attributes">Model definition attributes.</param>
    Protected Friend Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    ''' <inheritdoc />
    ''' <param name="attributes">Model definition attributes.</param>
    ''' <param name="id">Unique content identifier.</param>
    Friend Sub New(attributes As Attributes, id As ModelContentId)
      MyBase.New(attributes, id)
    End Sub

    ''' <summary>
    ''' Provides Rhino render-content object attributes.
    ''' </summary>
    Public MustInherit Class Attributes
      Inherits GH_ModelContent.Attributes

      Public Overrides Function ToDetails() As String
        Dim lines As New List(Of String)()

        Dim displaySelection = lines.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) $"  {x}")
        Return String.Join(Environment.NewLine, displaySelection)
      End Function

      ''' <inheritdoc />
      Protected Friend Sub New()
      End Sub

      ''' <inheritdoc />
      ''' <remarks>
      ''' Copies the name, notes and tags of the content into these attributes and clears them on the content.
      ''' </remarks>
      Protected Sub New(content As Rhino.Render.RenderContent)
        ' Name, notes and tags move onto the attributes and are blanked on the content, so the
        ' content's own XML and hash don't carry them. Clone writes them back onto its copy.
        Path = CType(content.Name, ModelContentName)
        Notes = content.Notes
        Tags = CType(content.Tags, ModelTags)
        _RenderContent = content
        If _RenderContent IsNot Nothing Then
          _RenderContent.Name = String.Empty
          _RenderContent.Notes = String.Empty
          _RenderContent.Tags = String.Empty
        End If
      End Sub


      ''' <summary>
      ''' Provides access to the content associated with this model-definition.
      ''' </summary>
      Protected Friend Property RenderContent As Rhino.Render.RenderContent

      ''' <inheritdoc />
      Public Overrides Function GetHashCode() As Integer
        ' RenderHash is unsigned, so its four bytes are reinterpreted as a signed Int32 instead of
        ' converted, which avoids overflow: 4294967295 becomes -1. Missing content contributes 0.
        Return MyBase.GetHashCode() Xor BitConverter.ToInt32(BitConverter.GetBytes(If(_RenderContent?.RenderHash, 0UI)), 0)
      End Function

      ''' <inheritdoc />
      Public Overrides Function Equals(other As Object) As Boolean
        Return Equals(TryCast(other, Attributes))
      End Function

      ''' <inheritdoc />
      ''' <param name="other">Other render-content attributes.</param>
      ''' <returns>True if both definitions represent the same object.</returns>
      Public Overloads Function Equals(other As Attributes) As Boolean
        ' Checks run from cheapest to most expensive: base fields first, then the render hash
        ' (missing content counts as 0), then the full XML text.
        If Not MyBase.Equals(other) Then
          Return False
        ElseIf If(_RenderContent?.RenderHash, 0UI) <> If(other._RenderContent?.RenderHash, 0UI) Then
          Return False
        End If
        Return EqualsXml(_RenderContent?.Xml, other._RenderContent?.Xml)
      End Function

      ''' <summary>
      ''' Helper function for comparing render-content xml.
      ''' </summary>
      Public Overloads Shared Function EqualsXml(left As String, right As String) As Boolean
        ' Two nulls are equal, and a single null is not.
        If left Is Nothing OrElse right Is Nothing Then Return left Is Nothing AndAlso right Is Nothing
        If left.Length <> right.Length Then Return False
        ' Text before the first "type-id" is ignored, so the marker must sit at the same index in
        ' both strings and only the rest is compared. Without the marker the index is -1, Math.Max
        ' lifts it to 0, and the whole string is compared. For example, two 50-character strings
        ' with "type-id" at 12 compare characters 12 to 49.
        Dim leftType = left.IndexOf("type-id")
        Dim rightType = right.IndexOf("type-id")
        If leftType <> rightType Then Return False
        For i As Integer = Math.Max(leftType, 0) To left.Length - 1
          If left(i) <> right(i) Then Return False
        Next

        Return True
      End Function

      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean

        ' Only the content XML is stored, and with no content the entry is left out.
        If RenderContent IsNot Nothing Then
          Dim contentXml As String = RenderContent.Xml
          GH_ModelData.Write(writer, "ContentXML", contentXml)
        End If

        Return True
      End Function

      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        Dim renderContentString As String = Nothing
        GH_ModelData.Read(reader, "ContentXML", renderContentString)
        ' Replaces any current content with one rebuilt from the stored XML.
        RenderContent = Rhino.Render.RenderContent.FromXml(renderContentString, Nothing)
        Return True
      End Function

      Public Overrides Function Clone() As GH_ModelData.Attributes
        Dim copy As Attributes = DirectCast(MyBase.Clone(), Attributes)
        ' The copy gets its own content. A content taken in by the constructor had its name, notes
        ' and tags blanked, so they are restored here from Path, Notes and Tags, and empty tags
        ' become an empty string.
        copy.RenderContent = RenderContent?.MakeCopy()
        If copy.RenderContent IsNot Nothing Then
          copy.RenderContent.Name = CStr(Path)
          copy.RenderContent.Notes = If(Notes, String.Empty)
          copy.RenderContent.Tags = If(Tags.IsDefaultOrEmpty, String.Empty, CStr(Tags))
        End If
        Return copy
      End Function
    End Class


    ''' <inheritdoc />
    Friend Class ModelContentEnabler(Of TModelContent As GH_ModelRenderContent)
      Inherits GH_ModelContent.ModelContentEnabler(Of TModelContent)

      ''' <summary>
      ''' Checks whether or not the <paramref name="content" /> is tracked.
      ''' </summary>
      Protected Overridable Function IsContentTracked(content As Rhino.Render.RenderContent) As Boolean
        ' A content counts as tracked when its fields hold the tracking key field, whatever the
        ' field's value.
        Return content.Fields.ContainsField(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField)
      End Function

      ''' <summary>
      ''' Checks whether or not the <paramref name="content" /> is tracked by the specified <paramref name="key" />.
      ''' </summary>
      ''' <param name="key">Key to test.</param>
      Protected Overridable Function IsContentTracked(content As Rhino.Render.RenderContent, key As String) As Boolean
        Dim value As String = Nothing
        ' This matches only when the field exists and its value equals key.
        Return content.Fields.TryGetValue(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField, value) AndAlso value = key
      End Function

      ''' <summary>
      ''' Marks the <paramref name="content" /> with the provided <paramref name="key" />.
      ''' </summary>
      ''' <param name="key">Key associated with the operation.</param>
      Protected Overridable Sub TrackContent(content As Rhino.Render.RenderContent, key As String)
        ' A null key clears tracking by removing the field. Any other key overwrites the field
        ' with Set if it is present, or creates it with Add if it is not.
        If key IsNot Nothing Then
          If content.Fields.ContainsField(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField) Then
            content.Fields.[Set](Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField, key)
          Else
            content.Fields.Add(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField, key)
          End If
        Else
          content.Fields.RemoveField(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField)
        End If
      End Sub
    End Class
  End Class
End Namespace
