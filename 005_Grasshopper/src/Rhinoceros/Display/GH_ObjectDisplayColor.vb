' Wraps a Rhino object display colour as Grasshopper data. A nested Attributes object holds a
' colour source and a colour value, and the outer class exposes both read-only over the
' GH_ModelData attribute storage. Values enter through the widening operators or CastFrom, and
' each route builds a new Attributes that reaches the Attributes-taking constructor. An empty
' colour becomes "by layer" and any other colour becomes "by object" with that colour. Attributes
' also supplies display text, equality and serialization, and it omits fields that equal the
' by-layer, empty-colour state so that Read can restore them by defaulting missing keys.
Imports System.Drawing

Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Attributes

Imports Rhino.DocObjects

Imports GH_IO.Serialization


Namespace Grasshopper.Rhinoceros.Display

  <TypeName("Display Colour")>
  <TypeDescription("Rhino object display colour")>
  Public NotInheritable Class GH_ObjectDisplayColor : Inherits GH_ModelData

#Region " BASE CLASSS "

    ''' <summary>
    ''' One shared instance backs every parameterless instance and is what DefaultAttributes
    ''' returns, so changing it in place would affect all of them.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes

    ''' <summary> Gets a clone of the internal attributes. </summary>
    Public Function ToAttributes() As Attributes

      ' Callers get a clone rather than the stored object, which for parameterless instances is
      ' the shared _DefaultAttribs.
      Return DirectCast(Attribs.Clone, Attributes)

    End Function

    ''' <summary> The internal attributes. </summary>
    Protected Shadows Property Attribs As Attributes
      Get

        ' Narrows the base storage to this class's Attributes; DirectCast throws if the base holds
        ' some other attributes type.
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

    ''' <inheritdoc cref="Attributes.Source"/>
    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property Source As ObjectColorSource
      Get

        Return Attribs.Source

      End Get
    End Property

    ''' <inheritdoc cref="Attributes.Value"/>
    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property Value As Drawing.Color
      Get

        Return Attribs.Value

      End Get
    End Property

#End Region

#Region " CONSTRUCTORS "

    ''' <summary> Creates a new instance of this data class. </summary>
    Public Sub New()

      ' Starts from the shared default instead of a fresh Attributes, so every parameterless
      ' instance shares one attributes object.
      MyBase.New(_DefaultAttribs)

    End Sub

    ''' <summary> Creates a new instance of this data class. </summary>
    Public Sub New(attributes As Attributes)

      MyBase.New(CType(attributes, GH_ModelData.Attributes))

    End Sub

#End Region

#Region " CODERS "

    ''' <summary> Converts
    ''' <see cref="Attributes"/> to <see cref="GH_ObjectDisplayColor"/>.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Attributes) As GH_ObjectDisplayColor

      ' A null Attributes converts to a null goo, not to a default instance.
      If attributes Is Nothing Then Return Nothing
      Return New GH_ObjectDisplayColor(attributes)

    End Operator

    ''' <summary> Converts
    ''' <see cref="ObjectColorSource"/> to <see cref="GH_ObjectDisplayColor"/>.
    ''' </summary>
    Public Shared Widening Operator CType(source As ObjectColorSource) As GH_ObjectDisplayColor

      ' Only Source is set, so Value stays Color.Empty; the result goes through the Attributes
      ' operator above and then its constructor.
      Return CType(New Attributes With {.Source = source},
        GH_ObjectDisplayColor)

    End Operator

    ''' <summary> Converts
    ''' <see cref="System.Drawing.Color"/> to <see cref="GH_ObjectDisplayColor"/>.
    ''' </summary>
    Public Shared Widening Operator CType(value As Drawing.Color) As GH_ObjectDisplayColor

      ' Color.Empty means no explicit colour. For example, Color.Empty becomes ColorFromLayer with
      ' no Value, while Color.Red becomes ColorFromObject with Value Red.
      If value.IsEmpty Then

        Return CType(New Attributes With {.Source = ObjectColorSource.ColorFromLayer},
          GH_ObjectDisplayColor)

      Else

        Return CType(New Attributes With {.Source = ObjectColorSource.ColorFromObject, .Value = value},
          GH_ObjectDisplayColor)

      End If

    End Operator

    ''' <summary> Cast from any source to this instance. </summary>
    ''' <param name="source"></param>
    Protected Overrides Function CastFrom(source As Object) As Boolean

      Dim colour As Color
      ' GH_Conversion.Both allows primary and secondary conversions to a colour; if neither
      ' succeeds, the base class gets its turn.
      If GH_Convert.ToColor(source, colour, GH_Conversion.Both) Then

        If colour.IsEmpty Then

          ' Mirrors the Color widening operator, so a cast and a conversion produce equal
          ' Attributes for the same colour.
          Attribs = New Attributes With {.Source = ObjectColorSource.ColorFromLayer}

        Else

          Attribs = New Attributes With
          {
            .Source = ObjectColorSource.ColorFromObject,
            .Value = colour
          }

        End If
        Return True

      Else
        Return MyBase.CastFrom(source)

      End If


    End Function

    ''' <summary> Cast from this instance to any target type. </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="target"></param>
    Protected Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      ' Handles any T that a GH_Colour can be assigned to, such as GH_Colour itself or IGH_Goo.
      If GetType(T).IsAssignableFrom(GetType(GH_Colour)) Then

        ' Only an object-sourced colour produces a GH_Colour; for the other sources target is left
        ' as passed in, but the cast still reports success.
        If Source = ObjectColorSource.ColorFromObject Then

          ' The hop through Object is needed because the generic T cannot be converted to directly
          ' from GH_Colour.
          target = DirectCast(DirectCast(New GH_Colour(Value), Object), T)

        End If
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

      ''' <inheritdoc cref="Attributes.ToString()"/>
      Public Overrides Function ToString() As String

        ' Named sources map to fixed labels and an object colour is formatted by GH_Format; any
        ' other source yields Nothing.
        Select Case Source
          Case ObjectColorSource.ColorFromLayer : Return "By Layer"
          Case ObjectColorSource.ColorFromParent : Return "By Parent"
          Case ObjectColorSource.ColorFromMaterial : Return "By Material"
          Case ObjectColorSource.ColorFromObject : Return GH_Format.FormatColour(Value)
          Case Else : Return Nothing
        End Select

      End Function

#End Region

#Region " HASH/EQU. "

      ''' <inheritdoc cref="Attributes.GetHashCode()"/>
      Public Overrides Function GetHashCode() As Integer

        ' Hashes on Value when a colour is set and on Source otherwise; equal Attributes share
        ' both fields, so they always hash alike.
        If Not Value.IsEmpty Then

          Return Value.GetHashCode()

        Else

          Return Source.GetHashCode()

        End If

      End Function

      ''' <inheritdoc cref="Attributes.Equals(Object)"/>
      Public Overrides Overloads Function Equals(other As Object) As Boolean

        ' TryCast yields Nothing for other types, and the typed overload treats Nothing as
        ' unequal.
        Return Equals(TryCast(other, Attributes))

      End Function

      ''' <inheritdoc cref="System.IEquatable(Of T).Equals(T)"/>
      Public Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals

        If ReferenceEquals(Me, other) Then Return True
        If other Is Nothing Then Return False
        ' Both fields must match, so the same colour under two different sources counts as
        ' different.
        Return Equals(Me.Source, other.Source) AndAlso
              Equals(Me.Value, other.Value)

      End Function

#End Region

      ''' <summary> The color source of the object. </summary>
      Public Property Source As ObjectColorSource

      ''' <summary> The display color. Only valid if 
      ''' <see cref="Source"/> is <see cref="ObjectColorSource.ColorFromObject"/>. 
      ''' </summary>
      Public Property Value As Drawing.Color

      ''' <inheritdoc cref="Attributes.ToGoo"/>
      Public Overrides Function ToGoo() As IGH_Goo

        Return New GH_ObjectDisplayColor(Me)

      End Function

      ''' <inheritdoc cref="Attributes.Write(GH_IWriter)"/>
      Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean

        If Not MyBase.Write(writer) Then Return False

        ' ColorFromLayer is the fallback Read applies when the key is absent, so it is not
        ' written; likewise, an empty Value is skipped and Read restores Color.Empty.
        If Not Source = ObjectColorSource.ColorFromLayer Then writer.SetInt32("Source", CInt(Source))
        If Not Value.IsEmpty Then writer.SetDrawingColor("Value", Value)
        Return True

      End Function

      ''' <inheritdoc cref="Attributes.Read(GH_IReader)"/>
      Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean

        If Not MyBase.Read(reader) Then Return False
        Dim colorSource As Integer
        If reader.TryGetInt32("Source", colorSource) Then

          ' Casts the stored integer straight back to the enum, restoring whatever value Write
          ' stored with CInt.
          Source = CType(colorSource, Rhino.DocObjects.ObjectColorSource)

        Else

          Source = Rhino.DocObjects.ObjectColorSource.ColorFromLayer

        End If

        ' Value is a property passed by reference, so VB writes the read colour back through its
        ' setter; when the key is missing, the reset below makes it Color.Empty.
        If Not reader.TryGetDrawingColor("Value", Value) Then

          Value = Drawing.Color.Empty

        End If

        Return True

      End Function

    End Class

  End Class

End Namespace
