' Wraps Rhino object visibility settings as Grasshopper data. The settings are nullable Hidden and
' Locked flags plus an optional viewport, held in a nested Attributes and exposed read-only by the
' outer class. CastFrom accepts a GH_Boolean as visibility and a GH_PageLayout as the viewport,
' and CastTo turns the value back into either of those; other types go to GH_ModelData. Attributes
' lists only the fields that are set in its details text, and it compares, hashes and serializes
' all three fields.
Imports System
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


Namespace Grasshopper.Rhinoceros.Display

  <TypeName("Object Visibility Attributes")>
  <TypeDescription("Rhino object visibility attributes")>
  Public NotInheritable Class GH_ObjectVisibility : Inherits GH_ModelData

#Region " BASECLASS "

    ''' <summary>
    ''' Shared by every parameterless instance and returned by DefaultAttributes, so in-place
    ''' changes would affect all of them.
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

    ''' <inheritdoc cref="Attributes.Hidden"/>
    Public ReadOnly Property Hidden As Boolean?
      Get

        Return Attribs.Hidden

      End Get
    End Property

    ''' <inheritdoc cref="Attributes.Locked"/>
    Public ReadOnly Property Locked As Boolean?
      Get

        Return Attribs.Locked

      End Get
    End Property

    ''' <inheritdoc cref="Attributes.Viewport"/>
    Public ReadOnly Property Viewport As IGH_ModelViewport
      Get

        Return Attribs.Viewport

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
    ''' <see cref="Attributes"/> to <see cref="GH_ObjectVisibility"/>.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Attributes) As GH_ObjectVisibility

      If attributes Is Nothing Then Return Nothing
      Return New GH_ObjectVisibility(attributes)

    End Operator

    ''' <summary> Cast from any source to this instance. </summary>
    ''' <param name="source"></param>
    Protected Overrides Function CastFrom(source As Object) As Boolean

      ' A GH_Boolean means visible: True gives Hidden = False and False gives Hidden = True, while
      ' Locked and Viewport stay Nothing.
      If GetType(GH_Boolean).IsAssignableFrom(source.[GetType]()) Then

        Dim value As Boolean = DirectCast(source, GH_Boolean).Value

        Attribs = New Attributes With {.Hidden = Not value}
        Return True

      ElseIf GetType(GH_PageLayout).IsAssignableFrom(source.[GetType]()) Then

        Dim value As GH_PageLayout = DirectCast(source, GH_PageLayout)

        ' Only the viewport is set; Hidden and Locked stay Nothing.
        Attribs = New Attributes With {.Viewport = value}
        Return True

      Else
        Return MyBase.CastFrom(source)

      End If

    End Function

    ''' <summary> Cast from this instance to any target type. </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="target"></param>
    Protected Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      ' An unset Hidden reads as False, so an unspecified value casts to GH_Boolean True.
      If GetType(T).IsAssignableFrom(GetType(GH_Boolean)) Then

        target = CType(DirectCast(New GH_Boolean(Not Hidden.GetValueOrDefault()), Object), T)
        Return True

      ElseIf GetType(T).IsAssignableFrom(GetType(GH_PageLayout)) Then

        ' If Viewport is Nothing or is not a GH_PageLayout, target becomes Nothing and the cast
        ' still reports success.
        target = CType(DirectCast(TryCast(Viewport, GH_PageLayout), Object), T)
        Return True

      Else
        Return MyBase.CastTo(target)

      End If

    End Function

#End Region

    ''' <summary> Data attributes for this class. </summary>
    Public Class Attributes
      Inherits GH_ModelData.Attributes
      Implements IEquatable(Of Attributes)

#Region " UI STR. "

      ''' <inheritdoc cref="Attributes.ToDetails()"/>
      Public Overrides Function ToDetails() As String

        ' Each set field becomes one line indented by two spaces; with nothing set, String.Join
        ' returns an empty string.
        Dim data As New List(Of String)

        If Hidden.HasValue Then data.Add($"Hidden = {Hidden}")
        If Locked.HasValue Then data.Add($"Locked = {Locked}")
        If Viewport IsNot Nothing Then data.Add($"Page = {Viewport.ViewportName}")

        Return String.Join(Environment.NewLine,
                           From line In data
                           Where Not String.IsNullOrWhiteSpace(line)
                           Select $"  {line}")

      End Function

#End Region

#Region " HASH/EQU. "

      ''' <inheritdoc cref="Attributes.GetHashCode()"/>
      Public Overrides Function GetHashCode() As Integer

        ' Nullable.GetHashCode returns 0 when no value is present, which matches the 0 used for a
        ' missing Viewport, so equal Attributes hash alike.
        Return Hidden.GetHashCode() Xor Locked.GetHashCode Xor If(Viewport?.GetHashCode(), 0)

      End Function

      ''' <inheritdoc cref="Attributes.Equals(Object)"/>
      Public Overrides Overloads Function Equals(other As Object) As Boolean

        Return Equals(TryCast(other, Attributes))

      End Function

      ''' <inheritdoc cref="System.IEquatable(Of T).Equals(T)"/>
      Public Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals

        If ReferenceEquals(Me, other) Then Return True
        If other Is Nothing Then Return False
        ' All three fields must match; Object.Equals treats two Nothing values as equal.
        Return Equals(Me.Hidden, other.Hidden) AndAlso
               Equals(Me.Locked, other.Locked) AndAlso
               Equals(Me.Viewport, other.Viewport)

      End Function

#End Region

      ''' <inheritdoc cref="Attributes.Hidden"/>
      Public Property Hidden As Boolean?

      ''' <inheritdoc cref="Attributes.Locked"/>
      Public Property Locked As Boolean?

      ''' <inheritdoc cref="Attributes.Viewport"/>
      Public Property Viewport As IGH_ModelViewport

      ''' <inheritdoc cref="Attributes.ToGoo"/>
      Public Overrides Function ToGoo() As IGH_Goo

        Return New GH_ObjectVisibility(Me)

      End Function

      ''' <inheritdoc cref="Attributes.Write(GH_IWriter)"/>
      Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean

        If Not MyBase.Write(writer) Then Return False

        ' Each field goes through the GH_ModelData helper under its own key, whether or not it is
        ' set.
        GH_ModelData.Write(writer, "Hidden", Hidden)
        GH_ModelData.Write(writer, "Locked", Locked)
        GH_ModelData.Write(writer, "Viewport", Viewport)
        Return True

      End Function

      ''' <inheritdoc cref="Attributes.Read(GH_IReader)"/>
      Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean

        If Not MyBase.Read(reader) Then Return False

        ' The keys match those used in Write, so each written field is read back into the same
        ' property.
        GH_ModelData.Read(reader, "Hidden", Hidden)
        GH_ModelData.Read(reader, "Locked", Locked)
        GH_ModelData.Read(reader, "Viewport", Viewport)
        Return True

      End Function

    End Class

  End Class

End Namespace
