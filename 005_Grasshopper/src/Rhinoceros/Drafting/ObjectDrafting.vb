' Two Grasshopper value types wrap the settings Rhino uses for printing and drafting objects.
' ObjectDrafting holds an Attributes structure with five optional fields: print colour, linetype,
' linetype scale, print width and draw order. ObjectDraftingColor holds a Value pairing a plot
' colour source with a colour that counts only when the source is "from object". Each class wraps
' its structure, and the widening operators hand back shared By Layer, By Parent or By Display
' instances whenever the payload equals one of them. Payloads enter through ExtractFrom, Cast or
' the constructors, leave through CastTo, ToAttributes or ScriptVariable, and are persisted by
' Write and Read.
Option Strict On

Imports GH = Grasshopper
Imports Rh = Rhino
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Drafting

''' <summary>
''' Controls the attributes of an object for the purpose of producing technical
''' and illustrative drawings. The information includes line type, colour, 
''' scale, line width and draw order.
''' </summary>
<GH.Kernel.Types.TypeName("Drafting Attributes")>
<GH.Kernel.Types.TypeDescription("Rhino object drafting attributes")>
Public NotInheritable Class ObjectDrafting
  Inherits ModelValue

  ''' <summary>
  ''' An unset field is Nothing. Equality, hashing and serialization all treat the five fields one
  ''' by one.
  ''' </summary>
  Public Structure Attributes
    Implements GH_IO.GH_ISerializable

    ''' <summary>
    ''' XORs the hashes of the fields that are set, and unset fields add 0. Equals compares the same
    ''' five fields, so equal structures always hash alike.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
      Dim Comparer As IEqualityComparer = StructuralComparisons.StructuralEqualityComparer

      Return (If(_Color.HasValue, Comparer.GetHashCode(_Color), 0) Xor
              If(_Linetype.HasValue, Comparer.GetHashCode(_Linetype), 0) Xor
              If(_LineScale.HasValue, Comparer.GetHashCode(_LineScale), 0) Xor
              If(_LineWidth.HasValue, Comparer.GetHashCode(_LineWidth), 0) Xor
              If(_Order.HasValue, Comparer.GetHashCode(_Order), 0))
    End Function

    ''' <summary>
    ''' Anything that is not an Attributes, including Nothing, gives False.
    ''' </summary>
    Public Overrides Function Equals(other As Object) As Boolean
      Return TypeOf other Is Attributes AndAlso Me.Equals(DirectCast(other, Attributes))
    End Function

    Public Overloads Function Equals(other As Attributes) As Boolean
      Dim Comparer As IEqualityComparer = StructuralComparisons.StructuralEqualityComparer

      ' The fields are compared boxed, so two unset fields are equal, and a set field never equals
      ' an unset one.
      Return (Comparer.Equals(_Color, other._Color) AndAlso
              Comparer.Equals(_Linetype, other._Linetype) AndAlso
              Comparer.Equals(_LineScale, other._LineScale) AndAlso
              Comparer.Equals(_LineWidth, other._LineWidth) AndAlso
              Comparer.Equals(_Order, other._Order))
    End Function

    Public Property Color As ObjectDraftingColor.Value?
      Get
        Return _Color
      End Get
      Set
        _Color = Value
      End Set
    End Property

    Public Property Linetype As ObjectDraftingLinetype.Value?
      Get
        Return _Linetype
      End Get
      Set
        _Linetype = Value
      End Set
    End Property

    Public Property LineScale As Double?
      Get
        Return _LineScale
      End Get
      Set
        _LineScale = Value
      End Set
    End Property

    Public Property LineWidth As ObjectDraftingLineWidth.Value?
      Get
        Return _LineWidth
      End Get
      Set
        _LineWidth = Value
      End Set
    End Property

    Public Property Order As Integer?
      Get
        Return _Order
      End Get
      Set
        _Order = Value
      End Set
    End Property

    ''' <summary>
    ''' The three structured fields are written as chunks and the two scalars as plain values. The
    ''' keys must match the ones ReadContent looks up.
    ''' </summary>
    Private Function WriteContent(writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      ModelData.WriteChunk(writer, "Color", _Color)
      ModelData.WriteChunk(writer, "Linetype", _Linetype)
      ModelData.Write(writer, "LineScale", _LineScale)
      ModelData.WriteChunk(writer, "LineWidth", _LineWidth)
      ModelData.Write(writer, "Order", _Order)

      Return True
    End Function

    ''' <summary>
    ''' Reads the same five keys that WriteContent writes, with the same chunk or plain choice for
    ''' each.
    ''' </summary>
    Private Function ReadContent(reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      ModelData.ReadChunk(reader, "Color", _Color)
      ModelData.ReadChunk(reader, "Linetype", _Linetype)
      ModelData.Read(reader, "LineScale", _LineScale)
      ModelData.ReadChunk(reader, "LineWidth", _LineWidth)
      ModelData.Read(reader, "Order", _Order)

      Return True
    End Function

    Private _Color As ObjectDraftingColor.Value?
    Private _Linetype As ObjectDraftingLinetype.Value?
    Private _LineScale As Double?
    Private _LineWidth As ObjectDraftingLineWidth.Value?
    Private _Order As Integer?
  End Structure

  ''' <summary>
  ''' Delegates to the payload so that it agrees with Equals, which also compares only _Attributes.
  ''' </summary>
  Public Overrides Function GetHashCode() As Integer
    Return _Attributes.GetHashCode()
  End Function

  Public Overrides Function Equals(other As Object) As Boolean
    Dim Drafting = TryCast(other, ObjectDrafting)
    ' Returns False for Nothing or any other type before Drafting is used.
    If Not (TypeOf other Is ObjectDrafting) Then Return False

    Return Drafting._Attributes.Equals(_Attributes)
  End Function

  ''' <summary>
  ''' Attributes is a structure, so the caller gets a copy and cannot change this instance through
  ''' it.
  ''' </summary>
  Public Function ToAttributes() As Attributes
    Return _Attributes
  End Function

  ''' <summary>
  ''' Swaps the linetype for the result of its AsFrozen(True) only when that linetype reports
  ''' referenced data. If the linetype is unset or has no inner linetype, the null-conditional chain
  ''' is not True and Me is returned unchanged.
  ''' </summary>
  Protected Friend Function AsFrozen() As ObjectDrafting
    Dim Result = Me

    If Result.Linetype?.Linetype?.IsReferencedData() = True Then
      ' Attr is a copy, so this instance is never changed. The rebuilt value goes through the
      ' widening operator and may come back as a shared preset.
      Dim Attr = _Attributes

      Attr.Linetype = CType(DirectCast(Result.Linetype.Value.Linetype.AsFrozen(True), ModelLinetype), ObjectDraftingLinetype.Value)

      Result = CType(Attr, ObjectDrafting)
    End If

    Return Result
  End Function

  Public Sub New()
  End Sub

  ''' <summary>
  ''' Unlike the widening operator, this always makes a new instance, even when attributes equal a
  ''' preset.
  ''' </summary>
  Public Sub New(attributes As Attributes)
    _Attributes = attributes
  End Sub

  ''' <summary>
  ''' Scripts get the Attributes structure itself, by value, not this wrapper.
  ''' </summary>
  Protected Friend Overrides Function ScriptVariable() As Object
    Return _Attributes
  End Function

  ''' <summary>
  '''   Generates a string that provides details about the drafting attributes.
  ''' </summary>
  Public Function ToDetails() As String
    ' Each set attribute becomes one line, indented by two spaces, and the lines are joined with
    ' newlines. Unset attributes are left out, so a value with nothing set gives an empty string.
    Dim Details As New List(Of String)

    If Color.HasValue Then Details.Add($"Print Colour = {Color}")
    If LineWidth.HasValue Then Details.Add($"Print Width = {LineWidth}")
    If Linetype.HasValue Then Details.Add($"Linetype = {Linetype}")
    If LineScale.HasValue Then Details.Add($"Linetype Scale = {GH.Kernel.GH_Format.FormatDouble(LineScale.Value)}")
    ' The integer draw order is widened to Double so that it shares the number formatting used for
    ' the scale.
    If Order.HasValue Then Details.Add($"Draw Order = {GH.Kernel.GH_Format.FormatDouble(Order.Value)}")

    Return String.Join(Environment.NewLine,
                       Details.
                       Where(Function(x) Not String.IsNullOrWhiteSpace(x)).
                       Select(Function(x) $"  {x}"))
  End Function

  <ComponentModel.Browsable(False)>
  Public Overrides ReadOnly Property DisplayName As String
    Get
      ' Compares by value, not by reference. The result is "By Layer" or "By Parent" only when all
      ' five fields equal that preset, and "Custom" otherwise.
      Return If(Object.Equals(Me, ByLayer), "By Layer",
             If(Object.Equals(Me, ByParent), "By Parent",
             "Custom"))
    End Get
  End Property

  ''' <summary>
  ''' These read-only views return the payload fields as they are, and Nothing means the attribute
  ''' is unset.
  ''' </summary>
  Public ReadOnly Property Color As ObjectDraftingColor.Value?
    Get
      Return _Attributes.Color
    End Get
  End Property

  Public ReadOnly Property Linetype As ObjectDraftingLinetype.Value?
    Get
      Return _Attributes.Linetype
    End Get
  End Property

  Public ReadOnly Property LineScale As Double?
    Get
      Return _Attributes.LineScale
    End Get
  End Property

  Public ReadOnly Property LineWidth As ObjectDraftingLineWidth.Value?
    Get
      Return _Attributes.LineWidth
    End Get
  End Property

  Public ReadOnly Property Order As Integer?
    Get
      Return _Attributes.Order
    End Get
  End Property

  ''' <summary>
  ''' Shared presets: both have all five fields set, and only their three sources differ.
  ''' </summary>
  Friend Shared ReadOnly Property ByLayer As ObjectDrafting
    Get
      Return _ByLayer
    End Get
  End Property

  Friend Shared ReadOnly Property ByParent As ObjectDrafting
    Get
      Return _ByParent
    End Get
  End Property

  ''' <summary>
  ''' Returns the shared preset instance when the value matches one, so callers may receive an
  ''' object that others also hold. For example, attributes with only Color = By Layer set differ
  ''' from ByLayer in four fields and become a new "Custom" instance.
  ''' </summary>
  Public Shared Widening Operator CType(attributes As Attributes) As ObjectDrafting
    If attributes.Equals(ByLayer._Attributes) Then Return ByLayer
    If attributes.Equals(ByParent._Attributes) Then Return ByParent

    Return New ObjectDrafting(attributes)
  End Operator

  ''' <summary>
  ''' The branches are tried in order, so a T that several targets can be assigned to takes the
  ''' first match. For example, T = Object gets the print colour. Each of the three branches returns
  ''' True even when its attribute is unset, leaving target as Nothing.
  ''' </summary>
  Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
    If GetType(T).IsAssignableFrom(GetType(GH.Kernel.Types.GH_Colour)) Then
      Dim PrintColor = Color

      target = If(PrintColor Is Nothing, Nothing,
                  CType(CObj(New GH.Kernel.Types.GH_Colour(CType(PrintColor.Value.Color, System.Drawing.Color))), T))

      Return True
    ElseIf GetType(T).IsAssignableFrom(GetType(ModelLinetype)) Then
      Dim Linetype = Me.Linetype

      target = If(Linetype Is Nothing, Nothing, CType(CObj(Linetype.Value.Linetype), T))

      Return True
    ElseIf GetType(T).IsAssignableFrom(GetType(GH.Kernel.Types.GH_Number)) Then
      target = If(LineScale.HasValue, CType(CObj(New GH.Kernel.Types.GH_Number(LineScale.Value)), T), Nothing)

      Return True
    Else
      ' Any other target type is left to the base class.
      Return MyBase.CastTo(target)
    End If
  End Function

  ''' <summary>
  ''' Each recognised input fills exactly one field of a new Attributes, and the return conversion
  ''' then goes through the widening operator. An unrecognised input gives Nothing.
  ''' </summary>
  Public Shared Function Cast(source As Object) As ObjectDrafting
    If TypeOf source Is Attributes? Then
      ' A boxed nullable with a value boxes as the bare structure, so this branch catches a plain
      ' Attributes. Such input is returned whole rather than as a single field.
      Return CType(DirectCast(source, Attributes?), Attributes)
    ElseIf TypeOf source Is GH.Kernel.Types.GH_Colour Then
      Return New Attributes With
        {
          .Color = CType(CType(DirectCast(source, GH.Kernel.Types.GH_Colour).Value, ModelColor), ObjectDraftingColor.Value)
        }
    ElseIf TypeOf source Is ObjectDraftingColor Then
      Return New Attributes With
        {
          .Color = CType(CType(source, ObjectDraftingColor), ObjectDraftingColor.Value)
        }
    ElseIf TypeOf source Is ModelLinetype Then
      Return New Attributes With
        {
          .Linetype = CType(CType(source, ModelLinetype), ObjectDraftingLinetype.Value)
        }
    ElseIf TypeOf source Is ObjectDraftingLinetype Then
      Return New Attributes With
        {
          .Linetype = CType(CType(source, ObjectDraftingLinetype), ObjectDraftingLinetype.Value)
        }
    ElseIf TypeOf source Is GH.Kernel.Types.GH_Number Then
      ' A plain number is read as the linetype scale, never as the width or the draw order.
      Return New Attributes With
        {
          .LineScale = DirectCast(source, GH.Kernel.Types.GH_Number).Value
        }
    ElseIf TypeOf source Is ObjectDraftingLineWidth Then
      Return New Attributes With
        {
          .LineWidth = CType(CType(source, ObjectDraftingLineWidth), ObjectDraftingLineWidth.Value)
        }
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Collapses to a preset only when the plot colour, linetype and plot weight sources are all not
  ''' "from object", their numeric enum values are equal, the scale is exactly 1.0 and the display
  ''' order is 0. For example, all sources from layer with scale 1.0 and order 0 gives ByLayer,
  ''' while a scale of 0.99 gives a full Attributes.
  ''' </summary>
  Friend Shared Function ExtractFrom(attributes As Rh.DocObjects.ObjectAttributes, document As Rh.RhinoDoc) As ObjectDrafting
    Dim PlotColorSource = attributes.PlotColorSource
    Dim LinetypeSource = attributes.LinetypeSource
    Dim LinetypePatternScale = attributes.LinetypePatternScale
    Dim PlotWeightSource = attributes.PlotWeightSource
    Dim DisplayOrder = attributes.DisplayOrder

    If PlotColorSource <> Rh.DocObjects.ObjectPlotColorSource.PlotColorFromObject AndAlso
       LinetypeSource <> Rh.DocObjects.ObjectLinetypeSource.LinetypeFromObject AndAlso
       LinetypePatternScale = 1.0 AndAlso
       PlotWeightSource <> Rh.DocObjects.ObjectPlotWeightSource.PlotWeightFromObject AndAlso
       DisplayOrder = 0 AndAlso
       CInt(PlotColorSource) = CInt(LinetypeSource) AndAlso
       CInt(LinetypeSource) = CInt(PlotWeightSource) Then

      ' A source that passes the test above but is neither layer nor parent falls out of the
      ' Select, and a full Attributes is built.
      Select Case PlotColorSource
        Case Rh.DocObjects.ObjectPlotColorSource.PlotColorFromLayer
          Return ByLayer

        Case Rh.DocObjects.ObjectPlotColorSource.PlotColorFromParent
          Return ByParent
      End Select
    End If

    ' On this path every field is set, even those that match layer defaults. The linetype is
    ' resolved through ModelLinetype.ExtractFrom from the custom linetype, the document and the
    ' linetype index.
    Return New Attributes With
      {
        .Color = New ObjectDraftingColor.Value(PlotColorSource, CType(attributes.PlotColor, ModelColor)),
        .Linetype = New ObjectDraftingLinetype.Value(LinetypeSource, ModelLinetype.ExtractFrom(attributes.GetCustomLinetype(), document, attributes.LinetypeIndex)),
        .LineScale = attributes.LinetypePatternScale,
        .LineWidth = New ObjectDraftingLineWidth.Value(PlotWeightSource, attributes.PlotWeight),
        .Order = DisplayOrder
      }
  End Function

  ''' <summary>
  ''' Only the Attributes payload is persisted, through the base class helpers.
  ''' </summary>
  Protected Friend Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
    Return WriteValue(writer, _Attributes)
  End Function

  Protected Friend Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
    Return ReadValue(reader, _Attributes)
  End Function

  Private _Attributes As Attributes

  ''' <summary>
  ''' Because all five fields are set here, any Attributes with an unset field never matches a
  ''' preset.
  ''' </summary>
  Private Shared ReadOnly _ByLayer As New ObjectDrafting(New Attributes With
                                                         {
                                                           .Color = ObjectDraftingColor.Value.ByLayer,
                                                           .Linetype = ObjectDraftingLinetype.Value.ByLayer,
                                                           .LineScale = 1.0R,
                                                           .LineWidth = ObjectDraftingLineWidth.Value.ByLayer,
                                                           .Order = 0
                                                         })

  Private Shared ReadOnly _ByParent As New ObjectDrafting(New Attributes With
                                                          {
                                                            .Color = ObjectDraftingColor.Value.ByParent,
                                                            .Linetype = ObjectDraftingLinetype.Value.ByParent,
                                                            .LineScale = 1.0R,
                                                            .LineWidth = ObjectDraftingLineWidth.Value.ByParent,
                                                            .Order = 0
                                                          })
End Class

''' <summary>
''' Wraps a single Value, and the widening operator below returns shared presets for By Layer, By
''' Parent and By Display.
''' </summary>
<GH.Kernel.Types.TypeName("Print Colour")>
<GH.Kernel.Types.TypeDescription("Rhino object print colour")>
Public NotInheritable Class ObjectDraftingColor
  Inherits ModelValue

  ''' <summary>
  ''' The colour matters only when Source is PlotColorFromObject. For other sources the Color
  ''' property hides any stored colour, so it plays no part in ToString, Equals, GetHashCode or
  ''' CompareTo.
  ''' </summary>
  Public Structure Value
    Implements GH_IO.GH_ISerializable, IComparable

    ''' <summary>
    ''' Each preset is built through the enum widening operator, so its stored colour is left at its
    ''' default.
    ''' </summary>
    Public Shared ReadOnly Property ByLayer As Value = Rh.DocObjects.ObjectPlotColorSource.PlotColorFromLayer
    Public Shared ReadOnly Property ByParent As Value = Rh.DocObjects.ObjectPlotColorSource.PlotColorFromParent
    Public Shared ReadOnly Property ByDisplay As Value = Rh.DocObjects.ObjectPlotColorSource.PlotColorFromDisplay

    ''' <summary>
    ''' Returns Nothing for a source value that none of the four cases cover.
    ''' </summary>
    Public Overrides Function ToString() As String
      Select Case Source
        Case Rh.DocObjects.ObjectPlotColorSource.PlotColorFromLayer
          Return "By Layer"

        Case Rh.DocObjects.ObjectPlotColorSource.PlotColorFromObject
          Return GH.Kernel.GH_Format.FormatColour(CType(Color, System.Drawing.Color))

        Case Rh.DocObjects.ObjectPlotColorSource.PlotColorFromDisplay
          Return "By Display"

        Case Rh.DocObjects.ObjectPlotColorSource.PlotColorFromParent
          Return "By Parent"

        Case Else
          Return Nothing
      End Select
    End Function

    ''' <summary>
    ''' An undefined enum value is ignored, leaving the defaults. Choosing "from object" without a
    ''' colour stores black.
    ''' </summary>
    Public Sub New(source As Rh.DocObjects.ObjectPlotColorSource)
      If [Enum].IsDefined(GetType(Rh.DocObjects.ObjectPlotColorSource), source) Then
        _Source = source
        If source = Rh.DocObjects.ObjectPlotColorSource.PlotColorFromObject Then _Color = ModelColors.Black
      End If
    End Sub

    ''' <summary>
    ''' Giving a colour always makes the source "from object".
    ''' </summary>
    Public Sub New(color As ModelColor)
      _Source = Rh.DocObjects.ObjectPlotColorSource.PlotColorFromObject
      _Color = color
    End Sub

    ''' <summary>
    ''' An undefined source leaves both fields at their defaults, so the colour is dropped as well.
    ''' A colour given with any other defined source is stored but hidden by the Color property.
    ''' </summary>
    Public Sub New(source As Rh.DocObjects.ObjectPlotColorSource, color As ModelColor)
      If [Enum].IsDefined(GetType(Rh.DocObjects.ObjectPlotColorSource), source) Then
        _Source = source
        _Color = color
      End If
    End Sub

    ''' <summary>
    ''' Unlike the Color property, this returns the stored colour for every source.
    ''' </summary>
    Public Sub Deconstruct(<System.Runtime.InteropServices.Out> ByRef source As Rh.DocObjects.ObjectPlotColorSource, <System.Runtime.InteropServices.Out> ByRef value As ModelColor)
      source = _Source
      value = _Color
    End Sub

    Public ReadOnly Property Source As Rh.DocObjects.ObjectPlotColorSource
      Get
        Return _Source
      End Get
    End Property

    ''' <summary>
    ''' For sources other than "from object", this returns the default ModelColor.
    ''' </summary>
    Public ReadOnly Property Color As ModelColor
      Get
        Return If(_Source = Rh.DocObjects.ObjectPlotColorSource.PlotColorFromObject, _Color, Nothing)
      End Get
    End Property

    Public Shared Widening Operator CType(source As Rh.DocObjects.ObjectPlotColorSource) As Value
      Return New Value(source)
    End Operator

    ''' <summary>
    ''' Converting to the enum loses the colour.
    ''' </summary>
    Public Shared Widening Operator CType(value As Value) As Rh.DocObjects.ObjectPlotColorSource
      Return value.Source
    End Operator

    Public Shared Widening Operator CType(color As ModelColor) As Value
      Return New Value(color)
    End Operator

    Public Shared Widening Operator CType(value As Value) As ModelColor
      Return value.Color
    End Operator

    Public Overrides Function GetHashCode() As Integer
      ' Uses the Color property, so hidden colours do not change the hash, which keeps it
      ' consistent with Equals.
      Return Source.GetHashCode() Xor Color.GetHashCode()
    End Function

    ''' <summary>
    ''' Colour types are first turned into a "from object" Value, so they can equal only a "from
    ''' object" value with the same colour. Any other non-null type throws ArgumentException instead
    ''' of returning False.
    ''' </summary>
    Public Overrides Function Equals(other As Object) As Boolean
      If TypeOf other Is Value Then
        Return Me.Equals(DirectCast(other, Value))
      ElseIf TypeOf other Is ModelColor Then
        Return Me.Equals(CType(DirectCast(other, ModelColor), Value))
      ElseIf TypeOf other Is Rh.Display.Color4f Then
        Return Me.Equals(CType(CType(CType(other, Rh.Display.Color4f).AsSystemColor(), ModelColor), Value))
      ElseIf TypeOf other Is System.Drawing.Color Then
        Return Me.Equals(CType(CType(CType(other, System.Drawing.Color), ModelColor), Value))
      Else
        Throw New ArgumentException($"{GetType(Value).Name} can't be compared for equality with {other.GetType.Name}", NameOf(other))
      End If
    End Function

    Public Overloads Function Equals(other As Value) As Boolean
      Return (Source = other.Source AndAlso
              Color = other.Color)
    End Function

    ''' <summary>
    ''' Accepts the same colour types as Equals and converts them the same way before comparing.
    ''' </summary>
    Public Overloads Function CompareTo(other As Object) As Integer Implements IComparable.CompareTo
      If TypeOf other Is Value Then
        Return Me.CompareTo(DirectCast(other, Value))
      ElseIf TypeOf other Is ModelColor Then
        Return Me.CompareTo(CType(DirectCast(other, ModelColor), Value))
      ElseIf TypeOf other Is Rh.Display.Color4f Then
        Return Me.CompareTo(CType(CType(CType(other, Rh.Display.Color4f).AsSystemColor(), ModelColor), Value))
      ElseIf TypeOf other Is System.Drawing.Color Then
        Return Me.CompareTo(CType(CType(CType(other, System.Drawing.Color), ModelColor), Value))
      Else
        Throw New ArgumentException($"{GetType(Value).Name} can't be compared with {other.GetType.Name}", NameOf(other))
      End If
    End Function

    ''' <summary>
    ''' Sorts by SourceOrder first and then by colour. For example, ByLayer (1) against ByDisplay
    ''' (3) gives a negative result, while two "from object" values (both MaxValue) are ordered by
    ''' Color.CompareTo.
    ''' </summary>
    Public Overloads Function CompareTo(other As Value) As Integer
      Dim Result = SourceOrder.CompareTo(other.SourceOrder)

      Return If(Result <> 0, Result, Color.CompareTo(other.Color))
    End Function

    ''' <summary>
    ''' "From object" and undefined sources both rank Integer.MaxValue, after the three named
    ''' sources.
    ''' </summary>
    Private Function SourceOrder() As Integer
      Select Case _Source
        Case Rh.DocObjects.ObjectPlotColorSource.PlotColorFromLayer
          Return 1

        Case Rh.DocObjects.ObjectPlotColorSource.PlotColorFromParent
          Return 2

        Case Rh.DocObjects.ObjectPlotColorSource.PlotColorFromDisplay
          Return 3
      End Select

      Return Integer.MaxValue
    End Function

    ''' <summary>
    ''' The source key is skipped for By Layer because Read defaults a missing key to By Layer. The
    ''' colour chunk is written only for "from object".
    ''' </summary>
    Private Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      If _Source <> Rh.DocObjects.ObjectPlotColorSource.PlotColorFromLayer Then
        writer.SetInt32("Source", CInt(_Source))
      End If

      If _Source = Rh.DocObjects.ObjectPlotColorSource.PlotColorFromObject Then
        ModelData.WriteChunk(writer, "Color", _Color)
      End If

      Return True
    End Function

    Private Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      Dim Source As Integer

      ' A missing key reads as By Layer, which mirrors Write leaving the key out.
      If Not reader.TryGetInt32("Source", Source) Then Source = CInt(Rh.DocObjects.ObjectPlotColorSource.PlotColorFromLayer)

      If Source = CInt(Rh.DocObjects.ObjectPlotColorSource.PlotColorFromObject) Then
        _Source = Rh.DocObjects.ObjectPlotColorSource.PlotColorFromObject

        ModelData.ReadChunk(reader, "Color", _Color)
      Else
        ' An undefined integer falls back to By Layer and does not fail the read.
        If [Enum].IsDefined(GetType(Rh.DocObjects.ObjectPlotColorSource), Source) Then
          _Source = CType(Source, Rh.DocObjects.ObjectPlotColorSource)
        Else
          _Source = Rh.DocObjects.ObjectPlotColorSource.PlotColorFromLayer
        End If

        ' Resets any earlier colour so that a non-object source never keeps a stale one.
        _Color = Nothing
      End If

      Return True
    End Function

    Private _Source As Rh.DocObjects.ObjectPlotColorSource
    Private _Color As ModelColor
  End Structure

  ''' <summary>
  ''' Both GetHashCode and Equals delegate to _Value, so two wrappers agree exactly when their
  ''' Values do.
  ''' </summary>
  Public Overrides Function GetHashCode() As Integer
    Return _Value.GetHashCode()
  End Function

  Public Overrides Function Equals(other As Object) As Boolean
    Dim DraftingColor = TryCast(other, ObjectDraftingColor)
    ' Returns False for Nothing or any other type before DraftingColor is used.
    If Not (TypeOf other Is ObjectDraftingColor) Then Return False

    Return DraftingColor._Value.Equals(_Value)
  End Function

  Public Function ToAttributes() As Value
    Return _Value
  End Function

  Public Sub New()
  End Sub

  Public Sub New(value As Value)
    _Value = value
  End Sub

  Protected Friend Overrides Function ScriptVariable() As Object
    Return _Value
  End Function

  <ComponentModel.Browsable(False)>
  Public Overrides ReadOnly Property DisplayName As String
    Get
      Return _Value.ToString()
    End Get
  End Property

  Public ReadOnly Property Source As Rh.DocObjects.ObjectPlotColorSource
    Get
      Return _Value.Source
    End Get
  End Property

  ''' <summary>
  ''' Nothing unless the source is "from object", which sets it apart from Value.Color, which
  ''' returns a default colour instead.
  ''' </summary>
  Public ReadOnly Property Color As ModelColor?
    Get
      Return If(Me.Source = Rh.DocObjects.ObjectPlotColorSource.PlotColorFromObject, _Value.Color, New ModelColor?)
    End Get
  End Property

  ''' <summary>
  ''' Shared instances that the widening operator returns for the matching preset values.
  ''' </summary>
  Friend Shared ReadOnly Property ByLayer As ObjectDraftingColor
    Get
      Return _ByLayer
    End Get
  End Property

  Friend Shared ReadOnly Property ByParent As ObjectDraftingColor
    Get
      Return _ByParent
    End Get
  End Property

  Friend Shared ReadOnly Property ByDisplay As ObjectDraftingColor
    Get
      Return _ByDisplay
    End Get
  End Property

  Public Shared Widening Operator CType(data As ObjectDraftingColor) As Value
    Return data._Value
  End Operator

  ''' <summary>
  ''' Returns a preset instance when the value matches one, and a new wrapper otherwise.
  ''' </summary>
  Public Shared Widening Operator CType(data As Value) As ObjectDraftingColor
    If data.Equals(ByLayer._Value) Then Return ByLayer
    If data.Equals(ByParent._Value) Then Return ByParent
    If data.Equals(ByDisplay._Value) Then Return ByDisplay

    Return New ObjectDraftingColor(data)
  End Operator

  ''' <summary>
  ''' Colour and material targets succeed only for a "from object" source and return False
  ''' otherwise. An existing target is reused and filled through its CastFrom. GH_Colour is checked
  ''' first, so T = Object receives a colour.
  ''' </summary>
  Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
    If GetType(T).IsAssignableFrom(GetType(GH.Kernel.Types.GH_Colour)) Then
      If _Value.Source <> Rh.DocObjects.ObjectPlotColorSource.PlotColorFromObject Then Return False

      If target Is Nothing Then target = DirectCast(DirectCast(New GH.Kernel.Types.GH_Colour, Object), T)

      Return DirectCast(DirectCast(target, Object), GH.Kernel.Types.GH_Colour).CastFrom(
             CType(_Value.Color, System.Drawing.Color))
    ElseIf GetType(T).IsAssignableFrom(GetType(GH.Kernel.Types.GH_Material)) Then
      If _Value.Source <> Rh.DocObjects.ObjectPlotColorSource.PlotColorFromObject Then Return False

      If target Is Nothing Then target = DirectCast(DirectCast(New GH.Kernel.Types.GH_Material, Object), T)

      Return DirectCast(DirectCast(target, Object), GH.Kernel.Types.GH_Material).CastFrom(
             CType(_Value.Color, System.Drawing.Color))
    Else
      Return MyBase.CastTo(target)
    End If
  End Function

  ''' <summary>
  ''' A Value is wrapped through the widening operator, and a ModelColor becomes a "from object"
  ''' Value through the implicit conversion. Anything else is tried with GH_Convert.ToColor using
  ''' both primary and secondary conversions. Input that none of these accept gives Nothing.
  ''' </summary>
  Public Shared Function Cast(source As Object) As ObjectDraftingColor
    Dim DrawingColor As System.Drawing.Color

    If TypeOf source Is Value? Then
      Return CType(DirectCast(source, Value?), Value)
    ElseIf TypeOf source Is ModelColor? Then
      Dim Color = DirectCast(source, ModelColor?)

      Return If(Color.HasValue, New ObjectDraftingColor(Color.Value), Nothing)
    ElseIf GH.Kernel.GH_Convert.ToColor(source, DrawingColor, GH.Kernel.GH_Conversion.Both) Then
      Return New ObjectDraftingColor(CType(CType(DrawingColor, ModelColor), Value))
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Only the Value payload is persisted, through the base class helpers.
  ''' </summary>
  Protected Friend Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
    Return WriteValue(writer, _Value)
  End Function

  Protected Friend Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
    Return ReadValue(reader, _Value)
  End Function

  Private _Value As Value

  ''' <summary>
  ''' These are built from the Value presets, so each holds a source with a default colour.
  ''' </summary>
  Private Shared ReadOnly _ByLayer As New ObjectDraftingColor(Value.ByLayer)
  Private Shared ReadOnly _ByParent As New ObjectDraftingColor(Value.ByParent)
  Private Shared ReadOnly _ByDisplay As New ObjectDraftingColor(Value.ByDisplay)
End Class

End Namespace
