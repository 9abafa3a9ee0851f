Option Strict On

Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.CompilerServices
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Render

Namespace Grasshopper.Rhinoceros.Render

  ''' <summary>
  ''' Serves as a base class for certain ModelContent types that wrap Rhino render content.
  ''' </summary>
  <TypeName("Render Content")>
  <TypeDescription("Rhino render content")>
  Public MustInherit Class GH_ModelRenderContent : Inherits GH_ModelContent

    ''' <summary>
    ''' Makes a new instance of the attributes.
    ''' </summary>
    Public Overloads Function ToAttributes() As GH_ModelRenderContent.Attributes
      ' Returns a clone, so edits by the caller do not reach this instance.
      Return DirectCast(Me.Attribs.Clone(), GH_ModelRenderContent.Attributes)
    End Function

    ''' <summary>
    ''' Gets the render content.
    ''' </summary>
    Protected Overloads Property Attribs As GH_ModelRenderContent.Attributes
      Get
        ' Throws if the stored attributes are of another type.
        Return DirectCast(MyBase.Attribs, GH_ModelRenderContent.Attributes)
      End Get
      Set(value As GH_ModelRenderContent.Attributes)
        MyBase.Attribs = value
      End Set
    End Property

#Region "Properties"
    ''' <summary>
    ''' Gets the unique type name of this model content.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
      Get
        Dim fallback As String = Attribs.RenderContent?.TypeName
        ' Falls back to the base name when the content has no type name.
        Return If(String.IsNullOrEmpty(fallback), MyBase.TypeName, $"Model {fallback}")
      End Get
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_ModelRenderContent"/> class.
    ''' </summary>
    ''' <param name="attributes">The attributes.</param>
    Protected Sub New(attributes As GH_ModelRenderContent.Attributes)
      MyBase.New(attributes)
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_ModelRenderContent"/> class.
    ''' </summary>
    ''' <param name="attributes">The attributes.</param>
    ''' <param name="guid">The <see cref="Guid"/> to use.</param>
    Protected Sub New(attributes As GH_ModelRenderContent.Attributes, guid As Guid)
      MyBase.New(attributes, guid)
    End Sub
#End Region

#Region "ModelContent.Attributes"
    ''' <summary>
    ''' Serves as a base class for certain <see cref="GH_ModelRenderContent"/> attributes that wrap Rhino render content.
    ''' </summary>
    Public MustInherit Class Attributes : Inherits GH_ModelContent.Attributes

      Public Overrides Function ToDetails() As String
        Dim details As New List(Of String)
        Dim final = details.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) $"  {x}")
        Return String.Join(Environment.NewLine, final)
      End Function

      Protected Sub New()
      End Sub
      ''' <summary>
      ''' Initializes a new instance of the <see cref="GH_ModelRenderContent.Attributes"/> class.
      ''' </summary>
      ''' <param name="content">The content.</param>
      Friend Sub New(content As RenderContent)
        Me.FullName = content.Name
        Me.Notes = content.Notes
        Me.Tags = content.Tags
        ' The caller's content is stored without a copy, so the Name, Notes and Tags cleared below
        ' are cleared on the caller's own instance. Name, Notes and Tags move into FullName, Notes
        ' and Tags first, so they are kept. Requires a non-null content.
        Me._RenderContent = content

        If Me._RenderContent IsNot Nothing Then
          Me._RenderContent.Name = String.Empty
          Me._RenderContent.Notes = String.Empty
          Me._RenderContent.Tags = String.Empty
        End If
      End Sub

      ''' <summary>Backing field.</summary>
      Private _RenderContent As RenderContent

      ''' <summary>
      ''' Gets or sets the render content's content.
      ''' </summary>
      Protected Friend Property RenderContent As RenderContent
        Get
          Return Me._RenderContent
        End Get
        Set(value As RenderContent)
          ' Stores a copy, so the caller's instance is never changed. Name, Notes and Tags are
          ' then blanked so they live only in the attributes, and the Xml and hash comparisons
          ' ignore them.
          Me._RenderContent = value?.MakeCopy()
          If Me._RenderContent IsNot Nothing Then
            Me._RenderContent.Name = String.Empty
            Me._RenderContent.Notes = String.Empty
            Me._RenderContent.Tags = String.Empty
          End If
        End Set
      End Property

      Public Overrides Function GetHashCode() As Integer
        ' Takes the four bytes of the render hash as a signed integer, so large hashes wrap
        ' instead of overflowing: 4294967295 gives -1. Content of Nothing hashes to 0.
        Return BitConverter.ToInt32(BitConverter.GetBytes(If(Me._RenderContent?.RenderHash, 0)), 0)
      End Function
      Public Overrides Function Equals(other As Object) As Boolean
        Return Me.Equals(TryCast(other, GH_ModelRenderContent.Attributes))
      End Function
      ''' <summary>
      ''' Specifies whether this object is equal to a specified <see cref="GH_ModelRenderContent.Attributes"/>.
      ''' </summary>
      ''' <param name="other">An object to compare with this one.</param>
      ''' <returns>True if the objects are logically equivalent. False otherwise.</returns>
      Public Overloads Function Equals(other As GH_ModelRenderContent.Attributes) As Boolean
        If Not MyBase.Equals(other) Then Return False
        ' Compares the full content Xml, which has no name, notes or tags because the setter
        ' blanks them. Two attributes without content are equal here.
        Return String.Equals(Me._RenderContent?.Xml, other._RenderContent?.Xml)
      End Function

#Region "ModelData.Attributes"
      Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If Me.RenderContent IsNot Nothing Then GH_ModelData.Write(writer, "ContentXML", Me.RenderContent.Xml)
        Return True
      End Function
      Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        Dim xml As String = Nothing
        GH_ModelData.Read(reader, "ContentXML", xml)
        ' Assigning through the property copies the parsed content and blanks its Name, Notes and
        ' Tags again.
        Me.RenderContent = RenderContent.FromXml(xml, Nothing)
        Return True
      End Function
      Public Overrides Function Clone() As GH_ModelData.Attributes
        Dim attributes = DirectCast(MyBase.Clone, GH_ModelRenderContent.Attributes)
        ' Goes through the setter so the clone gets its own copy, and edits to one clone's content
        ' do not reach the other.
        attributes.RenderContent = Me.RenderContent
        Return attributes
      End Function
#End Region
    End Class

#End Region

#Region "ModelContentEnabler"
    ''' <summary>Internal use only.</summary>
    Friend Class [ModelContentEnabler](Of TModelContent As GH_ModelRenderContent)
      Inherits GH_ModelContent.[ModelContentEnabler](Of TModelContent)

      Protected Overridable Function IsContentTracked([content] As RenderContent) As Boolean
        ' Content counts as tracked when the tracking key field is present at all. The overload
        ' below also requires the key to match.
        Return [content].Fields.ContainsField(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField)
      End Function
      Protected Overridable Function IsContentTracked([content] As RenderContent, [key] As String) As Boolean
        Dim trackingKey As String = Nothing
        Return [content].Fields.TryGetValue(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField, trackingKey) AndAlso trackingKey = [key]
      End Function
      Protected Overridable Sub TrackContent([content] As RenderContent, [key] As String)
        ' A key updates or adds the tracking field. A key of Nothing removes the tracking mark.
        If [key] IsNot Nothing Then
          If [content].Fields.ContainsField(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField) Then
            [content].Fields.Set(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField, [key])
          Else
            [content].Fields.Add(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField, [key])
          End If
        Else
          [content].Fields.RemoveField(Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField)
        End If
      End Sub
    End Class
#End Region

  End Class

  ''' <summary>
  ''' Represents a wrapper type around Rhino <see cref="Rhino.Render.RenderMaterial"/>.
  ''' </summary>
  <TypeName("Model Material")>
  <TypeDescription("Rhino model material")>
  Public NotInheritable Class GH_ModelRenderMaterial : Inherits GH_ModelRenderContent : Implements IGH_BakeAwareData

#Region "Initialization"
    Shared Sub New()
      ' Every material created without attributes shares this one default instance.
      _DefaultAttribs = New Attributes
      SharedContentEnabler = New [ModelContentEnabler]()
    End Sub
    ''' <summary>Backing field.</summary>
    Private Shared _DefaultAttribs As Attributes
    ''' <summary>Shared content enabler.</summary>
    Private Shared SharedContentEnabler As [ModelContentEnabler]
#End Region

#Region "Convenience"
    ''' <summary>
    ''' Makes a new instance of the attributes.
    ''' </summary>
    Public Overloads Function ToAttributes() As GH_ModelRenderMaterial.Attributes
      Return DirectCast(MyBase.ToAttributes, GH_ModelRenderMaterial.Attributes)
    End Function

    ''' <summary>
    ''' Gets the render material.
    ''' </summary>
    Protected Overloads Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, GH_ModelRenderMaterial.Attributes)
      End Get
      Set(value As GH_ModelRenderMaterial.Attributes)
        MyBase.Attribs = value
      End Set
    End Property
#End Region

#Region "Constructors"
    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_ModelRenderMaterial"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_ModelRenderMaterial"/> class.
    ''' </summary>
    ''' <param name="attributes">The attributes.</param>
    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_ModelRenderMaterial"/> class.
    ''' </summary>
    ''' <param name="guid">The <see cref="Guid"/> to use.</param>
    Public Sub New(guid As Guid)
      MyBase.New(_DefaultAttribs, guid)
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_ModelRenderMaterial"/> class.
    ''' </summary>
    ''' <param name="material">The material.</param>
    Public Sub New(material As Material)
      MyBase.New(Attributes.From(material.RenderMaterial))
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_ModelRenderMaterial"/> class.
    ''' </summary>
    ''' <param name="renderMaterial">The render material.</param>
    Public Sub New(renderMaterial As RenderMaterial)
      MyBase.New(Attributes.From(renderMaterial))
    End Sub
#End Region

#Region "Operators"
    ''' <summary>
    ''' Creates a new <see cref="GH_ModelRenderMaterial"/> instance from an <see cref="GH_ModelRenderMaterial.Attributes"/>.
    ''' </summary>
    ''' <param name="attributes">The input attributes.</param>
    Public Overloads Shared Widening Operator CType(attributes As Attributes) As GH_ModelRenderMaterial
      ' Nothing converts to Nothing rather than to a material with no attributes.
      Return If(attributes Is Nothing, Nothing, New GH_ModelRenderMaterial(attributes))
    End Operator
    ''' <summary>
    ''' Creates a new <see cref="GH_ModelRenderMaterial"/> instance from a string.
    ''' </summary>
    ''' <param name="name">The input string.</param>
    Public Overloads Shared Widening Operator CType(name As String) As GH_ModelRenderMaterial
      Return CType(name, Attributes)
    End Operator
    ''' <summary>
    ''' Creates a new <see cref="GH_ModelRenderMaterial"/> instance from a <see cref="Color"/>.
    ''' </summary>
    ''' <param name="color">The input color.</param>
    Public Overloads Shared Widening Operator CType(color As Color) As GH_ModelRenderMaterial
      Return CType(color, Attributes)
    End Operator
    ''' <summary>
    ''' Creates a new <see cref="GH_ModelRenderMaterial"/> instance from a <see cref="Material"/>.
    ''' </summary>
    ''' <param name="material">The input material.</param>
    Public Overloads Shared Widening Operator CType(material As Material) As GH_ModelRenderMaterial
      ' Throws InvalidCastException for a material without a document.
      Return Attributes.From(material)
    End Operator
    ''' <summary>
    ''' Creates a new <see cref="GH_ModelRenderMaterial"/> instance from a <see cref="RenderMaterial"/>.
    ''' </summary>
    ''' <param name="renderMaterial">The input render material.</param>
    Public Overloads Shared Widening Operator CType(renderMaterial As RenderMaterial) As GH_ModelRenderMaterial
      Return Attributes.From(renderMaterial)
    End Operator

    ''' <summary>
    ''' Creates a new <see cref="GH_Material"/> instance from a <see cref="GH_ModelRenderMaterial"/>.
    ''' </summary>
    ''' <param name="modelMaterial">The input model material.</param>
    Public Overloads Shared Narrowing Operator CType(modelMaterial As GH_ModelRenderMaterial) As GH_Material
      If modelMaterial Is Nothing Then Return Nothing
      ' Works on a copy, so setting the name below does not touch the wrapped content. The copy is
      ' disposed once its Xml has been read.
      Using render_material = TryCast(If(modelMaterial.Attribs.RenderMaterial Is Nothing, RenderMaterial.FromMaterial(Material.DefaultMaterial, Nothing), modelMaterial.Attribs.RenderMaterial.MakeCopy()), RenderMaterial)
        render_material.Name = modelMaterial.FullName
        render_material.Notes = modelMaterial.Notes
        render_material.Tags = modelMaterial.Tags
        ' The result carries FullName, Notes and Tags, which the wrapped content itself has
        ' blanked.
        Return New GH_Material(render_material.Xml)
      End Using
    End Operator
#End Region

#Region "Methods"
    Friend Function ToRenderMaterial(Optional target As RenderMaterial = Nothing) As RenderMaterial
      Dim attribs = Me.Attribs : If attribs Is Nothing Then Return Nothing
      ' An unnamed material gets a blank name here; callers set the final name.
      Dim fullName = If(String.IsNullOrWhiteSpace(attribs.FullName), String.Empty, attribs.FullName)
      ' Falls back to the default material's settings when no content is wrapped.
      Dim source = If(attribs.RenderMaterial, Material.DefaultMaterial.RenderMaterial)
      If target Is Nothing Then
        target = DirectCast(source.MakeCopy, RenderMaterial)
        target.Name = fullName
        target.Notes = attribs.Notes
        target.Tags = attribs.Tags
      Else
        target.Name = fullName
        target.Notes = attribs.Notes
        target.Tags = attribs.Tags
        ' Fills an existing target in place, so its identity in the document stays the same.
        ' Without a target, a fresh copy is returned instead.
        target.MatchData(source)
      End If
      Return target
    End Function
#End Region

#Region "GH_ISerializable"
    Protected Overrides Function CastFrom(source As Object) As Boolean
      If GetType(GH_Colour).IsAssignableFrom(source.GetType) Then
        ' A colour becomes an unnamed colour material through the Attributes conversion.
        Me.Attribs = CType(DirectCast(source, GH_Colour).Value, GH_ModelRenderMaterial.Attributes)
        Return True
      End If
      If GetType(GH_Material).IsAssignableFrom(source.GetType) Then
        ' The cast fails when no render material can be obtained.
        Dim renderMaterial = DirectCast(source, GH_Material).MaterialBestGuess : If renderMaterial Is Nothing Then Return False
        Me.Attribs = New Attributes(renderMaterial)
        Return True
      End If
      Return MyBase.CastFrom(source)
    End Function
#End Region

#Region "GH_ModelContent"
    ''' <summary>
    ''' Gets the unique type name of this model content.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
      Get
        ' A material without a name is reported as a display material.
        If FullName Is Nothing Then Return "Display Material"
        Dim fallback As String = Attribs.RenderContent?.TypeName
        Return If(String.IsNullOrEmpty(fallback), MyBase.TypeName, $"Model {fallback} Material")
      End Get
    End Property

    Public Overrides ReadOnly Property Name As String
      Get
        Dim fullName = MyBase.Name : If fullName IsNot Nothing Then Return fullName
        Dim displayColor = Me.DisplayColor
        ' Alpha is shown only when the colour is not opaque: "255,0,0 ❨128❩" versus "255,0,0".
        If displayColor.A <> 255 Then Return $"{displayColor.R},{displayColor.G},{displayColor.B} ❨{displayColor.A}❩"
        Return $"{displayColor.R},{displayColor.G},{displayColor.B}"
      End Get
    End Property
#End Region

#Region "IGH_BakeAwareData"

    <Browsable(False)>
    Public ReadOnly Property DisplayColor As System.Drawing.Color
      Get
        ' Without content the result is Color.Empty, with every channel 0. Name then reads "0,0,0
        ' ❨0❩".
        Dim result = Color.Empty
        If Me.Attribs.RenderContent IsNot Nothing Then
          Dim diffuse As Rhino.Display.Color4f
          Me.Attribs.RenderContent.Fields.TryGetValue("diffuse", diffuse)
          Dim transparency As Double = 0.0
          Me.Attribs.RenderContent.Fields.TryGetValue("transparency", transparency)
          ' Alpha comes from 1 - transparency. Transparency 0.5 gives CInt(127.5) = 128, and 0.25
          ' gives 191. Transparency must stay within 0..1, or FromArgb throws. Missing fields
          ' leave transparency at 0, which gives an opaque colour.
          result = Color.FromArgb(CInt((1.0 - transparency) * 255), diffuse.AsSystemColor)
        End If
        Return result
      End Get
    End Property

    Private Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Not MyBase.IsValid Then
        ' An invalid material is baked only if the user agrees.
        If Not CentralSettings.UserOkayWithBakingInvalidObject(Me.TypeName.ToLowerInvariant) Then Return False
      End If
      Dim ps_context = PushContentContext.Bake.Content(doc, att)

      Dim externalId As String = Nothing
      If DirectCast(Me, GH_ModelContent).PushContent(ps_context, externalId) Then
        ' Throws if the id string is not a Guid.
        obj_guid = Guid.Parse(externalId)
      End If

      ' Success is judged by the returned Guid, not by the push result. A display-only material
      ' therefore reports failure.
      Return obj_guid <> Guid.Empty
    End Function
#End Region

#Region "PushContent"
    Friend Function PushReference(context As PushContentContext, material As Material) As Boolean
      If Me.Attribs.RenderMaterial Is Nothing Then
        ' Without content, the default material is used, keeping this name when there is one.
        material.CopyFrom(Material.DefaultMaterial)
        If Me.FullName IsNot Nothing Then material.Name = Me.FullName
        Return True
      Else
        '' Check if we have already baked this into the document. If so, re-use it.
        Dim externalId As String = String.Empty
        ' Content already pushed into the document is reused by its render material id, instead of
        ' simulating this content again.
        If context.Reference(Me, externalId) Then

          Dim rm_id As Guid
          ' An id that does not parse as a Guid fails the whole reference.
          If Not Guid.TryParse(externalId, rm_id) Then Return False
          Dim instance = context.Target.RenderMaterials.Find(rm_id)

          instance.SimulateMaterial(material, RenderTexture.TextureGeneration.Allow)
          material.RenderMaterialInstanceId = rm_id
          If String.IsNullOrEmpty(Me.FullName) Then material.Name = "Material" Else material.Name = Me.FullName
          Return True
        Else

          Me.Attribs.RenderMaterial.SimulateMaterial(material, RenderTexture.TextureGeneration.Allow)
          ' Unlinks the material from any render material instance, because it carries only
          ' simulated settings.
          material.RenderMaterialInstanceId = Guid.Empty
          If String.IsNullOrEmpty(Me.FullName) Then
            Dim displayColor As System.Drawing.Color = material.DiffuseColor
            If material.Transparency <> 0.0 Then
              ' Unnamed materials are named from their colour. Transparency 0.5 gives "R,G,B
              ' ❨128❩".
              material.Name = $"{displayColor.R},{displayColor.G},{displayColor.B} ❨{CInt((1.0 - material.Transparency) * 255)}❩"
            Else
              material.Name = $"{displayColor.R},{displayColor.G},{displayColor.B}"
            End If
          Else
            material.Name = Me.FullName
          End If
          Return True
        End If
      End If
    End Function

    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property
#End Region

#Region "ModelContent.Attributes"
    ''' <summary>
    ''' Represents the attributes associated with <see cref="GH_ModelRenderMaterial"/>.
    ''' </summary>
    Public Class Attributes : Inherits GH_ModelRenderContent.Attributes

      ''' <summary>
      ''' Initializes a new instance of the <see cref="GH_ModelRenderMaterial.Attributes"/> class.
      ''' </summary>
      Public Sub New()
      End Sub
      Friend Sub New(renderMaterial As RenderMaterial)
        MyBase.New(renderMaterial)
      End Sub

      ''' <summary>
      ''' Gets or sets a <see cref="Material"/>'s object appearance settings.
      ''' </summary>
      Public Property RenderMaterial As RenderMaterial
        Get
          Return DirectCast(Me.RenderContent, RenderMaterial)
        End Get
        Set(value As RenderMaterial)
          Me.RenderContent = value
        End Set
      End Property

      Public Overrides Function Equals(other As Object) As Boolean
        Return Me.Equals(TryCast(other, GH_ModelRenderMaterial.Attributes))
      End Function
      ''' <summary>
      ''' Specifies whether this object is equal to a specified <see cref="GH_ModelRenderMaterial.Attributes"/>.
      ''' </summary>
      ''' <param name="other">An object to compare with this one.</param>
      ''' <returns>True if the objects are logically equivalent. False otherwise.</returns>
      Public Overloads Function Equals(other As GH_ModelRenderMaterial.Attributes) As Boolean
        If Object.ReferenceEquals(Me, other) Then Return True
        If other Is Nothing Then Return False
        If Not DirectCast(Me, GH_ModelRenderContent.Attributes).Equals(other) Then Return False
        Return True
      End Function

#Region "GH_ModelData.Attributes"
      Public Overrides Function ToGoo() As IGH_Goo
        Return New GH_ModelRenderMaterial(Me)
      End Function

      Public Overloads Shared Widening Operator CType(name As String) As GH_ModelRenderMaterial.Attributes
        If name Is Nothing Then Return Nothing
        ' Invalid names fail the cast with InvalidCastException. A name of Nothing gives Nothing.
        If Not ModelComponent.IsValidComponentName(name) Then Throw New InvalidCastException($"'{name}' is not a valid material name.")
        Return New Attributes With {.FullName = name}
      End Operator
      Public Overloads Shared Widening Operator CType(color As Color) As GH_ModelRenderMaterial.Attributes
        Dim colorMaterial = RenderMaterial.FromMaterial(Material.DefaultMaterial, Nothing)
        colorMaterial.Fields.Set("diffuse", New Rhino.Display.Color4f(color))
        colorMaterial.Fields.Set("specular", Rhino.Display.Color4f.White)
        colorMaterial.Fields.Set("specular", New Rhino.Display.Color4f(Grasshopper.GUI.GH_GraphicsUtil.ScaleColour(color, 0.3)))
        ' Transparency comes from alpha: A = 255 gives 0, A = 0 gives 1, and A = 128 gives
        ' 127/255, about 0.498.
        colorMaterial.Fields.Set("shine", 0.5) : colorMaterial.Fields.Set("transparency", (255 - color.A) / 255.0)
        ' This constructor does not copy, so the new material becomes the wrapped content
        ' directly.
        Return New GH_ModelRenderMaterial.Attributes(colorMaterial)
      End Operator
      Public Shared Function [From](material As Material) As GH_ModelRenderMaterial.Attributes
        If material Is Nothing Then Return Nothing
        ' Only materials that belong to a document can be wrapped.
        If material.Document Is Nothing Then Throw New InvalidCastException("Input material has no Document")
        Dim attributes = [From](material.RenderMaterial)
        If material.RenderMaterialInstanceId = Guid.Empty Then
          ' Marks a material that is not linked to a render material instance as display-only. The
          ' field goes onto the attributes' own copy, not the document's material, and it changes
          ' the Xml used by Equals.
          attributes.RenderMaterial.Fields.Add("gh-display-material", True)
        End If

        Return attributes
      End Function
      Public Shared Function [From](renderMaterial As Rhino.Render.RenderMaterial) As GH_ModelRenderMaterial.Attributes
        If renderMaterial Is Nothing Then Return Nothing
        ' Assigning RenderMaterial goes through the copying setter, so the source material is not
        ' changed.
        Return New GH_ModelRenderMaterial.Attributes() With {.FullName = renderMaterial.Name, .Notes = renderMaterial.Notes, .Tags = renderMaterial.Tags, .RenderMaterial = renderMaterial}
      End Function
#End Region

    End Class
#End Region

#Region "ModelContentEnabler"
    ''' <summary>Designated instance of the <see cref="ModelContentEnabler(Of GH_ModelRenderMaterial)"/> class.</summary>
    Friend NotInheritable Class [ModelContentEnabler] : Inherits [ModelContentEnabler](Of GH_ModelRenderMaterial)

      Public Sub New()
        MyBase.New
      End Sub

      Protected Overrides Function SubPushContent(modelContent As GH_ModelRenderMaterial, context As PushContentContext, ByRef externalId As String) As Boolean
        Dim sanitizedName As String

        '' If we find a GH Material dummy material reference in the content's render pipeline, add nothing to the target, 
        Dim isDisplayMaterial As Boolean = False
        ' The field only has to be present, whatever its value. Display-only materials are never
        ' added to the target, and the caller gets Guid.Empty.
        If modelContent.Attribs.RenderMaterial IsNot Nothing AndAlso modelContent.Attribs.RenderMaterial.Fields.TryGetValue("gh-display-material", isDisplayMaterial) Then
          externalId = Guid.Empty.ToString
          Return False
        End If

        '' Do we want to modify (write) a target property value?
        Dim modifyValue = context.Permisions.HasFlag(PushContentPermissions.Modify)

        sanitizedName = modelContent.FullName


        Dim renderMaterial As RenderMaterial = Nothing
        If context.Permisions.HasFlag(PushContentPermissions.Find) Then
          '' Do we want to find/search for an existing target object?
          If modifyValue AndAlso modelContent.Id.HasValue Then
            '' - yes and we have a proper target Id, so try that...
            If modelContent.Id.Value = Guid.Empty Then Return False
            ' Only an existing material with this Id is modified. An Id of Guid.Empty aborts
            ' instead of searching.
            renderMaterial = context.Target.RenderMaterials.Find(modelContent.Id.Value)
          Else
            '' - yes, but we don't have a Guid, so try searching by name...
            If String.IsNullOrWhiteSpace(sanitizedName) Then Return False
            ' The first render material whose name matches exactly. A blank name aborts because it
            ' cannot identify a target.
            renderMaterial = context.Target.RenderMaterials.FirstOrDefault(Function(x) x.Name = sanitizedName)
          End If
        Else
          '' - No, try to come up with a unique target name.
          Const DEFAULT_NAME = "Material"
          sanitizedName = If(String.IsNullOrWhiteSpace(sanitizedName), DEFAULT_NAME, sanitizedName)
          Dim index As Integer = 0
          Dim uniqueName As String
          ' Always adds a numbered suffix, even when the bare name is free. "Wood" becomes "Wood
          ' (1)", or "Wood (2)" if that name is already in the Materials table. A blank name
          ' becomes "Material (1)".
          Do
            index += 1 : uniqueName = $"{sanitizedName} ({index})"
          Loop Until context.Target.Materials.Find(uniqueName, True) < 0
          sanitizedName = uniqueName
        End If

        If renderMaterial Is Nothing Then
          '' If the object doesn't exist...
          If context.Permisions.HasFlag(PushContentPermissions.Add) Then
            '' ... we want to add it, so add it.
            renderMaterial = modelContent.ToRenderMaterial(renderMaterial)
            ' Keeps the content's own Id when it has one, so later pushes can find it by Id.
            renderMaterial.Id = If(modelContent.Id, Guid.NewGuid)
            renderMaterial.Name = sanitizedName

            If Not context.Target.RenderMaterials.Add(renderMaterial) Then Return False
            ' The tracking key is set only after Add succeeds, so a failed add leaves no marked
            ' content.
            TrackContent(renderMaterial, context.TrackingId)
          End If
        End If

        If renderMaterial IsNot Nothing Then
          If modifyValue Then
            '' ... we want to update values
            renderMaterial.BeginChange(RenderContent.ChangeContexts.Program)
            renderMaterial = modelContent.ToRenderMaterial(renderMaterial)
            ' ToRenderMaterial writes FullName, so the unique or looked-up name is written again
            ' afterwards.
            renderMaterial.Name = sanitizedName
            renderMaterial.EndChange()
          End If
        End If
        If renderMaterial Is Nothing Then Return False
        ' BakeGeometry parses this string back into a Guid.
        externalId = renderMaterial.Id.ToString : Return True
      End Function
    End Class
#End Region

  End Class

End Namespace
