' Holds display overrides for a Rhino object, namely display mode, color source and wire density,
' by wrapping a nested Attributes structure. The outer class passes hashing, equality, property
' reads and serialization to that structure, and casts either to itself or to the raw structure.
' Serialization nests the structure in a "DisplayAttributes" chunk that holds a "Color" chunk and
' a "WireDensity" integer, each present only when set.
Imports System.ComponentModel

Imports Rhino.DocObjects

Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Display

  ''' <summary>
  ''' Represents the display of a Rhino object.
  ''' This may be available on most (but not all) Rhino geometry
  ''' and all downloaded objects.
  ''' </summary>
  <TypeName("Display Attributes")>
  <TypeDescription("Rhino object display attributes")>
  Public NotInheritable Class ObjectDisplay
    Inherits ModelValue

    Public Overrides Function GetHashCode() As Integer
      ' Delegates to the structure, so two wrappers with equal attributes hash alike.
      Return _attributes.GetHashCode
    End Function
    Public Overrides Function Equals(other As Object) As Boolean
      Return TypeOf other Is ObjectDisplay AndAlso Equals(DirectCast(other, ObjectDisplay))
    End Function
    ''' <summary>
    ''' A null argument is unequal; otherwise the structure's Equals decides, comparing Color and
    ''' WireDensity.
    ''' </summary>
    Private Overloads Function Equals(other As ObjectDisplay) As Boolean
      If other Is Nothing Then Return False

      Return _attributes.Equals(other._attributes)
    End Function

    ''' <summary>
    ''' A structure, so assigning Nothing in the parameterless constructor gives its default value,
    ''' with every member unset.
    ''' </summary>
    Private _attributes As Attributes

    Public Function ToAttributes() As Attributes
      Return _attributes
    End Function
    ''' <summary>
    ''' Returns this instance itself, and CastTo hands it out unchanged.
    ''' </summary>
    Protected Friend Function AsFrozen() As ObjectDisplay
      Return Me
    End Function

    Public Sub New()
      MyBase.New()
      _attributes = Nothing
    End Sub
    Public Sub New(attributes As Attributes)
      MyBase.New()
      _attributes = attributes
    End Sub

    Protected Friend Overrides Function ScriptVariable() As Object
      ' Scripts receive the details text rather than the object.
      Return DirectCast(ToDetails(), String)
    End Function
    Public Function ToDetails() As String
      ' An unset member prints as empty, and a color prints as its value's "Source|Color" text.
      ' For example, no mode, a by-layer color and density 2 give "M:, C:ColorFromLayer|..., W:2".
      Return String.Format("M:{0}, C:{1}, W:{2}", Mode, Color, WireDensity)
    End Function

    <Browsable(False)>
    Public Overrides ReadOnly Property DisplayName As String
      Get
        Return Format("None Object Display")
      End Get
    End Property
    <Browsable(False)>
    Public ReadOnly Property Mode As ModelDisplayMode
      Get
        Return _attributes.Mode
      End Get
    End Property

    Public ReadOnly Property Color As ObjectDisplayColor.Value?
      Get
        Dim value = _attributes.Color
        Return value
      End Get
    End Property

    Public ReadOnly Property WireDensity As Integer?
      Get
        Dim density = _attributes.WireDensity
        Return density
      End Get
    End Property

    ''' <summary>
    ''' These presets set only the color source (by layer, parent or material), leaving mode and
    ''' wire density unset.
    ''' </summary>
    Friend Shared ReadOnly Property ByLayer As ObjectDisplay
      Get
        Return New ObjectDisplay(New Attributes() With {.Color = ObjectDisplayColor.Value.ByLayer})
      End Get
    End Property
    Friend Shared ReadOnly Property ByParent As ObjectDisplay
      Get
        Return New ObjectDisplay(New Attributes() With {.Color = ObjectDisplayColor.Value.ByParent})
      End Get
    End Property
    Friend Shared ReadOnly Property ByMaterial As ObjectDisplay
      Get
        Return New ObjectDisplay(New Attributes() With {.Color = ObjectDisplayColor.Value.ByMaterial})
      End Get
    End Property

    Public Shared Widening Operator CType(attributes As Attributes) As ObjectDisplay
      Return New ObjectDisplay(attributes)
    End Operator
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' Tries the wrapper type first, then the raw structure, so an Object target receives the
      ' wrapper. For an unsupported T, target is set to Nothing and the method returns False.
      Dim success = False
      Dim endValue As Object = Nothing

      If Not success Then
        If GetType(T).IsAssignableFrom(GetType(ObjectDisplay)) Then
          endValue = AsFrozen()
          success = True
        End If
      End If

      If Not success Then
        If GetType(T).IsAssignableFrom(GetType(Attributes)) Then
          endValue = ToAttributes()
          success = True
        End If
      End If

      If success Then
        target = CType(endValue, T)
      Else
        target = Nothing
      End If

      Return success
    End Function

    Public Shared Shadows Function Cast(source As Object) As ObjectDisplay
      Return ModelValue.Cast(Of ObjectDisplay)(source)
    End Function

    ''' <summary>
    ''' Fills a fresh structure from the Rhino object attributes. On success the structure converts
    ''' to ObjectDisplay through the widening operator; on failure a bare Exception is thrown.
    ''' </summary>
    Friend Shared Function ExtractFrom(attributes As ObjectAttributes) As ObjectDisplay
      Dim value As New Attributes()

      If value.ExtractFrom(attributes) Then Return value
      Throw New Exception()
    End Function

    Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean
      ' Boxes the structure through the serializable interface and writes it into a new chunk;
      ' always returns True.
      Call DirectCast(_attributes, GH_IO.GH_ISerializable).Write(writer.CreateChunk("DisplayAttributes"))
      Return True
    End Function
    Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean
      ' The read fills a boxed copy, so on success the copy is unboxed back into _attributes.
      ' Reading through a cast of the field itself would change only a temporary copy.
      Dim value As GH_IO.GH_ISerializable = New Attributes()
      Dim chunk = reader.FindChunk("DisplayAttributes")
      If chunk IsNot Nothing AndAlso value.Read(chunk) Then
        _attributes = DirectCast(value, Attributes)
        Return True
      End If
      Return False
    End Function

    ''' <summary>
    ''' Value type holding the three overrides; copies of it are independent.
    ''' </summary>
    Public Structure Attributes
      Implements GH_IO.GH_ISerializable

      Public Overrides Function GetHashCode() As Integer
        ' Folds in 1 for an unset color or 2 for a set one, so an unset color and a set color
        ' whose hash is 0 still differ. The density's hash is then XORed in, and Nullable gives 0
        ' for null. Mode does not take part.
        Dim result As Integer = 0

        If Color Is Nothing Then
          result = result Xor 0
          result = result Xor 1
        Else
          result = result Xor Color.GetHashCode()
          result = result Xor 2
        End If
        result = result Xor WireDensity.GetHashCode()

        Return result
      End Function
      Public Overrides Function Equals(other As Object) As Boolean
        ' Any object that is not this structure is unequal.
        Return TypeOf other Is Attributes AndAlso Equals(DirectCast(other, Attributes))
      End Function
      Public Overloads Function Equals(other As Attributes) As Boolean
        ' Compares the colors with null handling first, then the wire density; Mode is not
        ' compared.
        If Color Is Nothing Then
          If Not other.Color Is Nothing Then Return False
        Else
          If Not Color.Equals(other.Color) Then Return False
        End If
        If Not Nullable.Equals(WireDensity, other.WireDensity) Then Return False

        Return True
      End Function

      ''' <summary>
      ''' Backing field for Mode, which is neither serialized nor part of equality.
      ''' </summary>
      Private _overrideMode As ModelDisplayMode
      Public Property Mode As ModelDisplayMode
        Get
          Return _overrideMode
        End Get
        Set(value As ModelDisplayMode)
          _overrideMode = value
        End Set
      End Property

      Private _overrideWireDensity As Integer?
      ''' <summary>
      ''' Null means the color is not overridden. A null member is neither written nor changed by
      ''' Read.
      ''' </summary>
      Public Property Color As ObjectDisplayColor.Value?
        Get
          Return _overrideColor
        End Get
        Set(value As ObjectDisplayColor.Value?)
          _overrideColor = value
        End Set
      End Property
      Private _overrideColor As ObjectDisplayColor.Value?
      Public Property WireDensity As Integer?
        Get
          Return _overrideWireDensity
        End Get
        Set(value As Integer?)
          _overrideWireDensity = value
        End Set
      End Property

      ''' <summary>
      ''' Writes the color through the color value's own serializer into a "Color" chunk, and the
      ''' density as the "WireDensity" integer. Existing entries of the same name are not replaced.
      ''' </summary>
      Private Function Write(writer As GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
        If Not Color Is Nothing AndAlso Not writer.ItemExists("Color") Then
          Dim chunk = writer.CreateChunk("Color")
          Call DirectCast(Color.Value, GH_IO.GH_ISerializable).Write(chunk)
        End If
        If Not WireDensity Is Nothing AndAlso Not writer.ItemExists("WireDensity") Then writer.SetInt32("WireDensity", WireDensity.Value)
        Return True
      End Function
      Private Function Read(reader As GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
        ' The color is read into a boxed instance and assigned only when that read succeeds.
        ' Missing entries leave current members unchanged, and the method always returns True.
        If reader.ChunkExists("Color") Then
          Dim chunk = reader.FindChunk("Color")
          Dim value As GH_IO.GH_ISerializable = New ObjectDisplayColor.Value()
          If value.Read(chunk) Then Color = DirectCast(value, ObjectDisplayColor.Value)
        End If
        If reader.ItemExists("WireDensity") Then WireDensity = reader.GetInt32("WireDensity")
        Return True
      End Function
    End Structure

  End Class

End Namespace
