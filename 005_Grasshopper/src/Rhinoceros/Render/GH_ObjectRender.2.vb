' Wraps Rhino object render settings as Grasshopper data. The settings are a render material,
' meshing parameters and nullable cast and receive shadow flags, held in a nested Attributes and
' exposed read-only by the outer class. CastFrom tries three routes in turn. First, a
' GH_ModelRenderMaterial is used directly, and both shadow flags are derived from its display
' colour. Next, anything that a new GH_ModelRenderMaterial can cast from is accepted, with the
' shadow flags left unset; last, the source is passed to GH_ModelData. Attributes provides the
' details text, equality and keyed serialization of all four fields.
Imports System.Collections.Generic
Imports System.Linq

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Attributes

Imports Rhino.DocObjects
Imports Rhino.Display

Imports GH_IO
Imports GH_IO.Types
Imports GH_IO.Serialization


Namespace Grasshopper.Rhinoceros.Render

  <TypeName("Object Render Attributes")>
  <TypeDescription("Rhino object render attributes")>
  Public NotInheritable Class GH_ObjectRender : Inherits GH_ModelData

#Region " BASE CLASSS "

    ''' <summary>
    ''' Shared by every parameterless instance and returned by DefaultAttributes, so in-place
    ''' changes would reach all of them.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes

    ''' <summary> Gets a clone of the internal attributes. </summary>
    Public Function ToAttributes() As Attributes

      ' Returns a clone instead of the stored object, which may be the shared default.
      Return DirectCast(Attribs.Clone, Attributes)

    End Function

    ''' <summary> The internal attributes. </summary>
    Protected Shadows Property Attribs As Attributes
      Get

        ' DirectCast throws if the base storage holds an attributes object of another type.
        Return DirectCast(MyBase.Attribs, Attributes)

      End Get
      Set(value As Attributes)

        MyBase.Attribs = value

      End Set
    End Property

    ''' <summary> The default attributes. </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get

        Return _DefaultAttribs

      End Get
    End Property

    ''' <inheritdoc cref="Attributes.Material"/>
    Public ReadOnly Property Material As GH_ObjectRenderMaterial
      Get

        Return Attribs.Material

      End Get
    End Property

    ''' <inheritdoc cref="Attributes.MeshingParameters"/>
    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property MeshingParameters As GH_MeshingParameters
      Get

        Return Attribs.MeshingParameters

      End Get
    End Property

    ''' <inheritdoc cref="Attributes.CastsShadows"/>
    Public ReadOnly Property CastsShadows As Boolean?
      Get

        Return Attribs.CastsShadows

      End Get
    End Property

    ''' <inheritdoc cref="Attributes.ReceivesShadows"/>
    Public ReadOnly Property ReceivesShadows As Boolean?
      Get

        Return Attribs.ReceivesShadows

      End Get
    End Property

#End Region

#Region " CONSTRUCTORS "

    ''' <summary> Creates a new instance of this data class. </summary>
    Public Sub New()

      MyBase.New(_DefaultAttribs)

    End Sub

    ''' <summary> Creates a new instance of this data class. </summary>
    Public Sub New(attributes As Attributes)

      MyBase.New(CType(attributes, GH_ModelData.Attributes))

    End Sub

#End Region

#Region " CODERS "

    ''' <summary> Converts
    ''' <see cref="Attributes"/> to <see cref="GH_ObjectRender"/>.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Attributes) As GH_ObjectRender

      If attributes Is Nothing Then Return Nothing
      Return New GH_ObjectRender(attributes)

    End Operator

    ''' <summary> Cast from any source to this instance. </summary>
    ''' <param name="source"></param>
    Protected Overrides Function CastFrom(source As Object) As Boolean

      Dim renderMaterial As GH_ModelRenderMaterial = TryCast(source, GH_ModelRenderMaterial)

      If renderMaterial IsNot Nothing Then

        ' Shadows are on unless the colour is mostly transparent: an empty colour or alpha above
        ' 127 gives True. For example, alpha 255 or 128 gives True, and alpha 127 or 0 gives
        ' False; both flags always receive the same value here.
        Dim colour As Drawing.Color = renderMaterial.DisplayColor
        Attribs = New Attributes With
        {
          .Material = CType(renderMaterial, GH_ObjectRenderMaterial),
          .CastsShadows = colour.IsEmpty OrElse colour.A > 127,
          .ReceivesShadows = colour.IsEmpty OrElse colour.A > 127
        }
        Return True

      End If

      ' A fresh GH_ModelRenderMaterial attempts the conversion; on success only Material is set,
      ' so MeshingParameters and both shadow flags stay Nothing.
      renderMaterial = New GH_ModelRenderMaterial
      If DirectCast(renderMaterial, IGH_Goo).CastFrom(source) Then

        Attribs = New Attributes With {
          .Material = CType(renderMaterial, GH_ObjectRenderMaterial)
        }
        Return True

      End If

      ' Reached only when neither material route succeeds.
      Return MyBase.CastFrom(source)

    End Function

#End Region

    ''' <summary> Data attributes for this class. </summary>
    Public Class Attributes
      Inherits GH_ModelData.Attributes
      Implements IEquatable(Of Attributes)

#Region " UI STR. "

      ''' <inheritdoc cref="Attributes.ToDetails()"/>
      Public Overrides Function ToDetails() As String

        ' Each set field becomes one line indented by two spaces; with nothing set, the result is
        ' an empty string.
        Dim data As New List(Of String)

        If Material IsNot Nothing Then data.Add($"Material = {Material.DisplayName}")
        If MeshingParameters IsNot Nothing Then data.Add($"Meshing Parameters = {MeshingParameters}")
        If CastsShadows.HasValue Then data.Add($"Casts Shadows = {CastsShadows}")
        If ReceivesShadows.HasValue Then data.Add($"Receives Shadows = {ReceivesShadows}")

        Return String.Join(System.Environment.NewLine,
                           From line In data
                           Where Not String.IsNullOrWhiteSpace(line)
                           Select $"  {line}")

      End Function

#End Region

#Region " HASH/EQU. "

      ''' <inheritdoc cref="Attributes.GetHashCode()"/>
      Public Overrides Function GetHashCode() As Integer

        ' A missing material or meshing parameters, or an unset flag, adds 0 to the Xor, so equal
        ' Attributes hash alike.
        Return (If(Material?.GetHashCode(), 0) Xor
                If(MeshingParameters?.GetHashCode(), 0) Xor
                If(CastsShadows.HasValue, CastsShadows.GetHashCode, 0) Xor
                If(ReceivesShadows.HasValue, ReceivesShadows.GetHashCode, 0))

      End Function

      ''' <inheritdoc cref="Attributes.Equals(Object)"/>
      Public Overrides Overloads Function Equals(other As Object) As Boolean

        Return Equals(TryCast(other, Attributes))

      End Function

      ''' <inheritdoc cref="System.IEquatable(Of T).Equals(T)"/>
      Public Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals

        If ReferenceEquals(Me, other) Then Return True
        If other Is Nothing Then Return False
        ' All four fields must match; Object.Equals treats two Nothing values as equal.
        Return Equals(Me.Material, other.Material) AndAlso
               Equals(Me.MeshingParameters, other.MeshingParameters) AndAlso
               Equals(Me.CastsShadows, other.CastsShadows) AndAlso
               Equals(Me.ReceivesShadows, other.ReceivesShadows)

      End Function

#End Region

      ''' <inheritdoc cref="Attributes.Material"/>
      Public Property Material As GH_ObjectRenderMaterial

      ''' <inheritdoc cref="Attributes.MeshingParameters"/>
      Public Property MeshingParameters As GH_MeshingParameters

      ''' <inheritdoc cref="Attributes.CastsShadows"/>
      Public Property CastsShadows As Boolean?

      ''' <inheritdoc cref="Attributes.ReceivesShadows"/>
      Public Property ReceivesShadows As Boolean?

#Region " SERIALIZATION "

      ''' <inheritdoc cref="Attributes.ToGoo"/>
      Public Overrides Function ToGoo() As IGH_Goo

        Return New GH_ObjectRender(Me)

      End Function

      ''' <inheritdoc cref="Attributes.Write(GH_IWriter)"/>
      Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean

        If Not MyBase.Write(writer) Then Return False

        ' Each field is written by the GH_ModelData helper under its own key, whether or not it is
        ' set.
        GH_ModelData.Write(writer, "Material", Material)
        GH_ModelData.Write(writer, "MeshingParameters", MeshingParameters)
        GH_ModelData.Write(writer, "CastsShadows", CastsShadows)
        GH_ModelData.Write(writer, "ReceivesShadows", ReceivesShadows)
        Return True

      End Function

      ''' <inheritdoc cref="Attributes.Read(GH_IReader)"/>
      Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean

        If Not MyBase.Read(reader) Then Return False

        ' Fields are looked up by the same keys Write used.
        GH_ModelData.Read(reader, "MeshingParameters", MeshingParameters)
        GH_ModelData.Read(reader, "Material", Material)
        GH_ModelData.Read(reader, "CastsShadows", CastsShadows)
        GH_ModelData.Read(reader, "ReceivesShadows", ReceivesShadows)
        Return True

      End Function

#End Region

    End Class

  End Class

End Namespace
