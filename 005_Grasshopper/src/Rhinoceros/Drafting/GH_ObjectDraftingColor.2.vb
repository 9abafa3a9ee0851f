' Wraps a Rhino object's print colour as Grasshopper goo. It pairs a source, which says where the
' colour comes from, with an explicit colour that matters when the source is the object itself. An
' empty colour stands for "by layer" throughout. The Drawing.Color conversion and CastFrom both
' map an empty colour to PlotColorFromLayer, and any other colour to PlotColorFromObject with that
' value. Write leaves out the by-layer source and an empty colour, and Read restores both as its
' defaults.
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Drafting
  ''' <summary>
  ''' Represents a Rhino object's print colour.
  ''' </summary>
  <TypeName("Print Colour")>
  <TypeDescription("Rhino object print colour")>
  Public NotInheritable Class GH_ObjectDraftingColor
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

    ''' <summary>
    ''' One shared default instance: by-layer source, empty colour.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes

    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property


    <ComponentModel.Browsable(False)>
    Public ReadOnly Property Source As ObjectPlotColorSource
      Get
        Return Attribs.Source
      End Get
    End Property

    <ComponentModel.Browsable(False)>
    Public ReadOnly Property Value As Drawing.Color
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


    Public Overloads Shared Widening Operator CType(ByVal attributes As Attributes) As GH_ObjectDraftingColor
      If attributes Is Nothing Then Return Nothing
      Return New GH_ObjectDraftingColor(attributes)
    End Operator

    ''' <summary>
    ''' Builds an Attributes, which the Attributes conversion above then widens into the goo. The
    ''' colour stays empty.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(ByVal source As ObjectPlotColorSource) As GH_ObjectDraftingColor
      Return New Attributes With {.Source = source}
    End Operator

    Public Overloads Shared Widening Operator CType(ByVal value As Drawing.Color) As GH_ObjectDraftingColor
      If value.IsEmpty Then
        Return New Attributes With {.Source = ObjectPlotColorSource.PlotColorFromLayer}
      Else
        Return New Attributes With {.Source = ObjectPlotColorSource.PlotColorFromObject, .Value = value}
      End If
    End Operator

    ''' <summary>
    ''' Accepts anything GH_Convert.ToColor can turn into a colour under GH_Conversion.Both. An
    ''' empty result becomes by-layer, and a non-empty colour becomes an object colour holding that
    ''' value.
    ''' </summary>
    Protected Overrides Function CastFrom(ByVal source As Object) As Boolean
      Dim color As Drawing.Color
      If GH_Convert.ToColor(source, color, GH_Conversion.Both) Then
        If color.IsEmpty Then
          Attribs = New Attributes With {.Source = ObjectPlotColorSource.PlotColorFromLayer}
        Else
          Attribs = New Attributes With {.Source = ObjectPlotColorSource.PlotColorFromObject, .Value = color}
        End If
        Return True
      Else
        Return MyBase.CastFrom(source)
      End If
    End Function

    ''' <summary>
    ''' Reports success for any T that can hold a GH_Colour, but fills target only when the colour
    ''' comes from the object. For by-layer, by-parent or by-display the call returns True and
    ''' leaves target as it was passed in.
    ''' </summary>
    Protected Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GetType(GH_Colour)) Then
        If Source = ObjectPlotColorSource.PlotColorFromObject Then target = DirectCast(CType(New GH_Colour(Value), Object), T)
        Return True
      Else
        Return MyBase.CastTo(Of T)(target)
      End If
    End Function

    Public Class Attributes
      Inherits GH_ModelData.Attributes
      Implements IEquatable(Of Attributes)

      Private _Source As ObjectPlotColorSource
      Private _Value As Drawing.Color

      Public Sub New()
      End Sub

      ''' <summary>
      ''' Any Source value outside the four handled cases gives Nothing instead of text.
      ''' </summary>
      Public Overrides Function ToString() As String
        Select Case Source
          Case ObjectPlotColorSource.PlotColorFromLayer : Return "By Layer"
          Case ObjectPlotColorSource.PlotColorFromParent : Return "By Parent"
          Case ObjectPlotColorSource.PlotColorFromDisplay : Return "By Display"
          Case ObjectPlotColorSource.PlotColorFromObject : Return GH_Format.FormatColour(Value)
          Case Else : Return Nothing
        End Select
      End Function

      ''' <summary>
      ''' Equal attributes always share the same Value, so hashing the colour when it is set stays
      ''' consistent with Equals. An empty colour falls back to the source's hash.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        If Not Value.IsEmpty Then Return Value.GetHashCode()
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

      Public Property Source As ObjectPlotColorSource
        Get
          Return _Source
        End Get
        Set(value As ObjectPlotColorSource)
          _Source = value
        End Set
      End Property
      Public Property Value As Drawing.Color
        Get
          Return _Value
        End Get
        Set(value As Drawing.Color)
          _Value = value
        End Set
      End Property

      Public Overloads Overrides Function ToGoo() As IGH_Goo
        Return New GH_ObjectDraftingColor(Me)
      End Function

      Protected Friend Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
        If Not (MyBase.Write(writer)) Then Return False
        ' Leaving out the by-layer source and an empty colour keeps the stored record small. Read
        ' must treat a missing key as those same defaults for a round trip to return equal
        ' attributes.
        If Source <> ObjectPlotColorSource.PlotColorFromLayer Then writer.SetInt32("Source", CInt(Source))
        If Not Value.IsEmpty Then writer.SetDrawingColor("Value", Value)
        Return True
      End Function
      Protected Friend Overrides Function Read(ByVal reader As GH_IReader) As Boolean
        If Not (MyBase.Read(reader)) Then Return False
        Dim index As Integer

        ' Any stored integer is cast to the enum as it is. A number outside the handled cases is
        ' therefore kept, and ToString later shows it as Nothing.
        If reader.TryGetInt32("Source", index) Then Source = CType(index, ObjectPlotColorSource) Else Source = ObjectPlotColorSource.PlotColorFromLayer
        ' The colour is read into the backing field. If the key is missing, the colour is reset to
        ' empty, which matches what Write leaves out.
        If Not (reader.TryGetDrawingColor("Value", _Value)) Then Value = Drawing.Color.Empty
        Return True
      End Function
    End Class

  End Class
End Namespace
