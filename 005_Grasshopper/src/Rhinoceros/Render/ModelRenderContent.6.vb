' Wraps a Rhino render content held in attributes and reads its data for the derived material,
' texture and environment models: typed field values, child textures and materials found by slot
' name, texture slots built from a child plus colour or number fields, and the content's model
' units. Each reader first checks Attribs.RenderContent and returns Nothing when there is no
' content. A shared enabler is registered for the RenderContent type when the class is first used,
' and every instance returns that same enabler. DuplicateContent and FindByName are static helpers
' for copying content out of a document and finding it by name.
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Rhinoceros.ModelContentEnabler
Imports Rhino
Imports System.Collections.Generic
Imports System.Collections
Imports System.Runtime.InteropServices

Namespace Grasshopper.Rhinoceros.Render

  <Grasshopper.Kernel.Types.TypeName("Render Content")>
  <Grasshopper.Kernel.Types.TypeDescription("Rhino render content")>
  Partial Public MustInherit Class ModelRenderContent
    Inherits ModelContent

    ''' <summary>
    ''' Set once by the shared constructor and returned by ContentEnabler, so all instances share
    ''' one registered enabler.
    ''' </summary>
    Private Shared ReadOnly SharedContentEnabler As ModelContentEnabler

    Shared Sub New()

      ' Registers the enabler under the RenderContent type and keeps the object that Add returns.
      SharedContentEnabler = Grasshopper.Rhinoceros.ModelContentEnabler.Add(Of ModelContentEnabler)(GetType(Rhino.Render.RenderContent), New ModelContentEnabler())

    End Sub

    Public Overloads Function ToAttributes() As Attributes

      ' Callers get a clone rather than the attributes this model holds.
      Return DirectCast(Attribs.Clone(), Attributes)

    End Function

    Protected Overloads Property Attribs As Attributes
      Get
        ' Narrows the base attributes to this class's Attributes type; a base value of another
        ' type makes the DirectCast throw.
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set

        MyBase.Attribs = value

      End Set
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get

        ' Null when there is no content or it has no type name, and both cases fall back to the
        ' base name; a type name of "Texture" gives "Model Texture".
        Dim renderTypeName As String = Attribs.RenderContent?.TypeName

        Return If(String.IsNullOrEmpty(renderTypeName),
                 MyBase.TypeName,
                 String.Format("Model {0}", renderTypeName))

      End Get
    End Property

#Region "Helpers"
    Friend ReadOnly Property Units As LengthUnit
      Get
        ' A model without content reports LengthUnit.None.
        Return If(Attribs.RenderContent?.ModelUnits, LengthUnit.None)
      End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when there is no content at all, and missing only when the content exists
    ''' but lacks the field; DirectCast unboxing needs the stored value to be exactly T.
    ''' </summary>
    Friend Function [GetFieldValue](Of T As Structure)(ByVal name As String, Optional ByVal missing As T? = Nothing) As T?
      If Attribs.RenderContent Is Nothing Then Return Nothing

      Dim field = Attribs.RenderContent.Fields.GetField(name)
      If field Is Nothing Then
        Return missing
      Else
        Return DirectCast(field.ValueAsObject(), T)
      End If
    End Function

    ''' <summary>
    ''' Same null rules as the Structure overload, for reference types; a stored value of another
    ''' type makes DirectCast throw.
    ''' </summary>
    Friend Function [GetFieldValue](Of T As Class)(ByVal name As String, Optional ByVal missing As T = Nothing) As T
      If Attribs.RenderContent Is Nothing Then Return Nothing

      Dim field = Attribs.RenderContent.Fields.GetField(name)
      If field Is Nothing Then
        Return missing
      Else
        Return DirectCast(field.ValueAsObject(), T)
      End If
    End Function

    Friend Function [GetChildTexture](ByVal slotName As String) As ModelRenderTexture
      If Attribs.RenderContent Is Nothing Then Return Nothing

      ' A child in this slot that is not a texture counts as absent.
      Dim content = TryCast(Attribs.RenderContent.FindChild(slotName), Rhino.Render.RenderTexture)
      If content Is Nothing Then Return Nothing

      Return New ModelRenderTexture(content)
    End Function

    Friend Function [GetChildMaterial](ByVal slotName As String) As ModelRenderMaterial
      If Attribs.RenderContent Is Nothing Then Return Nothing

      Dim content = TryCast(Attribs.RenderContent.FindChild(slotName), Rhino.Render.RenderMaterial)
      If content Is Nothing Then Return Nothing

      Return New ModelRenderMaterial(content)
    End Function

    ''' <summary>
    ''' Turns the slot amount into a fraction in Single arithmetic and widens the result; an amount
    ''' of 100 gives (100 - 0.01) * 0.01, about 0.9999.
    ''' </summary>
    Friend Shared Function ChildSlotAmount(ByVal renderContent As Rhino.Render.RenderContent, ByVal slotName As String) As Double?
      If renderContent Is Nothing Then Return Nothing

      Return CDbl((CSng(renderContent.ChildSlotAmount(slotName)) - 0.01F) * 0.01F)
    End Function

    Friend Function [GetTextureSlot](ByVal slotName As String) As ModelTextureSlot
      If Attribs.RenderContent Is Nothing Then Return Nothing

      Dim childContent = Attribs.RenderContent.FindChild(slotName)
      ' Enabled and Amount only carry data when the slot has a child; with no child the slot is
      ' disabled and its amount is null.
      Dim attrs = New ModelTextureSlot.Attributes With _
      {
        .Texture = CType(CType(childContent, Rhino.Render.RenderTexture), ModelRenderTexture),
        .Enabled = If(childContent IsNot Nothing, Attribs.RenderContent.ChildSlotOn(slotName), False),
        .Amount = If(childContent Is Nothing, New Double?, ChildSlotAmount(Attribs.RenderContent, slotName))
      }
      Return CType(attrs, ModelTextureSlot)
    End Function

    Friend Function [GetTextureSlot](ByVal slotName As String, ByVal colorName As String) As ModelTextureSlot
      If Attribs.RenderContent Is Nothing Then Return Nothing

      Dim childContent = Attribs.RenderContent.FindChild(slotName)
      Dim colorField = Attribs.RenderContent.Fields.GetField(colorName)
      ' A slot is returned when either the colour field or the child exists; Color stays null when
      ' the field is missing.
      If colorField Is Nothing AndAlso childContent Is Nothing Then Return Nothing

      Dim attrs = New ModelTextureSlot.Attributes With _
      {
        .Color = colorField?.GetValue(Of Rhino.Display.Color4f)(),
        .Texture = CType(CType(childContent, Rhino.Render.RenderTexture), ModelRenderTexture),
        .Enabled = If(childContent IsNot Nothing, Attribs.RenderContent.ChildSlotOn(slotName), False),
        .Amount = If(childContent Is Nothing, New Double?, ChildSlotAmount(Attribs.RenderContent, slotName))
      }
      Return CType(attrs, ModelTextureSlot)
    End Function

    Friend Function [GetTextureSlot](ByVal slotName As String, ByVal colorName As String, ByVal numberName As String) As ModelTextureSlot
      If Attribs.RenderContent Is Nothing Then Return Nothing

      Dim colorField = Attribs.RenderContent.Fields.GetField(colorName)
      Dim numberField = Attribs.RenderContent.Fields.GetField(numberName)
      Dim childContent = Attribs.RenderContent.FindChild(slotName)
      ' Nothing only when the colour field, the number field and the child are all absent; each
      ' missing field leaves its value null.
      If colorField Is Nothing AndAlso numberField Is Nothing AndAlso childContent Is Nothing Then Return Nothing

      Dim attrs = New ModelTextureSlot.Attributes With _
      {
        .Color = colorField?.GetValue(Of Rhino.Display.Color4f)(),
        .Number = numberField?.GetValue(Of Double)(),
        .Texture = CType(CType(childContent, Rhino.Render.RenderTexture), ModelRenderTexture),
        .Enabled = If(childContent IsNot Nothing, Attribs.RenderContent.ChildSlotOn(slotName), False),
        .Amount = If(childContent Is Nothing, New Double?, ChildSlotAmount(Attribs.RenderContent, slotName))
      }
      Return CType(attrs, ModelTextureSlot)
    End Function

    ''' <summary>
    ''' Name, notes and tags are read before copying, with null read as empty and trailing line
    ''' feeds trimmed from notes; the copy is then cleared of all three and detached from its
    ''' document, so the metadata travels only in the out parameters.
    ''' </summary>
    Protected Friend Shared Function DuplicateContent(Of TContent As Rhino.Render.RenderContent)(ByVal renderContent As TContent, <Out> ByRef name As String, <Out> ByRef notes As String, <Out> ByRef tags As String) As TContent
      name = If(renderContent.Name, String.Empty)
      notes = If(renderContent.Notes, String.Empty).TrimEnd(vbLf(0))
      tags = If(renderContent.Tags, String.Empty)

      Dim content = DirectCast(renderContent.MakeCopy(), TContent)
      content.Name = String.Empty
      content.Notes = String.Empty
      content.Tags = String.Empty
      content.DocumentAssoc = Nothing
      Return content
    End Function

    '''<summary>
    '''Creates a new instance of the ModelRenderContent class with
    '''the given Attributes.
    '''</summary>
    Friend Sub New(ByVal attributes As Attributes)

      MyBase.New(attributes)

    End Sub

    Friend Sub New(ByVal attributes As Attributes, ByVal id As Guid)

      MyBase.New(attributes, id)

    End Sub

    ''' <summary>
    ''' Returns the first non-reference entry whose name matches under ModelContentName.Comparer, or
    ''' Nothing when none does.
    ''' </summary>
    Friend Overloads Shared Function [FindByName](Of T As Rhino.Render.RenderContent)(ByVal table As IEnumerable(Of T), ByVal name As String) As T
      Return table.FirstOrDefault(Function(x) Not x.IsReference() AndAlso ModelContentName.Comparer.Equals(x.Name, name))
    End Function

#End Region

    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property

  End Class
End Namespace
