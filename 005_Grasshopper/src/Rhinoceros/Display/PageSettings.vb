' Describes a paper sheet as Grasshopper model data: an optional name, height, width and unit
' system. The nested Attributes class holds the values and handles text output, equality, hashing
' and serialisation. PageSettings wraps one Attributes instance and exposes its fields read-only.
' Equality and hashing go through IStructuralEquatable with comparers from EquivalenceComparisons,
' and Write and Read use the same property-name keys in the same order after the base class data.
' The widening conversion from Attributes lets the preset sheet sizes be written as object
' initialisers.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types
Imports Rhino.Display

Namespace Grasshopper.Rhinoceros.Display
  ''' <summary>
  ''' Represents paper settings.
  ''' </summary>
  <TypeName("Page Settings")>
  <TypeDescription("Rhino page settings")>
  Public NotInheritable Class PageSettings : Inherits ModelData
#Region "sdk"

#Region "Attributes"

    ''' <summary>
    ''' Represents the Attributes of the Model.
    ''' </summary>
    Public NotInheritable Class Attributes : Inherits ModelData.Attributes
      Implements IStructuralEquatable, IEquatable(Of Attributes), IEquivatable(Of Attributes)

      ''' <summary>
      ''' Gets or sets the PaperName of the Model.
      ''' </summary>
      Public Property PaperName As String

      ''' <summary>
      ''' Gets or sets the PaperHeight of the Model.
      ''' </summary>
      Public Property PaperHeight As Double?

      ''' <summary>
      ''' Gets or sets the PaperWidth of the Model.
      ''' </summary>
      Public Property PaperWidth As Double?

      ''' <summary>
      ''' Gets or sets the Units of the model.
      ''' </summary>
      Public Overloads Property Units As ModelUnitSystem.Value?

      ''' <summary>
      ''' Object.Equals uses the DefaultEquality comparer, whereas the typed Equals below uses
      ''' DefaultEquivalence, so the two overloads may disagree on the same pair.
      ''' </summary>
      Public Overrides Function Equals(other As Object) As Boolean
        Return Equals(other, EquivalenceComparisons.DefaultEquality)
      End Function

      ''' <summary>
      ''' Hashes with the same DefaultEquality comparer as Equals(Object) so the two stay
      ''' consistent.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Return GetHashCode(EquivalenceComparisons.DefaultEquality)
      End Function

      ''' <summary>
      ''' Falls back in order: the paper name, then a custom size when both dimensions are set, else
      ''' an empty string. Width is printed before height. With width 100, height 50 and a unit set,
      ''' each formatted number is followed by a narrow no-break space and the unit symbol, inside
      ''' "Custom (… x …)".
      ''' </summary>
      Public Overrides Function ToString() As String
        If Not String.IsNullOrEmpty(PaperName) Then
          Return PaperName
        ElseIf PaperHeight IsNot Nothing AndAlso PaperWidth IsNot Nothing Then
          Dim suf As String = If(Units Is Nothing, String.Empty, $"{ChrW(&H202F)}{Units.Value.Symbol}")
          Return $"Custom ({GH_Format.FormatDouble(PaperWidth.Value)}{suf} x {GH_Format.FormatDouble(PaperHeight.Value)}{suf})"
        Else
          Return String.Empty
        End If
      End Function

      ''' <summary>
      ''' XOR of the four field hashes. Because XOR ignores order, attributes whose height and width
      ''' values are swapped hash alike, while Equals still tells them apart.
      ''' </summary>
      Protected Overloads Function GetHashCode(comparer As IEqualityComparer) As Integer Implements IStructuralEquatable.GetHashCode
        Return comparer.GetHashCode(PaperName) Xor
               comparer.GetHashCode(PaperHeight) Xor
               comparer.GetHashCode(PaperWidth) Xor
               comparer.GetHashCode(Units)
      End Function
      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function
      Protected Overloads Function Equals(other As Object, comparer As IEqualityComparer) As Boolean Implements IStructuralEquatable.Equals
        ' A non-Attributes argument becomes Nothing through TryCast, so the comparison returns
        ' False.
        Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function
      ''' <summary>
      ''' All four fields must match under the given comparer, which decides how strict each
      ''' comparison is.
      ''' </summary>
      Friend Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        If other Is Nothing Then Return False
        Return comparer.Equivalents(PaperName, other.PaperName) AndAlso
               comparer.Equivalents(PaperHeight, other.PaperHeight) AndAlso
               comparer.Equivalents(PaperWidth, other.PaperWidth) AndAlso
               comparer.Equivalents(Units, other.Units)
      End Function

      ''' <summary>
      ''' Lists only the dimensions and units that are set, one per line with a two-space indent.
      ''' The paper name is not included, and when nothing is set the result is an empty string.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim details As List(Of String) = New List(Of String)()
        If PaperHeight IsNot Nothing Then details.Add($"Height = {GH_Format.FormatDouble(PaperHeight.Value)}")
        If PaperWidth IsNot Nothing Then details.Add($"Width = {GH_Format.FormatDouble(PaperWidth.Value)}")
        If Units IsNot Nothing Then details.Add($"Units = {If(Units Is Nothing, String.Empty, Units.Value.Name)}")

        Dim result As IEnumerable(Of String) = details.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) "  " + x)
        Return String.Join(Environment.NewLine, result)
      End Function

      ''' <summary>
      ''' The new PageSettings wraps this instance itself, not a clone.
      ''' </summary>
      Public Overrides Function ToModelData() As ModelData
        Return New PageSettings(Me)
      End Function
      ''' <summary>
      ''' Base data is written first, and a base failure stops the write. Each field is keyed by its
      ''' property name, with Units stored as a chunk.
      ''' </summary>
      Protected Friend Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If Not MyBase.Write(writer) Then Return False
#Disable Warning BC42016
        Call ModelData.Write(writer, NameOf(PaperName), PaperName)
        Call ModelData.Write(writer, NameOf(PaperHeight), PaperHeight)
        Call ModelData.Write(writer, NameOf(PaperWidth), PaperWidth)
        Call ModelData.WriteChunk(Of ModelUnitSystem.Value)(writer, NameOf(Units), Units)
#Enable Warning BC42016
        Return True
      End Function

      ''' <summary>
      ''' Reads the same keys in the same order as Write, and again stops if the base read fails.
      ''' </summary>
      Protected Friend Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.Read(reader) Then Return False
#Disable Warning BC42016
        Call ModelData.Read(reader, NameOf(PaperName), PaperName)
        Call ModelData.Read(reader, NameOf(PaperHeight), PaperHeight)
        Call ModelData.Read(reader, NameOf(PaperWidth), PaperWidth)
        Call ModelData.ReadChunk(Of ModelUnitSystem.Value)(reader, NameOf(Units), Units)
#Enable Warning BC42016
        Return True
      End Function
    End Class

#End Region

#Region "Properties"

    ''' <summary>
    ''' A shared instance with every field unset, used by the parameterless constructor and as the
    ''' default attributes.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As Attributes = New Attributes()
    ''' <summary>
    ''' Narrows the base Attribs to this nested type, so the stored attributes must be a
    ''' PageSettings.Attributes.
    ''' </summary>
    Protected Overloads Property Attribs As Attributes
      Get
        Return CType(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property


    ''' <summary>
    ''' Returns the result of Clone() on the attributes rather than the instance held here.
    ''' </summary>
    Public Overloads Function ToAttributes() As Attributes
      Return DirectCast(Attribs.Clone(), Attributes)
    End Function

    ''' <summary>
    ''' These properties only read from Attribs and PageSettings has no public setter, so different
    ''' values require a new Attributes.
    ''' </summary>
    Public ReadOnly Property PaperName As String
      Get
        Return Attribs.PaperName
      End Get
    End Property
    Public ReadOnly Property PaperHeight As Double?
      Get
        Return Attribs.PaperHeight
      End Get
    End Property
    Public ReadOnly Property PaperWidth As Double?
      Get
        Return Attribs.PaperWidth
      End Get
    End Property
    Public Overloads ReadOnly Property Units As ModelUnitSystem.Value?
      Get
        Return Attribs.Units
      End Get
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' Without arguments, every instance shares the one static default Attributes object.
    ''' </summary>
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub
    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    ''' <summary>
    ''' Nothing converts to Nothing; otherwise the attributes are wrapped. This conversion lets each
    ''' preset below be assigned straight from an Attributes initialiser.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Attributes) As PageSettings
      Return If(attributes Is Nothing, Nothing, New PageSettings(attributes))
    End Operator
#End Region

#End Region

#Region "rvt3dm"

#Region "Constants"

    ''' <summary>
    ''' ISO sizes in millimetres, with PaperHeight holding the short side and PaperWidth the long
    ''' one; for A0 that is 841 by 1189. Each name puts a narrow no-break space before its unit, and
    ''' each preset is created once.
    ''' </summary>
    Friend Shared ReadOnly Property A0 As PageSettings = New Attributes() With {.PaperName = $"A0 (841{ChrW(&H202F)}mm x 1189{ChrW(&H202F)}mm)", .PaperHeight = 841.0, .PaperWidth = 1189.0, .Units = ModelUnitSystem.Value.Millimeters}
    Friend Shared ReadOnly Property A1 As PageSettings = New Attributes() With {.PaperName = $"A1 (594{ChrW(&H202F)}mm x 841{ChrW(&H202F)}mm)", .PaperHeight = 594.0, .PaperWidth = 841.0, .Units = ModelUnitSystem.Value.Millimeters}
    Friend Shared ReadOnly Property A2 As PageSettings = New Attributes() With {.PaperName = $"A2 (420{ChrW(&H202F)}mm x 594{ChrW(&H202F)}mm)", .PaperHeight = 420.0, .PaperWidth = 594.0, .Units = ModelUnitSystem.Value.Millimeters}
    Friend Shared ReadOnly Property A3 As PageSettings = New Attributes() With {.PaperName = $"A3 (297{ChrW(&H202F)}mm x 420{ChrW(&H202F)}mm)", .PaperHeight = 297.0, .PaperWidth = 420.0, .Units = ModelUnitSystem.Value.Millimeters}
    Friend Shared ReadOnly Property A4 As PageSettings = New Attributes() With {.PaperName = $"A4 (210{ChrW(&H202F)}mm x 297{ChrW(&H202F)}mm)", .PaperHeight = 210.0, .PaperWidth = 297.0, .Units = ModelUnitSystem.Value.Millimeters}
    Friend Shared ReadOnly Property A5 As PageSettings = New Attributes() With {.PaperName = $"A5 (148{ChrW(&H202F)}mm x 210{ChrW(&H202F)}mm)", .PaperHeight = 148.0, .PaperWidth = 210.0, .Units = ModelUnitSystem.Value.Millimeters}
    ''' <summary>
    ''' Inch presets follow the same short-side-as-height convention, and the doubled quote marks
    ''' put a literal inch sign into each name.
    ''' </summary>
    Friend Shared ReadOnly Property Legal As PageSettings = New Attributes() With {.PaperName = "Legal (8.5"" x 14"")", .PaperHeight = 8.5, .PaperWidth = 14.0, .Units = ModelUnitSystem.Value.Inches}
    Friend Shared ReadOnly Property Letter As PageSettings = New Attributes() With {.PaperName = "Letter (8.5"" x 11"")", .PaperHeight = 8.5, .PaperWidth = 11.0, .Units = ModelUnitSystem.Value.Inches}
    Friend Shared ReadOnly Property Tabloid As PageSettings = New Attributes() With {.PaperName = "Tabloid (11"" x 17"")", .PaperHeight = 11.0, .PaperWidth = 17.0, .Units = ModelUnitSystem.Value.Inches}
    Friend Shared ReadOnly Property ArchA As PageSettings = New Attributes() With {.PaperName = "Arch A (9"" x 12"")", .PaperHeight = 9.0, .PaperWidth = 12.0, .Units = ModelUnitSystem.Value.Inches}
    Friend Shared ReadOnly Property ArchB As PageSettings = New Attributes() With {.PaperName = "Arch B (12"" x 18"")", .PaperHeight = 12.0, .PaperWidth = 18.0, .Units = ModelUnitSystem.Value.Inches}
    Friend Shared ReadOnly Property ArchC As PageSettings = New Attributes() With {.PaperName = "Arch C (18"" x 24"")", .PaperHeight = 18.0, .PaperWidth = 24.0, .Units = ModelUnitSystem.Value.Inches}
    Friend Shared ReadOnly Property ArchD As PageSettings = New Attributes() With {.PaperName = "Arch D (24"" x 36"")", .PaperHeight = 24.0, .PaperWidth = 36.0, .Units = ModelUnitSystem.Value.Inches}
    Friend Shared ReadOnly Property ArchE As PageSettings = New Attributes() With {.PaperName = "Arch E (36"" x 48"")", .PaperHeight = 36.0, .PaperWidth = 48.0, .Units = ModelUnitSystem.Value.Inches}
    Friend Shared ReadOnly Property ArchE1 As PageSettings = New Attributes() With {.PaperName = "Arch E1 (30"" x 42"")", .PaperHeight = 30.0, .PaperWidth = 42.0, .Units = ModelUnitSystem.Value.Inches}

#End Region

#End Region
  End Class
End Namespace
