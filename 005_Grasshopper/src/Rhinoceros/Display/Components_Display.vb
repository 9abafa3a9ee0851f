' Wraps Rhino object display settings as Grasshopper model values. GH_ObjectDisplay holds a
' display mode, a colour source with an optional colour, and an isocurve density;
' GH_ObjectDisplayColor holds only the colour source and colour. Each keeps its data in a nested
' structure that implements GH_ISerializable, and its Write and Read overrides pass that structure
' to WriteValue and ReadValue. ExtractFrom turns Rhino ObjectAttributes into a GH_ObjectDisplay,
' reusing one of three shared preset instances when the settings match one, and DisplayName
' recognises those presets by reference.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.InteropServices

Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Display

  #Region "Class Display Attributes"

  <TypeName("Display Attributes")>
  <TypeDescription("Rhino object display attributes")>
  Public NotInheritable Class GH_ObjectDisplay
    Inherits GH_ModelValue

    ''' <summary>
    ''' Presets for ByView mode with density 1 and a layer, parent or material colour. Each is built
    ''' from an Attributes value through the widening conversion below. ExtractFrom returns these
    ''' exact instances and DisplayName tests for them by reference, so they must stay shared
    ''' objects.
    ''' </summary>
    Private Shared ReadOnly _DisplayByLayer As GH_ObjectDisplay = New Attributes() With {
      .Mode = GH_ModelDisplayMode.ByView,
      .Color = GH_ObjectDisplayColor.Value.ByLayer,
      .WireDensity = 1
    }

    Private Shared ReadOnly _DisplayByParent As GH_ObjectDisplay = New Attributes() With {
      .Mode = GH_ModelDisplayMode.ByView,
      .Color = GH_ObjectDisplayColor.Value.ByParent,
      .WireDensity = 1
    }

    Private Shared ReadOnly _DisplayByMaterial As GH_ObjectDisplay = New Attributes() With {
      .Mode = GH_ModelDisplayMode.ByView,
      .Color = GH_ObjectDisplayColor.Value.ByMaterial,
      .WireDensity = 1
    }

    ''' <summary>
    ''' Settings record wrapped by GH_ObjectDisplay. Color and WireDensity are nullable so an unset
    ''' value is distinct from a set one; ToDetails leaves unset members out.
    ''' </summary>
    Public Structure Attributes
      Implements GH_IO.GH_ISerializable

      Private _Mode As GH_ModelDisplayMode
      Private _Color As GH_ObjectDisplayColor.Value?
      Private _WireDensity As Integer?

      ''' <summary>
      ''' XORs the member hashes from the structural comparer, the same comparer Equals uses, so
      ''' values that compare equal also hash alike; the comparer also accepts Nothing for the
      ''' nullable members.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Dim comparer = Collections.StructuralComparisons.StructuralEqualityComparer

        Return comparer.GetHashCode(Me.Mode) _
          Xor comparer.GetHashCode(Me.Color) _
          Xor comparer.GetHashCode(Me.WireDensity)
      End Function

      Public Overrides Function Equals(other As Object) As Boolean
        Return Equals(If(TypeOf other Is Attributes, CType(other, Attributes), Nothing))
      End Function

      Public Overloads Function Equals(other As Attributes) As Boolean
        Dim comparer = Collections.StructuralComparisons.StructuralEqualityComparer

        Return comparer.Equals(Me.Mode, other.Mode) _
          AndAlso comparer.Equals(Me.Color, other.Color) _
          AndAlso comparer.Equals(Me.WireDensity, other.WireDensity)
      End Function

      Public Property Mode As GH_ModelDisplayMode
        Get
          Return _Mode
        End Get
        Set(value As GH_ModelDisplayMode)
          _Mode = value
        End Set
      End Property
      Public Property Color As GH_ObjectDisplayColor.Value?
        Get
          Return _Color
        End Get
        Set(value As GH_ObjectDisplayColor.Value?)
          _Color = value
        End Set
      End Property

      Public Property WireDensity As Integer?
        Get
          Return _WireDensity
        End Get
        Set(value As Integer?)
          _WireDensity = value
        End Set
      End Property

      ''' <summary>
      ''' Color goes through WriteValue because GH_ObjectDisplayColor.Value is itself
      ''' GH_ISerializable. Read must use the same keys and matching helpers, or saved data will not
      ''' round-trip.
      ''' </summary>
      Private Function Write(writer As GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
        GH_ModelData.Write(writer, "Mode", Me.Mode)
        GH_ModelData.WriteValue(writer, "Color", Me.Color)
        GH_ModelData.Write(writer, "WireDensity", Me.WireDensity)

        Return True
      End Function

      Private Function Read(reader As GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
        GH_ModelData.Read(reader, "Mode", Me.Mode)
        GH_ModelData.ReadValue(reader, "Color", Me.Color)
        GH_ModelData.Read(reader, "WireDensity", Me.WireDensity)

        Return True
      End Function

    End Structure

    ''' <summary>
    ''' Attributes is a structure, so the caller gets a copy; changing it does not alter this
    ''' instance.
    ''' </summary>
    Public Function ToAttributes() As Attributes
      Return _Attributes
    End Function
    Public Sub New()
    End Sub
    Public Sub New(attributes As Attributes)
      _Attributes = attributes
    End Sub

    ''' <summary>
    ''' Scripts receive the plain Attributes structure, not this wrapper.
    ''' </summary>
    Protected Friend Overrides Function ScriptVariable() As Object
      Return _Attributes
    End Function

    ''' <summary>
    ''' Builds one indented line per set member, joined with new lines. For example, a ByLayer
    ''' colour with no mode and density 3 gives two lines: "  Display Colour = By Layer" and the
    ''' isocurve line. Entries that come out blank or whitespace are dropped.
    ''' </summary>
    Public Function ToDetails() As String

      Dim details As New List(Of String)

      If Me.Color IsNot Nothing Then details.Add($"Display Colour = {Me.Color}")
      If Me.Mode IsNot Nothing Then details.Add($"Display Mode = {Me.Mode.DisplayName}")
      If Me.WireDensity IsNot Nothing Then details.Add($"Isocurve Density = {GH_Format.FormatInteger(Me.WireDensity.Value)}")

      Return String.Join(Environment.NewLine, details.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) "  " & x))

    End Function

    ''' <summary>
    ''' Matches by reference, not by value. A new GH_ObjectDisplay built with ByView, ByLayer and
    ''' density 1 still shows "Custom"; only the shared preset instances get preset names.
    ''' </summary>
    <Browsable(False)>
    Public Overrides ReadOnly Property DisplayName As String
      Get
        If ReferenceEquals(Me, DisplayByLayer) Then Return "By Layer"
        If ReferenceEquals(Me, DisplayByParent) Then Return "By Parent"
        If ReferenceEquals(Me, DisplayByMaterial) Then Return "By Material"

        Return "Custom"
      End Get
    End Property

    ''' <summary>
    ''' Holds all state of this value; every public property reads through to it.
    ''' </summary>
    Private _Attributes As Attributes

    <Browsable(False)>
    Public ReadOnly Property Mode As GH_ModelDisplayMode
      Get
        Return _Attributes.Mode
      End Get
    End Property
    Public ReadOnly Property Color As GH_ObjectDisplayColor.Value?
      Get
        Return _Attributes.Color
      End Get
    End Property
    Public ReadOnly Property WireDensity As Integer?
      Get
        Return _Attributes.WireDensity
      End Get
    End Property

    Friend Shared ReadOnly Property DisplayByLayer As GH_ObjectDisplay
      Get
        Return _DisplayByLayer
      End Get
    End Property
    Friend Shared ReadOnly Property DisplayByParent As GH_ObjectDisplay
      Get
        Return _DisplayByParent
      End Get
    End Property
    Friend Shared ReadOnly Property DisplayByMaterial As GH_ObjectDisplay
      Get
        Return _DisplayByMaterial
      End Get
    End Property

    Public Shared Widening Operator CType(attributes As Attributes) As GH_ObjectDisplay
      Return New GH_ObjectDisplay(attributes)
    End Operator
    ''' <summary>
    ''' A colour request reports success even when the source is not ColorFromObject, but then sets
    ''' the target to Nothing. A display mode request yields the Mode member, and other types fall
    ''' back to the base cast.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GetType(GH_Colour)) Then
        Dim colour = Color
        If colour Is Nothing OrElse colour.Value.Source <> Rhino.DocObjects.ObjectColorSource.ColorFromObject Then
          target = Nothing
        Else
          target = CType(CObj(New GH_Colour(CType(colour.Value.Color, Drawing.Color))), T)
        End If
        Return True
      End If
      If GetType(T).IsAssignableFrom(GetType(GH_ModelDisplayMode)) Then
        target = CType(CObj(Mode), T)
        Return True
      End If

      Return MyBase.CastTo(target)
    End Function

    ''' <summary>
    ''' Tries the sources in a fixed order: Attributes, GH_Colour, GH_ObjectDisplayColor, then
    ''' GH_ModelDisplayMode. It returns Nothing for anything else. A colour or mode source fills
    ''' only that one member and leaves the rest unset.
    ''' </summary>
    Public Shared Function PreferredCast(source As Object) As GH_ObjectDisplay
      ' A boxed nullable boxes as its underlying structure, so this test matches any boxed
      ' Attributes.
      If TypeOf source Is Attributes? Then
        Return CType(CType(source, Attributes?).GetValueOrDefault(), GH_ObjectDisplay)
      End If
      If GetType(GH_Colour).IsAssignableFrom(source.GetType()) Then
        ' The ModelColor widens to a Value through New Value(color), so the source becomes
        ' ColorFromObject.
        Return New Attributes() With {.Color = CType(CType(CType(source, GH_Colour).Value, ModelColor), GH_ObjectDisplayColor.Value)}
      End If
      If GetType(GH_ObjectDisplayColor).IsAssignableFrom(source.GetType()) Then
        Return New Attributes() With {.Color = CType(CType(source, GH_ObjectDisplayColor), GH_ObjectDisplayColor.Value)}
      End If
      If GetType(GH_ModelDisplayMode).IsAssignableFrom(source.GetType()) Then
        Return New Attributes() With {.Mode = CType(source, GH_ModelDisplayMode)}
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' Reads the display mode override for Guid.Empty, the colour source and the wire density.
    ''' Example: ByView mode, density 1 and ColorFromLayer return the shared DisplayByLayer. The
    ''' same settings with density 2 produce a new instance whose DisplayName is "Custom".
    ''' </summary>
    Friend Shared Function ExtractFrom(objectAttributes As Rhino.DocObjects.ObjectAttributes) As GH_ObjectDisplay
      Dim displayMode = objectAttributes.GetDisplayModeOverride(Guid.Empty)
      Dim colorSource = objectAttributes.ColorSource
      Dim density = objectAttributes.WireDensity

      If displayMode = GH_ModelDisplayMode.ByView.Id Then
        ' Only density 1 matches the presets, since every preset was built with WireDensity 1.
        If density = 1 Then
          Select Case colorSource
            Case Rhino.DocObjects.ObjectColorSource.ColorFromLayer
              Return DisplayByLayer

            Case Rhino.DocObjects.ObjectColorSource.ColorFromParent
              Return DisplayByParent

            Case Rhino.DocObjects.ObjectColorSource.ColorFromMaterial
              Return DisplayByMaterial
          End Select
        End If
      End If

      ' ColorFromObject and any case that did not match a preset end here. All three members are
      ' set, so ToDetails lists each of them.
      Return New Attributes() With {
        .Mode = CType(displayMode, GH_ModelDisplayMode),
        .Color = New GH_ObjectDisplayColor.Value(colorSource, CType(objectAttributes.ObjectColor, ModelColor)),
        .WireDensity = density
      }
    End Function

    ''' <summary>
    ''' Serialises only the Attributes structure; the preset identity is not saved, so a read-back
    ''' object is a new instance.
    ''' </summary>
    Protected Friend Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Return WriteValue(writer, _Attributes)
    End Function

    Protected Friend Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return ReadValue(reader, _Attributes)
    End Function

  End Class

  #End Region

  #Region "Class Display Colour Source"

  <TypeName("Display Colour")>
  <TypeDescription("Rhino object display colour")>
  Public NotInheritable Class GH_ObjectDisplayColor
    Inherits GH_ModelValue

    Public Sub New()
    End Sub
    Public Sub New(value As Value)
      _Value = value
    End Sub

    Protected Friend Overrides Function ScriptVariable() As Object
      Return _Value
    End Function

    <Browsable(False)>
    Public Overrides ReadOnly Property DisplayName As String
      Get
        Return _Value.ToString()
      End Get
    End Property

    ''' <summary>
    ''' Sole state of the wrapper; Source and Color are read from it.
    ''' </summary>
    Private _Value As Value

    Public ReadOnly Property Source As Rhino.DocObjects.ObjectColorSource
      Get
        Return _Value.Source
      End Get
    End Property
    ''' <summary>
    ''' Gives a colour only when the source is ColorFromObject, and Nothing for layer, parent or
    ''' material sources.
    ''' </summary>
    Public ReadOnly Property Color As ModelColor?
      Get
        Return If(Source = Rhino.DocObjects.ObjectColorSource.ColorFromObject, CType(_Value.Color, ModelColor?), Nothing)
      End Get
    End Property

    Public Shared Widening Operator CType(data As GH_ObjectDisplayColor) As Value
      Return data._Value
    End Operator
    Public Shared Widening Operator CType(data As Value) As GH_ObjectDisplayColor
      Return New GH_ObjectDisplayColor(data)
    End Operator

    ''' <summary>
    ''' Colour and material casts fail unless the source is ColorFromObject. When the target is
    ''' Nothing, a fresh GH_Colour or GH_Material is created first, and the stored colour is then
    ''' passed to its CastFrom.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GetType(GH_Colour)) Then
        If _Value.Source <> Rhino.DocObjects.ObjectColorSource.ColorFromObject Then Return False
        If target Is Nothing Then target = DirectCast(CObj(New GH_Colour()), T)
        Return CType(CObj(target), GH_Colour).CastFrom(CType(_Value.Color, Drawing.Color))
      End If
      If GetType(T).IsAssignableFrom(GetType(GH_Material)) Then
        If _Value.Source <> Rhino.DocObjects.ObjectColorSource.ColorFromObject Then Return False
        If target Is Nothing Then target = DirectCast(CObj(New GH_Material()), T)
        Return CType(CObj(target), GH_Material).CastFrom(CType(_Value.Color, Drawing.Color))
      End If

      Return MyBase.CastTo(target)
    End Function

    ''' <summary>
    ''' Accepts a Value, then a ModelColor, then anything GH_Convert.ToColor can turn into a colour
    ''' under GH_Conversion.Both. Both colour paths yield a ColorFromObject value. Anything else
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function PreferredCast(source As Object) As GH_ObjectDisplayColor
      If TypeOf source Is Value? Then
        Return CType(CType(source, Value?).GetValueOrDefault(), GH_ObjectDisplayColor)
      End If
      If TypeOf source Is ModelColor? Then
        Dim colorValue = CType(source, ModelColor?)
        Return If(colorValue Is Nothing, Nothing, New GH_ObjectDisplayColor(colorValue.Value))
      End If

      Dim drawingColor As Drawing.Color
      If GH_Convert.ToColor(source, drawingColor, GH_Conversion.Both) Then Return New GH_ObjectDisplayColor(CType(drawingColor, ModelColor))

      Return Nothing
    End Function

    #Region "Class Value"

    ''' <summary>
    ''' Pairs a colour source with a colour. The stored colour is only meaningful for
    ''' ColorFromObject; Color, equality, ordering and serialisation all ignore it for other
    ''' sources.
    ''' </summary>
    Public Structure Value
      Implements GH_IO.GH_ISerializable, IComparable

      ''' <summary>
      ''' Built through the widening conversion from ObjectColorSource, which calls New
      ''' Value(source).
      ''' </summary>
      Public Shared ReadOnly Property ByLayer As GH_ObjectDisplayColor.Value = Rhino.DocObjects.ObjectColorSource.ColorFromLayer
      Public Shared ReadOnly Property ByParent As GH_ObjectDisplayColor.Value = Rhino.DocObjects.ObjectColorSource.ColorFromParent
      Public Shared ReadOnly Property ByMaterial As GH_ObjectDisplayColor.Value = Rhino.DocObjects.ObjectColorSource.ColorFromMaterial

      ''' <summary>
      ''' Undefined source values give Nothing instead of a label.
      ''' </summary>
      Public Overrides Function ToString() As String
        Select Case Source
          Case Rhino.DocObjects.ObjectColorSource.ColorFromLayer
            Return "By Layer"

          Case Rhino.DocObjects.ObjectColorSource.ColorFromParent
            Return "By Parent"

          Case Rhino.DocObjects.ObjectColorSource.ColorFromMaterial
            Return "By Material"

          Case Rhino.DocObjects.ObjectColorSource.ColorFromObject
            Return GH_Format.FormatColour(CType(Color, Drawing.Color))

          Case Else
            Return Nothing
        End Select
      End Function

      Private _Source As Rhino.DocObjects.ObjectColorSource
      Private _Color As ModelColor

      ''' <summary>
      ''' An undefined enum value leaves the structure at its default fields. ColorFromObject
      ''' without a colour starts as black.
      ''' </summary>
      Public Sub New(source As Rhino.DocObjects.ObjectColorSource)
        If Not [Enum].IsDefined(GetType(Rhino.DocObjects.ObjectColorSource), source) Then Return

        _Source = source
        If source = Rhino.DocObjects.ObjectColorSource.ColorFromObject Then _Color = ModelColors.Black
      End Sub
      Public Sub New(color As ModelColor)
        _Source = Rhino.DocObjects.ObjectColorSource.ColorFromObject
        _Color = color
      End Sub
      ''' <summary>
      ''' An undefined source leaves both fields at their defaults, including the given colour.
      ''' </summary>
      Public Sub New(source As Rhino.DocObjects.ObjectColorSource, color As ModelColor)
        If Not [Enum].IsDefined(GetType(Rhino.DocObjects.ObjectColorSource), source) Then Return

        _Source = source
        _Color = color
      End Sub

      Public Sub Deconstruct(<Out> ByRef source As Rhino.DocObjects.ObjectColorSource, <Out> ByRef value As ModelColor)
        source = _Source
        value = _Color
      End Sub

      Public ReadOnly Property Source As Rhino.DocObjects.ObjectColorSource
        Get
          Return _Source
        End Get
      End Property
      ''' <summary>
      ''' Returns the default ModelColor for non-object sources. As a result, two ColorFromLayer
      ''' values with different stored colours still compare and hash as equal.
      ''' </summary>
      Public ReadOnly Property Color As ModelColor
        Get
          Return If(_Source = Rhino.DocObjects.ObjectColorSource.ColorFromObject, _Color, Nothing)
        End Get
      End Property

      Public Shared Widening Operator CType(source As Rhino.DocObjects.ObjectColorSource) As Value
        Return New Value(source)
      End Operator
      Public Shared Widening Operator CType(value As Value) As Rhino.DocObjects.ObjectColorSource
        Return value.Source
      End Operator
      Public Shared Widening Operator CType(color As ModelColor) As Value
        Return New Value(color)
      End Operator
      Public Shared Widening Operator CType(value As Value) As ModelColor
        Return value.Color
      End Operator

      ''' <summary>
      ''' Uses the Color property, not the field, so it agrees with Equals for non-object sources.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Return Me.Source.GetHashCode() Xor Me.Color.GetHashCode()
      End Function

      ''' <summary>
      ''' A ModelColor argument is first widened to a ColorFromObject Value. Any other type throws
      ''' ArgumentException instead of returning False.
      ''' </summary>
      Public Overrides Function Equals(other As Object) As Boolean
        If TypeOf other Is Value Then Return Equals(CType(other, Value))
        If TypeOf other Is ModelColor Then Return Equals(CType(CType(other, ModelColor), Value))
        Throw New ArgumentException($"{Me.GetType().Name} can't be compared for equality with {other.GetType().Name}", "other")
      End Function

      Public Overloads Function Equals(other As Value) As Boolean
        Return Me.Source = other.Source AndAlso _
          Me.Color = other.Color
      End Function

      Function CompareTo(other As Object) As Integer Implements IComparable.CompareTo
        If TypeOf other Is Value Then Return CompareTo(CType(other, Value))
        If TypeOf other Is ModelColor Then Return CompareTo(CType(CType(other, ModelColor), Value))
        Throw New ArgumentException($"{Me.GetType().Name} can't be compared with {other.GetType().Name}", "other")
      End Function

      ''' <summary>
      ''' Orders by source weight first. Example: a ColorFromParent value (weight 1) sorts before a
      ''' ColorFromMaterial value (weight 2), whatever their colours. Two ColorFromObject values
      ''' share the same weight, so their colours decide the order.
      ''' </summary>
      Public Function CompareTo(other As Value) As Integer
        Dim c = SourceWeight(Me._Source).CompareTo(SourceWeight(other._Source))
        If c <> 0 Then Return c

        ' Ties on source are broken by the Color property, matching Equals.
        Return Me.Color.CompareTo(other.Color)
      End Function

      ''' <summary>
      ''' Fixed sort weights: layer 0, parent 1, material 2. Any other source, including
      ''' ColorFromObject, gets Int32.MaxValue and sorts last.
      ''' </summary>
      Private Shared Function SourceWeight(source As Rhino.DocObjects.ObjectColorSource) As Integer
        Select Case source
          Case Rhino.DocObjects.ObjectColorSource.ColorFromLayer
            Return 0
          Case Rhino.DocObjects.ObjectColorSource.ColorFromParent
            Return 1
          Case Rhino.DocObjects.ObjectColorSource.ColorFromMaterial
            Return 2

          Case Else
            Return Int32.MaxValue
        End Select
      End Function

      ''' <summary>
      ''' ColorFromLayer writes nothing at all, and only ColorFromObject writes a colour. Read
      ''' relies on both rules: a missing "Source" means ColorFromLayer.
      ''' </summary>
      Private Function Write(writer As GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
        If Me._Source <> Rhino.DocObjects.ObjectColorSource.ColorFromLayer Then writer.SetInt32("Source", CInt(Me._Source))
        If Me._Source = Rhino.DocObjects.ObjectColorSource.ColorFromObject Then GH_ModelData.WriteValue(writer, "Color", Me._Color)

        Return True
      End Function

      ''' <summary>
      ''' Restores the default that Write leaves out. An unknown stored source also falls back to
      ''' ColorFromLayer. For any non-object source the colour is cleared, so no stale colour
      ''' survives a read.
      ''' </summary>
      Private Function Read(reader As GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
        Dim sourceValue As Int32
        If Not reader.TryGetInt32("Source", sourceValue) Then sourceValue = Rhino.DocObjects.ObjectColorSource.ColorFromLayer
        If sourceValue = Rhino.DocObjects.ObjectColorSource.ColorFromObject Then
          Me._Source = Rhino.DocObjects.ObjectColorSource.ColorFromObject
          GH_ModelData.ReadValue(reader, "Color", Me._Color)
        Else
          If [Enum].IsDefined(GetType(Rhino.DocObjects.ObjectColorSource), sourceValue) Then
            Me._Source = CType(sourceValue, Rhino.DocObjects.ObjectColorSource)
          Else
            Me._Source = Rhino.DocObjects.ObjectColorSource.ColorFromLayer
          End If

          Me._Color = Nothing
        End If

        Return True
      End Function

    End Structure

    #End Region

    ''' <summary>
    ''' Serialises only the nested Value, using the keys chosen by its own Write.
    ''' </summary>
    Protected Friend Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Return WriteValue(writer, _Value)
    End Function

    Protected Friend Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return ReadValue(reader, _Value)
    End Function

  End Class

  #End Region

End Namespace
