' Represents a Rhino unit system as a Grasshopper value. The nested Value structure stores a unit,
' an optional display name, an optional model or page space, and an optional meters-per-unit
' override. ModelUnitSystem wraps one Value and forwards its properties to it. Values come from
' the static presets, from strings and enums in Cast, or from a RhinoDoc's model or page settings,
' and AdjustDocumentUnitSystem writes them back into a document. ToString uses FormatRatio and
' Rationalize to show a non-unit factor as a decimal or a short fraction.
Imports System.Collections
Imports System.ComponentModel
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports GH_IO.Serialization



Namespace Grasshopper.Rhinoceros

  ''' <summary>
  ''' Wraps one Value in _Value and forwards every unit property to it, and the two widening
  ''' operators convert between the wrapper and the structure.
  ''' </summary>
  <TypeName("Unit System")>
  <TypeDescription("Rhino Unit System")>
  Public NotInheritable Class ModelUnitSystem
    Inherits ModelValue

    ''' <summary>
    ''' Holds all state of this object; the parameterless constructor leaves it at the structure's
    ''' default.
    ''' </summary>
    Private _Value As ModelUnitSystem.Value

    Public Overrides Function TooltipString() As String
      ' The factor and symbol are appended only for a named value whose base system is real and
      ' whose meters-per-unit is a number; Unset and None always give NaN there, so they fall
      ' through to the plain form.
      If BaseSystem <> UnitSystem.Unset AndAlso BaseSystem <> UnitSystem.None AndAlso Not String.IsNullOrEmpty(Name) AndAlso Not Double.IsNaN(MetersPerUnit) Then
        Return $"{TypeName} : {DisplayName} ({ModelUnitSystem.FormatRatio(Factor)} {_Value.Symbol})"
      End If
      Return $"{TypeName} : {DisplayName}"
    End Function

    Public Overrides Function GetHashCode() As Integer
      Return _Value.GetHashCode()
    End Function
    ''' <summary>
    ''' Any object that is not a ModelUnitSystem is unequal; otherwise equality is the wrapped
    ''' Value's structural equality, which matches GetHashCode.
    ''' </summary>
    Public Overrides Function Equals(other As Object) As Boolean
      Dim o = TryCast(other, ModelUnitSystem)
      If o Is Nothing Then Return False
      Return o._Value.Equals(_Value)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' BaseSystem reports Unset for space-only values, and Unset is a defined member, so those
        ' pass; a NaN factor is not infinite and also passes.
        Return [Enum].IsDefined(GetType(UnitSystem), BaseSystem) AndAlso
          Factor <> Double.PositiveInfinity AndAlso Factor <> Double.NegativeInfinity
      End Get
    End Property

    <Browsable(False)>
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

    Public ReadOnly Property BaseSystem As UnitSystem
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
      MyBase.New()
    End Sub
    Public Sub New(attributes As ModelUnitSystem.Value)
      MyBase.New()
      _Value = attributes
    End Sub
    Public Sub New(space As ActiveSpace, document As RhinoDoc)
      MyBase.New()
      ' With no document, model space defaults to meters and page space to millimeters;
      ' ActiveSpace.None cannot be resolved without views, so it throws.
      If document Is Nothing Then
        Select Case space
          Case ActiveSpace.ModelSpace
            _Value = New ModelUnitSystem.Value(UnitSystem.Meters)
          Case ActiveSpace.PageSpace
            _Value = New ModelUnitSystem.Value(UnitSystem.Millimeters)
          Case Else
            Throw New System.ArgumentException(NameOf(space))
        End Select
      Else
        ' None is resolved to whichever space the document's views currently show.
        If space = ActiveSpace.None Then
          space = If(document.Views.ModelSpaceIsActive, ActiveSpace.ModelSpace, ActiveSpace.PageSpace)
        End If
        Select Case space
          Case ActiveSpace.ModelSpace, ActiveSpace.PageSpace
            Dim us = If(space = ActiveSpace.ModelSpace, document.ModelUnitSystem, document.PageUnitSystem)
            Dim customName As String = String.Empty, meterPerUnit As Double = 1.0
            ' The custom name and meters-per-unit are used only when the document reports them; if
            ' the lookup fails, the next branch stores CustomUnitSystem with a zero backing value,
            ' which ToString shows as "??".
            If us = UnitSystem.CustomUnitSystem AndAlso document.GetCustomUnitSystem(space = ActiveSpace.ModelSpace, customName, meterPerUnit) Then
              _Value = New ModelUnitSystem.Value(us, customName, meterPerUnit)
            Else
              _Value = New ModelUnitSystem.Value(us)
            End If
          Case Else : Throw New System.ArgumentException(NameOf(space))
        End Select
      End If
    End Sub

    Public Sub AdjustDocumentUnitSystem(document As RhinoDoc, space As ActiveSpace, Optional scale As Boolean = False)
      _Value.AdjustDocumentUnitSystem(document, space, scale)
    End Sub
    ''' <summary>
    ''' Snapshots the source document's units for the given space and applies them to the target
    ''' without scaling its geometry.
    ''' </summary>
    Public Shared Sub Copy(source As RhinoDoc, target As RhinoDoc, space As ActiveSpace)
      Dim model As New ModelUnitSystem(space, source)
      model.AdjustDocumentUnitSystem(target, space, False)
    End Sub
    Protected Friend Overrides Function ScriptVariable() As Object
      Return _Value
    End Function

    ''' <summary>
    ''' Gives spaced names for multi-word members; every other member shows its enum name as is.
    ''' </summary>
    Private Shared Function Format(us As UnitSystem) As String
      Select Case us
        Case UnitSystem.None : Return "<None>"
        Case UnitSystem.CustomUnitSystem : Return "Custom Units"
        Case UnitSystem.Unset : Return "<Unset>"
        Case UnitSystem.PrinterPoints : Return "Printer Points"
        Case UnitSystem.PrinterPicas : Return "Printer Picas"
        Case UnitSystem.NauticalMiles : Return "Nautical Miles"
        Case UnitSystem.AstronomicalUnits : Return "Astronomical Units"
        Case UnitSystem.LightYears : Return "Light Years"
        Case Else : Return us.ToString()
      End Select
    End Function
    ''' <summary>
    ''' Chooses between the decimal text and a fraction from Rationalize. For 0.75 with an exact
    ''' fraction, "3/4" is shorter than "0.75" and wins; when both strings are the same length, the
    ''' fraction wins.
    ''' </summary>
    Private Shared Function FormatRatio(value As Double) As String
      Dim ratio As String = Grasshopper.Kernel.GH_Format.FormatDouble(value)

      Dim err As Double = 0
      Dim frac = Rationalize(value, err)
      ' A zero numerator means the value rounded to 0 under the denominator limit, so only the
      ' decimal form makes sense.
      If frac.Item1 = 0 Then Return ratio

      ' The approximate sign marks a fraction whose error is above this fixed tolerance.
      Dim sign As String = If(err > 1.7763568394002503E-15, "≈", String.Empty)
      Dim fraction As String

      If frac.Item2 = 1 Then
        fraction = $"{sign}{frac.Item1}"
      Else
        fraction = $"{sign}{frac.Item1}/{frac.Item2}"
      End If

      Dim ratio_roundtrip As Double = value
      Dim ratio_chop_error As Double = 0
      ' Parses the formatted decimal back to measure how much digit rounding lost, so the two
      ' forms can be compared by accuracy before length.
      If Double.TryParse(ratio, ratio_roundtrip) Then
        ratio_chop_error = Math.Abs(value - ratio_roundtrip)
        If ratio_chop_error > 1.7763568394002503E-15 Then
          ratio = "≈" & ratio
        End If
      End If

      ' A decimal that is closer to the true value than the fraction is always preferred, whatever
      ' its length.
      If ratio_chop_error < err Then
        Return ratio
      ElseIf fraction.Length < ratio.Length Then
        Return fraction
      ElseIf fraction.Length > ratio.Length Then
        Return ratio
      Else
        Return fraction
      End If
    End Function

    ' return a tuple of rationalized value
    Private Shared Function Rationalize(value As Double, ByRef [error] As Double) As (Double, Double)
      ' Stern-Brocot tree
      ' http://www.cut-the-knot.org/blue/Stern.shtml

      Const maxIter As Integer = 63

      ' Denominators are capped at ten to the power of the decimal-digit setting; for example,
      ' four digits gives 10000.
      Dim max_ratio As ULong = CULng(Math.Pow(10, Grasshopper.CentralSettings.FormatDecimalDigits))

      ' NaN propagates into both parts and the error, so callers see NaN rather than a fraction.
      If Double.IsNaN(value) Then
        [error] = value
        Return (value, value)
      End If

      [error] = 0

      Dim E As ULong
      Dim F As ULong
      Dim N As ULong = 1
      ' The sign is removed here and restored on the numerator when the result is returned, so the
      ' expansion below works only with non-negative unsigned integers.
      Dim sign As Integer = Math.Sign(value)
      If sign = 0 Then
        Return (value, 1)
      End If

      value *= sign
      Dim scaled As Double = value
      ' Doubles the value until it is a whole number, which writes it exactly as scaled/N with N a
      ' power of two. N is capped at 2^63 so the shift cannot overflow. For example, 0.75 becomes
      ' 3/4.
      While N < &H8000000000000000UL AndAlso scaled <> Math.Floor(scaled)
        N <<= 1
        scaled *= 2
      End While

      ' N still 1 means the input was already an integer, so it is returned over 1 with zero
      ' error.
      If N = 1 Then
        Return (sign * value, 1)
      End If

      ' A and N start as the numerator and denominator of the exact fraction. C/N_ is the current
      ' convergent, and B/D is the previous one.
      Dim A As ULong = CULng(scaled)
      Dim C As ULong = 1, D As ULong = 1, B As ULong = 0, N_ As ULong = 0
      Dim r As Integer = 0
      Do
        ' E is the next continued-fraction term, the integer part of A/N. A zero term after the
        ' first step means the Euclidean remainder ran out and the fraction is exact.
        E = If(N <> 0, A \ N, 0)
        ' For 0.75 the terms are 0, 1 and 3, giving convergents 0/1, 1/1 and 3/4. The next term is
        ' 0, so the loop stops with 3/4 and zero error, as long as the limit is above 4.
        If r <> 0 AndAlso E = 0 Then
          Exit Do
        End If

        F = A
        A = N
        If N <> 0 Then
          N = F Mod N
        Else
          N = F
        End If

        F = E
        ' When the full term would push the denominator to the limit, the largest term that stays
        ' below it is used instead. If that term is under half the full one, the current
        ' convergent is kept and the loop stops.
        If N_ * E + D >= max_ratio Then
          F = (max_ratio - D) \ N_
          If F * 2 < E AndAlso N_ < max_ratio Then
            Exit Do
          End If
          ' Sets the counter so the loop ends after this bounded step is taken.
          r = Integer.MaxValue - 1
        End If

        Dim _B = F * C + B
        B = C
        C = _B
        Dim _N = F * N_ + D
        D = N_
        N_ = _N
        ' Integer division of numerator by denominator equal to the value ends the expansion
        ' early.
        If C \ N_ = value Then
          Exit Do
        End If

        r += 1
      Loop While r <= maxIter

      ' The error is measured against the unsigned value before the sign is put back.
      Dim numerator As Double = C, denominator As Double = N_
      [error] = Math.Abs((numerator / denominator) - value)
      Return (sign * numerator, denominator)
    End Function

    ''' <summary>
    ''' Tells metric units apart; ToDraftingUnitSystem uses this to send metric units to millimeters
    ''' and all others to inches.
    ''' </summary>
    Friend Shared Function IsMetric(us As UnitSystem) As Boolean
      Select Case us
        Case UnitSystem.Angstroms, _
            UnitSystem.Centimeters, _
            UnitSystem.Decimeters, _
            UnitSystem.Dekameters, _
            UnitSystem.Microns, _
            UnitSystem.Hectometers, _
            UnitSystem.Kilometers, _
            UnitSystem.Meters, _
            UnitSystem.Millimeters, _
            UnitSystem.Nanometers, _
            UnitSystem.Megameters, _
            UnitSystem.Gigameters : Return True
      End Select
      Return False
    End Function
    Friend Shared Function IsImperial(us As UnitSystem) As Boolean
      Select Case us
        Case UnitSystem.Microinches, _
            UnitSystem.Mils, _
            UnitSystem.Inches, _
            UnitSystem.Feet, _
            UnitSystem.Yards, _
            UnitSystem.Miles : Return True
      End Select
      Return False
    End Function
    Friend Shared Function IsPrinter(us As UnitSystem) As Boolean
      Select Case us
        Case UnitSystem.PrinterPoints, _
            UnitSystem.PrinterPicas
          Return True
      End Select
      Return False
    End Function

    ''' <summary>
    ''' Lets every Value-returning branch in Cast, and other callers, produce a wrapper implicitly.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As ModelUnitSystem.Value) As [ModelUnitSystem]
      Return New ModelUnitSystem(attributes)
    End Operator
    Public Shared Widening Operator CType(us As ModelUnitSystem) As ModelUnitSystem.Value
      Return us._Value
    End Operator

    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      Return MyBase.CastTo(Of T)(target)
    End Function
    ''' <summary>
    ''' Strings are matched first against the preset keywords, ignoring case, and then against
    ''' UnitSystem names, also ignoring case. An unmatched string yields a default Value rather than
    ''' Nothing.
    ''' </summary>
    Public Shared Shadows Function Cast(source As Object) As ModelUnitSystem
      If TypeOf source Is GH_String Then
        Select Case source.ToString().ToLowerInvariant()
          Case "Model Units".ToLowerInvariant() : Return ModelUnitSystem.Value.ModelUnits
          Case "Page Units".ToLowerInvariant() : Return ModelUnitSystem.Value.PageUnits
          Case "Document Units".ToLowerInvariant() : Return ModelUnitSystem.Value.DocumentUnits
          Case "Pixels".ToLowerInvariant() : Return ModelUnitSystem.Value.Pixels
        End Select

        Dim us As UnitSystem
        If [Enum].TryParse(Of UnitSystem)(source.ToString(), True, us) Then
          Return New ModelUnitSystem.Value(us)
        End If
        Return New ModelUnitSystem.Value()
      ElseIf TypeOf source Is Nullable(Of ModelUnitSystem.Value) Then
        Dim m As Nullable(Of ModelUnitSystem.Value) = DirectCast(source, Nullable(Of ModelUnitSystem.Value))
        Return If(m.HasValue, m.Value, New ModelUnitSystem.Value())
      ElseIf TypeOf source Is UnitSystem Then
        Return New ModelUnitSystem.Value(DirectCast(source, UnitSystem))
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Both directions hand the structure to ModelValue helpers, which reach its GH_ISerializable
    ''' Write and Read.
    ''' </summary>
    Protected Friend Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Return ModelValue.WriteValue(Of ModelUnitSystem.Value)(writer, _Value)
    End Function
    Protected Friend Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return ModelValue.ReadValue(Of ModelUnitSystem.Value)(reader, _Value)
    End Function

    ''' <summary>
    ''' Packs the unit and the space into one integer, _System. Non-negative values are a
    ''' UnitSystem, and negative values are a negated ActiveSpace, so a value holds a unit system or
    ''' a space but never both. A zero _MetersPerUnit means the standard size of the unit.
    ''' </summary>
    Public Structure Value
      Implements GH_IO.GH_ISerializable, IComparable

#Region "statics"
      Public Shared ReadOnly Property Unset() As ModelUnitSystem.Value
        Get
          Return New ModelUnitSystem.Value(UnitSystem.Unset)
        End Get
      End Property
      ''' <summary>
      ''' Model space named "Document Units", so ToString shows that name instead of "Model Units";
      ''' Equals still tells it apart from ModelUnits by the name.
      ''' </summary>
      Friend Shared ReadOnly Property DocumentUnits() As ModelUnitSystem.Value
        Get
          Return New ModelUnitSystem.Value(Rhino.DocObjects.ActiveSpace.ModelSpace, "Document Units")
        End Get
      End Property
      Public Shared ReadOnly Property ModelUnits() As ModelUnitSystem.Value
        Get
          Return New ModelUnitSystem.Value(Rhino.DocObjects.ActiveSpace.ModelSpace)
        End Get
      End Property
      Public Shared ReadOnly Property PageUnits() As ModelUnitSystem.Value
        Get
          Return New ModelUnitSystem.Value(Rhino.DocObjects.ActiveSpace.PageSpace)
        End Get
      End Property
      Public Shared ReadOnly Property None() As ModelUnitSystem.Value
        Get
          Return New ModelUnitSystem.Value(UnitSystem.None)
        End Get
      End Property
      ''' <summary>
      ''' A unitless value told apart from plain None only by its name.
      ''' </summary>
      Friend Shared ReadOnly Property Pixels() As ModelUnitSystem.Value
        Get
          Return New ModelUnitSystem.Value(UnitSystem.None, "Pixels")
        End Get
      End Property
      ' metrics 
      Public Shared ReadOnly Property Meters() As ModelUnitSystem.Value
        Get
          Return New ModelUnitSystem.Value(UnitSystem.Meters)
        End Get
      End Property
      Public Shared ReadOnly Property Millimeters() As ModelUnitSystem.Value
        Get
          Return New ModelUnitSystem.Value(UnitSystem.Millimeters)
        End Get
      End Property
      'imperial
      Public Shared ReadOnly Property Feet() As ModelUnitSystem.Value
        Get
          Return New ModelUnitSystem.Value(UnitSystem.Feet)
        End Get
      End Property
      Public Shared ReadOnly Property Inches() As ModelUnitSystem.Value
        Get
          Return New ModelUnitSystem.Value(UnitSystem.Inches)
        End Get
      End Property
#End Region

      Private _Name As String
      Private _System As Integer ' backing 
      Private _MetersPerUnit As Double 'backing double

#Region "overrides"
      ''' <summary>Provides a Hash Code value for this particular instance.</summary>
      ''' <returns>Returns and integer Hash Code. The same Hash Code should be generated for all
      ''' objects that are considered identical. This avoids dictionary and data-tree inconsistencies.</returns>
      Public Overrides Function GetHashCode() As Integer
        Return StructuralComparisons.StructuralEqualityComparer.GetHashCode(Name) Xor
                StructuralComparisons.StructuralEqualityComparer.GetHashCode(ActiveSpace) Xor
                StructuralComparisons.StructuralEqualityComparer.GetHashCode(BaseSystem) Xor
                StructuralComparisons.StructuralEqualityComparer.GetHashCode(MetersPerUnit)
      End Function
#End Region

      Public Overrides Function Equals(other As Object) As Boolean
        ' Any non-Value object is compared as a default Value.
        Return Equals(If(TypeOf other Is Value, CType(other, Value), New Value))
      End Function
      Public Overloads Function Equals(other As Value) As Boolean
        Return StructuralComparisons.StructuralEqualityComparer.Equals(Name, other.Name) AndAlso
                          StructuralComparisons.StructuralEqualityComparer.Equals(ActiveSpace, other.ActiveSpace) AndAlso
                      StructuralComparisons.StructuralEqualityComparer.Equals(BaseSystem, other.BaseSystem) AndAlso
                      StructuralComparisons.StructuralEqualityComparer.Equals(MetersPerUnit, other.MetersPerUnit)
      End Function

      ''' <summary>
      ''' Throws for anything that is not a Value, boxed or otherwise.
      ''' </summary>
      Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        If TypeOf obj IsNot Value Then Throw New ArgumentException()
        Return CompareTo(DirectCast(obj, Value))
      End Function
      ''' <summary>
      ''' Orders by physical size only, so values with different names but equal size compare as 0
      ''' even though Equals is false. Unset and None give NaN, which Double.CompareTo sorts below
      ''' every number.
      ''' </summary>
      Public Function CompareTo(other As Value) As Integer
        Return MetersPerUnit.CompareTo(other.MetersPerUnit)
      End Function

      Public Overrides Function ToString() As String
        ' A name, when present, overrides every generated description below.
        If Not [Enum].IsDefined(GetType(UnitSystem), BaseSystem) Then Return "<Invalid>"
        If Name IsNot Nothing Then Return Name
        ' Unset with a space is a placeholder for the document's current model or page units.
        If BaseSystem = UnitSystem.Unset Then
          If ActiveSpace = Rhino.DocObjects.ActiveSpace.ModelSpace Then
            Return "Model Units"
          ElseIf ActiveSpace = Rhino.DocObjects.ActiveSpace.PageSpace Then
            Return "Page Units"
          Else
            Return "<Unset>"
          End If
        ElseIf _MetersPerUnit = 0 Then
          If BaseSystem = UnitSystem.CustomUnitSystem Then Return "??"
          Return ModelUnitSystem.Format(BaseSystem)
        End If

        ' Custom factors are in meters, so they are shown as a count of Meters. Millimeters with
        ' _MetersPerUnit 0.002 gives Factor 2 and the text "2 Millimeters".
        Dim unit As String = If(BaseSystem = UnitSystem.CustomUnitSystem, ModelUnitSystem.Format(UnitSystem.Meters), ModelUnitSystem.Format(BaseSystem))
        If Factor = 1 Then Return unit

        Dim ratio As String = ModelUnitSystem.FormatRatio(Factor)
        Return ratio & " " & unit
      End Function
      Public ReadOnly Property Symbol As String
        Get
          If BaseSystem = UnitSystem.Unset Then Return String.Empty
          If BaseSystem = UnitSystem.None Then Return String.Empty

          Select Case BaseSystem
            Case UnitSystem.Angstroms : Return ChrW(&HC5)
            ' Returns meters because custom factors are measured against one meter.
            Case UnitSystem.CustomUnitSystem : Return "m"
            Case UnitSystem.AstronomicalUnits : Return "AU"
            Case UnitSystem.Centimeters : Return "cm"
            Case UnitSystem.Decimeters : Return "dm"
            Case UnitSystem.Dekameters : Return "dam"
            Case UnitSystem.Feet : Return "ft"
            Case UnitSystem.Gigameters : Return "Gm"
            Case UnitSystem.Hectometers : Return "hm"
            Case UnitSystem.Inches : Return "in"
            Case UnitSystem.Kilometers : Return "km"
            Case UnitSystem.LightYears : Return "ly"
            Case UnitSystem.Megameters : Return "Mm"
            Case UnitSystem.Meters : Return "m"
            Case UnitSystem.Microinches : Return "µin"
            Case UnitSystem.Microns : Return "µm"
            Case UnitSystem.Miles : Return "mi"
            Case UnitSystem.Millimeters : Return "mm"
            Case UnitSystem.Mils : Return "mil"
            Case UnitSystem.Nanometers : Return "nm"
            Case UnitSystem.NauticalMiles : Return "nmi"
            Case UnitSystem.Parsecs : Return "pc"
            Case UnitSystem.PrinterPicas : Return "pica"
            Case UnitSystem.PrinterPoints : Return "pt"
            Case UnitSystem.Yards : Return "yd"
          End Select

          Return String.Empty
        End Get
      End Property

      Public ReadOnly Property Name As String
        Get
          Return _Name
        End Get
      End Property

      Public Property ActiveSpace As ActiveSpace
        Get
          ' Decodes the negative half of _System; a stored unit system reads as no space.
          Return If(_System >= 0, Rhino.DocObjects.ActiveSpace.None, CType(-_System, Rhino.DocObjects.ActiveSpace))
        End Get
        Private Set(value As ActiveSpace)
          If Not [Enum].IsDefined(GetType(Rhino.DocObjects.ActiveSpace), value) Then _System = 0
          If ActiveSpace <> value Then
            _System = -CInt(value)
            Factor = Double.NaN
          End If
        End Set
      End Property
      Public Property BaseSystem() As UnitSystem
        Get
          ' Decodes the non-negative half; a stored space reads as Unset.
          Return If(_System < 0, UnitSystem.Unset, CType(_System, UnitSystem))
        End Get
        Private Set(system As UnitSystem)
          If Not [Enum].IsDefined(GetType(UnitSystem), system) Then _System = CInt(UnitSystem.Unset)
          If BaseSystem <> system Then
            _System = CInt(system)
          End If
        End Set
      End Property

      Public Property Factor() As Double
        Get
          ' Factor is the size relative to the base unit, and 1 when no override is stored. Custom
          ' and None have no base unit, so their factor is the raw meters-per-unit.
          Select Case BaseSystem
            Case UnitSystem.None : Return If(_MetersPerUnit = 0, 1, MetersPerUnit)
            Case UnitSystem.CustomUnitSystem : Return If(_MetersPerUnit = 0, 1, MetersPerUnit)
            Case UnitSystem.Unset : Return Double.NaN
            ' Millimeters with _MetersPerUnit 0.002 gives 0.002 / 0.001 = 2.
            Case Else : Return If(_MetersPerUnit = 0, 1, MetersPerUnit / RhinoMath.MetersPerUnit(BaseSystem))
          End Select
        End Get
        Private Set(value As Double)
          ' The inverse of the getter: it converts a factor into meters through the base unit. For
          ' Unset it is ignored, so BaseSystem must be assigned before Factor.
          Select Case BaseSystem
            Case UnitSystem.None : MetersPerUnit = value
            Case UnitSystem.CustomUnitSystem : MetersPerUnit = value
            Case UnitSystem.Unset ' nope
            Case Else : MetersPerUnit = value * RhinoMath.MetersPerUnit(BaseSystem)
          End Select
        End Set
      End Property
      Public Property MetersPerUnit() As Double
        Get
          ' Unset and None have no physical size, so they read as NaN; a zero backing value falls
          ' back to the standard meters-per-unit of the base unit.
          Return If(BaseSystem = UnitSystem.Unset OrElse BaseSystem = UnitSystem.None,
                  Double.NaN,
                  If(_MetersPerUnit = 0.0, RhinoMath.MetersPerUnit(BaseSystem), _MetersPerUnit))
        End Get
        Private Set(value As Double)
          If BaseSystem <> UnitSystem.Unset AndAlso BaseSystem <> UnitSystem.None Then
            ' Stores the magnitude only, so a negative factor acts like its absolute value.
            _MetersPerUnit = Math.Abs(value)
          End If
        End Set
      End Property

      Public Sub New(activeSpace As ActiveSpace, Optional name As String = Nothing)
        Me._Name = name
        Me.ActiveSpace = activeSpace
      End Sub
      ''' <summary>
      ''' The name is stored before BaseSystem is set; an undefined unit system is stored as Unset.
      ''' </summary>
      Public Sub New(unitSystem As UnitSystem, Optional name As String = Nothing)
        Me._Name = name
        Me.BaseSystem = unitSystem
      End Sub
      Public Sub New(unitSystem As UnitSystem, name As String, factor As Double)
        Me._Name = name
        Me.BaseSystem = unitSystem
        ' A custom unit with no factor given (NaN) defaults to one meter. Feet with factor 3
        ' stores 3 × 0.3048 = 0.9144 meters per unit.
        Me.Factor = If(unitSystem = Rhino.UnitSystem.CustomUnitSystem AndAlso Double.IsNaN(factor), 1, factor)
      End Sub
      ''' <summary>
      ''' Copies the raw fields of another value, optionally renaming it and rescaling its size.
      ''' </summary>
      Public Sub New(other As Value, Optional name As String = Nothing, Optional factor As Double? = Nothing)
        Me._Name = other.Name
        Me._System = other._System
        Me._MetersPerUnit = other._MetersPerUnit

        If name IsNot Nothing Then Me._Name = name
        If factor.HasValue Then
          ' The factor scales the other value's effective size: Feet scaled by 2 stores 0.6096,
          ' which reads back as Factor 2.
          Me._MetersPerUnit = other.MetersPerUnit * factor.Value
          ' A NaN or zero factor leaves no usable size, so the value is marked Unset.
          If Double.IsNaN(factor.Value) OrElse factor.Value = 0.0# Then
            Me.BaseSystem = Rhino.UnitSystem.Unset
          End If
        End If
      End Sub

      ''' <summary>
      ''' Applies this unit system to a document's model or page space; None resolves to the active
      ''' space, as in the ModelUnitSystem constructor.
      ''' </summary>
      Public Sub AdjustDocumentUnitSystem(document As RhinoDoc, space As ActiveSpace, Optional scale As Boolean = False)
        If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))

        Dim model As ModelUnitSystem
        If space = Rhino.DocObjects.ActiveSpace.None Then
          space = If(document.Views.ModelSpaceIsActive, Rhino.DocObjects.ActiveSpace.ModelSpace, Rhino.DocObjects.ActiveSpace.PageSpace)
        End If
        Select Case space
          Case Rhino.DocObjects.ActiveSpace.ModelSpace, Rhino.DocObjects.ActiveSpace.PageSpace
            ' The document's current units are captured before any change, because the scaling
            ' ratios below need the old meters-per-unit.
            model = New ModelUnitSystem(space, document)

            Select Case space
              Case Rhino.DocObjects.ActiveSpace.ModelSpace
                ' A factor of 1 maps to a standard Rhino unit. Any other factor becomes a custom
                ' unit with this name and size.
                If Factor = 1.0 Then document.AdjustModelUnitSystem(BaseSystem, scale) Else document.SetCustomUnitSystem(True, Name, MetersPerUnit, scale)
                If scale Then
                  ' Multiplies by old size over new size so lengths keep their physical size.
                  ' Going from millimeters to meters multiplies by 0.001, so a 0.01 mm tolerance
                  ' becomes 0.00001 m.
                  document.ModelAbsoluteTolerance *= model.MetersPerUnit / MetersPerUnit
                  document.ModelSpaceHatchScale *= model.MetersPerUnit / MetersPerUnit
                  document.ModelSpaceTextScale *= model.MetersPerUnit / MetersPerUnit
                End If

              Case Rhino.DocObjects.ActiveSpace.PageSpace
                If Factor = 1.0 Then document.AdjustPageUnitSystem(BaseSystem, scale) Else document.SetCustomUnitSystem(False, Name, MetersPerUnit, scale)
                ' Page space has only a tolerance to rescale here.
                If scale Then document.PageAbsoluteTolerance *= model.MetersPerUnit / MetersPerUnit
            End Select
          Case Else : Throw New System.ArgumentException(NameOf(space))
        End Select
      End Sub
      ''' <summary>
      ''' Reduces the unit to millimeters or inches and folds the size change into factor.
      ''' Centimeters gives Millimeters with factor 10, and Feet gives Inches with factor 12. Every
      ''' unit not listed by IsMetric, including printer and astronomical units, goes to inches.
      ''' </summary>
      Friend Function ToDraftingUnitSystem(ByRef factor As Double) As UnitSystem
        Dim us As UnitSystem = Me.ToNonCustomUnitSystem(factor)

        ' A unitless value has no drafting equivalent, so it is returned as is with factor 1.
        If us = UnitSystem.None Then
          factor = 1
          Return us
        End If

        If ModelUnitSystem.IsMetric(us) Then
          factor *= (New Value(us).MetersPerUnit / Value.Millimeters.MetersPerUnit)
          Return UnitSystem.Millimeters
        End If

        factor *= (New Value(us).MetersPerUnit / Value.Inches.MetersPerUnit)
        Return UnitSystem.Inches
      End Function
      ''' <summary>
      ''' Replaces a custom unit with meters so the returned system is always a standard member;
      ''' factor is then the multiple of the returned unit, and Unset gives factor 1.
      ''' </summary>
      Public Function ToNonCustomUnitSystem(ByRef factor As Double) As UnitSystem
        factor = 1.0
        If BaseSystem = UnitSystem.Unset Then
          Return BaseSystem
        End If
        factor = Me.Factor

        If BaseSystem = UnitSystem.CustomUnitSystem Then
          Return UnitSystem.Meters
        End If

        Return BaseSystem
      End Function
      ''' <summary>
      ''' Turns a factored standard unit into a custom one. Millimeters with Factor 2 returns
      ''' CustomUnitSystem and 2 × 0.001 = 0.002 meters per unit, while Factor 1 returns the base
      ''' system unchanged.
      ''' </summary>
      Public Function ToUnitSystem(ByRef meterPerUnit As Double) As UnitSystem
        meterPerUnit = 1.0
        If BaseSystem = UnitSystem.Unset Then
          Return BaseSystem
        End If
        meterPerUnit = Me.Factor * RhinoMath.UnitScale(BaseSystem, UnitSystem.Meters)

        Return If(Me.Factor <> 1.0, UnitSystem.CustomUnitSystem, BaseSystem)
      End Function

      Private Function Write(writer As GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
        ModelData.Write(writer, NameOf(Name), Name)
        ' Default states (no space, Unset system, zero backing size) are written as nulls, so they
        ' are read back as defaults.
        ModelData.Write(writer, NameOf(ActiveSpace), If(ActiveSpace = Rhino.DocObjects.ActiveSpace.None, CType(Nothing, Nullable(Of Rhino.DocObjects.ActiveSpace)), ActiveSpace))
        ModelData.Write(writer, NameOf(BaseSystem), If(BaseSystem = UnitSystem.Unset, CType(Nothing, Nullable(Of Rhino.UnitSystem)), BaseSystem))
        ModelData.Write(writer, NameOf(MetersPerUnit), If(_MetersPerUnit = 0.0, CType(Nothing, Nullable(Of Double)), MetersPerUnit))
        Return True
      End Function
      Private Function Read(reader As GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
        Dim space As Nullable(Of Rhino.DocObjects.ActiveSpace), us As Nullable(Of UnitSystem), meterspunit As Nullable(Of Double)
        ModelData.Read(reader, NameOf(Name), _Name)
        ' ActiveSpace and BaseSystem share _System, so the order matters. The space is set first.
        ' A stored unit system then overwrites it, while a missing one defaults to Unset, matches
        ' the space's Unset reading, and leaves the space in place.
        ModelData.Read(reader, NameOf(ActiveSpace), space) : ActiveSpace = space.GetValueOrDefault()
        ModelData.Read(reader, NameOf(BaseSystem), us) : BaseSystem = us.GetValueOrDefault(UnitSystem.Unset)
        ' A missing size restores the zero backing value, which means the standard unit.
        ModelData.Read(reader, NameOf(MetersPerUnit), meterspunit) : _MetersPerUnit = meterspunit.GetValueOrDefault()
        Return True
      End Function

      ''' <summary>
      ''' Both operators use the structural Equals, so they agree with GetHashCode.
      ''' </summary>
      Public Shared Operator =(left As Value, right As Value) As Boolean
        Return left.Equals(right)
      End Operator
      Public Shared Operator <>(left As Value, right As Value) As Boolean
        Return Not left.Equals(right)
      End Operator
    End Structure

  End Class

End Namespace
