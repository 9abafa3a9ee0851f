Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Render
Imports RI = Rhino.Input

Namespace Grasshopper.Rhinoceros

  ''' <summary>
  ''' Represents a unit system setting.
  ''' </summary>
  <TypeName("Unit System"), TypeDescription("Rhino Unit System")>
  Public NotInheritable Class ModelUnitSystem
    Inherits ModelValue

    ''' <summary>
    ''' Gets the name of this type.
    ''' </summary>
    ''' <returns>The name of this type.</returns>
    Public Overrides Function TooltipString() As String
      ' The full form adds the factor and unit symbol. It is used only for a defined unit with a
      ' non-empty name and a meters-per-unit that is not NaN. Unnamed values get the short form.
      Const fullFormat As String = "{0} : {1} ({2} {3})",
            simpleFormat As String = "{0} : {1}"

      Return If(Not BaseSystem = UnitSystem.Unset AndAlso
                Not BaseSystem = UnitSystem.None AndAlso
                Not String.IsNullOrEmpty(Name) AndAlso
                Not Double.IsNaN(MetersPerUnit),
                String.Format(fullFormat, TypeName, DisplayName, FormatRatio(Factor), _Value.Symbol),
                String.Format(simpleFormat, TypeName, DisplayName))
    End Function

    ''' <summary>
    ''' Gets the hash code of the value.
    ''' </summary>
    ''' <returns>A valid, non-negative hash code.</returns>
    Public Overrides Function GetHashCode() As Integer
      ' Hashes the wrapped value, so two wrappers that are Equal also hash alike.
      Return _Value.GetHashCode()
    End Function

    ''' <summary>
    ''' Tests another object for equality with the value in this wrapper. 
    ''' </summary>
    ''' <param name="other">The object to test.</param>
    ''' <returns>True if <paramref name="other"/> is of the same type and its
    ''' value is equal to this value; False otherwise.</returns>
    Public Overrides Function Equals(other As Object) As Boolean
      ' Anything that is not a ModelUnitSystem, Nothing included, is unequal. The TryCast result
      ' is only read after the type test passes.
      Dim comparand As ModelUnitSystem = TryCast(other, ModelUnitSystem)
      Return If(TypeOf other Is ModelUnitSystem,
                comparand._Value.Equals(_Value),
                False)
    End Function

    ''' <summary>
    ''' Checks that a state-core has valid values.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        ' Only infinite factors are rejected. A NaN factor passes, so Unset and space-based values
        ' still count as valid as long as the base system is a defined enum member.
        Return [Enum].IsDefined(GetType(UnitSystem), BaseSystem) AndAlso
                Factor <> Double.PositiveInfinity AndAlso
                Not Factor = Double.NegativeInfinity
      End Get
    End Property

    ''' <summary>
    ''' A read-only string representation of the value.
    ''' </summary>
    ''' <returns>A string representation of the value,
    ''' without any sort of prefix.</returns>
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

    ''' <summary>
    ''' Initializes a new <see cref="ModelUnitSystem"/> wrapper class
    ''' with a default <see cref="ModelUnitSystem.Value"/> instance.
    ''' </summary>
    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Initializes a new <see cref="ModelUnitSystem"/>
    ''' wrapper class around the given value.
    ''' </summary>
    Public Sub New(attributes As Value)
      _Value = attributes
    End Sub

    ''' <summary>
    ''' With no document, model and page space both fall back to millimeters. ActiveSpace.None
    ''' throws here because there is no active space to resolve.
    ''' </summary>
    Public Sub New(space As ActiveSpace, document As RhinoDoc)
      If document Is Nothing Then
        Select Case space
          Case Rhino.DocObjects.ActiveSpace.ModelSpace
            _Value = New Value(UnitSystem.Millimeters)
          Case Rhino.DocObjects.ActiveSpace.PageSpace
            _Value = New Value(UnitSystem.Millimeters)
          Case Else
            Throw New ArgumentException("space")
        End Select
        Return
      End If
      Dim documentSystem As UnitSystem
      ' None means whichever space the document currently shows; anything that is not page space
      ' counts as model space.
      If space = Rhino.DocObjects.ActiveSpace.None Then
        space = If(document.ActiveSpace = Rhino.DocObjects.ActiveSpace.PageSpace, Rhino.DocObjects.ActiveSpace.PageSpace, Rhino.DocObjects.ActiveSpace.ModelSpace)
      End If
      Select Case space
        Case Rhino.DocObjects.ActiveSpace.ModelSpace, Rhino.DocObjects.ActiveSpace.PageSpace
          documentSystem = If(space = Rhino.DocObjects.ActiveSpace.ModelSpace, document.ModelUnitSystem, document.PageUnitSystem)

          Dim customName As String = String.Empty
          Dim customFactor As Double = 1
          ' Custom units take their name and factor from the document. If the document cannot
          ' supply them, the value keeps CustomUnits with the default factor of 1.
          If documentSystem <> UnitSystem.CustomUnits OrElse Not document.GetCustomUnitSystem(space = Rhino.DocObjects.ActiveSpace.ModelSpace, customName, customFactor) Then
            _Value = New Value(documentSystem)
          Else
            _Value = New Value(documentSystem, customName, customFactor)
          End If
        Case Else
          Throw New ArgumentException("space")
      End Select
    End Sub

    Public Sub AdjustDocumentUnitSystem(ByVal document As Rhino.RhinoDoc, ByVal space As Rhino.DocObjects.ActiveSpace, Optional ByVal scale As Boolean = False)
      _Value.AdjustDocumentUnitSystem(document, space, scale)
    End Sub

    ''' <summary>
    ''' Copies the source's units for the given space onto the target without asking the document to
    ''' scale geometry. Grids, views and styles are still rescaled whenever the two unit systems
    ''' differ.
    ''' </summary>
    Public Shared Sub Copy(ByVal source As Rhino.RhinoDoc, ByVal target As Rhino.RhinoDoc, ByVal space As Rhino.DocObjects.ActiveSpace)
      Dim units As ModelUnitSystem = New ModelUnitSystem(space, source)
      units.AdjustDocumentUnitSystem(target, space)
    End Sub

    Protected Friend Overrides Function ScriptVariable() As Object
      Return _Value
    End Function

    ''' <summary>
    ''' Ratio that converts a length in source units into target units. For example, 2 Meters
    ''' (factor 2) to Millimeters gives 1000 × 2/1 = 2000. An Unset side has a NaN factor, so the
    ''' result is NaN.
    ''' </summary>
    Friend Shared Function Scale(ByVal source As ModelUnitSystem, ByVal target As ModelUnitSystem) As Double
      Return RhinoMath.UnitScale(source.BaseSystem, target.BaseSystem) * (source.Factor / target.Factor)
    End Function

    ''' <summary>
    ''' None and Unset are named by their enum names; every other system goes through GH_Format.
    ''' </summary>
    Private Shared Function Format(ByVal us As UnitSystem) As String

      Select Case us
        Case UnitSystem.None : Return UnitSystem.None.ToString()
        Case UnitSystem.Unset : Return UnitSystem.Unset.ToString()
        Case Else : Return GH_Format.RhinoUnitName(us)
      End Select
    End Function

    ''' <summary>
    ''' Renders a factor either as decimal text or as a fraction, prefixing ≈ when the chosen form
    ''' is not exact.
    ''' </summary>
    Private Shared Function FormatRatio(value As Double) As String
      Dim txt As String = GH_Format.FormatDouble(value)

      Dim accuracy As Double = 0
      ' The denominator is capped at 10 to the power of the configured decimal digits; 4 digits
      ' allows up to 10000. accuracy receives the error of the fraction found.
      Dim ratio = GH_Convert.ToRatio(value, accuracy, CULng(10 ^ CentralSettings.FormatDecimalDigits))

      If ratio.Item1 = 0 Then Return txt ' The number is quite likely zero.

      ' The same tolerance decides, for both forms, when a ≈ prefix is needed.
      Dim approx As String = If(accuracy > 1.7763568394002503E-15, "≈", String.Empty)
      Dim alt As String = If(ratio.Item2 = 1,
                             String.Format(CultureInfo.InvariantCulture, "{0}{1}", approx, ratio.Item1),
                             String.Format(CultureInfo.InvariantCulture, "{0}{1}/{2}", approx, ratio.Item1, ratio.Item2))

      ' Test whether the string conversion lost some significance.
      Dim testValue As Double = value, delta As Double = 0
      ' If the text does not parse back, delta stays 0, and the decimal form wins only when the
      ' fraction is inexact.
      If Double.TryParse(txt, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, testValue) Then
        delta = Math.Abs(value - testValue)

        ' If significance is lost, add an approximation symbol.
        If delta > 1.7763568394002503E-15 Then
          txt = "≈" + txt
        End If
      End If

      ' Select a formatting that loses the least amount of significance.
      If delta < accuracy Then Return txt
      ' Select a formatting that is shortest. 
      If alt.Length < txt.Length Then Return alt
      ' On equal length the fraction is returned. If the text were "0.5" and the ratio exactly
      ' 1/2, the result would be "1/2".
      If alt.Length > txt.Length Then Return txt
      ' Select an exact formatting.
      Return alt
    End Function

    ''' <summary>
    ''' The metric, imperial and printer tests are disjoint. CustomUnits, None and Unset belong to
    ''' none of them.
    ''' </summary>
    Friend Shared Function IsMetric(ByVal us As UnitSystem) As Boolean
      Select Case us
        Case UnitSystem.Centimeters : Return True
        Case UnitSystem.Decimeters : Return True
        Case UnitSystem.Meters : Return True
        Case UnitSystem.Millimeters : Return True
        Case UnitSystem.Dekameters : Return True
        Case UnitSystem.Kilometers : Return True
        Case UnitSystem.Hectometers : Return True
        Case UnitSystem.Megameters : Return True
        Case UnitSystem.Gigameters : Return True
        Case UnitSystem.Microns : Return True
        Case UnitSystem.Nanometers : Return True
        Case UnitSystem.Angstroms : Return True
        Case Else : Return False
      End Select
    End Function

    ''' <summary>
    ''' ToDraftingUnitSystem relies on this list: only these systems draft in inches, and every
    ''' other system except None drafts in millimeters.
    ''' </summary>
    Friend Shared Function IsImperial(ByVal us As UnitSystem) As Boolean
      Select Case us
        Case UnitSystem.Feet : Return True
        Case UnitSystem.Inches : Return True
        Case UnitSystem.Mils : Return True
        Case UnitSystem.Miles : Return True
        Case UnitSystem.Microinches : Return True
        Case UnitSystem.Yards : Return True
        Case Else : Return False
      End Select
    End Function

    Friend Shared Function IsPrinter(ByVal us As UnitSystem) As Boolean
      Select Case us
        Case UnitSystem.PrinterPoints : Return True
        Case UnitSystem.PrinterPicas : Return True
        Case Else : Return False
      End Select
    End Function


#Region "System.Value"

    ''' <summary>
    ''' Implicitly casts from a <see cref="ModelUnitSystem.Value"/> struct
    ''' to a <see cref="ModelUnitSystem"/> wrapper.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Value) As ModelUnitSystem
      Return New ModelUnitSystem(attributes)
    End Operator

    ''' <summary>
    ''' Implicitly casts from a <see cref="ModelUnitSystem"/>
    ''' wrapper to a <see cref="ModelUnitSystem.Value"/> struct.
    ''' </summary>
    Public Shared Widening Operator CType(us As ModelUnitSystem) As Value
      Return us._Value
    End Operator

    ''' <summary>
    ''' Explicitly casts to a target type.
    ''' </summary>
    ''' <typeparam name="T">The target type to cast to.</typeparam>
    ''' <param name="target">An instance of the target type.</param>
    ''' <returns>True if cast was successful, False otherwise.</returns>
    Public Overrides Function CastTo(Of T)(<Out> ByRef target As T) As Boolean

      ' LengthUnit targets always succeed, Unset included. A plain UnitSystem is produced only
      ' when the factor is exactly 1, so scaled units and Unset (NaN factor) fail instead of
      ' losing their scale.
      If GetType(T).IsAssignableFrom(GetType(LengthUnit)) Then
        target = CType(CObj(_Value.ToLengthUnit()), T)
        Return True
      ElseIf GetType(T).IsAssignableFrom(GetType(UnitSystem)) Then
        If _Value.Factor = 1 Then
          target = CType(CObj(_Value.BaseSystem), T)
          Return True
        Else
          Return False
        End If
      End If

      Return MyBase.CastTo(target)
    End Function

    ''' <summary>
    ''' Attempts to cast from an unknown type to a unit system value.
    ''' </summary>
    ''' <param name="source">An object of unknown type or nothing.</param>
    ''' <returns>A wrapper instance of this class that represents the source
    ''' or Nothing on error.</returns>
    Public Shared Shadows Function Cast(source As Object) As ModelUnitSystem

      ' Unwrap goo first, so wrapped values reach the same type tests as raw ones.
      Dim goo As IGH_Goo = TryCast(source, IGH_Goo)
      If goo IsNot Nothing Then source = goo.ScriptVariable()

      If TypeOf source Is LengthUnit Then
        Return CType(New Value(CType(source, LengthUnit)), ModelUnitSystem)
      ElseIf TypeOf source Is UnitSystem Then
        Return CType(New Value(CType(source, UnitSystem), Nothing), ModelUnitSystem)
      ElseIf TypeOf source Is Value? Then
        ' Matches a boxed Value as well as a nullable one.
        Return CType(CType(source, Value?).GetValueOrDefault(), ModelUnitSystem)
      ElseIf TypeOf source Is String Then
        Dim filter As String = CStr(source)
        ' These three names are matched case-insensitively before any parsing, so they map to the
        ' shared space-based and pixel values.
        If String.Equals(filter, "Model Units", StringComparison.OrdinalIgnoreCase) Then Return Value.ModelUnits
        If String.Equals(filter, "Page Units", StringComparison.OrdinalIgnoreCase) Then Return Value.PageUnits
        If String.Equals(filter, "Pixels", StringComparison.OrdinalIgnoreCase) Then Return Value.Pixels
        Dim o As UnitSystem = UnitSystem.Unset
        ' An unparsable string yields a default Value rather than Nothing. Nothing is kept for
        ' source types that are not handled at all.
        If Not ModelUnitSystem.TryParse(filter, o) Then Return CType(New Value(), ModelUnitSystem)
        Return CType(New Value(o), ModelUnitSystem)
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' Writes the value in this wrapper class to an archive.
    ''' </summary>
    ''' <param name="writer">The archive writer.</param>
    ''' <returns>True when successful or False on failure.</returns>
    Protected Friend Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Return ModelValue.WriteValue(writer, _Value)
    End Function

    ''' <summary>
    ''' Reads the value in this wrapper class from an archive.
    ''' </summary>
    ''' <param name="reader">The archive reader.</param>
    ''' <returns>True when successful or False on failure.</returns>
    Protected Friend Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Return ModelValue.ReadValue(reader, _Value)
    End Function
#End Region

  End Class

End Namespace
