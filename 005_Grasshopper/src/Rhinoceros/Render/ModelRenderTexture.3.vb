' Exposes a render texture as model content whose nested Attributes add nothing beyond the render
' content base. The nested enabler's push does no work and reports success with an empty external
' id. Reference collection adds the attributes' runtime id when one is set.
#Region "Imports"
Imports System.Runtime.InteropServices
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.DocObjects
#End Region

Namespace Grasshopper.Rhinoceros.Render
  <TypeName("Model Texture")>
  <TypeDescription("Rhino model texture")>
  Public NotInheritable Class ModelRenderTexture
    Inherits ModelRenderContent
    Implements IGH_BakeAwareData

    ''' <summary>
    ''' The display type name is the fixed string "Texture", separate from the "Model Texture" given
    ''' in the TypeName attribute.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Texture"
      End Get
    End Property

#Region " IGH_BakeAwareData "
    Private Function BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As ObjectAttributes, <Out()> ByRef objId As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
    End Function
#End Region

    Friend Overrides Sub GetReferences(ByVal references As ISet(Of ModelContentId))
      ' Content without a runtime id adds no reference.
      If Attribs.RuntimeId.HasValue Then references.Add(Attribs.RuntimeId.Value)
    End Sub

#Region " ModelContentEnabler "
    ''' <summary>
    ''' One shared enabler instance serves all texture content.
    ''' </summary>
    Private Shared ReadOnly g_contentEnabler As New ModelContentEnabler()
    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return g_contentEnabler
      End Get
    End Property
    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelRenderContent.ModelContentEnabler(Of ModelRenderTexture, Rhino.Render.RenderTexture)

      Public Overrides ReadOnly Property ContentType() As ContentType
        Get
          Return ContentType.RenderTexture
        End Get
      End Property
      ''' <summary>
      ''' Writes nothing to the document; it sets an empty external id and reports success.
      ''' </summary>
      Protected Overrides Function SubPushContent(ByVal modelContent As ModelRenderTexture, ByVal context As PushContentContext, <Out> ByRef externalId As String) As Boolean
        externalId = String.Empty
        Return True
      End Function
    End Class
#End Region

#Region "Attributes"
    Public NotInheritable Class Attributes
      Inherits ModelRenderContent.Attributes

#Region " Create, Cast, ToString "
      Public Sub New()
      End Sub
#End Region

      ''' <summary>
      ''' Wraps these attributes as the content attributes of a new ModelData.
      ''' </summary>
      Public Overrides Function ToModelData() As ModelData
        Return New ModelData() With {
          .ContentAttributes = Me
        }
      End Function
    End Class
#End Region
  End Class
End Namespace
