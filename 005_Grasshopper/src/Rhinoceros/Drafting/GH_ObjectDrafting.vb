' Wraps Rhino object drafting settings (print colour, linetype, linetype scale, print width and
' draw order) as Grasshopper goo, and also defines a numeric print-width goo. Each setting lives
' in a nullable field of the Attributes structure, and a null field means that setting is not
' specified. GH_ObjectDrafting holds one Attributes by value and exposes its fields through
' read-only properties. ExtractFrom turns Rhino ObjectAttributes into this type and returns shared
' By Layer or By Parent instances when the attributes match those presets exactly; DisplayName
' depends on that identity. CastTo and PreferredCast move single settings to and from colour,
' linetype and number goo, and Write and Read serialize the structure field by field.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports GH_IO
Imports GH_IO.Serialization
Imports Rhino.DocObjects
Imports System.Runtime.InteropServices

Namespace Grasshopper.Rhinoceros.Drafting
''' <summary>
''' Represents a Grasshopper print width type.
''' </summary>
<TypeName("Print Width"), TypeDescription("Rhino model print width")>
Public NotInheritable Class GH_ModelLineWidth
  Inherits GH_Number

#Region "Members"

  ''' <summary>
  ''' Hash and equality depend only on the numeric Value, so two widths with the same number are
  ''' interchangeable as keys.
  ''' </summary>
  Public Overrides Function GetHashCode() As Integer
    Return Value.GetHashCode
  End Function
  Public Overrides Function Equals(ByVal other As Object) As Boolean
    Return Equals(TryCast(other, GH_ModelLineWidth))
  End Function
  Public Overloads Function Equals(ByVal other As GH_ModelLineWidth) As Boolean
    If ReferenceEquals(Me, other) Then
      Return True
    End If
    Return If(other Is Nothing,
              False,
              Value = other.Value)
  End Function
  ''' <summary>
  ''' Maps the width to text by range: any negative value reads "No Print", exactly 0 reads
  ''' "Default", values up to 0.0001 read "Hairline", and larger values are formatted numbers. For
  ''' example, -1 gives "No Print", 0.00005 gives "Hairline" and 0.35 gives its formatted number.
  ''' </summary>
  Public Overrides Function ToString() As String
    If Value < 0.0 Then
      Return "No Print"
    End If
    If Value = 0.0 Then
      Return "Default"
    End If
    If Value <= 0.0001 Then
      Return "Hairline"
    End If
    Return GH_Format.FormatDouble(Value)
  End Function

#End Region

#Region "Properties"

  Public Overrides ReadOnly Property TypeDescription As String
    Get
      Return "Rhino model print width"
    End Get
  End Property
  Public Overrides ReadOnly Property TypeName As String
    Get
      Return "Print Width"
    End Get
  End Property

#End Region

#Region "Constructors"

  Public Sub New()
  End Sub
  Public Sub New(ByVal value As Double)
    MyBase.New(value)
  End Sub
  Public Overrides Function Duplicate() As IGH_Goo
    Return New GH_ModelLineWidth(Value)
  End Function

#End Region

#Region "Methods"

  ''' <summary>
  ''' Accepts anything GH_Convert can turn into a double under both primary and secondary
  ''' conversion; the base number cast is tried only when that fails.
  ''' </summary>
  Public Overrides Function CastFrom(ByVal source As Object) As Boolean
    Dim number As Double = Nothing
    If GH_Convert.ToDouble(source, number, GH_Conversion.Both) Then
      Value = number
      Return True
    End If
    Return MyBase.CastFrom(source)
  End Function

#End Region

End Class

''' <summary>
''' Represents a Grasshopper drafting attributes type.
''' </summary>
<TypeName("Drafting Attributes"), TypeDescription("Rhino object drafting attributes")>
Public NotInheritable Class GH_ObjectDrafting
  Inherits GH_ModelValue

  ''' <summary>
  ''' Every field is nullable, so an Attributes can describe a partial set of drafting settings; a
  ''' default instance has all five fields null.
  ''' </summary>
  Public Structure Attributes
    Implements GH_ISerializable

#Region "Members"

    ''' <summary>
    ''' Combines the five field hashes with XOR through the structural comparer, which matches the
    ''' field-by-field test in Equals, so equal attributes hash alike.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
      With StructuralComparisons.StructuralEqualityComparer
        Return .GetHashCode(_Color) _
            Xor .GetHashCode(_Linetype) _
            Xor .GetHashCode(_LineScale) _
            Xor .GetHashCode(_LineWidth) _
            Xor .GetHashCode(_Order)
      End With
    End Function
    Public Overrides Function Equals(ByVal other As Object) As Boolean
      Return Equals(If(TypeOf other Is Attributes,
                       DirectCast(other, Attributes),
                       Nothing))
    End Function
    ''' <summary>
    ''' Two attributes are equal only when all five nullable fields match, with null equal only to
    ''' null.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As Attributes) As Boolean
      With StructuralComparisons.StructuralEqualityComparer
        Return .Equals(_Color, other._Color) _
           AndAlso .Equals(_Linetype, other._Linetype) _
           AndAlso .Equals(_LineScale, other._LineScale) _
           AndAlso .Equals(_LineWidth, other._LineWidth) _
           AndAlso .Equals(_Order, other._Order)
      End With
    End Function

    Private _Color As GH_ObjectDraftingColor.Value?
    Private _Linetype As GH_ObjectDraftingLinetype.Value?
    Private _LineScale As Double?
    Private _LineWidth As GH_ObjectDraftingLineWidth.Value?
    Private _Order As Integer?

#End Region

#Region "Methods"

#Region "IO"
    ''' <summary>
    ''' Each field is stored under its own key. Struct-valued fields go through WriteValue and plain
    ''' nullable numbers through Write, and Read must use the same keys and helpers to restore them.
    ''' </summary>
    Private Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      GH_ModelData.WriteValue(writer, "Color", _Color)
      GH_ModelData.WriteValue(writer, "Linetype", _Linetype)
      GH_ModelData.Write(writer, "LineScale", _LineScale)
      GH_ModelData.WriteValue(writer, "LineWidth", _LineWidth)
      GH_ModelData.Write(writer, "Order", _Order)
      Return True
    End Function
    Private Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      GH_ModelData.ReadValue(reader, "Color", _Color)
      GH_ModelData.ReadValue(reader, "Linetype", _Linetype)
      GH_ModelData.Read(reader, "LineScale", _LineScale)
      GH_ModelData.ReadValue(reader, "LineWidth", _LineWidth)
      GH_ModelData.Read(reader, "Order", _Order)
      Return True
    End Function
#End Region

#End Region

#Region "Properties"

    Public Property Color() As GH_ObjectDraftingColor.Value?
      Get
        Return _Color
      End Get
      Set(ByVal value As GH_ObjectDraftingColor.Value?)
        _Color = value
      End Set
    End Property
    Public Property Linetype() As GH_ObjectDraftingLinetype.Value?
      Get
        Return _Linetype
      End Get
      Set(ByVal value As GH_ObjectDraftingLinetype.Value?)
        _Linetype = value
      End Set
    End Property
    Public Property LineScale() As Double?
      Get
        Return _LineScale
      End Get
      Set(ByVal value As Double?)
        _LineScale = value
      End Set
    End Property
    Public Property LineWidth() As GH_ObjectDraftingLineWidth.Value?
      Get
        Return _LineWidth
      End Get
      Set(ByVal value As GH_ObjectDraftingLineWidth.Value?)
        _LineWidth = value
      End Set
    End Property
    Public Property Order() As Integer?
      Get
        Return _Order
      End Get
      Set(ByVal value As Integer?)
        _Order = value
      End Set
    End Property

#End Region

  End Structure

#Region "Constructors"

  ''' <summary>
  ''' Builds the two presets once: every source points to the layer, or every source to the parent,
  ''' with scale 1 and draw order 0. These are the same values ExtractFrom tests for before
  ''' returning a preset. Each Attributes is wrapped through the widening conversion on assignment.
  ''' </summary>
  Shared Sub New()
    _DraftingByLayer = New Attributes With {
      .Color = GH_ObjectDraftingColor.Value.ByLayer,
      .Linetype = GH_ObjectDraftingLinetype.Value.ByLayer,
      .LineScale = 1.0,
      .LineWidth = GH_ObjectDraftingLineWidth.Value.ByLayer,
      .Order = 0
    }
    _DraftingByParent = New Attributes With {
      .Color = GH_ObjectDraftingColor.Value.ByParent,
      .Linetype = GH_ObjectDraftingLinetype.Value.ByParent,
      .LineScale = 1.0,
      .LineWidth = GH_ObjectDraftingLineWidth.Value.ByParent,
      .Order = 0
    }
  End Sub

  Public Sub New()
  End Sub
  Public Sub New(ByVal attributes As Attributes)
    _Attributes = attributes
  End Sub

#End Region

#Region "Static"

  ''' <summary>
  ''' Shared presets. DisplayName recognizes them by reference, so only these exact instances
  ''' display as By Layer or By Parent.
  ''' </summary>
  Private Shared ReadOnly _DraftingByLayer As GH_ObjectDrafting
  Private Shared ReadOnly _DraftingByParent As GH_ObjectDrafting

  Friend Shared ReadOnly Property DraftingByLayer As GH_ObjectDrafting
    Get
      Return _DraftingByLayer
    End Get
  End Property
  Friend Shared ReadOnly Property DraftingByParent As GH_ObjectDrafting
    Get
      Return _DraftingByParent
    End Get
  End Property

  ''' <summary>
  ''' Lets an Attributes value stand wherever a GH_ObjectDrafting is expected by wrapping a copy of
  ''' the structure in a new instance.
  ''' </summary>
  Public Shared Widening Operator CType(ByVal attributes As Attributes) As GH_ObjectDrafting
    Return New GH_ObjectDrafting(attributes)
  End Operator

#End Region

#Region "Members"

  Private _Attributes As Attributes

#End Region

#Region "Methods"

  Public Function ToAttributes() As Attributes
    Return _Attributes
  End Function

  Protected Friend Overrides Function ScriptVariable() As Object
    Return _Attributes
  End Function

  ''' <summary>
  ''' Picks the conversion by testing whether T can hold each goo type in turn, so a broad T such as
  ''' IGH_Goo or Object always gets the print colour. Each matched branch returns True even when the
  ''' setting is null, leaving target as Nothing. A print colour whose source is not the object
  ''' itself yields the default ModelColor converted to a colour.
  ''' </summary>
  Public Overloads Overrides Function CastTo(Of T)(<Out> ByRef target As T) As Boolean
    If GetType(T).IsAssignableFrom(GetType(GH_Colour)) Then
      Dim printColor = Me.Color
      target = If(Me.Color Is Nothing,
        Nothing,
        CType(CObj(New GH_Colour(CType(printColor.Value.Color, System.Drawing.Color))), T))
      Return True
    ElseIf GetType(T).IsAssignableFrom(GetType(GH_ModelLinetype)) Then
      Dim draftLinetype = Me.Linetype
      target = CType(CObj(draftLinetype?.Linetype), T)
      Return True
    ElseIf GetType(T).IsAssignableFrom(GetType(GH_Number)) Then
      target = If(Me.LineScale.HasValue,
        CType(CObj(New GH_Number(Me.LineScale.Value)), T),
        Nothing)
      Return True
    Else
      Return MyBase.CastTo(target)
    End If
  End Function
  ''' <summary>
  ''' Builds an Attributes with a single setting from the first matching source type, tested in this
  ''' order: boxed Attributes, GH_Colour (becoming an object-sourced print colour),
  ''' GH_ObjectDraftingColor, GH_ModelLinetype, then GH_Number as linetype scale. Anything else
  ''' gives Nothing. After the first test the source must be non-null, because its GetType is
  ''' called.
  ''' </summary>
  Public Overloads Shared Function PreferredCast(ByVal source As Object) As GH_ObjectDrafting
    If TypeOf source Is System.Nullable(Of Attributes) Then
      Dim psource = DirectCast(source, System.Nullable(Of Attributes))
      Return CType(If(psource, Nothing), GH_ObjectDrafting)
    ElseIf GetType(GH_Colour).IsAssignableFrom(source.GetType) Then
      Dim [pattributes] = New Attributes()
      [pattributes].Color = CType(CType(DirectCast(source, GH_Colour).Value, ModelColor), GH_ObjectDraftingColor.Value)
      Return CType([pattributes], GH_ObjectDrafting)
    ElseIf GetType(GH_ObjectDraftingColor).IsAssignableFrom(source.GetType) Then
      Dim [pattributes] = New Attributes()
      [pattributes].Color = CType(DirectCast(source, GH_ObjectDraftingColor), GH_ObjectDraftingColor.Value)
      Return CType([pattributes], GH_ObjectDrafting)
    ElseIf GetType(GH_ModelLinetype).IsAssignableFrom(source.GetType) Then
      Dim [pattributes] = New Attributes()
      [pattributes].Linetype = CType(DirectCast(source, GH_ModelLinetype), GH_ObjectDraftingLinetype.Value)
      Return CType([pattributes], GH_ObjectDrafting)
    ElseIf GetType(GH_Number).IsAssignableFrom(source.GetType) Then
      Dim [pattributes] = New Attributes()
      [pattributes].LineScale = DirectCast(source, GH_Number).Value
      Return CType([pattributes], GH_ObjectDrafting)
    Else
      Return Nothing
    End If
  End Function

#Region "Utility functions"
  ''' <summary>
  ''' Returns a shared preset only when the attributes follow one source throughout. Colour,
  ''' linetype and width must all inherit rather than come from the object, their source enums must
  ''' share one numeric value, scale must be 1 and draw order 0. For example, all three from layer
  ''' with scale 1 and order 0 gives DraftingByLayer, while the same attributes with scale 2 fall
  ''' through. A shared source other than parent or layer also falls through to a new custom
  ''' instance.
  ''' </summary>
  Friend Shared Function ExtractFrom(ByVal attributes As Rhino.DocObjects.ObjectAttributes, ByVal document As Rhino.RhinoDoc) As GH_ObjectDrafting
    Dim colorSource As ObjectPlotColorSource = attributes.PlotColorSource
    Dim linetypeSource As ObjectLinetypeSource = attributes.LinetypeSource
    Dim linetypescale As Double = attributes.LinetypePatternScale
    Dim width As ObjectPlotWeightSource = attributes.PlotWeightSource
    Dim displayOrder = attributes.DisplayOrder

    If colorSource <> ObjectPlotColorSource.PlotColorFromObject _
   AndAlso linetypeSource <> ObjectLinetypeSource.LinetypeFromObject _
   AndAlso linetypescale = 1.0 _
   AndAlso width <> ObjectPlotWeightSource.PlotWeightFromObject _
   AndAlso displayOrder = 0 _
   AndAlso CInt(colorSource) = CInt(linetypeSource) _
   AndAlso CInt(linetypeSource) = CInt(width) Then
      Select Case colorSource
        Case ObjectPlotColorSource.PlotColorFromParent
          Return GH_ObjectDrafting.DraftingByParent
        Case ObjectPlotColorSource.PlotColorFromLayer
          Return GH_ObjectDrafting.DraftingByLayer
      End Select
    End If

    ' Otherwise copies every setting, so all five fields are set. Each source is kept together
    ' with the object's own plot colour, its linetype looked up by index in the document, and its
    ' plot weight.
    Return New Attributes With {
         .Color = New GH_ObjectDraftingColor.Value(colorSource, CType(attributes.PlotColor, ModelColor)),
         .Linetype = New GH_ObjectDraftingLinetype.Value(linetypeSource, GH_ModelLinetype.FromIndex(document, attributes.LinetypeIndex)),
         .LineScale = attributes.LinetypePatternScale,
         .LineWidth = New GH_ObjectDraftingLineWidth.Value(width, attributes.PlotWeight),
         .Order = displayOrder
       }
  End Function
#End Region

#Region "IO"
  Protected Friend Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
    Return WriteValue(writer, _Attributes)
  End Function
  Protected Friend Overrides Function Read(ByVal reader As GH_IReader) As Boolean
    Return ReadValue(reader, _Attributes)
  End Function
#End Region

#End Region

#Region "Properties"

  Public ReadOnly Property Color() As GH_ObjectDraftingColor.Value?
    Get
      Return _Attributes.Color
    End Get
  End Property
  Public ReadOnly Property Linetype() As GH_ObjectDraftingLinetype.Value?
    Get
      Return _Attributes.Linetype
    End Get
  End Property
  Public ReadOnly Property LineScale() As Double?
    Get
      Return _Attributes.LineScale
    End Get
  End Property
  Public ReadOnly Property LineWidth() As GH_ObjectDraftingLineWidth.Value?
    Get
      Return _Attributes.LineWidth
    End Get
  End Property
  Public ReadOnly Property Order() As Integer?
    Get
      Return _Attributes.Order
    End Get
  End Property

  ''' <summary>
  ''' Identity, not equality, decides the name: an instance built separately with preset values
  ''' still reads Custom.
  ''' </summary>
  <System.ComponentModel.Browsable(False)>
  Public Overrides ReadOnly Property DisplayName As String
    Get
      If ReferenceEquals(Me, DraftingByLayer) Then
        Return "By Layer"
      End If
      If ReferenceEquals(Me, DraftingByParent) Then
        Return "By Parent"
      End If
      Return "Custom"
    End Get
  End Property

  ''' <summary>
  ''' Lists only the settings that are set, one per line, each indented two spaces; an instance with
  ''' no settings gives an empty string. Draw order is widened to a double for formatting.
  ''' </summary>
  Public Function ToDetails() As String
    Dim x As New List(Of String)
    If (Color.HasValue) Then
      x.Add(String.Format("Print Colour = {0}", Color))
    End If
    If (LineWidth.HasValue) Then
      x.Add(String.Format("Print Width = {0}", LineWidth))
    End If
    If (Linetype.HasValue) Then
      x.Add(String.Format("Linetype = {0}", Linetype))
    End If
    If (LineScale.HasValue) Then
      x.Add(String.Format("Linetype Scale = {0}", GH_Format.FormatDouble(LineScale.Value)))
    End If
    If (Order.HasValue) Then
      x.Add(String.Format("Draw Order = {0}", GH_Format.FormatDouble(Order.Value)))
    End If
    Return String.Join(Environment.NewLine,
      x.Where(Function(rec) Not String.IsNullOrWhiteSpace(rec)).Select(Function(rec) "  " & rec))
  End Function

#End Region

End Class

End Namespace
