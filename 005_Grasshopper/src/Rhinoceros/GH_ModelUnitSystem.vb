' Wraps a Rhino unit system as Grasshopper model data. The nested Value structure stores three
' things: either a concrete unit system or a model/page space placeholder packed into one integer,
' an optional display name, and an optional meters-per-unit override in which zero means the
' unit's standard size. Factor, MetersPerUnit, Symbol, ToString and the two conversion methods all
' derive their results from those fields. The outer class holds one Value, exposes its parts
' read-only, can build one from a document's model or page settings, and serializes through the
' Value's own reader and writer. The shared Format, FormatRatio and Rationalize helpers turn a
' base unit and its scale into display text.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros
  ''' <summary>
  ''' Represents a Rhino unit system.
  ''' </summary>
  <TypeName("Unit System")>
  <TypeDescription("Rhino Unit System")>
  Public NotInheritable Class GH_ModelUnitSystem : Inherits GH_ModelValue

    ''' <summary>
    ''' Immutable from outside, since every setter is private. Instances are built through the
    ''' constructors or the shared presets.
    ''' </summary>
    Public Structure Value : Implements GH_IO.GH_ISerializable, IComparable

      Public Shared ReadOnly Property Unset As Value = New Value(Rhino.UnitSystem.Unset)
      ''' <summary>
      ''' DocumentUnits and ModelUnits differ only by Name, so Equals tells them apart. CompareTo
      ''' does not, because both report a NaN MetersPerUnit.
      ''' </summary>
      Friend Shared ReadOnly Property DocumentUnits As Value = New Value(ActiveSpace.ModelSpace, "Document Units")
      Public Shared ReadOnly Property ModelUnits As Value = New Value(ActiveSpace.ModelSpace)
      Public Shared ReadOnly Property PageUnits As Value = New Value(ActiveSpace.PageSpace)
      Public Shared ReadOnly Property None As Value = New Value(Rhino.UnitSystem.None)
      ''' <summary>
      ''' Pixels and None share the same base system and differ only by Name.
      ''' </summary>
      Friend Shared ReadOnly Property Pixels As Value = New Value(Rhino.UnitSystem.None, "Pixels")
      Public Shared ReadOnly Property Meters As Value = New Value(Rhino.UnitSystem.Meters)
      Public Shared ReadOnly Property Millimeters As Value = New Value(Rhino.UnitSystem.Millimeters)
      Public Shared ReadOnly Property Feet As Value = New Value(Rhino.UnitSystem.Feet)
      Public Shared ReadOnly Property Inches As Value = New Value(Rhino.UnitSystem.Inches)

      Public Overrides Function GetHashCode() As Integer
        Dim comparer = StructuralComparisons.StructuralEqualityComparer
        ' Hashes the same four parts that Equals compares, so values that compare equal hash
        ' alike.
        Return comparer.GetHashCode(Me.Name) Xor
               comparer.GetHashCode(Me.ActiveSpace) Xor
               comparer.GetHashCode(Me.BaseSystem) Xor
               comparer.GetHashCode(Me.MetersPerUnit)
      End Function
      Public Overrides Function Equals(other As Object) As Boolean
        If Not (TypeOf other Is Value) Then Return False
        Return Me.Equals(DirectCast(other, Value))
      End Function
      Public Overloads Function Equals(other As Value) As Boolean
        Dim comparer = StructuralComparisons.StructuralEqualityComparer
        ' Compares the derived MetersPerUnit, not the raw override. Feet with no override and Feet
        ' with an explicit 0.3048 therefore compare equal.
        Return comparer.Equals(Me.Name, other.Name) AndAlso
               comparer.Equals(Me.ActiveSpace, other.ActiveSpace) AndAlso
               comparer.Equals(Me.BaseSystem, other.BaseSystem) AndAlso
               comparer.Equals(Me.MetersPerUnit, other.MetersPerUnit)
      End Function
      Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' Any non-Value argument, including Nothing, throws rather than being ordered.
        If Not (TypeOf obj Is Value) Then Throw New ArgumentException()
        Return CompareTo(DirectCast(obj, Value))
      End Function
      Public Function CompareTo(other As Value) As Integer
        ' Orders by physical size only. Name, space and base system are ignored, so CompareTo can
        ' return 0 where Equals is False.
        Return Me.MetersPerUnit.CompareTo(other.MetersPerUnit)
      End Function

      Public Overrides Function ToString() As String
        ' The checks run in a fixed order: an undefined enum first, then an explicit name, then
        ' space placeholders, then the scaled unit name.
        If Not System.Enum.IsDefined(GetType(Rhino.UnitSystem), Me.BaseSystem) Then Return "<Invalid>"
        If Me.Name IsNot Nothing Then Return Me.Name

        If Me.BaseSystem = Rhino.UnitSystem.Unset Then
          If Me.ActiveSpace = ActiveSpace.ModelSpace Then Return "Model Units"
          If Me.ActiveSpace = ActiveSpace.PageSpace Then Return "Page Units"
          Return "<Unset>"
        End If

        ' A zero override means the standard size, so the base name alone suffices. A custom
        ' system with no stored size has nothing meaningful to show.
        If _MetersPerUnit = 0 Then
          If Me.BaseSystem = Rhino.UnitSystem.CustomUnits Then Return "??"
          Return GH_ModelUnitSystem.Format(Me.BaseSystem)
        End If

        ' A custom unit's factor is already in meters, so it is labelled in meters. For example, a
        ' custom 0.25 m unit rationalizes to 1/4 and shows as "1/4 Meters" when that text is the
        ' shorter form.
        Dim unitName = If(Me.BaseSystem = Rhino.UnitSystem.CustomUnits,
          GH_ModelUnitSystem.Format(Rhino.UnitSystem.Meters),
          GH_ModelUnitSystem.Format(Me.BaseSystem)
        )
        If Me.Factor = 1 Then Return unitName
        Return GH_ModelUnitSystem.FormatRatio(Me.Factor) & " " & unitName
      End Function

      Public ReadOnly Property Symbol As String
        Get
          If Me.BaseSystem = Rhino.UnitSystem.Unset Then Return String.Empty
          If Me.BaseSystem = Rhino.UnitSystem.None Then Return String.Empty

          Select Case Me.BaseSystem
            ' Custom units map to "m" because their factor is expressed in meters.
            Case Rhino.UnitSystem.CustomUnits : Return "m"
            Case Rhino.UnitSystem.Angstroms : Return "Å"
            Case Rhino.UnitSystem.AstronomicalUnits : Return "AU"
            Case Rhino.UnitSystem.Centimeters : Return "cm"
            Case Rhino.UnitSystem.Decimeters : Return "dm"
            Case Rhino.UnitSystem.Dekameters : Return "dam"
            Case Rhino.UnitSystem.Feet : Return "ft"
            Case Rhino.UnitSystem.Gigameters : Return "Gm"
            Case Rhino.UnitSystem.Hectometers : Return "hm"
            Case Rhino.UnitSystem.Inches : Return "in"
            Case Rhino.UnitSystem.Kilometers : Return "km"
            Case Rhino.UnitSystem.LightYears : Return "ly"
            Case Rhino.UnitSystem.Megameters : Return "Mm"
            Case Rhino.UnitSystem.Meters : Return "m"
            Case Rhino.UnitSystem.Microinches : Return "µin"
            Case Rhino.UnitSystem.Microns : Return "µm"
            Case Rhino.UnitSystem.Miles : Return "mi"
            Case Rhino.UnitSystem.Millimeters : Return "mm"
            Case Rhino.UnitSystem.Mils : Return "mil"
            Case Rhino.UnitSystem.Nanometers : Return "nm"
            Case Rhino.UnitSystem.NauticalMiles : Return "nmi"
            Case Rhino.UnitSystem.Parsecs : Return "pc"
            Case Rhino.UnitSystem.PrinterPicas : Return "pica"
            Case Rhino.UnitSystem.PrinterPoints : Return "pt"
            Case Rhino.UnitSystem.Yards : Return "yd"
          End Select

          ' Any defined unit not listed above falls through to an empty symbol.
          Return String.Empty
        End Get
      End Property

      Public ReadOnly Property Name As String
      ''' <summary>
      ''' A non-negative value is a Rhino.UnitSystem code. A negative value is the negated
      ''' ActiveSpace. One field therefore holds only one of the two, and a space placeholder always
      ''' reads back with BaseSystem Unset.
      ''' </summary>
      Private _System As Integer
      Public Property ActiveSpace As ActiveSpace
        Get
          If _System >= 0 Then
            Return ActiveSpace.None
          Else
            Return CType(-_System, ActiveSpace)
          End If
        End Get
        Private Set(value As ActiveSpace)
          If Not (System.Enum.IsDefined(GetType(ActiveSpace), value)) Then _System = ActiveSpace.None
          If Me.ActiveSpace = value Then Return
          ' Storing the negated space makes BaseSystem read Unset, so the following Factor
          ' assignment is ignored by its setter.
          _System = -CInt(value)
          Me.Factor = Double.NaN
        End Set
      End Property
      Public Property BaseSystem As Rhino.UnitSystem
        Get
          ' Negative codes belong to space placeholders, which have no concrete unit.
          If _System < 0 Then Return Rhino.UnitSystem.Unset
          Return CType(CByte(_System), Rhino.UnitSystem)
        End Get
        Private Set(value As Rhino.UnitSystem)
          If Not (System.Enum.IsDefined(GetType(Rhino.UnitSystem), value)) Then _System = Rhino.UnitSystem.Unset
          If Me.BaseSystem = value Then Return
          _System = CInt(value)
        End Set
      End Property
      Private _MetersPerUnit As Double
      ''' <summary>
      ''' Gives the size as a multiple of the base unit's standard size. For example, Feet with an
      ''' override of 0.6096 m gives 0.6096 / 0.3048 = 2. A zero override always gives 1.
      ''' </summary>
      Public Property Factor As Double
        Get
          Select Case Me.BaseSystem
            Case Rhino.UnitSystem.None
              ' For None and CustomUnits there is no standard size to divide by, so the factor is
              ' the stored size itself.
              Return If(_MetersPerUnit = 0, 1, Me.MetersPerUnit)
            Case Rhino.UnitSystem.CustomUnits
              Return If(_MetersPerUnit = 0, 1, Me.MetersPerUnit)
            Case Rhino.UnitSystem.Unset
              Return Double.NaN
            Case Else
              Return If(_MetersPerUnit = 0, 1, Me.MetersPerUnit / RhinoMath.MetersPerUnit(Me.BaseSystem))
          End Select
        End Get
        Private Set(value As Double)
          Select Case Me.BaseSystem
            Case Rhino.UnitSystem.None
              Me.MetersPerUnit = value
              Return
            Case Rhino.UnitSystem.CustomUnits
              Me.MetersPerUnit = value
              Return
            Case Rhino.UnitSystem.Unset
              Return
            Case Else
              ' This is the inverse of the getter: a factor of 2 on Feet stores 0.6096 meters per
              ' unit.
              Me.MetersPerUnit = value * RhinoMath.MetersPerUnit(Me.BaseSystem)
              Return
          End Select
        End Set
      End Property
      Public Property MetersPerUnit As Double
        Get
          If Me.BaseSystem = Rhino.UnitSystem.Unset Then Return Double.NaN
          If Me.BaseSystem = Rhino.UnitSystem.None Then Return Double.NaN
          ' A zero override falls back to Rhino's standard size for the base unit.
          If _MetersPerUnit = 0 Then Return RhinoMath.MetersPerUnit(Me.BaseSystem)

          Return _MetersPerUnit
        End Get
        Private Set(value As Double)
          If Me.BaseSystem = Rhino.UnitSystem.Unset Then Return
          If Me.BaseSystem = Rhino.UnitSystem.None Then Return
          ' Sizes are kept non-negative. Unset and None never store a size.
          _MetersPerUnit = Math.Abs(value)
        End Set
      End Property

      Public Sub New(activeSpace As ActiveSpace, Optional name As String = Nothing)
        Me.Name = name
        Me.ActiveSpace = activeSpace
      End Sub
      Public Sub New(unitSystem As Rhino.UnitSystem, Optional name As String = Nothing)
        Me.Name = name
        Me.BaseSystem = unitSystem
      End Sub
      Public Sub New(unitSystem As Rhino.UnitSystem, name As String, factor As Double)
        Me.Name = name
        Me.BaseSystem = unitSystem
        ' A custom system given a NaN factor gets 1, which means 1 meter per unit. Other systems
        ' take the factor as given.
        Me.Factor = If(unitSystem <> Rhino.UnitSystem.CustomUnits OrElse Not Double.IsNaN(factor), factor, 1)
      End Sub
      Public Sub New(other As Value,
                     Optional name As String = Nothing,
                     Optional factor As Double? = Nothing)
        ' Copies the raw fields so that a zero override stays "standard size" instead of being
        ' frozen to a number.
        Me.Name = other.Name
        Me._System = other._System
        Me._MetersPerUnit = other._MetersPerUnit

        If name IsNot Nothing Then Me.Name = name

        If factor.HasValue Then
          ' The factor scales the source's effective size. For example, Feet with factor 3 stores
          ' 0.9144 m, whose Factor then reads 3.
          Me._MetersPerUnit = other.MetersPerUnit * factor.Value
          ' A NaN or zero factor marks the copy as Unset. The computed raw size is kept as is.
          If Double.IsNaN(factor.Value) OrElse factor.Value = 0 Then Me.BaseSystem = Rhino.UnitSystem.Unset
        End If
      End Sub
      ''' <summary>
      ''' Returns a standard Rhino unit plus a multiplier. Custom units become Meters with the
      ''' factor in meters, for example a custom 0.25 m unit gives Meters with factor 0.25.
      ''' </summary>
      Public Function ToNonCustomUnitSystem(<Runtime.InteropServices.Out> ByRef factor As Double) As Rhino.UnitSystem
        factor = 1
        If Me.BaseSystem = Rhino.UnitSystem.Unset Then Return Rhino.UnitSystem.Unset
        factor = Me.Factor
        If Me.BaseSystem = Rhino.UnitSystem.CustomUnits Then Return Rhino.UnitSystem.Meters
        Return Me.BaseSystem
      End Function
      ''' <summary>
      ''' Folds the scale into meters. Meters with factor 1 stays Meters, while Feet with factor 1
      ''' gives 0.3048, which is not 1, and so becomes CustomUnits with 0.3048 meters per unit.
      ''' </summary>
      Public Function ToUnitSystem(<Runtime.InteropServices.Out> ByRef meterPerUnit As Double) As Rhino.UnitSystem
        meterPerUnit = 1
        If Me.BaseSystem = Rhino.UnitSystem.Unset Then Return Rhino.UnitSystem.Unset

        meterPerUnit = Me.Factor * RhinoMath.UnitScale(Me.BaseSystem, Rhino.UnitSystem.Meters)
        If meterPerUnit <> 1 Then Return Rhino.UnitSystem.CustomUnits
        Return Me.BaseSystem
      End Function

      Private Function GH_IO_GH_ISerializable_Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
        GH_ModelData.Write(writer, "Name", Me.Name)
        ' Default values are written as empty entries, which the reader maps back to None, Unset
        ' and a zero override.
        GH_ModelData.Write(Of ActiveSpace)(writer, "ActiveSpace", If(Me.ActiveSpace = ActiveSpace.None, CType(Nothing, ActiveSpace?), Me.ActiveSpace))
        GH_ModelData.Write(Of Rhino.UnitSystem)(writer, "BaseSystem", If(Me.BaseSystem = Rhino.UnitSystem.Unset, CType(Nothing, Rhino.UnitSystem?), Me.BaseSystem))
        GH_ModelData.Write(writer, "MetersPerUnit", If(_MetersPerUnit = 0, CType(Nothing, Double?), Me.MetersPerUnit))
        Return True
      End Function
      Private Function GH_IO_GH_ISerializable_Read(reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
        ' Name is read-only, so the reader assigns its backing field directly.
        GH_ModelData.Read(reader, "Name", _Name)
        Dim space As ActiveSpace? = Nothing
        GH_ModelData.Read(Of ActiveSpace)(reader, "ActiveSpace", space)
        ' ActiveSpace must be restored before BaseSystem. When no base system was stored, the
        ' Unset assignment matches the placeholder's Unset reading and returns early, so the space
        ' survives.
        Me.ActiveSpace = space.GetValueOrDefault()
        Dim units As Rhino.UnitSystem? = Nothing
        GH_ModelData.Read(Of Rhino.UnitSystem)(reader, "BaseSystem", units)
        Me.BaseSystem = If(units, Rhino.UnitSystem.Unset)
        Dim scale As Double? = Nothing
        GH_ModelData.Read(reader, "MetersPerUnit", scale)
        ' Assigned raw and last, so the setters' own side effects cannot change it. A missing
        ' entry restores the zero standard-size marker.
        _MetersPerUnit = scale.GetValueOrDefault()
        Return True
      End Function

    End Structure

    ''' <summary>
    ''' The single value this data item wraps. The outer properties only read from it.
    ''' </summary>
    Private _Value As Value

    Public Overrides Function TooltipString() As String
      ' The ratio and symbol are added only for named values with a real base unit and a defined
      ' size, such as a document's named custom units.
      If Me.BaseSystem <> Rhino.UnitSystem.Unset AndAlso
         Me.BaseSystem <> Rhino.UnitSystem.None AndAlso
         Not String.IsNullOrEmpty(Me.Name) AndAlso Not Double.IsNaN(Me.MetersPerUnit) Then

        Return $"{Me.TypeName} : {Me.DisplayName} ({GH_ModelUnitSystem.FormatRatio(Me.Factor)} {_Value.Symbol})"
      End If
      Return $"{Me.TypeName} : {Me.DisplayName}"
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' An Unset value has a NaN factor, which is not infinite, so it still counts as valid.
        Return System.Enum.IsDefined(GetType(Rhino.UnitSystem), Me.BaseSystem) AndAlso
               Me.Factor <> Double.PositiveInfinity AndAlso Me.Factor <> Double.NegativeInfinity
      End Get
    End Property
    <ComponentModel.Browsable(False)>
    Public Overrides ReadOnly Property DisplayName As String
      Get
        Return _Value.ToString()
      End Get
    End Property
    Public ReadOnly Property Name As String
      Get
        Return _Value.Name
      End Get
    End Property
    Public ReadOnly Property BaseSystem As Rhino.UnitSystem
      Get
        Return _Value.BaseSystem
      End Get
    End Property
    Public ReadOnly Property Factor As Double
      Get
        Return _Value.Factor
      End Get
    End Property
    Public ReadOnly Property MetersPerUnit As Double
      Get
        Return _Value.MetersPerUnit
      End Get
    End Property
    Public ReadOnly Property ActiveSpace As ActiveSpace
      Get
        Return _Value.ActiveSpace
      End Get
    End Property

    Public Sub New()
    End Sub
    Public Sub New(attributes As Value)
      _Value = attributes
    End Sub
    ''' <summary>
    ''' Without a document, model space defaults to meters and page space to millimeters. Any other
    ''' space throws.
    ''' </summary>
    Public Sub New(space As ActiveSpace, doc As RhinoDoc)
      If doc Is Nothing Then
        Select Case space
          Case ActiveSpace.ModelSpace
            _Value = New Value(Rhino.UnitSystem.Meters)
          Case ActiveSpace.PageSpace
            _Value = New Value(Rhino.UnitSystem.Millimeters)
          Case Else : Throw New ArgumentException(NameOf(space))
        End Select
        Return
      End If

      If space = ActiveSpace.None Then
        ' None resolves to whichever space the document's views currently show.
        space = If(doc.Views.ModelSpaceIsActive, ActiveSpace.ModelSpace, ActiveSpace.PageSpace)
      End If

      Select Case space
        Case ActiveSpace.ModelSpace, ActiveSpace.PageSpace
          Dim us = CType(If(space = ActiveSpace.ModelSpace, doc.ModelUnitSystem, doc.PageUnitSystem), Rhino.UnitSystem)
          Dim customName = String.Empty, customFact = 1.0
          ' For custom units the document's factor is inverted into meters per unit. For example,
          ' 100 gives 0.01 m per unit. If the custom lookup fails, the plain unit is used instead.
          _Value = If(us <> Rhino.UnitSystem.CustomUnits OrElse Not doc.GetCustomUnitSystem(space = ActiveSpace.ModelSpace, customName, customFact),
            New Value(us),
            New Value(us, name:=customName, factor:=1 / customFact))
          Return
        Case Else : Throw New ArgumentException(NameOf(space))
      End Select
    End Sub

    ''' <summary>
    ''' Scripts receive the Value structure itself rather than this wrapper.
    ''' </summary>
    Protected Friend Overrides Function ScriptVariable() As Object
      Return _Value
    End Function

    Private Shared Function Format(us As Rhino.UnitSystem) As String
      Select Case us
        Case Rhino.UnitSystem.None : Return "<None>"
        Case Rhino.UnitSystem.CustomUnits : Return "Custom Units"
        Case Rhino.UnitSystem.PrinterPoints : Return "Printer Points"
        Case Rhino.UnitSystem.PrinterPicas : Return "Printer Picas"
        Case Rhino.UnitSystem.NauticalMiles : Return "Nautical Miles"
        Case Rhino.UnitSystem.AstronomicalUnits : Return "Astronomical Units"
        Case Rhino.UnitSystem.LightYears : Return "Light Years"
        Case Rhino.UnitSystem.Unset : Return "<Unset>"
        Case Else : Return us.ToString()
      End Select
    End Function
    ''' <summary>
    ''' Chooses between the decimal text and a fraction. The one with the smaller numeric error
    ''' wins, then the shorter text, and the fraction wins ties. Either form gets an "≈" prefix when
    ''' its error exceeds the tolerance.
    ''' </summary>
    Private Shared Function FormatRatio(value As Double) As String
      Dim formatted = GH_Format.FormatDouble(value)
      Dim [error] = 0.0

      Dim ratio = Rationalize(value, [error])
      ' A zero numerator cannot make a useful fraction, so the decimal text is returned as is.
      If ratio.Item1 = 0 Then Return formatted

      Dim prefix = If([error] > 1.7763568394002503E-15, "≈", String.Empty)
      Dim rational = If(ratio.Item2 = 1,
        $"{prefix}{ratio.Item1}",
        $"{prefix}{ratio.Item1}/{ratio.Item2}"
      )

      ' Parsing the decimal text back measures how much the formatting lost, so its error can be
      ' weighed against the fraction's.
      Dim parsedValue As Double = value, parsedError = 0.0
      If Double.TryParse(formatted, parsedValue) Then
        parsedError = Math.Abs(value - parsedValue)
        If parsedError > 1.7763568394002503E-15 Then formatted = $"≈{formatted}"
      End If

      If parsedError < [error] Then Return formatted
      If rational.Length < formatted.Length Then Return rational
      If rational.Length > formatted.Length Then Return formatted
      Return rational
    End Function

    ''' <summary>
    ''' Finds a fraction close to value by continued-fraction convergents, keeping denominators
    ''' below 10 to the power of the configured decimal digits. It reports the absolute difference
    ''' in error, or NaN for NaN input.
    ''' </summary>
    Private Shared Function Rationalize(value As Double, ByRef [error] As Double) As (numerator As Double, denominator As Double)
      Dim maxError As ULong = CULng(10 ^ CentralSettings.FormatDecimalDigits)
      ' note this function only looks after visual rationalization; precision/numeric code norms don't apply here

      [error] = Double.NaN
      If Double.IsNaN(value) Then Return (value, value)

      [error] = 0
      Dim quotient As ULong, term As ULong, dividend As ULong
      Dim multiplier As ULong = 1
      Dim sign = Math.Sign(value)
      If sign = 0 Then Return (value, 1)

      ' scale up to integral values
      value *= sign
      Dim scaled = value
      ' Doubling is exact in binary floating point, so value becomes dividend / multiplier
      ' exactly. For example, 0.5 gives dividend 1 and multiplier 2.
      While multiplier < 9223372036854775808UL AndAlso scaled <> Math.Floor(scaled)
        multiplier <<= 1
        scaled *= 2.0
      End While
      ' A value that is already whole needs no expansion.
      If multiplier = 1 Then Return (sign * value, 1) ' a trivial rational
      dividend = CULng(scaled)

      ' numerator/denominator is the current convergent and the previous pair is the one before
      ' it. They start as 1/0 and 0/1, the standard seeds of the recurrence.
      Dim previousNumerator As ULong = 0, numerator As ULong = 1, previousDenominator As ULong = 1, denominator As ULong = 0
      Dim i = 0
      Do
        ' Each pass is one step of Euclid's algorithm on dividend and multiplier. For 0.5 the
        ' steps give quotients 0 and then 2, producing the convergents 0/1 and then 1/2.
        quotient = If(multiplier <> 0, dividend \ multiplier, 0)
        If i <> 0 AndAlso quotient = 0 Then Exit Do
        term = dividend : dividend = multiplier : multiplier = If(multiplier <> 0, term Mod multiplier, term)
        term = quotient
        ' When a full step would push the denominator past the bound, a smaller term that fits is
        ' used instead. If that term is under half the quotient, the expansion stops with the
        ' previous convergent.
        If denominator * quotient + previousDenominator >= maxError Then
          term = (maxError - previousDenominator) \ denominator
          If term * 2 < quotient AndAlso denominator < maxError Then Exit Do
          ' Forces the loop to end right after this last, clamped convergent.
          i = 2147483646
        End If
        Dim nextNumerator = term * numerator + previousNumerator
        previousNumerator = numerator : numerator = nextNumerator
        Dim nextDenominator = term * denominator + previousDenominator
        previousDenominator = denominator : denominator = nextDenominator
        If numerator \ denominator = value Then Exit Do
        i += 1
      Loop While i <= 63

      Dim numeratorValue As Double = numerator, denominatorValue As Double = denominator
      ' The error is measured against the sign-stripped value. The sign is reapplied to the
      ' numerator only.
      [error] = Math.Abs(numeratorValue / denominatorValue - value)
      Return (sign * numeratorValue, denominatorValue)
    End Function

    ''' <summary>
    ''' Groups the SI length units Rhino defines. IsImperial and IsPrinter classify the rest. None,
    ''' Unset, CustomUnits and the astronomical and nautical units match none of the three groups.
    ''' </summary>
    Friend Shared Function IsMetric(us As Rhino.UnitSystem) As Boolean
      Select Case us
        Case Rhino.UnitSystem.Angstroms, Rhino.UnitSystem.Nanometers, Rhino.UnitSystem.Microns, Rhino.UnitSystem.Millimeters,
             Rhino.UnitSystem.Centimeters, Rhino.UnitSystem.Decimeters, Rhino.UnitSystem.Meters,
             Rhino.UnitSystem.Dekameters, Rhino.UnitSystem.Hectometers, Rhino.UnitSystem.Kilometers,
             Rhino.UnitSystem.Megameters, Rhino.UnitSystem.Gigameters
          Return True
        Case Else
          Return False
      End Select
    End Function
    Friend Shared Function IsImperial(us As Rhino.UnitSystem) As Boolean
      Select Case us
        Case Rhino.UnitSystem.Microinches, Rhino.UnitSystem.Mils, Rhino.UnitSystem.Inches,
             Rhino.UnitSystem.Feet, Rhino.UnitSystem.Yards, Rhino.UnitSystem.Miles
          Return True
        Case Else
          Return False
      End Select
    End Function
    Friend Shared Function IsPrinter(us As Rhino.UnitSystem) As Boolean
      Select Case us
        Case Rhino.UnitSystem.PrinterPoints, Rhino.UnitSystem.PrinterPicas
          Return True
        Case Else
          Return False
      End Select
    End Function

    ''' <summary>
    ''' These implicit conversions let a Value and its wrapper be used interchangeably.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Value) As GH_ModelUnitSystem
      Return New GH_ModelUnitSystem(attributes)
    End Operator
    Public Shared Widening Operator CType(us As GH_ModelUnitSystem) As Value
      Return us._Value
    End Operator

    Public Overrides Function CastTo(Of T)(<Runtime.InteropServices.Out> ByRef target As T) As Boolean
      Return MyBase.CastTo(target)
    End Function
    Public Shared Shadows Function PreferredCast(source As Object) As GH_ModelUnitSystem
      ' A boxed Value is wrapped as is. A bare Rhino.UnitSystem is wrapped with no name or
      ' override. Anything else yields Nothing.
      If TypeOf source Is Value Then Return CType(CType(source, Value?).GetValueOrDefault(Nothing), GH_ModelUnitSystem)
      If TypeOf source Is Rhino.UnitSystem Then Return CType(New Value(CType(source, Rhino.UnitSystem)), GH_ModelUnitSystem)
      Return Nothing
    End Function

    ''' <summary>
    ''' Serialization is delegated to the Value's explicit interface methods. Read fills the field
    ''' in place through the by-reference helper.
    ''' </summary>
    Protected Friend Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Return GH_ModelValue.WriteValue(writer, Me._Value)
    End Function
    Protected Friend Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return GH_ModelValue.ReadValue(reader, Me._Value)
    End Function

  End Class
End Namespace
