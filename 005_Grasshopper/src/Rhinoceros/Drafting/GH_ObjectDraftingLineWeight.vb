' Wraps a Rhino object's print width as Grasshopper goo. It pairs a weight source with a numeric
' weight that matters when the source is the object itself. Doubles arrive through the widening
' conversion or through CastFrom, and always become an object-sourced weight. CastTo hands the
' number back out only for that source. Write leaves out the by-layer source and a zero weight,
' and Read restores both as defaults, so the stored form stays minimal.
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Drafting
  ''' <summary>
  ''' Represents a Rhino object's print width.
  ''' </summary>
  <TypeName("Print Width")>
  <TypeDescription("Rhino object print width")>
  Public NotInheritable Class GH_ObjectDraftingLineWeight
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
    Public ReadOnly Property Source As ObjectPlotWeightSource
      Get
        Return Attribs.Source
      End Get
    End Property

    <ComponentModel.Browsable(False)>
    Public ReadOnly Property Value As Double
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


    Public Overloads Shared Widening Operator CType(ByVal attributes As Attributes) As GH_ObjectDraftingLineWeight
      If attributes Is Nothing Then Return Nothing
      Return New GH_ObjectDraftingLineWeight(attributes)
    End Operator

    ''' <summary>
    ''' Builds an Attributes, which the Attributes conversion above widens into the goo. The weight
    ''' stays at 0.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(ByVal source As ObjectPlotWeightSource) As GH_ObjectDraftingLineWeight
      Return New Attributes With {.Source = source}
    End Operator

    ''' <summary>
    ''' Any double, including zero or a negative number, becomes an object-sourced weight. For
    ''' example, 0 later reads as "By Linetype" and -1 as "No Print".
    ''' </summary>
    Public Overloads Shared Widening Operator CType(ByVal value As Double) As GH_ObjectDraftingLineWeight
      Return New Attributes With {.Source = ObjectPlotWeightSource.PlotWeightFromObject, .Value = value}
    End Operator

    Protected Overrides Function CastFrom(ByVal source As Object) As Boolean
      Dim weight As Double
      If GH_Convert.ToDouble(source, weight, GH_Conversion.Both) Then
        Attribs = New Attributes With {.Source = ObjectPlotWeightSource.PlotWeightFromObject, .Value = weight}
        Return True
      Else
        Return MyBase.CastFrom(source)
      End If
    End Function

    ''' <summary>
    ''' Reports success for any T that can hold a GH_Number, but fills target only for an
    ''' object-sourced weight. For layer or parent sources it returns True and leaves target
    ''' untouched.
    ''' </summary>
    Protected Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      If GetType(T).IsAssignableFrom(GetType(GH_Number)) Then
        If Source = ObjectPlotWeightSource.PlotWeightFromObject Then target = DirectCast(CType(New GH_Number(Value), Object), T)
        Return True
      Else
        Return MyBase.CastTo(Of T)(target)
      End If
    End Function

    Public Class Attributes
      Inherits GH_ModelData.Attributes
      Implements IEquatable(Of Attributes)

      Private _Source As ObjectPlotWeightSource
      ''' <summary>
      ''' Zero is both the default weight and the value Write leaves out.
      ''' </summary>
      Private _Value As Double = 0

      Public Sub New()
      End Sub

      ''' <summary>
      ''' For an object source, the weight is checked in order: below zero, exactly zero, up to
      ''' 0.0001, and then anything larger. For example, -1 gives "No Print", 0 gives "By Linetype",
      ''' 0.00005 gives "Hairline" and 0.35 is formatted as a number. Any other source value gives
      ''' Nothing.
      ''' </summary>
      Public Overrides Function ToString() As String
        Select Case Source
          Case ObjectPlotWeightSource.PlotWeightFromLayer : Return "By Layer"
          Case ObjectPlotWeightSource.PlotWeightFromParent : Return "By Parent"
          Case ObjectPlotWeightSource.PlotWeightFromObject
            If Value < 0 Then Return "No Print"
            If Value = 0 Then Return "By Linetype"
            If Value <= 0.0001 Then Return "Hairline"
            Return GH_Format.FormatDouble(Value)
          Case Else : Return Nothing
        End Select
      End Function

      ''' <summary>
      ''' Combines both fields, so attributes that Equals treats as equal always hash alike.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Return Source.GetHashCode() Xor Value.GetHashCode()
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

      Public Property Source As ObjectPlotWeightSource
        Get
          Return _Source
        End Get
        Set(value As ObjectPlotWeightSource)
          _Source = value
        End Set
      End Property
      Public Property Value As Double
        Get
          Return _Value
        End Get
        Set(value As Double)
          _Value = value
        End Set
      End Property

      Public Overloads Overrides Function ToGoo() As IGH_Goo
        Return New GH_ObjectDraftingLineWeight(Me)
      End Function

      Protected Friend Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
        If Not (MyBase.Write(writer)) Then Return False
        ' A record holding only base data reads back as by-layer with weight 0.
        If Source <> ObjectPlotWeightSource.PlotWeightFromLayer Then writer.SetInt32("Source", CInt(Source))
        If Value <> 0 Then writer.SetDouble("Value", Value)
        Return True
      End Function
      Protected Friend Overrides Function Read(ByVal reader As GH_IReader) As Boolean
        If Not (MyBase.Read(reader)) Then Return False
        Dim index As Integer

        ' Any stored integer is cast to the enum as it is. A missing key falls back to by-layer,
        ' mirroring Write.
        If reader.TryGetInt32("Source", index) Then Source = CType(index, ObjectPlotWeightSource) Else Source = ObjectPlotWeightSource.PlotWeightFromLayer
        ' The weight is read into the backing field. If the key is missing, it is reset to 0.
        If Not (reader.TryGetDouble("Value", _Value)) Then Value = 0
        Return True
      End Function
    End Class

  End Class
End Namespace
