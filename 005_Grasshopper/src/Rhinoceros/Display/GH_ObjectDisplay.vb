' Wraps a Rhino object's display settings (display mode, display colour and isocurve density) as
' Grasshopper goo built on GH_ModelData. The outer class keeps one nested Attributes instance in
' the base storage and only exposes its fields for reading. To change a value, build a new
' Attributes and wrap it through the constructor, the widening conversion or CastFrom. Attributes
' supplies value equality, a text summary and persistence. Its Write and Read run the base data
' first and then use the same three keys.
Imports System.Collections.Generic
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Display
  ''' <summary>
  ''' Represents a Rhino object's display attributes, like mode, color, isocurve density...
  ''' </summary>
  <TypeName("Object Display Attributes")>
  <TypeDescription("Rhino object display attributes")>
  Public NotInheritable Class GH_ObjectDisplay
    Inherits GH_ModelData

    ''' <summary>
    ''' Returns the result of Clone on the held attributes rather than the held instance itself. The
    ''' result is cast to the nested Attributes type.
    ''' </summary>
    Public Overloads Function ToAttributes() As Attributes
      Return DirectCast(Attribs.Clone, Attributes)
    End Function

    ''' <summary>
    ''' This is a re-typed view of the base storage. The getter's DirectCast throws if the base ever
    ''' holds attributes of another type.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(ByVal value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    ''' <summary>
    ''' A single instance is shared by every parameterless construction and is also what
    ''' DefaultAttributes returns.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes

    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property


    <ComponentModel.Browsable(False)>
    Public ReadOnly Property Mode As GH_ObjectDisplayMode
      Get
        Return Attribs.Mode
      End Get
    End Property

    Public ReadOnly Property Color As GH_ObjectDisplayColor
      Get
        Return Attribs.Color
      End Get
    End Property

    Public ReadOnly Property IsocurveDensity As Integer?
      Get
        Return Attribs.IsocurveDensity
      End Get
    End Property

    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub
    Public Sub New(ByVal attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    ''' <summary>
    ''' A null input gives Nothing instead of a wrapper around null attributes.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(ByVal attributes As Attributes) As GH_ObjectDisplay
      If attributes Is Nothing Then Return Nothing
      Return New GH_ObjectDisplay(attributes)
    End Operator


    ''' <summary>
    ''' A GH_Colour becomes attributes with only Color set, so any earlier mode or isocurve density
    ''' is replaced rather than merged. Every other input is left to the base cast.
    ''' </summary>
    Protected Overrides Function CastFrom(ByVal source As Object) As Boolean
      If GetType(GH_Colour).IsAssignableFrom(source.GetType) Then
        Dim colour As Drawing.Color = DirectCast(source, GH_Colour).Value
        Attribs = New Attributes With {.Color = colour}
        Return True
      Else
        Return MyBase.CastFrom(source)
      End If
    End Function

    Public Class Attributes
      Inherits GH_ModelData.Attributes
      Implements IEquatable(Of Attributes)

      Private _Mode As GH_ObjectDisplayMode
      Private _Color As GH_ObjectDisplayColor
      Private _IsocurveDensity As Integer?

      Public Sub New()
      End Sub

      ''' <summary>
      ''' Emits one line for each field that is set, in the order colour, mode, density. Each line
      ''' is indented by two spaces, and the lines are joined with newlines. With nothing set the
      ''' result is an empty string. For example, a density of 4 alone gives a single line starting
      ''' with two spaces and "Isocurve Density = ".
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim values As New List(Of String)

        If Color IsNot Nothing Then
          values.Add("Display Colour = " + Color.DisplayName)
        End If

        If Mode IsNot Nothing Then
          values.Add("Display Mode = " + Mode.DisplayName)
        End If

        If IsocurveDensity IsNot Nothing Then
          values.Add("Isocurve Density = " & GH_Format.FormatInteger(IsocurveDensity.Value))
        End If


        Return String.Join(Environment.NewLine, values.Where(Function(x) Not (String.IsNullOrWhiteSpace(x))).Select(Function(x) "  " & x))
      End Function

      ''' <summary>
      ''' Unset fields count as 0 in the XOR, so attributes with nothing set hash to 0.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Return If(Mode?.GetHashCode(), 0) Xor If(Color?.GetHashCode(), 0) Xor If(IsocurveDensity?.GetHashCode(), 0)
      End Function

      Public Overrides Function Equals(ByVal other As Object) As Boolean
        Return Equals(TryCast(other, Attributes))
      End Function

      ''' <summary>
      ''' The two-argument Equals calls are the shared Object.Equals. Two Nothing fields therefore
      ''' compare equal, and Nothing against a value compares unequal.
      ''' </summary>
      Public Overloads Function Equals(ByVal other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        If ReferenceEquals(Me, other) Then Return True
        If other Is Nothing Then Return False
        Return Equals(Mode, other.Mode) AndAlso
               Equals(Color, other.Color) AndAlso
               Equals(IsocurveDensity, other.IsocurveDensity)
      End Function

      Public Property Mode As GH_ObjectDisplayMode
        Get
          Return _Mode
        End Get
        Set(value As GH_ObjectDisplayMode)
          _Mode = value
        End Set
      End Property
      Public Property Color As GH_ObjectDisplayColor
        Get
          Return _Color
        End Get
        Set(value As GH_ObjectDisplayColor)
          _Color = value
        End Set
      End Property
      Public Property IsocurveDensity As Integer?
        Get
          Return _IsocurveDensity
        End Get
        Set(value As Integer?)
          _IsocurveDensity = value
        End Set
      End Property

      Public Overloads Overrides Function ToGoo() As IGH_Goo
        Return New GH_ObjectDisplay(Me)
      End Function

      Protected Friend Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
        If Not (MyBase.Write(writer)) Then Return False
        ' The keys written here must match the keys Read looks up below.
        GH_ModelData.Write(writer, "Mode", Mode)
        GH_ModelData.Write(writer, "Color", Color)
        GH_ModelData.Write(writer, "IsocurveDensity", IsocurveDensity)
        Return True
      End Function
      Protected Friend Overrides Function Read(ByVal reader As GH_IReader) As Boolean
        If Not (MyBase.Read(reader)) Then Return False
        ' Values are read straight into the backing fields, bypassing the property setters.
        GH_ModelData.Read(reader, "Mode", _Mode)
        GH_ModelData.Read(reader, "Color", _Color)
        GH_ModelData.Read(reader, "IsocurveDensity", _IsocurveDensity)
        Return True
      End Function
    End Class

  End Class
End Namespace
