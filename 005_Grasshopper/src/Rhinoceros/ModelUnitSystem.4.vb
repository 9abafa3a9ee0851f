' Wraps a Rhino unit description as a Grasshopper value: either a concrete unit system with an
' optional name and scale, or a reference to the model or page space units of whatever document it
' is applied to. The nested Value structure packs the space and the base system into one signed
' integer and keeps an optional meters-per-unit override. Factor and MetersPerUnit are derived
' from those fields, and the outer class exposes them read-only. Values are built from a
' document's current settings and pushed back with AdjustDocumentUnitSystem. Display text comes
' from ToString and FormatRatio, which chooses between decimal text and a fraction found by
' Rationalize. Casting accepts fixed labels, parsable text, boxed values and UnitSystem enums.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros

  <TypeName("Unit System")>
  <TypeDescription("Rhino Unit System")>
  Partial Public NotInheritable Class ModelUnitSystem
    Inherits ModelValue

    ''' <summary>
    ''' Gets tooltip text string for displaying in Grasshopper UI.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function TooltipString() As String

      ' The ratio suffix appears only for named values with a real base system and a defined
      ' scale; values tied to a space, unitless values and unnamed values show just the display
      ' name.
      If BaseSystem <> 255 AndAlso BaseSystem <> UnitSystem.None AndAlso Not (String.IsNullOrEmpty(Name)) AndAlso Not (Double.IsNaN(MetersPerUnit)) Then
        ' Factor is the scale against the base system, e.g. 0.3048 m per unit on a Millimeters
        ' base gives 304.8, followed by that base system's symbol.
        Return $"{TypeName} : {DisplayName} ({FormatRatio(Factor)} {_Value.Symbol})"
      End If

      Return $"{TypeName} : {DisplayName}"

    End Function

    ''' <summary>
    ''' Gets the hash code of the current structure.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function GetHashCode() As Integer
      ' Delegates to Value.GetHashCode, so wrappers that compare equal through Equals below also
      ' hash alike.
      Return _Value.GetHashCode
    End Function

    ''' <summary>
    ''' Tests for equality.
    ''' </summary>
    ''' <param name="other"></param>
    ''' <returns></returns>
    Public Overrides Function Equals(other As Object) As Boolean
      Dim o As ModelUnitSystem = TryCast(other, ModelUnitSystem)
      If o Is Nothing Then
        Return False
      End If
      ' Equality is by the wrapped Value, so name, space, base system and effective meters per
      ' unit must all match.
      Return o._Value.Equals(_Value)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' Space references and Unset values read BaseSystem as Unset, which is a defined enum
        ' member and passes; only an infinite Factor fails here, so a NaN Factor still counts as
        ' valid.
        Return System.Enum.IsDefined(GetType(UnitSystem), BaseSystem) AndAlso Double.IsInfinity(Factor) = False
      End Get
    End Property

    <System.ComponentModel.Browsable(False)>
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

    ''' <summary>
    ''' Wraps the given Value as is; the widening conversion from Value goes through this
    ''' constructor.
    ''' </summary>
    Public Sub New(attributes As Value)
      _Value = attributes
    End Sub

    Public Sub New(space As ActiveSpace, document As Rhino.RhinoDoc)
      ' Without a document, only ModelSpace and PageSpace are accepted and both fall back to
      ' millimetres; ActiveSpace.None or any other space throws.
      If document Is Nothing Then
        ' Allow creating model unit system without document.
        Select Case space
          Case ActiveSpace.ModelSpace
            _Value = New Value(UnitSystem.Millimeters)
          Case ActiveSpace.PageSpace
            _Value = New Value(UnitSystem.Millimeters)
          Case Else
            Throw New ArgumentException(NameOf(space))
        End Select
      Else
        ' With a document, None resolves to the document's current space: PageSpace when that is
        ' active, ModelSpace otherwise.
        If space = ActiveSpace.None Then
          space = If(document.ActiveSpace = ActiveSpace.PageSpace, ActiveSpace.PageSpace, ActiveSpace.ModelSpace)
        End If
        Select Case space
          Case ActiveSpace.ModelSpace, ActiveSpace.PageSpace
            Dim units = If(space = ActiveSpace.ModelSpace, document.ModelUnitSystem, document.PageUnitSystem)
            Dim customName = String.Empty
            Dim customMetersPerUnit = 1.0
            ' Custom units take their name and meters per unit from the document; if
            ' GetCustomUnitSystem returns False, the value keeps the CustomUnitSystem base with no
            ' name or stored scale.
            If units = UnitSystem.CustomUnitSystem AndAlso document.GetCustomUnitSystem(space = ActiveSpace.ModelSpace, customName, customMetersPerUnit) Then
              _Value = New Value(units, customName, customMetersPerUnit)
            Else
              _Value = New Value(units, Nothing)
            End If
          Case Else
            Throw New ArgumentException(NameOf(space))
        End Select
      End If
    End Sub

    Public Sub AdjustDocumentUnitSystem(document As Rhino.RhinoDoc, space As ActiveSpace, Optional scale As Boolean = False)
      _Value.AdjustDocumentUnitSystem(document, space, scale)
    End Sub

    ''' <summary>
    ''' Reads the source document's units for the space and applies them to the target with scale
    ''' left False, so the tolerance and scale adjustments are skipped.
    ''' </summary>
    Public Shared Sub Copy(source As Rhino.RhinoDoc, target As Rhino.RhinoDoc, space As ActiveSpace)
      Dim units = New ModelUnitSystem(space, source)
      units.AdjustDocumentUnitSystem(target, space)
    End Sub

    Protected Friend Overrides Function ScriptVariable() As Object
      ' Scripts receive the Value structure itself rather than this wrapper.
      Return _Value
    End Function

    ''' <summary>
    ''' None and Unset print their enum names; every other system, CustomUnitSystem included, goes
    ''' to GH_Format.RhinoUnitName.
    ''' </summary>
    Private Shared Function Format(us As Rhino.UnitSystem) As String
      Select Case us
        Case UnitSystem.None
          Return UnitSystem.None.ToString()
        Case UnitSystem.Unset
          Return UnitSystem.Unset.ToString()
        Case Else
          Return GH_Format.RhinoUnitName(us)
      End Select
    End Function

    ''' <summary>
    ''' Formats a scale as either its decimal text or a fraction from Rationalize, preferring the
    ''' closer one and otherwise the shorter one.
    ''' </summary>
    Private Shared Function FormatRatio(value As Double) As String

      Dim formatted = GH_Format.FormatDouble(value)

      Dim absoluteError = 0.0
      Dim ratio = Rationalize(value, absoluteError)

      ' A zero numerator comes from zero itself, or from a value too small to show under the
      ' denominator cap, so the decimal text is used.
      If ratio.Item1 = 0 Then
        Return formatted
      End If

      ' A fraction further than 1.7763568394002503E-15 from the value gets the ≈ prefix; a
      ' denominator of 1 prints as a whole number.
      Dim approximateMarker = If(absoluteError > 1.7763568394002503E-15, "≈", String.Empty)
      Dim rationalizedText = If(ratio.Item2 = 1, String.Format(CultureInfo.InvariantCulture, "{0}{1}", approximateMarker, ratio.Item1), String.Format(CultureInfo.InvariantCulture, "{0}{1}/{2}", approximateMarker, ratio.Item1, ratio.Item2))

      Dim difference = value
      Dim formattedError As Double = 0.0
      ' The decimal text is parsed back with invariant culture to measure its own rounding error,
      ' and it gets ≈ under the same tolerance.
      If Double.TryParse(formatted, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, difference) Then
        formattedError = Math.Abs(value - difference)
        If formattedError > 1.7763568394002503E-15 Then
          formatted = $"≈{formatted}"
        End If
      End If

      ' The decimal wins only when it is strictly closer; otherwise the shorter text wins, and a
      ' tie goes to the fraction. For 0.5 printed exactly as 0.5, both errors are 0 and the
      ' lengths match, so 1/2 is returned.
      If formattedError < absoluteError Then
        Return formatted
      ElseIf rationalizedText.Length < formatted.Length Then
        Return rationalizedText
      ElseIf rationalizedText.Length > formatted.Length Then
        Return formatted
      End If

      Return rationalizedText

    End Function

    ''' <summary>
    ''' Finds a fraction near value with a capped denominator by continued-fraction expansion of the
    ''' value's exact binary form; error receives the fraction's distance from value.
    ''' </summary>
    Private Shared Function Rationalize(value As Double, ByRef [error] As Double) As (Numerator As Double, Denominator As Double)
      Dim temp As ULong
      Dim n0, n1 As ULong

      ' The denominator cap is 10 to the power of CentralSettings.FormatDecimalDigits, e.g. 10000
      ' for 4 digits, which ties fraction precision to decimal display precision.
      Dim maxDenominator = CULng(Math.Pow(10, CentralSettings.FormatDecimalDigits))

      If Double.IsNaN(value) Then
        [error] = value
        Return (value, value)
      End If

      [error] = 0.0

      Dim d0, d1 As ULong

      Dim numerator As ULong
      Dim denominator = 1UL
      Dim sign = Math.Sign(value)
      ' Zero returns 0/1 with no error.
      If sign = 0 Then
        Return (value, 1)
      End If
      ' The expansion works on the magnitude, and the sign is put back on the numerator at return.
      value = value * sign

      Dim scaled = value
      ' Doubling until the value is integral writes it exactly as numerator/2^k, and the 2^63 cap
      ' keeps the shift inside ULong. E.g. 2.75 becomes 11/4 after two doublings.
      While denominator < &H8000000000000000UL AndAlso scaled <> Math.Floor(scaled)
        denominator <<= 1
        scaled *= 2
      End While
      ' Whole numbers never double and are returned as value/1.
      If denominator = 1 Then
        Return (sign * value, 1)
      End If
      numerator = CULng(scaled)

      ' n0/d0 and n1/d1 are the previous and current convergents, seeded with 0/1 and 1/0.
      Dim iterations = 0
      n0 = 0
      n1 = 1
      d0 = 1
      d1 = 0
      While True
        ' Each pass is one Euclidean step: division is the next term, and numerator and
        ' denominator become the divisor and remainder. A zero term after the first pass means the
        ' remainder ran out and the expansion is exact.
        Dim division = If(denominator = 0, CType(0, ULong), numerator \ denominator)
        If iterations <> 0 AndAlso division = 0 Then
          Exit While
        End If
        temp = numerator
        numerator = denominator
        denominator = If(denominator = 0, temp, temp Mod denominator)
        temp = division
        ' If the next denominator would reach the cap, the term is clamped to the largest that
        ' fits. A clamped term under half the full term keeps the previous convergent; otherwise
        ' the clamped one is used and iterations is set so the increment below ends the loop.
        If d1 * division + d0 >= maxDenominator Then
          temp = (maxDenominator - d0) \ d1
          If temp * 2 < division AndAlso d1 < maxDenominator Then
            Exit While
          End If
          iterations = Integer.MaxValue - 1
        End If

        Dim nextNumerator = temp * n1 + n0
        n0 = n1
        n1 = nextNumerator
        Dim nextDenominator = temp * d1 + d0
        d0 = d1
        d1 = nextDenominator

        If n1 \ d1 = value Then
          Exit While
        End If

        iterations += 1
        ' At most 64 terms are expanded.
        If iterations > 63 Then
          Exit While
        End If
      End While

      Dim result As Double = n1
      Dim denom As Double = d1

      ' For 2.75 the convergents run 2/1, 3/1, 11/4, so the result is 11/4 with error 0.
      [error] = Math.Abs(result / denom - value)
      Return (sign * result, denom)
    End Function

    ''' <summary>
    ''' Lists the metric systems from angstroms to gigameters; ToDraftingUnitSystem sends these to
    ''' millimetres.
    ''' </summary>
    Friend Shared Function IsMetric(us As UnitSystem) As Boolean
      Select Case us
        Case UnitSystem.Angstroms,
             UnitSystem.Nanometers,
             UnitSystem.Microns,
             UnitSystem.Millimeters,
             UnitSystem.Centimeters,
             UnitSystem.Decimeters,
             UnitSystem.Meters,
             UnitSystem.Dekameters,
             UnitSystem.Hectometers,
             UnitSystem.Kilometers,
             UnitSystem.Megameters,
             UnitSystem.Gigameters

          Return True
        Case Else
          Return False
      End Select
    End Function

    ''' <summary>
    ''' Same membership test as IsMetric, for imperial systems from microinches to miles.
    ''' </summary>
    Friend Shared Function IsImperial(us As UnitSystem) As Boolean
      Select Case us
        Case UnitSystem.Microinches,
             UnitSystem.Mils,
             UnitSystem.Inches,
             UnitSystem.Feet,
             UnitSystem.Yards,
             UnitSystem.Miles

          Return True
        Case Else
          Return False
      End Select
    End Function

    Friend Shared Function IsPrinter(us As UnitSystem) As Boolean
      Select Case us
        Case UnitSystem.PrinterPoints,
             UnitSystem.PrinterPicas

          Return True
        Case Else
          Return False
      End Select
    End Function

    ''' <summary>
    ''' Lets a Value be returned where a ModelUnitSystem is expected, as Cast does with its presets.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Value) As ModelUnitSystem
      Return New ModelUnitSystem(attributes)
    End Operator

    Public Shared Widening Operator CType(us As ModelUnitSystem) As Value
      Return us._Value
    End Operator

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      Return MyBase.CastTo(target)
    End Function

    Public Shared Function Cast(source As Object) As ModelUnitSystem
      Dim text As GH_String = TryCast(source, GH_String)
      If text IsNot Nothing Then
        ' Matching ignores case: both the input and each label are lowered with invariant rules,
        ' so "model units" maps to the ModelUnits preset.
        Dim input = source.ToString.ToLowerInvariant()
        If input = "Model Units".ToLowerInvariant() Then
          Return Value.ModelUnits
        ElseIf input = "Page Units".ToLowerInvariant() Then
          Return Value.PageUnits
        ElseIf input = "Document Units".ToLowerInvariant() Then
          Return Value.DocumentUnits
        ElseIf input = "Pixels".ToLowerInvariant() Then
          Return Value.Pixels
        End If

        Dim b As UnitSystem
        ' Any other text is tried through TryParse, and text that fails returns Nothing instead of
        ' reaching the checks below.
        If TryParse(input, b) Then Return New Value(b)
        Return Nothing
      End If

      ' A boxed Value also passes this Nullable test, because boxing a Nullable stores its
      ' underlying Value.
      If TypeOf source Is Value? Then
        Dim boxedValue = DirectCast(source, Value?)
        Return boxedValue.GetValueOrDefault()
      End If

      ' A bare UnitSystem enum becomes an unnamed value at the standard scale.
      If TypeOf source Is UnitSystem Then
        Return New Value(DirectCast(source, UnitSystem))
      End If

      Dim n As ModelUnitSystem = Nothing
      Return n
    End Function

    Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean
      Return WriteValue(writer, _Value)
    End Function

    Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean
      Return ReadValue(reader, _Value)
    End Function

    ''' <summary>
    ''' Unit system data structure.
    ''' </summary>
    Public Structure Value
      Implements GH_IO.GH_ISerializable
      Implements IComparable

      ''' <summary>
      ''' Hash code for value type.
      ''' </summary>
      ''' <returns></returns>
      Public Overrides Function GetHashCode() As Integer
        ' Hashes the same four properties that Equals compares, using the derived MetersPerUnit,
        ' so a stored default scale and no stored scale hash alike.
        Dim comparer As System.Collections.IEqualityComparer = System.Collections.StructuralComparisons.StructuralEqualityComparer
        Return comparer.GetHashCode(Name) Xor
               comparer.GetHashCode(ActiveSpace) Xor
               comparer.GetHashCode(BaseSystem) Xor
               comparer.GetHashCode(MetersPerUnit)
      End Function

      ''' <summary>
      ''' Test for equality.
      ''' </summary>
      ''' <param name="other">Object to test.</param>
      ''' <returns>True if equal, False if unequal or other is not <see cref="Value"/></returns>
      Public Overrides Function Equals(other As Object) As Boolean
        If Not (TypeOf other Is Value) Then Return False
        Return Equals(CType(other, Value))
      End Function

      Public Overloads Function Equals(other As Value) As Boolean
        Dim comparer As System.Collections.IEqualityComparer = System.Collections.StructuralComparisons.StructuralEqualityComparer
        ' MetersPerUnit is the derived value, so Millimeters with no override equals Millimeters
        ' storing Rhino's standard size. NaN from Unset or None equals NaN, because the comparer
        ' falls back to Double.Equals.
        Return comparer.Equals(Name, other.Name) AndAlso
            comparer.Equals(ActiveSpace, other.ActiveSpace) AndAlso
            comparer.Equals(BaseSystem, other.BaseSystem) AndAlso
            comparer.Equals(MetersPerUnit, other.MetersPerUnit)
      End Function

      Public Overloads Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' Non-Value arguments throw ArgumentException instead of being ordered.
        If Not (TypeOf obj Is Value) Then Throw New ArgumentException()
        Return Me.CompareTo(CType(obj, Value))
      End Function

      Public Overloads Function CompareTo(other As Value) As Integer
        ' Ordering uses only MetersPerUnit, so values with different names or spaces but the same
        ' scale compare as 0 while Equals reports them unequal; Double.CompareTo sorts NaN first.
        Return Me.MetersPerUnit.CompareTo(other.MetersPerUnit)
      End Function

      ''' <summary>
      ''' Determines whether the specified <c>Value</c> objects are equal.
      ''' </summary>
      ''' <param name="left">The first <c>Value</c> to compare.</param>
      ''' <param name="right">The second <c>Value</c> to compare.</param>
      ''' <returns>
      ''' <c>true</c> if the specified objects are equal; otherwise, <c>false</c>.
      ''' </returns>
      Public Shared Operator =(left As Value, right As Value) As Boolean
        Return left.Equals(right)
      End Operator

      ''' <summary>
      ''' Determines whether the specified <c>Value</c> objects are not equal.
      ''' </summary>
      ''' <param name="left">The first <c>Value</c> to compare.</param>
      ''' <param name="right">The second <c>Value</c> to compare.</param>
      ''' <returns>
      ''' <c>true</c> if the specified objects are not equal; otherwise, <c>false</c>.
      ''' </returns>
      Public Shared Operator <>(left As Value, right As Value) As Boolean
        Return Not left.Equals(right)
      End Operator

      Public Overrides Function ToString() As String
        ' Undefined base codes print as <Invalid>, and a name always wins over generated text.
        If Not System.Enum.IsDefined(GetType(UnitSystem), BaseSystem) Then Return "<Invalid>"
        If Name IsNot Nothing Then Return Name

        ' Model and page space references are labelled here by their space; anything else in this
        ' branch prints <Unset>.
        If BaseSystem = 255 Then
          If ActiveSpace = ActiveSpace.ModelSpace Then Return "Model Units"
          If ActiveSpace = ActiveSpace.PageSpace Then Return "Page Units"
          Return "<Unset>"
        End If
        ' With no stored scale the plain system name is used, and a custom system without a scale
        ' shows ??.
        If _MetersPerUnit = 0 Then
          If BaseSystem = UnitSystem.CustomUnitSystem Then Return "??"
          Return ModelUnitSystem.Format(BaseSystem)
        End If
        ' Custom scales are named against meters because their Factor equals MetersPerUnit. E.g.
        ' Meters storing 2 m per unit gives Factor 2, printed through FormatRatio before the
        ' meters name.
        Dim baseName = If(BaseSystem <> UnitSystem.CustomUnitSystem, ModelUnitSystem.Format(BaseSystem), ModelUnitSystem.Format(UnitSystem.Meters))
        If Factor <> 1 Then Return ModelUnitSystem.FormatRatio(Factor) & " " & baseName

        Return baseName
      End Function

      ''' <summary>
      ''' Uses the base system's symbol only; Factor is not reflected.
      ''' </summary>
      Public ReadOnly Property Symbol() As String
        Get
          Return GH_Format.RhinoUnitSymbol(BaseSystem)
        End Get
      End Property

      Public ReadOnly Property Name As String
        Get
          Return _Name
        End Get
      End Property

      Public Property ActiveSpace As ActiveSpace
        Get
          ' Negative _System codes hold an active space as its negated value, and non-negative
          ' codes hold a unit system, so a value carries a space or a base system but not both.
          Return If(_System >= 0, ActiveSpace.None, CType(-_System, ActiveSpace))
        End Get
        Private Set
          If Not System.Enum.IsDefined(GetType(ActiveSpace), value) Then _System = 0
          ' A space assignment replaces whatever unit system _System held.
          If ActiveSpace <> value Then
            _System = -CInt(value)
            Factor = Double.NaN
          End If
        End Set
      End Property

      Public Property BaseSystem As Rhino.UnitSystem
        Get
          ' Space references read as Unset; other codes are narrowed to a byte and cast to the
          ' enum.
          Return If(_System < 0, UnitSystem.Unset, CType(CByte(_System), UnitSystem))
        End Get
        Private Set
          If Not System.Enum.IsDefined(GetType(UnitSystem), value) Then _System = 255
          ' Storing a unit system overwrites any space code, since both share _System.
          If BaseSystem <> value Then _System = CInt(value)
        End Set
      End Property

      Public Property Factor As Double
        Get
          ' Factor is the scale against the base system's standard unit. For CustomUnitSystem it
          ' is MetersPerUnit itself; for other systems it is stored meters over Rhino's meters,
          ' e.g. Millimeters storing 0.0254 gives 25.4. With nothing stored it is 1, and Unset
          ' gives NaN.
          Select Case BaseSystem
            Case UnitSystem.None, UnitSystem.CustomUnitSystem
              Return If(_MetersPerUnit = 0, 1.0, MetersPerUnit)
            Case Else
              If Me.BaseSystem = UnitSystem.Unset Then
                Return Double.NaN
              End If
              Return If(_MetersPerUnit = 0, 1.0, MetersPerUnit / RhinoMath.MetersPerUnit(BaseSystem))
          End Select
        End Get
        Private Set
          ' This is the inverse of the getter: standard systems store value times Rhino's meters
          ' per unit, e.g. Inches at Factor 12 stores 12 × 0.0254 = 0.3048. Unset stores nothing,
          ' and the MetersPerUnit setter ignores None.
          Select Case BaseSystem
            Case UnitSystem.None
              MetersPerUnit = value
            Case UnitSystem.CustomUnitSystem
              MetersPerUnit = value
            Case UnitSystem.Unset
            Case Else
              MetersPerUnit = value * RhinoMath.MetersPerUnit(BaseSystem)
          End Select
        End Set
      End Property

      Public Property MetersPerUnit As Double
        Get
          ' Unset and None have no physical size and read NaN; a zero _MetersPerUnit means Rhino's
          ' standard size for the base system.
          Return If(BaseSystem = UnitSystem.Unset OrElse BaseSystem = UnitSystem.None, Double.NaN,
           If(_MetersPerUnit = 0, RhinoMath.MetersPerUnit(BaseSystem), _MetersPerUnit))
        End Get
        Private Set
          ' Only the magnitude is kept, so a negative scale is stored as positive.
          If BaseSystem <> UnitSystem.Unset AndAlso BaseSystem <> UnitSystem.None Then _MetersPerUnit = Math.Abs(value)
        End Set
      End Property

      Public Sub New(activeSpace As Rhino.DocObjects.ActiveSpace, Optional name As String = Nothing)
        _Name = name
        Me.ActiveSpace = activeSpace
      End Sub


      Public Sub New(unitSystem As Rhino.UnitSystem, Optional name As String = Nothing)
        _Name = name
        Me.BaseSystem = unitSystem
      End Sub


      Public Sub New(unitSystem As Rhino.UnitSystem, name As String, factor As Double)
        _Name = name
        Me.BaseSystem = unitSystem
        ' A custom system given NaN falls back to Factor 1, which stores one meter per unit.
        Me.Factor = If(unitSystem = Rhino.UnitSystem.CustomUnitSystem AndAlso Double.IsNaN(factor), 1.0, factor)
      End Sub

      Public Sub New(other As Value, Optional name As String = Nothing, Optional factor As Double? = Nothing)
        _Name = other.Name
        ' Raw fields are copied, so a space reference stays a space reference.
        Me._System = other._System
        Me._MetersPerUnit = other._MetersPerUnit
        If name IsNot Nothing Then _Name = name
        If factor.HasValue Then
          ' factor multiplies the source's effective meters per unit, e.g. Meters with factor 0.5
          ' stores 0.5; a NaN or zero factor turns the copy into Unset.
          _MetersPerUnit = other.MetersPerUnit * factor.Value
          If Double.IsNaN(factor.Value) OrElse factor.Value = 0.0 Then Me.BaseSystem = Rhino.UnitSystem.Unset
        End If
      End Sub

      Public Sub AdjustDocumentUnitSystem(document As Rhino.RhinoDoc, space As Rhino.DocObjects.ActiveSpace, Optional scale As Boolean = False)
        If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))

        If space = ActiveSpace.None Then
          space = If(document.ActiveSpace = ActiveSpace.PageSpace, ActiveSpace.PageSpace, ActiveSpace.ModelSpace)
        End If

        Select Case space
          Case ActiveSpace.ModelSpace, ActiveSpace.PageSpace

            ' The document's current units are read before any change, so the scaling below can
            ' compare old and new sizes.
            Dim intended = New ModelUnitSystem(space, document)
            Select Case space
              Case ActiveSpace.ModelSpace
                ' A Factor of exactly 1 uses the standard system; any other scale is written as a
                ' custom system with this value's name and meters per unit.
                If Factor = 1.0 Then
                  document.AdjustModelUnitSystem(BaseSystem, scale)
                Else
                  document.SetCustomUnitSystem(True, Name, MetersPerUnit, scale)
                End If
                ' Tolerance, hatch and text scales are multiplied by old over new meters per unit
                ' so they keep their physical size, e.g. going from millimetres (0.001) to meters
                ' (1) turns a 0.01 tolerance into 0.00001.
                If scale Then
                  document.ModelAbsoluteTolerance *= intended.MetersPerUnit / MetersPerUnit
                  document.ModelSpaceHatchScale *= intended.MetersPerUnit / MetersPerUnit
                  document.ModelSpaceTextScale *= intended.MetersPerUnit / MetersPerUnit
                End If
              Case ActiveSpace.PageSpace
                If Factor = 1.0 Then
                  document.AdjustPageUnitSystem(BaseSystem, scale)
                Else
                  document.SetCustomUnitSystem(False, Name, MetersPerUnit, scale)
                End If
                If scale Then
                  document.PageAbsoluteTolerance *= intended.MetersPerUnit / MetersPerUnit
                End If
              Case Else
                Throw New ArgumentException(NameOf(space))
            End Select
          Case Else
            Throw New ArgumentException(NameOf(space))
        End Select

      End Sub

      ''' <summary>
      ''' Reduces the unit to millimetres or inches and folds the difference into factor, e.g.
      ''' Meters at Factor 1 returns Millimeters with factor 1 × 1 / 0.001 = 1000. None keeps factor
      ''' 1, and every other non-metric system maps to inches.
      ''' </summary>
      Friend Function ToDraftingUnitSystem(<Out> ByRef factor As Double) As UnitSystem
        Dim us = ToNonCustomUnitSystem(factor)
        If us = UnitSystem.None Then
          factor = 1.0
          Return us
        ElseIf ModelUnitSystem.IsMetric(us) Then
          factor *= New Value(us).MetersPerUnit / Millimeters.MetersPerUnit
          Return UnitSystem.Millimeters
        Else
          factor *= New Value(us).MetersPerUnit / Inches.MetersPerUnit
          Return UnitSystem.Inches
        End If
      End Function

      ''' <summary>
      ''' Custom systems become Meters with factor equal to their meters per unit, e.g. 0.3048 m per
      ''' unit gives Meters and 0.3048; Unset returns Unset with factor 1.
      ''' </summary>
      Public Function ToNonCustomUnitSystem(<Out> ByRef factor As Double) As UnitSystem
        factor = 1.0
        If BaseSystem = UnitSystem.Unset Then Return UnitSystem.Unset
        factor = Me.Factor
        Return If(BaseSystem = UnitSystem.CustomUnitSystem, UnitSystem.Meters, BaseSystem)
      End Function

      Public Function ToUnitSystem(<Out> ByRef meterPerUnit As Double) As UnitSystem
        meterPerUnit = 1.0
        If BaseSystem = UnitSystem.Unset Then Return UnitSystem.Unset
        meterPerUnit = Me.Factor * RhinoMath.UnitScale(Me.BaseSystem, UnitSystem.Meters)
        ' Only a Factor of exactly 1 keeps the base system. For example, Millimeters at factor 1
        ' gives 0.001 and returns Millimeters.
        Return If(Me.Factor <> 1.0, UnitSystem.CustomUnitSystem, BaseSystem)
      End Function

      ''' <summary>
      ''' Space, base system and scale are written only when present, so None, code 255 and no
      ''' stored scale leave their keys absent.
      ''' </summary>
      Private Function GH_ISerializable_Write(writer As GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
        ModelData.Write(writer, "Name", Name)
        ModelData.Write(writer, "ActiveSpace", If(ActiveSpace <> ActiveSpace.None, New Rhino.DocObjects.ActiveSpace?(ActiveSpace), Nothing))
        ModelData.Write(writer, "BaseSystem", If(BaseSystem <> 255, New Rhino.UnitSystem?(BaseSystem), Nothing))
        ModelData.Write(writer, "MetersPerUnit", If(_MetersPerUnit <> 0.0, New Double?(MetersPerUnit), Nothing))
        Return True
      End Function

      Private Function GH_ISerializable_Read(reader As GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
        ModelData.Read(reader, "Name", _Name)
        Dim space As Rhino.DocObjects.ActiveSpace? = Nothing
        ModelData.Read(reader, "ActiveSpace", space)
        ' ActiveSpace is applied before BaseSystem: when a space was read, BaseSystem already
        ' reads Unset, so assigning the Unset default leaves the space code in place.
        ActiveSpace = space.GetValueOrDefault()
        Dim units As Rhino.UnitSystem? = Nothing
        ModelData.Read(reader, "BaseSystem", units)
        BaseSystem = units.GetValueOrDefault(Rhino.UnitSystem.Unset)
        Dim meters As Double? = Nothing
        ModelData.Read(reader, "MetersPerUnit", meters)
        ' A missing scale reads as 0, which means the base system's standard size.
        _MetersPerUnit = meters.GetValueOrDefault()
        Return True
      End Function

      ''' <summary>
      ''' Unit system that is not set.
      ''' </summary>
      Public Shared ReadOnly Property Unset As Value = New Value(UnitSystem.Unset)

      ''' <summary>
      ''' Model will be switched to active space units.
      ''' </summary>
      Friend Shared ReadOnly Property DocumentUnits As Value = New Value(ActiveSpace.ModelSpace, "Document Units")

      ''' <summary>
      ''' Represents the unit system of the model space.
      ''' </summary>
      Public Shared ReadOnly Property ModelUnits As Value = New Value(ActiveSpace.ModelSpace)

      ''' <summary>
      ''' Like ModelUnits, but tied to page space.
      ''' </summary>
      Public Shared ReadOnly Property PageUnits As Value = New Value(ActiveSpace.PageSpace)

      ''' <summary>
      ''' Model is not backed by a physical presence.
      ''' </summary>
      Public Shared ReadOnly Property None As Value = New Value(UnitSystem.None)

      ''' <summary>
      ''' Pixels is unitless like None but carries a name, so Equals tells the two apart.
      ''' </summary>
      Friend Shared ReadOnly Property Pixels As Value = New Value(UnitSystem.None, "Pixels")

      Public Shared ReadOnly Property Meters As Value = New Value(UnitSystem.Meters)

      Public Shared ReadOnly Property Millimeters As Value = New Value(UnitSystem.Millimeters)

      Public Shared ReadOnly Property Feet As Value = New Value(UnitSystem.Feet)

      Public Shared ReadOnly Property Inches As Value = New Value(UnitSystem.Inches)

      ''' <summary>
      ''' Optional display name; when set, ToString returns it and Equals compares it.
      ''' </summary>
      Dim _Name As String

      ''' <summary>
      ''' Signed code shared by ActiveSpace, stored negated, and BaseSystem, stored non-negative.
      ''' </summary>
      Dim _System As Integer

      ''' <summary>
      ''' Stored meters per unit; 0 means none is stored, so the base system's standard size
      ''' applies.
      ''' </summary>
      Dim _MetersPerUnit As Double

    End Structure

  End Class

End Namespace
