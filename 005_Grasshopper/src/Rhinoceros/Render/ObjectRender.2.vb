' Holds an object's render attributes (material, shadow flags, texture mappings and meshing
' parameters) as a Grasshopper model value backed by one Attributes structure. The outer class
' exposes the structure's fields read-only and converts to and from the structure. It serializes
' by handing the reader or writer to the structure's GH_ISerializable implementation. Equality and
' hashing forward to the structure.
#Region "Imports"
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Imports GH_IO.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino.DocObjects
#End Region

Namespace Grasshopper.Rhinoceros.Render
  <TypeName("Render Attributes")>
  <TypeDescription("Rhino object render attributes")>
  Partial Public NotInheritable Class ObjectRender
    Inherits ModelValue

    ''' <summary>
    ''' Xor with 0 leaves the structure's hash unchanged.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
      Return ((Me.m_attributes.GetHashCode()) _
      Xor (0))
    End Function
    Public Overrides Function Equals(ByVal other As Object) As Boolean
      Dim o_ As ObjectRender = TryCast(other, ObjectRender)
      If (o_ Is Nothing) Then Return False
      ' Any object that is not an ObjectRender gives False. Otherwise the structures are compared
      ' through their typed Equals overload.
      Return (m_attributes.Equals(o_.m_attributes))
    End Function

    Public Sub New()
      ' Defaults implied by struct initialization
    End Sub
    Public Sub New(ByVal attributes As Attributes)
      m_attributes = attributes
    End Sub
    ''' <summary>
    ''' Scripts receive the result of AsFrozen rather than this instance.
    ''' </summary>
    Protected Friend Overrides Function ScriptVariable() As Object
      Return AsFrozen()
    End Function

    Private m_attributes As Attributes
#Region " BrowsableDisplayName "
    ''' <summary>
    ''' Browsable(False) hides the member from property grids; MeshingParameters below uses the same
    ''' attribute.
    ''' </summary>
    <Browsable(False)>
    Public Overrides ReadOnly Property DisplayName() As String
      Get
        Return MyBase.DisplayName
      End Get
    End Property
#End Region

#Region " Create, Cast, ToString "
    Public ReadOnly Property Material As Nullable(Of ObjectRenderMaterial.Value)
      Get
        Return m_attributes.Material
      End Get
    End Property
    Public ReadOnly Property CastsShadows As Nullable(Of Boolean)
      Get
        Return m_attributes.CastsShadows
      End Get
    End Property
    Public ReadOnly Property ReceivesShadows As Nullable(Of Boolean)
      Get
        Return m_attributes.ReceivesShadows
      End Get
    End Property
    Public ReadOnly Property TextureMappings As IReadOnlyList(Of ModelTextureMapping)
      Get
        Return m_attributes.TextureMappings
      End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property MeshingParameters As ModelMeshingParameters
      Get
        Return m_attributes.MeshingParameters
      End Get
    End Property

    ''' <summary>
    ''' RenderByLayer and RenderByParent each have their own shared slot, read through
    ''' GH_Upgrade.RenderMisc.ReturnExisting.
    ''' </summary>
    Private Shared g_byLayer As ObjectRender
    Friend Shared ReadOnly Property RenderByLayer As ObjectRender
      Get
        Return GH_Upgrade.RenderMisc.ReturnExisting(g_byLayer, True)
      End Get
    End Property
    Private Shared g_byParent As ObjectRender
    Friend Shared ReadOnly Property RenderByParent As ObjectRender
      Get
        Return GH_Upgrade.RenderMisc.ReturnExisting(g_byParent, True)
      End Get
    End Property

    Public Overloads Shared Widening Operator CType(ByVal attributes As Attributes) As ObjectRender
      Return New ObjectRender(attributes)
    End Operator
    ''' <summary>
    ''' Only a target type of exactly Attributes succeeds. The structure is boxed as Object so that
    ''' it can be cast to the generic T.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(<Out> ByRef target As T) As Boolean
      Dim value As Attributes = m_attributes
      Select Case True
        ' Parent Attributes
        Case GetType(T) Is GetType(Attributes)
          target = CType(CType(value, Object), T)
          Return True
      End Select
      Return False
    End Function
#End Region

    Protected Friend Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' The structure implements Write as a Private member, so it can be reached only through the
      ' GH_ISerializable interface.
      Return CType(m_attributes, GH_IO.GH_ISerializable).Write(writer)
    End Function
    Protected Friend Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      ' Reading into a boxed structure lets the interface call fill in that one box. m_attributes
      ' is replaced only after a successful read, so a failed read keeps the previous value.
      Dim data As GH_IO.GH_ISerializable = New Attributes()
      If (Not data.Read(reader)) Then Return False
      m_attributes = CType(data, Attributes)
      Return True
    End Function

#Region "Attributes"
    Partial Public Structure Attributes
      Implements GH_IO.GH_ISerializable

      ''' <summary>
      ''' Only m_MeshingParameters takes part in the hash. Equals also compares the material and
      ''' shadow settings.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Return ((Me.m_MeshingParameters.GetHashCode()) _
                Xor (0))
      End Function
      ''' <summary>
      ''' All four parts must match for two structures to be equal.
      ''' </summary>
      Public Overloads Function Equals(ByVal other As Attributes) As Boolean
        Return (m_MeshingParameters.Equals(other.m_MeshingParameters)) _
          AndAlso Material.Equals(other.Material) _
          AndAlso CastsShadows.Equals(other.CastsShadows) _
          AndAlso ReceivesShadows.Equals(other.ReceivesShadows)
      End Function

#Region " IGH_ISerializable "
      Private Function IGH_ISerializable_Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      End Function
      Private Function IGH_ISerializable_Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      End Function
#End Region
    End Structure
#End Region
  End Class
End Namespace
