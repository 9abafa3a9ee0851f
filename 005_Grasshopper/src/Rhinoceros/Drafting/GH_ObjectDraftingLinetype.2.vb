' Wraps a Rhino object's linetype as Grasshopper goo. It pairs a linetype source with an optional
' GH_ModelLinetype that belongs with the object source. A linetype arriving through the widening
' conversion or through CastFrom always becomes an object-sourced value. A bare source conversion
' carries no linetype. Write leaves out the by-layer source and passes the linetype to the shared
' GH_ModelData helper, and Read reverses this with by-layer as the fallback.
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Drafting
  ''' <summary>
  ''' Represents a Rhino object's linetype.
  ''' </summary>
  <TypeName("Linetype")>
  <TypeDescription("Rhino object linetype")>
  Public NotInheritable Class GH_ObjectDraftingLinetype
    Inherits GH_ModelData

    ''' <summary>
    ''' Returns the result of Clone on the held attributes, cast to the nested type, instead of the
    ''' held instance.
    ''' </summary>
    Public Overloads Function ToAttributes() As Attributes
      Return DirectCast(Attribs.Clone, Attributes)
    End Function

    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(ByVal value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    Private Shared ReadOnly _DefaultAttribs As New Attributes

    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property


    <ComponentModel.Browsable(False)>
    Public ReadOnly Property Source As ObjectLinetypeSource
      Get
        Return Attribs.Source
      End Get
    End Property

    <ComponentModel.Browsable(False)>
    Public ReadOnly Property Value As GH_ModelLinetype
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

    Public Overloads Shared Widening Operator CType(ByVal attributes As Attributes) As GH_ObjectDraftingLinetype
      If attributes Is Nothing Then Return Nothing
      Return New GH_ObjectDraftingLinetype(attributes)
    End Operator

    Public Overloads Shared Widening Operator CType(ByVal source As ObjectLinetypeSource) As GH_ObjectDraftingLinetype
      ' Clears Value explicitly, so no linetype comes along with a by-layer or by-parent source.
      Return New Attributes With {.Source = source, .Value = Nothing}
    End Operator

    Public Overloads Shared Widening Operator CType(ByVal value As GH_ModelLinetype) As GH_ObjectDraftingLinetype
      Return New Attributes With {.Source = ObjectLinetypeSource.LinetypeFromObject, .Value = value}
    End Operator

    ''' <summary>
    ''' Only an actual GH_ModelLinetype instance is taken here. Anything else, including Nothing,
    ''' goes to the base cast.
    ''' </summary>
    Protected Overrides Function CastFrom(ByVal source As Object) As Boolean
      Dim linetype As GH_ModelLinetype = TryCast(source, GH_ModelLinetype)
      If linetype IsNot Nothing Then
        Attribs = New Attributes With {.Source = ObjectLinetypeSource.LinetypeFromObject, .Value = linetype}
        Return True
      Else
        Return MyBase.CastFrom(source)
      End If
    End Function

    Public Class Attributes
      Inherits GH_ModelData.Attributes
      Implements IEquatable(Of Attributes)

      Private _Source As ObjectLinetypeSource

      Public Sub New()
      End Sub

      Public Overrides Function ToString() As String
        Select Case Source
          Case ObjectLinetypeSource.LinetypeFromLayer : Return "By Layer"
          Case ObjectLinetypeSource.LinetypeFromParent : Return "By Parent"
          ' When no linetype is set, the object case gives Nothing through the null-conditional.
          Case ObjectLinetypeSource.LinetypeFromObject : Return Value?.Name
          Case Else : Return Nothing
        End Select
      End Function

      ''' <summary>
      ''' The linetype's hash is used when one is set, otherwise the source's hash. Equal attributes
      ''' share both fields, so they hash alike.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        If Value IsNot Nothing Then Return DirectCast(Value, GH_ModelContent).GetHashCode()
        Return Source.GetHashCode()
      End Function

      Public Overrides Function Equals(ByVal other As Object) As Boolean
        Return Equals(TryCast(other, Attributes))
      End Function

      Public Overloads Function Equals(ByVal other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        If ReferenceEquals(Me, other) Then Return True
        If other Is Nothing Then Return False
        Return Equals(Source, other.Source) AndAlso
               Equals(Value, other.Value)
      End Function

      Public Property Source As ObjectLinetypeSource
        Get
          Return _Source
        End Get
        Set(value As ObjectLinetypeSource)
          _Source = value
        End Set
      End Property
      ''' <summary>
      ''' This is auto-implemented, so its hidden backing field _Value is what Read fills by
      ''' reference.
      ''' </summary>
      Public Property Value As GH_ModelLinetype

      Public Overloads Overrides Function ToGoo() As IGH_Goo
        Return New GH_ObjectDraftingLinetype(Me)
      End Function

      Protected Friend Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
        If Not (MyBase.Write(writer)) Then Return False
        ' The source is stored only when it differs from by-layer. Read treats a missing key as
        ' by-layer.
        If Source <> ObjectLinetypeSource.LinetypeFromLayer Then writer.SetInt32("Source", CInt(Source))
        GH_ModelData.Write(writer, "Value", Value)
        Return True
      End Function
      Protected Friend Overrides Function Read(ByVal reader As GH_IReader) As Boolean
        If Not (MyBase.Read(reader)) Then Return False
        Dim index As Integer

        ' Any stored integer is cast to the enum as it is. A missing key falls back to by-layer.
        If reader.TryGetInt32("Source", index) Then Source = CType(index, ObjectLinetypeSource) Else Source = ObjectLinetypeSource.LinetypeFromLayer
        GH_ModelData.Read(reader, "Value", _Value)
        Return True
      End Function
    End Class

  End Class
End Namespace
