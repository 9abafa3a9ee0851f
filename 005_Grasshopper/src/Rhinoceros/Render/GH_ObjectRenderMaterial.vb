Namespace Grasshopper.Rhinoceros.Render

''' <summary>
''' Defines an object material that can be used for rendering, based on a specific rendering engine.
''' </summary>
<Grasshopper.Kernel.Types.TypeName("Object Material")>
<Grasshopper.Kernel.Types.TypeDescription("Rhino object material")>
Public NotInheritable Class GH_ObjectRenderMaterial
  Inherits GH_ModelData

#Region " Attributes "

  ''' <summary>
  ''' One shared default instance backs both the parameterless constructor and DefaultAttributes.
  ''' </summary>
  Private Shared ReadOnly _DefaultAttribs As New Attributes()
  ''' <summary>
  ''' Hands out Attribs.Clone() rather than the stored attributes object itself.
  ''' </summary>
  Public Function ToAttributes() As Attributes
    Return CType(Attribs.Clone(), Attributes)
  End Function
  ''' <summary>
  ''' Shadows the base property to expose it as this class's Attributes. The DirectCast holds only
  ''' while the base stores this type.
  ''' </summary>
  Protected Shadows Property Attribs As Attributes
    Get
      Return DirectCast(MyBase.Attribs, Attributes)
    End Get
    Set(ByVal value As Attributes)
      MyBase.Attribs = value
    End Set
  End Property
  Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
    Get
      Return _DefaultAttribs
    End Get
  End Property
  <System.ComponentModel.Browsable(False)>
  Public ReadOnly Property Source As Rhino.DocObjects.ObjectMaterialSource
    Get
      Return Attribs.Source
    End Get
  End Property
  <System.ComponentModel.Browsable(False)>
  Public ReadOnly Property Value As GH_ModelRenderMaterial
    Get
      Return Attribs.Value
    End Get
  End Property

  Public Sub New()
    MyBase.New(_DefaultAttribs)
  End Sub
  Public Sub New(ByVal attributes As Attributes)
    MyBase.New(attributes)
  End Sub

  Public Shared Widening Operator CType(ByVal attributes As Attributes) As GH_ObjectRenderMaterial
    If attributes Is Nothing Then
      Return Nothing
    Else
      Return New GH_ObjectRenderMaterial(attributes)
    End If
  End Operator
  ''' <summary>
  ''' Builds an Attributes object and relies on the Attributes-to-goo operator above for the
  ''' widening. Value is left Nothing, so a MaterialFromObject source created this way displays as
  ''' "Default".
  ''' </summary>
  Public Shared Widening Operator CType(ByVal source As Rhino.DocObjects.ObjectMaterialSource) As GH_ObjectRenderMaterial
    Return New Attributes() With {.Source = source, .Value = Nothing}
  End Operator
  ''' <summary>
  ''' A material given directly always implies the object-owned source.
  ''' </summary>
  Public Shared Widening Operator CType(ByVal value As GH_ModelRenderMaterial) As GH_ObjectRenderMaterial
    Return New Attributes() With {.Source = Rhino.DocObjects.ObjectMaterialSource.MaterialFromObject, .Value = value}
  End Operator

#End Region

#Region " Cast methods "

  ''' <summary>
  ''' Sources are checked in order. A render material is used as is, a GH_Material is converted from
  ''' its best-guess material, and anything else goes to the base cast. Both matches set the source
  ''' to MaterialFromObject.
  ''' </summary>
  Protected Overrides Function CastFrom(ByVal source As Object) As Boolean

    Dim rm As GH_ModelRenderMaterial = TryCast(source, GH_ModelRenderMaterial)
    If rm IsNot Nothing Then
      Attribs = New Attributes() With {.Source = Rhino.DocObjects.ObjectMaterialSource.MaterialFromObject, .Value = rm}
      Return True
    End If

    Dim mat As Grasshopper.Kernel.Types.GH_Material = TryCast(source, Grasshopper.Kernel.Types.GH_Material)
    If mat IsNot Nothing Then
      Attribs = New Attributes() With {.Source = Rhino.DocObjects.ObjectMaterialSource.MaterialFromObject, .Value = CType(mat.MaterialBestGuess(), GH_ModelRenderMaterial)}
      Return True
    End If

    Return MyBase.CastFrom(source)

  End Function

#End Region

#Region " Attributes class "

  Public Class Attributes
    Inherits GH_ModelData.Attributes
    Implements IEquatable(Of Attributes)

    ''' <summary>
    ''' Provides a text representation of these attributes.
    ''' </summary>
    Public Overrides Function ToString() As String
      ' Only MaterialFromObject looks at Value. A missing material or missing name shows
      ' "Default", and an unlisted source gives Nothing.
      Select Case Source
        Case Rhino.DocObjects.ObjectMaterialSource.MaterialFromLayer : Return "By Layer"
        Case Rhino.DocObjects.ObjectMaterialSource.MaterialFromParent : Return "By Parent"
        Case Rhino.DocObjects.ObjectMaterialSource.MaterialFromObject : Return If(Value?.Name, "Default")
        Case Else : Return Nothing
      End Select
    End Function
    Public Property Source As Rhino.DocObjects.ObjectMaterialSource
    Public Shadows Property Value As GH_ModelRenderMaterial

    ''' <summary>
    ''' Uses Value's hash when there is one, and Source's hash otherwise. Attributes that compare
    ''' equal have equal Values, so they take the same branch and hash alike, provided Value's own
    ''' Equals and GetHashCode agree.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
      If Value IsNot Nothing Then Return Value.GetHashCode()
      Return Source.GetHashCode()
    End Function
    Public Overrides Function Equals(ByVal other As Object) As Boolean
      Return Me.Equals(TryCast(other, Attributes))
    End Function
    Public Overloads Function Equals(ByVal other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
      If Object.ReferenceEquals(Me, other) Then Return True
      If other Is Nothing Then Return False
      If Not Object.Equals(Source, other.Source) Then Return False
      If Not Object.Equals(Value, other.Value) Then Return False
      Return True
    End Function

    Public Overrides Function ToGoo() As Grasshopper.Kernel.Types.IGH_Goo
      Return New GH_ObjectRenderMaterial(Me)
    End Function
    Protected Friend Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      If Not MyBase.Write(writer) Then Return False
      ' Source is written only when it differs from the enum's zero value. Read sets it back to
      ' Nothing (zero) when the key is absent, so a zero source round-trips without any stored
      ' "Source" entry.
      If Source <> Nothing Then writer.SetInt32("Source", Source)
      GH_ModelData.Write(writer, "Value", Value)
      Return True
    End Function
    Protected Friend Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      If Not MyBase.Read(reader) Then Return False
      Dim temp As Integer
      If reader.TryGetInt32("Source", temp) Then Source = CType(temp, Rhino.DocObjects.ObjectMaterialSource) Else Source = Nothing
      ' Value is a property passed ByRef, so whatever GH_ModelData.Read returns through it is
      ' assigned back to the property.
      GH_ModelData.Read(reader, "Value", Value)
      Return True
    End Function

  End Class

#End Region

End Class

End Namespace
