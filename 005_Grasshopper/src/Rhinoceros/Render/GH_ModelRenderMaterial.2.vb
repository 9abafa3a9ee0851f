' Represents a Rhino render material as model render content and converts it to and from names,
' colours, Rhino Materials and GH_Material. A name gives a gray material with that name, and a
' non-empty colour gives a material of that colour; the widening operators, the nested Attributes
' operators and CastFrom all follow these rules. Going to a Rhino Material copies the stored
' RenderMaterial into a fresh or given Material, carrying over the physically based flag. Pushing
' through the context and baking both do nothing, because materials reach the document another
' way.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports System.ComponentModel
Imports System.Runtime.InteropServices

Imports GH_IO.Serialization

Imports Rhino.Render
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Render
  <TypeName("Model Material")>
  <TypeDescription("Rhino model material")>
  Partial Public NotInheritable Class GH_ModelRenderMaterial
    Inherits GH_ModelRenderContent
    Implements IGH_BakeAwareData

#Region "accessors"

    Public Shadows Function ToAttributes() As Attributes
      Return Attribs
    End Function
    Protected Shadows Property Attribs As Attributes
      Get
        Return MyBase.Attribs
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property
    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return New Attributes()
      End Get
    End Property

#Region "casting operators"

    Public Overloads Shared Widening Operator CType(attributes As Attributes) As GH_ModelRenderMaterial
      Return If(attributes Is Nothing, Nothing, New GH_ModelRenderMaterial(attributes))
    End Operator
    Public Overloads Shared Widening Operator CType(name As String) As GH_ModelRenderMaterial
      ' Nothing or "" gives Nothing; any other string gives a gray material with that name, so
      ' "Brick" gives a gray material named "Brick".
      Return If(String.IsNullOrEmpty(name), Nothing, New GH_ModelRenderMaterial(Attributes.From(RenderMaterial.FromRenderColor(RenderColor.FromColor(Drawing.Color.Gray), name))))
    End Operator
    Public Overloads Shared Widening Operator CType(color As Drawing.Color) As GH_ModelRenderMaterial
      ' Color.Empty gives Nothing; any other colour, including transparent ones, gives a material
      ' built from that colour.
      Return If(color.IsEmpty, Nothing, New GH_ModelRenderMaterial(Attributes.From(RenderMaterial.FromRenderColor(RenderColor.FromColor(color)))))
    End Operator
    Public Overloads Shared Widening Operator CType(material As Material) As GH_ModelRenderMaterial
      Return If(material Is Nothing, Nothing, New GH_ModelRenderMaterial(Attributes.From(RenderMaterial.FromMaterial(material))))
    End Operator
    Public Overloads Shared Widening Operator CType(renderMaterial As RenderMaterial) As GH_ModelRenderMaterial
      Return If(renderMaterial Is Nothing, Nothing, New GH_ModelRenderMaterial(Attributes.From(renderMaterial)))
    End Operator

    ''' <summary>
    ''' Builds a new Material, marks it physically based when the stored material is, then copies
    ''' the stored RenderMaterial into it. Content that is not a RenderMaterial gives Nothing.
    ''' </summary>
    Public Shared Narrowing Operator CType(modelMaterial As GH_ModelRenderMaterial) As GH_Material
      If modelMaterial Is Nothing Then Return Nothing
      Dim renderMaterial = TryCast(modelMaterial.Content, RenderMaterial)
      Dim material = Material.Create()
      If renderMaterial?.IsPhysicallyBased = True Then
        material.SetPhysicallyBased()
      End If
      If renderMaterial Is Nothing Then Return Nothing
      renderMaterial.CopyTo(material)
      Return material
    End Operator

#End Region

#End Region

#Region "internal helpers"

    ''' <summary>
    ''' Works on a clone of the content: when a target is passed it copies from that clone, yet the
    ''' clone is what is returned. With no RenderMaterial content the clone is Nothing.
    ''' </summary>
    Friend Function ToRenderMaterial(Optional target As RenderMaterial = Nothing) As RenderMaterial
      Dim renderMaterial = CType(Content, RenderMaterial)?.Clone()
      Dim material = TryCast(target, RenderMaterial)
      material?.CopyFrom(renderMaterial)
      Return renderMaterial
    End Function

#End Region

#Region "casting methods_new"

    ''' <summary>
    ''' The base conversions are tried first; after that GH_Material goes through the narrowing
    ''' operator and the typed Attributes type gets the stored attributes.
    ''' </summary>
    Protected Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If MyBase.CastTo(target) Then Return True

      Select Case (GetType(T))
        Case GetType(GH_Material)
          target = DirectCast(CObj(CType(Me, GH_Material)), T)
          Return True
        Case GetType(GH_ModelRenderMaterial.Attributes)
          target = DirectCast(CObj(Attribs), T)
          Return True
        Case Else
          Return MyBase.CastTo(target)
      End Select
    End Function
    ''' <summary>
    ''' Checks run in order after the base: a non-empty string, then a non-empty Color, then a Rhino
    ''' Material; each sets Content and stops. An empty string or Color.Empty falls through to the
    ''' later checks.
    ''' </summary>
    Protected Overrides Function CastFrom(source As Object) As Boolean
      If MyBase.CastFrom(source) Then Return True

      'Don't use type switches. The case list could grow into infinity. Just use if-statements.
      Dim name = TryCast(source, String)
      If name IsNot Nothing Then
        If Not String.IsNullOrEmpty(name) Then
          Content = RenderMaterial.FromRenderColor(RenderColor.FromColor(Drawing.Color.Gray), name)
          Return True
        End If
      End If
      Dim color As Drawing.Color? = If(TypeOf source Is Drawing.Color, CType(source, Drawing.Color?), Nothing)
      If color?.IsEmpty = False Then
        Content = RenderMaterial.FromRenderColor(RenderColor.FromColor(CType(color, Drawing.Color)))
        Return True
      End If
      Dim material = TryCast(source, Material)
      If material IsNot Nothing Then
        Content = RenderMaterial.FromMaterial(material)
        Return True
      End If

      Return MyBase.CastFrom(source)
    End Function

#End Region

#Region "methods_new"

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "ModelMaterial"
      End Get
    End Property
    Public Overrides ReadOnly Property Name As String
      Get
        Return Content?.LocalName
      End Get
    End Property
    ''' <summary>
    ''' The diffuse colour of the stored RenderMaterial.
    ''' </summary>
    Public ReadOnly Property DisplayColor As Color
      Get
        Return CType(Content, RenderMaterial)?.DiffuseColor
      End Get
    End Property
    ''' <summary>
    ''' Always False with an empty id; materials do not bake as objects themselves.
    ''' </summary>
    Private Function BakeGeometry(doc As Rhino.RhinoDoc, att As ObjectAttributes, <Out> ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      obj_guid = Guid.Empty
      Return False 'Nothing to bake.
    End Function

#End Region

#Region "internal helpers"

    ''' <summary>
    ''' Content must hold a RenderMaterial, since it is used without a null check. The target is
    ''' always marked physically based; the source is copied into a default render material, which
    ''' is marked physically based only when the source is, and that copy is then written to the
    ''' target. The result is always True.
    ''' </summary>
    Friend Function PushReference(context As PushContentContext, material As Material) As Boolean

      Dim sourceMaterial = CType(Content, RenderMaterial)
      Dim renderMaterial = RenderMaterial.NewDefault(Nothing)

      material.SetPhysicallyBased()

      If sourceMaterial.IsPhysicallyBased Then
        renderMaterial.SetPhysicallyBased()
      End If

      sourceMaterial.CopyTo(renderMaterial)
      renderMaterial.CopyTo(material)

      Return True
    End Function
    ''' <summary>
    ''' Created on first access and then reused from m_contentEnabler.
    ''' </summary>
    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        If m_contentEnabler Is Nothing Then
          m_contentEnabler = New ModelContentEnabler()
        End If
        Return m_contentEnabler
      End Get
    End Property

#End Region

#Region "nested types"

    Public Class Attributes
      Inherits GH_ModelRenderContent.Attributes

#Region "generic accessors"

      Public Overrides Function Equals(other As Object) As Boolean
        Return TypeOf other Is Attributes AndAlso Equals(CType(other, Attributes))
      End Function
      ''' <summary>
      ''' Adds nothing to the base comparison; the overload only keeps the typed signature.
      ''' </summary>
      Public Overloads Function Equals(other As Attributes) As Boolean
        Return MyBase.Equals(other)
      End Function

      ''' <summary>
      ''' A typed view of the base RenderContent; reading it when RenderContent holds something
      ''' other than a RenderMaterial will not yield a usable material.
      ''' </summary>
      Public Shadows Property RenderMaterial As RenderMaterial
        Get
          Return MyBase.RenderContent
        End Get
        Set
          MyBase.RenderContent = Value
        End Set
      End Property

      Public Overrides Function ToGoo() As IGH_Goo
        Return New GH_ModelRenderMaterial(Me)
      End Function

#End Region

#Region "narrowing and widening operators"

      ''' <summary>
      ''' Same rules as the goo operators: Nothing or "" gives Nothing, anything else a gray
      ''' material named after the string.
      ''' </summary>
      Public Overloads Shared Widening Operator CType(name As String) As Attributes
        Return If(String.IsNullOrEmpty(name), Nothing, New Attributes(RenderMaterial.FromRenderColor(RenderColor.FromColor(Drawing.Color.Gray), name)))
      End Operator
      Public Overloads Shared Widening Operator CType(color As Drawing.Color) As Attributes
        Return If(color.IsEmpty, Nothing, New Attributes(RenderMaterial.FromRenderColor(RenderColor.FromColor(color))))
      End Operator

#End Region

#Region "methods"

      Public Sub New()
      End Sub
      Friend Sub New(renderMaterial As RenderMaterial)
        MyBase.New(renderMaterial)
      End Sub

      ''' <summary>
      ''' Converts through RenderMaterial.FromMaterial; a Nothing material gives Nothing.
      ''' </summary>
      Public Shared Function From(material As Material) As Attributes
        If material Is Nothing Then Return Nothing
        Return Attributes.From(RenderMaterial.FromMaterial(material))
      End Function
      Public Shared Function From(renderMaterial As RenderMaterial) As Attributes
        If renderMaterial Is Nothing Then Return Nothing
        Return New Attributes(renderMaterial)
      End Function

#End Region

    End Class

    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelRenderContent.ModelContentEnabler(Of GH_ModelRenderMaterial)

#Region "methods"

      Protected Overrides Function SubPushContent(modelContent As GH_ModelRenderMaterial, context As PushContentContext, <Out> ByRef externalId As String) As Boolean
        externalId = Guid.Empty.ToString() 'External Id included in function for dynamic usage; it should not be used in push for static functions.
        Return True 'Implementation not required. Objects push via bake, not with the push content context.
      End Function

#End Region

    End Class

#End Region

#Region "fields"

    Dim m_contentEnabler As ModelContentEnabler

#End Region

  End Class
End Namespace
