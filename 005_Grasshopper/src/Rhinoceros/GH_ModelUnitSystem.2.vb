Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports GH_IO.Serialization

Imports Rhino
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros
  ''' <summary>
  '''   Provides a ModelData primitive for RhinoCommon <see cref="Rhino.UnitSystem"/> values repackaged as <see cref="GH_ModelUnitSystem"/>.
  ''' </summary>
  ''' <remarks>
  '''   The <see cref="Unset"/> sentinel value can be used to indicate missing or invalid values, as opposed to <c>Nothing</c> which
  '''   represents a null reference.
  ''' </remarks>
  <TypeName("Unit System")>
  <TypeDescription("Rhino Unit System")>
  Public NotInheritable Class GH_ModelUnitSystem
        Inherits GH_ModelData

    '''<exclude/>
    ''' <summary>
    '''   Stores the <see cref="Attributes"/> template used to setup default attributes.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes()

    '''<exclude/>
    ''' <summary>
    '''   Represents a <see cref="GH_ModelUnitSystem"/> sentinel value.
    ''' </summary>
    Private Shared ReadOnly _Unset As GH_ModelUnitSystem = CType(Attributes.From(CType(255, Rhino.UnitSystem), Nothing, Double.NaN), GH_ModelUnitSystem)

    '''<exclude/>
    ''' <summary>
    '''   Represents the current <see cref="Rhino.UnitSystem"/> in a <see cref="Rhino.RhinoDoc"/>.
    ''' </summary>
    Private Shared ReadOnly _DocumentUnits As GH_ModelUnitSystem = CType(Attributes.From(ActiveSpace.ModelSpace, "Document Units"), GH_ModelUnitSystem)

    '''<exclude/>
    ''' <summary>
    '''   Represents the model space units in Rhino.
    ''' </summary>
    Private Shared ReadOnly _ModelUnits As GH_ModelUnitSystem = CType(Attributes.From(ActiveSpace.ModelSpace, Nothing), GH_ModelUnitSystem)

    '''<exclude/>
    ''' <summary>
    '''   Represents the page space units in Rhino.
    ''' </summary>
    Private Shared ReadOnly _PageUnits As GH_ModelUnitSystem = CType(Attributes.From(ActiveSpace.PageSpace, Nothing), GH_ModelUnitSystem)

    '''<exclude/>
    ''' <summary>
    '''   Represents the nullary <see cref="Rhino.UnitSystem"/>.
    ''' </summary>
    Private Shared ReadOnly _None As GH_ModelUnitSystem = CType(Attributes.From(Rhino.UnitSystem.None, Nothing, Double.NaN), GH_ModelUnitSystem)

    '''<exclude/>
    ''' <summary>
    '''   Represents the nullary <see cref="Rhino.UnitSystem"/> named as pixels.
    ''' </summary>
    Private Shared ReadOnly _Pixels As GH_ModelUnitSystem = CType(Attributes.From(Rhino.UnitSystem.None, "Pixels", Double.NaN), GH_ModelUnitSystem)

    '''<exclude/>
    ''' <summary>
    '''   Represents <see cref="Rhino.UnitSystem.Meters"/>.
    ''' </summary>
    Private Shared ReadOnly _Meters As GH_ModelUnitSystem = CType(Attributes.From(Rhino.UnitSystem.Meters, Nothing, Double.NaN), GH_ModelUnitSystem)

    '''<exclude/>
    ''' <summary>
    '''   Represents <see cref="Rhino.UnitSystem.Millimeters"/>.
    ''' </summary>
    Private Shared ReadOnly _Millimeters As GH_ModelUnitSystem = CType(Attributes.From(Rhino.UnitSystem.Millimeters, Nothing, Double.NaN), GH_ModelUnitSystem)

    '''<exclude/>
    ''' <summary>
    '''   Represents <see cref="Rhino.UnitSystem.Feet"/>.
    ''' </summary>
    Private Shared ReadOnly _Feet As GH_ModelUnitSystem = CType(Attributes.From(Rhino.UnitSystem.Feet, Nothing, Double.NaN), GH_ModelUnitSystem)

    '''<exclude/>
    ''' <summary>
    '''   Represents <see cref="Rhino.UnitSystem.Inches"/>.
    ''' </summary>
    Private Shared ReadOnly _Inches As GH_ModelUnitSystem = CType(Attributes.From(Rhino.UnitSystem.Inches, Nothing, Double.NaN), GH_ModelUnitSystem)

    ''' <summary>
    '''   Gets a textual description of the associated unit system.
    ''' </summary>
    ''' <returns>A readable description of the unit system.</returns>
    Public Overrides Function TooltipString() As String
      Dim result As String = Nothing

      ' Ratio and symbol are shown only for a named system with a real base and a known meters
      ' value. Everything else shows the display name alone.
      If Not Me.BaseSystem = Rhino.UnitSystem.Unset AndAlso Not Me.BaseSystem = Rhino.UnitSystem.None AndAlso Not String.IsNullOrEmpty(Me.Name) AndAlso Not Double.IsNaN(Me.MetersPerUnit) Then
        result = String.Format("{0} : {1} ({2} {3})", Me.TypeName, Me.DisplayName, FormatRatio(Me.Factor), Me.Symbol)
      Else
        result = String.Format("{0} : {1}", Me.TypeName, Me.DisplayName)
      End If

      Return result
    End Function

    ''' <summary>
    '''   Creates a new mutable copy of this model's attributes.
    ''' </summary>
    ''' <returns>A new <see cref="Attributes"/> object.</returns>
    Public Function ToAttributes() As Attributes
      ' The result is a clone, so edits reach a model only by passing it back through the
      ' constructor or CType.
      Return DirectCast(Me.Attribs.Clone(), Attributes)
    End Function


    ''' <summary>
    '''   Gets or sets this model's Attributes class.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set
        MyBase.Attribs = Value
      End Set
    End Property

    ''' <summary>
    '''   Gets an deduplicated Attributes instance that represent the default model slot.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    ''' <summary>
    '''   Determine whether this model represents a valid unit system.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' Unset passes, since it is a defined value and its NaN Factor is not infinite. Only
        ' undefined systems or infinite factors fail.
        Return _
          [Enum].IsDefined(GetType(Rhino.UnitSystem), Me.BaseSystem) AndAlso
          Me.Factor <> Double.PositiveInfinity AndAlso
          Me.Factor <> Double.NegativeInfinity
      End Get
    End Property


    ''' <summary>
    '''   Gets the internal name of this unit system.
    '''   For non-custom unit systems, this property will always return <c>Nothing</c>.
    ''' </summary>
    Public ReadOnly Property Name As String
      Get
        Return Me.Attribs.Name
      End Get
    End Property

    ''' <summary>
    '''   Gets a symbol that represents this unit system.
    '''   For <see cref="Rhino.UnitSystem.None"/> and <see cref="Rhino.UnitSystem.Unset"/>, this will always return <c>""</c>.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property Symbol As String
      Get
        Dim base As Rhino.UnitSystem = Me.BaseSystem
        If base = Rhino.UnitSystem.[Unset] Then Return String.Empty
        If base = Rhino.UnitSystem.None Then Return String.Empty

        Select Case base
          ' Custom factors are relative to one meter, so the symbol is that of meters.
          Case Rhino.UnitSystem.CustomUnitSystem : Return "m"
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

        ' Undefined stored values fall through to an empty symbol.
        Return String.Empty
      End Get
    End Property

    ''' <summary>
    '''   Gets the <see cref="Rhino.UnitSystem"/> of the target model.
    ''' </summary>
    Public ReadOnly Property BaseSystem As Rhino.UnitSystem
      Get
        Return Me.Attribs.BaseSystem
      End Get
    End Property

    ''' <summary>
    '''   Gets the factor that gets multiplied with the base unit system to obtain this array's linear units.
    ''' </summary>
    Public ReadOnly Property Factor As Double
      Get
        Return Me.Attribs.Factor
      End Get
    End Property

    ''' <summary>
    ''' Unset and None have no physical size and report NaN. Elsewhere a NaN stored value falls back
    ''' to Rhino's size of the plain unit, such as 0.001 for Millimeters. For CustomUnitSystem the
    ''' stored value equals Factor.
    ''' </summary>
    Public ReadOnly Property MetersPerUnit As Double
      Get
        Dim base As Rhino.UnitSystem = Me.BaseSystem
        If base = Rhino.UnitSystem.Unset Then Return Double.NaN
        If base = Rhino.UnitSystem.[None] Then Return Double.NaN

        If Double.IsNaN(Me.Attribs.MetersPerUnit) Then
          Return Rhino.RhinoMath.MetersPerUnit(Me.Attribs.BaseSystem)
        End If

        Return Me.Attribs.MetersPerUnit
      End Get
    End Property

    ''' <summary>
    '''   Gets the unit's associated DocObjects.ActiveSpace.
    ''' </summary>
    Public ReadOnly Property ActiveSpace As ActiveSpace
      Get
        Return Me.Attribs.ActiveSpace
      End Get
    End Property


    ''' <summary>
    '''   Represents a <see cref="GH_ModelUnitSystem"/> sentinel value, not <c>Nothing</c>.
    ''' </summary>
    Public Shared ReadOnly Property Unset As GH_ModelUnitSystem
      Get
        Return _Unset
      End Get
    End Property

    ''' <summary>
    '''   Represents the current unit system used by the current document and its associated <see cref="Rhino.RhinoDoc"/>.
    ''' </summary>
    Friend Shared ReadOnly Property DocumentUnits As GH_ModelUnitSystem
      Get
        Return _DocumentUnits
      End Get
    End Property

    ''' <summary>
    '''   Represents the DocObjects.ActiveSpace of a given Rhino document, which defaults to ModelSpace at the moment.
    ''' </summary>
    Public Shared ReadOnly Property ModelUnits As GH_ModelUnitSystem
      Get
        Return _ModelUnits
      End Get
    End Property

    ''' <summary>
    '''   Represents the DocObjects.ActiveSpace of a given Rhino document, which defaults to PageSpace at the moment.
    ''' </summary>
    Public Shared ReadOnly Property PageUnits As GH_ModelUnitSystem
      Get
        Return _PageUnits
      End Get
    End Property

    ''' <summary>
    '''   Represents the inert nullary unit system, which should be avoided in actual calculations.
    ''' </summary>
    Public Shared ReadOnly Property [None] As GH_ModelUnitSystem
      Get
        Return _None
      End Get
    End Property

    ''' <summary>
    '''   Represents the nullary unit system named as "pixels".
    ''' </summary>
    Friend Shared ReadOnly Property Pixels As GH_ModelUnitSystem
      Get
        Return _Pixels
      End Get
    End Property

    ''' <summary>
    '''   Represents <see cref="Rhino.UnitSystem.Meters"/>.
    ''' </summary>
    Public Shared ReadOnly Property Meters As GH_ModelUnitSystem
      Get
        Return _Meters
      End Get
    End Property

    ''' <summary>
    '''   Represents <see cref="Rhino.UnitSystem.Millimeters"/>.
    ''' </summary>
    Public Shared ReadOnly Property Millimeters As GH_ModelUnitSystem
      Get
        Return _Millimeters
      End Get
    End Property

    ''' <summary>
    '''   Represents <see cref="Rhino.UnitSystem.Feet"/>.
    ''' </summary>
    Public Shared ReadOnly Property Feet As GH_ModelUnitSystem
      Get
        Return _Feet
      End Get
    End Property

    ''' <summary>
    '''   Represents <see cref="Rhino.UnitSystem.Inches"/>.
    ''' </summary>
    Public Shared ReadOnly Property Inches As GH_ModelUnitSystem
      Get
        Return _Inches
      End Get
    End Property

    ''' <summary>
    '''   Initializes a new instance of the <see cref="GH_ModelUnitSystem"/> class, with an unset non-<c>Nothing</c> value.
    ''' </summary>
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub

    ''' <summary>
    '''   Initializes a new instance of the <see cref="GH_ModelUnitSystem"/> class using given <see cref="Attributes"/> object.
    ''' </summary>
    ''' <param name="attributes">The attributes object.</param>
    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub


    ''' <summary>
    '''   Construct a new <see cref="GH_ModelUnitSystem"/> from a given <see cref="Rhino.DocObjects.ActiveSpace"/> and a <see cref="Rhino.RhinoDoc"/>.
    ''' </summary>
    ''' <remarks>
    '''   This constructor is only interested in <see cref="ActiveSpace.ModelSpace"/> and <see cref="ActiveSpace.PageSpace"/>,
    '''   though we technically cover both Rhino and GH's default units before exiting.
    ''' </remarks>
    Public Sub New(space As Rhino.DocObjects.ActiveSpace, doc As Rhino.RhinoDoc)
      ' The default attributes are a placeholder. Every branch below replaces them or throws.
      MyBase.New(_DefaultAttribs)
      ' Without a document there are no units to read. Model space falls back to meters and page
      ' space to millimeters, and ActiveSpace.None throws.
      If doc Is Nothing Then
        Select Case space
          Case ActiveSpace.ModelSpace
            Me.Attribs = GH_ModelUnitSystem.Attributes.From(UnitSystem.Meters, Nothing, Double.NaN)
          Case ActiveSpace.PageSpace
            Me.Attribs = GH_ModelUnitSystem.Attributes.From(UnitSystem.Millimeters, Nothing, Double.NaN)
          Case Else
            Throw New ArgumentException("space")
        End Select
      Else
        Select Case space
          Case ActiveSpace.None
            ' None resolves to whichever space the document's views currently show.
            If doc.Views.ModelSpaceIsActive Then
              space = ActiveSpace.ModelSpace
            Else
              space = ActiveSpace.PageSpace
            End If
          Case ActiveSpace.ModelSpace, ActiveSpace.PageSpace
            Exit Select
          Case Else
            Throw New ArgumentException("space")
        End Select


        Dim base As UnitSystem = If((space = ActiveSpace.ModelSpace), doc.ModelUnitSystem, doc.PageUnitSystem)
        Dim name As String = String.Empty
        Dim factor As Double = 1

        ' A name and scale are kept only for a custom system the document reports. The stored
        ' factor is the reported meters per unit, so 4 gives 4. Otherwise the plain unit
        ' with a NaN scale is used.
        If base = UnitSystem.CustomUnitSystem AndAlso doc.GetCustomUnitSystem(space = ActiveSpace.ModelSpace, name, factor) Then
          Me.Attribs = GH_ModelUnitSystem.Attributes.From(base, name, factor)
        Else
          Me.Attribs = GH_ModelUnitSystem.Attributes.From(base, Nothing, Double.NaN)
        End If
      End If

    End Sub

    ''' <summary>
    ''' Formats units of a given <see cref="UnitSystem"/> as a string to display in Grasshopper.
    ''' </summary>
    Public Shared Function Format(us As UnitSystem) As String
      Select Case us
        Case UnitSystem.None : Return "<None>"
        Case UnitSystem.CustomUnitSystem : Return "Custom Units"
        Case UnitSystem.PrinterPoints : Return "Printer Points"
        Case UnitSystem.PrinterPicas : Return "Printer Picas"
        Case UnitSystem.NauticalMiles : Return "Nautical Miles"
        Case UnitSystem.AstronomicalUnits : Return "Astronomical Units"
        Case UnitSystem.LightYears : Return "Light Years"
        Case UnitSystem.Unset : Return "<Unset>"

        Case Else : Return us.ToString()

      End Select
    End Function

    ''' <summary>
    ''' Chooses between the decimal text and the fraction from Rationalize. Each is marked "≈" when
    ''' it misses value by more than 2^-53. The decimal wins when it is closer than the fraction.
    ''' Otherwise the shorter text wins, and a tie goes to the fraction. A zero numerator returns
    ''' the decimal text unmarked.
    ''' </summary>
    Private Shared Function FormatRatio(value As Double) As String
      Dim fv As String = GH_Format.FormatDouble(value)
      Dim digits As Double = 0
      Dim ratio = Rationalize(value, digits)

      If ratio.Item1 = 0 Then Return fv

      Dim frac_pre As String = If(digits > 1.1102230246251565E-16, "≈", String.Empty)
      Dim f As String = String.Format("{0}{1}/{2}", frac_pre, ratio.Item1, ratio.Item2)

      Dim fv_reparse As Double = value
      Dim fv_parse_error As Double = 0
      ' If the decimal text cannot be parsed back, its error counts as 0, so it wins whenever the
      ' fraction is inexact.
      If Double.TryParse(fv, fv_reparse) Then
        fv_parse_error = Math.Abs(value - fv_reparse)
        If fv_parse_error > 1.1102230246251565E-16 Then fv = "≈" & fv
      End If

      If fv_parse_error < digits Then Return fv
      If f.Length < fv.Length Then Return f
      If f.Length > fv.Length Then Return fv

      Return f
    End Function

    ''' <summary>
    ''' Finds a fraction n/d near value, with d kept below 10^FormatDecimalDigits, using continued
    ''' fractions, and reports the absolute gap through error. NaN returns (NaN, NaN) with error
    ''' NaN. Zero returns (0, 1), and whole numbers return (value, 1) with error 0. The sign is
    ''' removed for the search and put back on the numerator.
    ''' </summary>
    Private Shared Function Rationalize(value As Double, ByRef [error] As Double) As (Double, Double)
      Dim precision As ULong = CULng(Math.Pow(10, CentralSettings.FormatDecimalDigits))

      If Double.IsNaN(value) Then
        [error] = value
        Return (value, value)
      End If

      [error] = 0

      Dim quotient As ULong, temp As ULong, numerator As ULong
      Dim denominator As ULong = 1UL
      Dim signum As Integer = Math.Sign(value)
      If signum = 0 Then Return (value, 1)

      value *= signum

      Dim previous_numerator As ULong, result_numerator As ULong
      Dim previous_denominator As ULong, result_denominator As ULong
      Dim numerator_value As Double, denominator_value As Double

      ' Scale the value by powers of two until it becomes a whole number.
      Dim scaled As Double = value
      ' Doubling is exact for binary doubles, so scaled/denominator equals value exactly once
      ' scaled is whole. The 2^63 cap keeps denominator inside a ULong. For example, 0.75 becomes
      ' 3/4 after two doublings.
      While denominator < 9223372036854775808UL AndAlso scaled <> Math.Floor(scaled)
        denominator <<= 1
        scaled *= 2
      End While

      If denominator = 1UL Then Return (signum * value, 1)

      ' Run the Euclidean algorithm on the scaled fraction and build the convergents.
      numerator = CULng(scaled)
      ' Convergent seeds are 0 and 1 for the numerators and 1 and 0 for the denominators, so the
      ' first quotient yields quotient/1.
      previous_numerator = 0UL
      result_numerator = 1UL
      previous_denominator = 1UL
      result_denominator = 0UL

      Dim iteration As Integer = 0
      Do
        ' A zero denominator means the expansion is finished. The zero quotient then ends the
        ' loop, except on the first pass, where zero is the integer part of a value below 1.
        quotient = If(denominator <> 0, numerator \ denominator, 0UL)
        If iteration <> 0 AndAlso quotient = 0 Then Exit Do

        temp = numerator
        numerator = denominator
        denominator = If(denominator <> 0, temp Mod denominator, temp)
        temp = quotient

        ' This step would reach the precision limit. temp becomes the largest multiplier that
        ' keeps the denominator below it. If that is under half the full quotient, the previous
        ' convergent is kept. Otherwise this semiconvergent is taken, and iteration is set so the
        ' loop ends after it. For example, 1/3 with FormatDecimalDigits 1 (precision 10) gives
        ' convergents 0/1 and 1/3. The next quotient is huge, temp = (10-1)\3 = 3, and 3*2 is
        ' below it, so 1/3 is returned with error 0.
        If result_denominator * quotient + previous_denominator >= precision Then
          temp = (precision - previous_denominator) \ result_denominator
          If temp * 2 < quotient AndAlso result_denominator < precision Then Exit Do
          iteration = Integer.MaxValue - 1
        End If

        Dim next_numerator As ULong = temp * result_numerator + previous_numerator
        previous_numerator = result_numerator
        result_numerator = next_numerator

        Dim next_denominator As ULong = temp * result_denominator + previous_denominator
        previous_denominator = result_denominator
        result_denominator = next_denominator

        If result_numerator \ result_denominator = value Then Exit Do

        iteration += 1
      Loop While iteration <= 63

      numerator_value = result_numerator
      denominator_value = result_denominator
      [error] = Math.Abs(numerator_value / denominator_value - value)
      Return (signum * numerator_value, denominator_value)
    End Function

    Friend Shared Function IsMetric(us As UnitSystem) As Boolean
      Select Case us
        Case UnitSystem.Angstroms : Return True
        Case UnitSystem.Nanometers : Return True
        Case UnitSystem.Microns : Return True
        Case UnitSystem.Millimeters : Return True
        Case UnitSystem.Centimeters : Return True
        Case UnitSystem.Decimeters : Return True
        Case UnitSystem.Meters : Return True
        Case UnitSystem.Dekameters : Return True
        Case UnitSystem.Hectometers : Return True
        Case UnitSystem.Kilometers : Return True
        Case UnitSystem.Megameters : Return True
        Case UnitSystem.Gigameters : Return True
        Case Else : Return False
      End Select
    End Function

    Friend Shared Function IsImperial(us As UnitSystem) As Boolean
      Select Case us
        Case UnitSystem.Microinches : Return True
        Case UnitSystem.Mils : Return True
        Case UnitSystem.Inches : Return True
        Case UnitSystem.Feet : Return True
        Case UnitSystem.Yards : Return True
        Case UnitSystem.Miles : Return True
        Case Else : Return False
      End Select
    End Function

    Friend Shared Function IsPrinter(us As UnitSystem) As Boolean
      Select Case us
        Case UnitSystem.PrinterPoints : Return True
        Case UnitSystem.PrinterPicas : Return True
        Case Else : Return False
      End Select
    End Function

    ''' <summary>
    ''' Unset returns Unset with factor 1. A custom Factor is relative to one meter, so custom maps
    ''' to Meters with the same factor: custom 0.3048 becomes Meters with 0.3048.
    ''' </summary>
    Public Function ToNonCustomUnitSystem(<Out> ByRef factor As Double) As UnitSystem
      factor = 1.0
      If Me.BaseSystem = UnitSystem.Unset Then Return UnitSystem.Unset
      factor = Me.Factor

      ' Resolve custom model space.
      If Me.BaseSystem = UnitSystem.CustomUnitSystem Then Return UnitSystem.Meters

      Return Me.BaseSystem
    End Function

    ''' <summary>
    ''' Meters per unit is Factor times the base's scale to meters, so Millimeters with Factor 10
    ''' gives 0.01. Any Factor other than exactly 1 is reported as CustomUnitSystem, so plain
    ''' Millimeters keeps its base system with 0.001.
    ''' </summary>
    Public Function ToUnitSystem(<Out> ByRef meterPerUnit As Double) As UnitSystem
      meterPerUnit = 1.0
      If Me.BaseSystem = UnitSystem.Unset Then Return UnitSystem.Unset
      meterPerUnit = Me.Factor * RhinoMath.UnitScale(Me.BaseSystem, UnitSystem.Meters)

      ' Guess whether model space is custom.
      If Me.Factor <> 1.0 Then Return UnitSystem.CustomUnitSystem

      Return Me.BaseSystem
    End Function


    ''' <summary>
    ''' Obtains a <see cref="GH_ModelUnitSystem"/> instance that represents the <see cref="Attributes"/> passed.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(attributes As Attributes) As GH_ModelUnitSystem
      Return If(attributes Is Nothing, Nothing, New GH_ModelUnitSystem(attributes))
    End Operator

    Public Overloads Shared Widening Operator CType(us As GH_ModelUnitSystem) As ActiveSpace
      ' A model backed by a base system converts to ActiveSpace.None, as does Nothing.
      Return If(us Is Nothing, ActiveSpace.None, us.ActiveSpace)
    End Operator

    ''' <summary>
    ''' Obtains a <see cref="GH_ModelUnitSystem"/> instance that represents the <see cref="Rhino.UnitSystem"/> passed.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(unitSystem As Rhino.UnitSystem) As GH_ModelUnitSystem
      Select Case unitSystem
        Case Rhino.UnitSystem.None : Return [GH_ModelUnitSystem].None
        Case Rhino.UnitSystem.Feet : Return [GH_ModelUnitSystem].Feet
        Case Rhino.UnitSystem.Inches : Return [GH_ModelUnitSystem].Inches
        Case Rhino.UnitSystem.Meters : Return [GH_ModelUnitSystem].Meters
        Case Rhino.UnitSystem.Millimeters : Return [GH_ModelUnitSystem].Millimeters
        Case Rhino.UnitSystem.Unset : Return [GH_ModelUnitSystem].Unset
        ' Only the listed systems reuse shared instances. Other values build a new instance on
        ' each call.
        Case Else : Return CType(Attributes.From(unitSystem, Nothing), GH_ModelUnitSystem)
      End Select
    End Operator

    ''' <summary>
    ''' Convenience cast overload that accepts proper anonymous types encoding a <see cref="Rhino.UnitSystem"/>.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(units As (Rhino.UnitSystem, String)) As GH_ModelUnitSystem
      Return CType(Attributes.From(units.Item1, units.Item2), GH_ModelUnitSystem)
    End Operator

    ''' <summary>
    ''' Convenience cast overload that accepts proper anonymous types encoding a <see cref="Rhino.UnitSystem"/>, a Name string and the Factor.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(units As (Rhino.UnitSystem, String, Double)) As GH_ModelUnitSystem
      Return CType(Attributes.From(units.Item1, units.Item2, units.Item3), GH_ModelUnitSystem)
    End Operator

    ''' <summary>
    ''' Obtains a <see cref="GH_ModelUnitSystem"/> instance that corresponds to the <see cref="Rhino.DocObjects.ActiveSpace"/> passed.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(activeSpace As Rhino.DocObjects.ActiveSpace) As GH_ModelUnitSystem
      Select Case activeSpace
        ' ActiveSpace.None maps to the None unit system, not to Unset.
        Case Rhino.DocObjects.ActiveSpace.[None] : Return [GH_ModelUnitSystem].[None]
        Case Rhino.DocObjects.ActiveSpace.ModelSpace : Return [GH_ModelUnitSystem].ModelUnits
        Case Rhino.DocObjects.ActiveSpace.PageSpace : Return [GH_ModelUnitSystem].PageUnits
        Case Else : Return CType(Attributes.From(activeSpace, Nothing), GH_ModelUnitSystem)
      End Select
    End Operator

    ''' <summary>
    ''' Convenience cast overload that accepts proper anonymous types encoding a <see cref="Rhino.DocObjects.ActiveSpace"/>.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(units As (Rhino.DocObjects.ActiveSpace, String)) As GH_ModelUnitSystem
      Return CType(Attributes.From(units.Item1, units.Item2), GH_ModelUnitSystem)
    End Operator

    ''' <summary>
    ''' Attempts to gently coerce this model's data into Type <see cref="GH_ModelUnitSystem"/> or a native <see cref="Rhino.UnitSystem"/>.
    ''' </summary>
    ''' <typeparam name="T">Target Type schema.</typeparam>
    ''' <param name="target">Target instance. If the method fails, default(<typeparamref name="T"/>) is output.</param>
    ''' <returns><c>True</c> on success, <c>False</c> on failure.</returns>
    Protected Overrides Function CastTo(Of T)(<Out> ByRef target As T) As Boolean
      Return MyBase.CastTo(Of T)(target)
    End Function

    ''' <summary>
    '''   Represents a set of attributes that can be synchronized to all <see cref="GH_ModelUnitSystem"/> objects.
    ''' </summary>
    Public Class Attributes
          Inherits GH_ModelData.Attributes
          Implements IEquatable(Of Attributes)

      Private _Name As String

      ''' <summary>
      ''' _System packs two states into one integer. Zero or more is a Rhino.UnitSystem, and a
      ''' negative value is a negated ActiveSpace. The default 255 is UnitSystem.Unset, so a new
      ''' Attributes has BaseSystem Unset and ActiveSpace None.
      ''' </summary>
      Private _System As Integer = 255
      Private _MetersPerUnit As Double = Double.NaN

      Public Sub New()
      End Sub

      Public Overrides Function GetHashCode() As Integer
        Dim sec As IEqualityComparer = StructuralComparisons.StructuralEqualityComparer
        ' Hashes the same four fields Equals compares, keeping the two consistent.
        Return sec.GetHashCode(Name) Xor
               sec.GetHashCode(ActiveSpace) Xor
               sec.GetHashCode(BaseSystem) Xor
               sec.GetHashCode(MetersPerUnit)
      End Function

      Public Overrides Function Equals(other As Object) As Boolean
        Return Me.Equals(TryCast(other, Attributes))
      End Function

      Public Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        If ReferenceEquals(Me, other) Then Return True
        If other Is Nothing Then Return False

        Dim sec As IEqualityComparer = StructuralComparisons.StructuralEqualityComparer
        ' MetersPerUnit is compared rather than Factor, because Factor derives from it and the
        ' base. Double.Equals treats NaN as equal to NaN, so plain-unit attributes match. Name is
        ' part of identity, so ModelUnits and DocumentUnits differ.
        Return sec.Equals(Me.Name, other.Name) AndAlso
               sec.Equals(Me.ActiveSpace, other.ActiveSpace) AndAlso
               sec.Equals(Me.BaseSystem, other.BaseSystem) AndAlso
               sec.Equals(Me.MetersPerUnit, other.MetersPerUnit)
      End Function


      ''' <summary>
      '''   This is the string representation that we use when printing the
      '''   attributes onto the UI.
      ''' </summary>
      Public Overrides Function ToString() As String

        If Not [Enum].IsDefined(GetType(Rhino.UnitSystem), Me.BaseSystem) Then Return "<Invalid>"
        ' A name overrides every derived label, including the Unset and space cases.
        If Me.Name IsNot Nothing Then Return Me.Name

        If Me.BaseSystem = UnitSystem.Unset Then
          If Me.ActiveSpace = ActiveSpace.ModelSpace Then Return "Model Units"
          If Me.ActiveSpace = ActiveSpace.PageSpace Then Return "Page Units"

          Return "<Unset>"
        End If

        ' NaN means the plain unit is shown by name. A custom system without a scale has no size
        ' to print, hence "??".
        If Double.IsNaN(Me.MetersPerUnit) Then
          If Me.BaseSystem = UnitSystem.CustomUnitSystem Then
            Return "??"
          End If
          Return GH_ModelUnitSystem.Format(Me.BaseSystem)
        End If

        ' Custom factors are relative to one meter, so they print against Meters, matching Symbol
        ' "m". A factor of exactly 1 prints the bare name.
        Dim us_name = If(Me.BaseSystem = UnitSystem.CustomUnitSystem, GH_ModelUnitSystem.Format(UnitSystem.Meters), GH_ModelUnitSystem.Format(Me.BaseSystem))
        If Me.Factor = 1 Then Return us_name
        Return GH_ModelUnitSystem.FormatRatio(Me.Factor) & " " & us_name
      End Function

      Public Property Name As String
        Get
          Return _Name
        End Get
        Set
          _Name = Value
        End Set
      End Property

      Public Property ActiveSpace As ActiveSpace
        Get
          ' Any non-negative _System holds a base unit system, so the space reads None. A negative
          ' value is negated back, so -2 reads as ActiveSpace value 2.
          Return If(Me._System >= 0, ActiveSpace.[None], CType(-Me._System, ActiveSpace))
        End Get
        Set
          ' An undefined space first resets _System to 0, which reads as UnitSystem.None with
          ' ActiveSpace None.
          If Not [Enum].IsDefined(GetType(ActiveSpace), Value) Then Me._System = 0
          ' Assigning None to a model that already holds a base system returns here and keeps that
          ' system. Read depends on this when the file has no ActiveSpace.
          If Me.ActiveSpace = Value Then Return

          ' Storing the negated space replaces any base system.
          Me._System = -CInt(Value)
          Me.Factor = Double.NaN
        End Set
      End Property

      ''' <summary>
      ''' Gets or sets the base <see cref="UnitSystem"/>.
      ''' </summary>
      ''' <remarks>
      '''   Setting this property to an undefined value first resets the System to <see cref="Rhino.UnitSystem.Unset"/>.
      ''' </remarks>
      Public Property BaseSystem As Rhino.UnitSystem
        Get
          ' A negative _System means the model follows an ActiveSpace, so BaseSystem reads Unset
          ' and MetersPerUnit reads NaN.
          Return If(Me._System < 0, Rhino.UnitSystem.Unset, CType(Me._System, Rhino.UnitSystem))
        End Get
        Set
          If Not [Enum].IsDefined(GetType(Rhino.UnitSystem), Value) Then Me._System = 255
          ' Assigning the current value is a no-op. A space-backed model already reads Unset, so
          ' Read assigning Unset keeps the space just read. MetersPerUnit is not reset:
          ' Millimeters storing 0.01 and switched to Meters has Factor 0.01.
          If Me.BaseSystem = Value Then Return

          Me._System = CInt(Value)
        End Set
      End Property

      ''' <summary>
      ''' Gets or sets the factor with which to multiply the base unit system to obtain this array's linear units.
      ''' </summary>
      Public Property Factor() As Double
        Get
          Select Case Me.BaseSystem
            Case Rhino.UnitSystem.CustomUnitSystem
              ' Custom and None have no standard size, so Factor and MetersPerUnit hold the same
              ' number.
              Return If(Double.IsNaN(Me.MetersPerUnit), 1, Me.MetersPerUnit)

            Case Rhino.UnitSystem.None
              Return If(Double.IsNaN(Me.MetersPerUnit), 1, Me.MetersPerUnit)

            Case Rhino.UnitSystem.Unset
              Return Double.NaN

            Case Else
              ' For a standard base, MetersPerUnit is absolute, and Factor is its ratio to Rhino's
              ' size of the unit. Millimeters with MetersPerUnit 0.01 gives Factor 10. NaN means
              ' the plain unit, with Factor 1.
              Return If(Double.IsNaN(Me.MetersPerUnit), 1, (Me.MetersPerUnit / RhinoMath.MetersPerUnit(Me.BaseSystem)))
          End Select
        End Get
        Set
          Select Case Me.BaseSystem
            Case Rhino.UnitSystem.CustomUnitSystem
              Me.MetersPerUnit = Value
              Return
            Case Rhino.UnitSystem.None
              Me.MetersPerUnit = Value
              Return
            Case Rhino.UnitSystem.Unset
              Return
            Case Else
              ' This inverts the getter: Factor 10 on Millimeters stores 0.01. A NaN factor stays
              ' NaN and keeps the plain unit.
              Me.MetersPerUnit = Value * RhinoMath.MetersPerUnit(BaseSystem)
              Return
          End Select
        End Set
      End Property

      ''' <summary>
      ''' Gets or sets the number of meters in a single unit of this unit system.
      ''' </summary>
      ''' <remarks>
      '''   Setting a negative value will overwrite its sign.
      '''   Values for the <see cref="Rhino.UnitSystem.Unset"/> base system will always be Double.NaN.
      ''' </remarks>
      Public Property MetersPerUnit As Double
        Get
          Return If(Me.BaseSystem = UnitSystem.Unset, Double.NaN, Me._MetersPerUnit)
        End Get
        Set
          If Me.BaseSystem = UnitSystem.Unset Then Return
          ' The sign is dropped, so -2 is stored as 2. NaN passes through and means no explicit
          ' scale.
          Me._MetersPerUnit = Math.Abs(Value)
        End Set
      End Property


      Public Overrides Function ToGoo() As IGH_Goo
        Return New GH_ModelUnitSystem(Me)
      End Function

      Public Overloads Shared Function From(unitSystem As UnitSystem, Optional name As String = Nothing, Optional factor As Double = Double.NaN) As Attributes
        ' BaseSystem must be assigned before Factor, because the Factor setter converts by the
        ' base and drops the value for Unset. A custom system given no factor gets 1, so it reads
        ' as plain meters and never shows "??".
        Return New Attributes() With {.Name = name, .BaseSystem = unitSystem, .Factor = If(unitSystem = UnitSystem.CustomUnitSystem AndAlso Double.IsNaN(factor), 1, factor)}
      End Function

      Public Overloads Shared Function From(activeSpace As ActiveSpace, Optional name As String = Nothing) As Attributes
        Return New Attributes() With {.Name = name, .ActiveSpace = activeSpace}
      End Function


      ''' <exclude/>
      Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean
        If Not MyBase.Write(writer) Then
          Return False
        End If

        GH_ModelData.Write(writer, NameOf(Name), Name)
        ' Sentinels are written as Nothing, so on read an absent entry means None, Unset or NaN.
        GH_ModelData.Write(writer, NameOf(ActiveSpace), If(Me.ActiveSpace = ActiveSpace.None, CType(Nothing, ActiveSpace?), Me.ActiveSpace))
        GH_ModelData.Write(writer, NameOf(BaseSystem), If(Me.BaseSystem = UnitSystem.Unset, CType(Nothing, UnitSystem?), Me.BaseSystem))
        GH_ModelData.Write(writer, NameOf(MetersPerUnit), If(Double.IsNaN(Me.MetersPerUnit), CType(Nothing, Double?), Me.MetersPerUnit))

        Return True
      End Function

      ''' <exclude/>
      Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean
        If Not MyBase.Read(reader) Then
          Return False
        End If

        GH_ModelData.Read(reader, NameOf(Name), Me.Name)

        Dim space As ActiveSpace? = Nothing
        GH_ModelData.Read(reader, NameOf(ActiveSpace), space)
        ' ActiveSpace is omitted from the file when None, and BaseSystem when Unset, so at most
        ' one of them is present. The missing one restores its sentinel, which the other setter
        ' treats as a no-op.
        Me.ActiveSpace = space.GetValueOrDefault()

        Dim baseUnits As UnitSystem? = Nothing
        GH_ModelData.Read(reader, NameOf(BaseSystem), baseUnits)
        Me.BaseSystem = baseUnits.GetValueOrDefault(UnitSystem.Unset)

        Dim meters As Double? = Nothing
        GH_ModelData.Read(reader, NameOf(MetersPerUnit), meters)
        ' This must follow BaseSystem, since the MetersPerUnit setter ignores values while
        ' BaseSystem is Unset.
        Me.MetersPerUnit = meters.GetValueOrDefault(Double.NaN)

        Return True
      End Function

    End Class

  End Class

End Namespace
