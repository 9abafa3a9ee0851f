' Turns kernel values into short display strings and into diagnostic messages about why a value is
' invalid. Each validity checker takes a value and an identifier label and returns an empty string
' when the value is usable. Otherwise it checks components in a fixed order, hands each part to a
' lower-level checker (plane to point and vectors, vectors to doubles), and returns the first
' failure it finds. The display formatters for wrapper types handle null and referenced wrappers
' first, then pass the inner value to the overload for the plain type. Number formatting reads the
' CentralSettings display options on every call, and lengths get the active document's unit symbol
' appended.
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Rhino.Geometry

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Holds only shared members plus one lazily built colour-name table, so no instance state exists
  ''' and callers use it as a namespace of functions.
  ''' </summary>
  Public NotInheritable Class GH_Format

    ''' <summary>
    ''' Treats two colours as equal when their packed ARGB integers match, ignoring whether they
    ''' were created by name or from channel values. Without this, the distinct step below would
    ''' keep colours that share a value, and ToDictionary would then throw on the duplicate key.
    ''' </summary>
    Private Structure ArgbComparer : Implements IEqualityComparer(Of Color)
      Public Overloads Function Equals(x As Color, y As Color) As Boolean Implements IEqualityComparer(Of Color).Equals
        Return (x.ToArgb() = y.ToArgb())
      End Function
      Public Overloads Function GetHashCode(value As Color) As Integer Implements IEqualityComparer(Of Color).GetHashCode
        Return value.ToArgb()
      End Function
    End Structure

    ''' <summary>
    ''' Built once, on first use of the class, by reflecting over every public shared Color property
    ''' of Color (Red, Aqua and so on). Colours that share one ARGB value, such as Aqua and Cyan,
    ''' collapse to whichever one reflection yields first. This lets TryGetName find a name for a
    ''' colour made from plain channel values, which IsNamedColor does not report.
    ''' </summary>
    Private Shared ReadOnly ColorNames As IReadOnlyDictionary(Of Integer, String) =
      GetType(Color).GetProperties(BindingFlags.Public Or BindingFlags.Static).
        Where(Function(x) x.PropertyType = GetType(Color)).
          Select(Function(x) DirectCast(x.GetValue(Nothing), Color)).
            Distinct(New ArgbComparer()).ToDictionary(Function(k) k.ToArgb, Function(v) v.Name)

    ''' <summary>
    ''' Private so the class cannot be instantiated; every member is shared.
    ''' </summary>
    Private Sub New()
    End Sub


    ''' <summary>
    ''' Gives the display name of the active document's model units, falling back to millimetres
    ''' when no document is open. For custom units it asks the document for the user-defined name;
    ''' if that lookup fails, it falls back to the enum table, which gives "Custom Units".
    ''' </summary>
    Public Shared Function RhinoUnitName() As String
      Dim sys As Rhino.UnitSystem = If(Instances.ActiveRhinoDoc?.ModelUnitSystem, Rhino.UnitSystem.Millimeters)
      Dim unit_name As String = String.Empty
      Dim conversion As Double = Double.NaN
      ' Custom can only come from a real document, because the null case already became
      ' millimetres, so dereferencing ActiveRhinoDoc here is reached only with a document present.
      ' AndAlso keeps GetCustomUnitSystem from running for built-in units.
      If (sys = Rhino.UnitSystem.[Custom]) AndAlso Instances.ActiveRhinoDoc.GetCustomUnitSystem(True, unit_name, conversion) Then
        Return unit_name
      End If
      Return RhinoUnitName(sys)
    End Function

    ''' <summary>
    ''' Same lookup as RhinoUnitName, but a custom unit name is made symbol-like: lowercased, with
    ''' spaces turned into hyphens, so "Survey Chain" becomes "survey-chain".
    ''' </summary>
    Public Shared Function RhinoUnitSymbol() As String
      Dim sys As Rhino.UnitSystem = If(Instances.ActiveRhinoDoc?.ModelUnitSystem, Rhino.UnitSystem.Millimeters)
      Dim unit_name As String = String.Empty
      Dim conversion As Double = Double.NaN
      If (sys = Rhino.UnitSystem.[Custom]) AndAlso Instances.ActiveRhinoDoc.GetCustomUnitSystem(True, unit_name, conversion) Then
        Return unit_name.ToLowerInvariant().Replace(" ", "-")
      End If
      Return RhinoUnitSymbol(sys)
    End Function

    ''' <summary>
    ''' Maps each listed unit system to a plural name with British spelling ("Metres",
    ''' "Centimetres"). Any value not listed returns an empty string, so callers can concatenate the
    ''' result without a null check.
    ''' </summary>
    Public Shared Function RhinoUnitName(ByVal unitSystem As Rhino.UnitSystem) As String
      Select Case unitSystem
        Case Rhino.UnitSystem.Angstroms
          Return "Ångstrøms"
        Case Rhino.UnitSystem.AstronomicalUnits
          Return "Astronomical Units"
        Case Rhino.UnitSystem.Centimeters
          Return "Centimetres"
        Case Rhino.UnitSystem.Custom
          Return "Custom Units"
        Case Rhino.UnitSystem.Decimeters
          Return "Decimetres"
        Case Rhino.UnitSystem.Dekameters
          Return "Dekametres"
        Case Rhino.UnitSystem.Feet
          Return "Feet"
        Case Rhino.UnitSystem.Gigameters
          Return "Gigametres"
        Case Rhino.UnitSystem.Hectometers
          Return "Hectometres"
        Case Rhino.UnitSystem.Inches
          Return "Inches"
        Case Rhino.UnitSystem.Kilometers
          Return "Kilometres"
        Case Rhino.UnitSystem.LightYears
          Return "Light Years"
        Case Rhino.UnitSystem.Megameters
          Return "Megametres"
        Case Rhino.UnitSystem.Meters
          Return "Metres"
        Case Rhino.UnitSystem.Microinches
          Return "Microinches" 'Same as thou?
        Case Rhino.UnitSystem.Microns
          Return "Microns"
        Case Rhino.UnitSystem.Miles
          Return "Miles"
        Case Rhino.UnitSystem.Millimeters
          Return "Millimetres"
        Case Rhino.UnitSystem.Mils
          Return "Mils"
        Case Rhino.UnitSystem.Nanometers
          Return "Nanometres"
        Case Rhino.UnitSystem.NauticalMiles
          Return "Nautical Miles"
        Case Rhino.UnitSystem.Parsecs
          Return "Parsecs"
        Case Rhino.UnitSystem.Picas
          Return "Picas"
        Case Rhino.UnitSystem.Points
          Return "Points"
        Case Rhino.UnitSystem.Yards
          Return "Yards"
        Case Else
          Return String.Empty
      End Select
    End Function

    ''' <summary>
    ''' Abbreviation table used after numeric lengths in display strings. "custom-unit" appears only
    ''' when Custom is passed directly or when the document's custom-unit lookup fails. Unlisted
    ''' values return an empty string.
    ''' </summary>
    Public Shared Function RhinoUnitSymbol(ByVal unitSystem As Rhino.UnitSystem) As String
      Select Case unitSystem
        Case Rhino.UnitSystem.Angstroms
          Return "Å"
        Case Rhino.UnitSystem.AstronomicalUnits
          Return "AU"
        Case Rhino.UnitSystem.Centimeters
          Return "cm"
        Case Rhino.UnitSystem.Custom
          Return "custom-unit"
        Case Rhino.UnitSystem.Decimeters
          Return "dm"
        Case Rhino.UnitSystem.Dekameters
          Return "dam"
        Case Rhino.UnitSystem.Feet
          Return "ft"
        Case Rhino.UnitSystem.Gigameters
          Return "Gm"
        Case Rhino.UnitSystem.Hectometers
          Return "hm"
        Case Rhino.UnitSystem.Inches
          Return "in"
        Case Rhino.UnitSystem.Kilometers
          Return "km"
        Case Rhino.UnitSystem.LightYears
          Return "ly"
        Case Rhino.UnitSystem.Megameters
          Return "Mm"
        Case Rhino.UnitSystem.Meters
          Return "m"
        Case Rhino.UnitSystem.Microinches
          Return "μin"
        Case Rhino.UnitSystem.Microns
          Return "μm"
        Case Rhino.UnitSystem.Miles
          Return "mi"
        Case Rhino.UnitSystem.Millimeters
          Return "mm"
        Case Rhino.UnitSystem.Mils
          Return "mil"
        Case Rhino.UnitSystem.Nanometers
          Return "nm"
        Case Rhino.UnitSystem.NauticalMiles
          Return "nmi"
        Case Rhino.UnitSystem.Parsecs
          Return "pc"
        Case Rhino.UnitSystem.Picas
          Return "pica"
        Case Rhino.UnitSystem.Points
          Return "point"
        Case Rhino.UnitSystem.Yards
          Return "yd"
        Case Else
          Return String.Empty
      End Select
    End Function

    ''' <summary>
    ''' Decides whether an object should be spread into separate items rather than kept as one
    ''' value. A string, a matrix or a polyline is kept whole even though it may be enumerable. Data
    ''' trees and structures are also kept whole, and anything else that implements IEnumerable
    ''' counts as a collection. Null returns False.
    ''' </summary>
    Public Shared Function TreatAsCollection(ByVal obj As Object) As Boolean
      If (obj Is Nothing) Then Return False

      Dim type As Type = obj.GetType()
      ' The type-id switch runs before the IEnumerable test, so these three known types are
      ' rejected even when they enumerate their characters, cells or points.
      Select Case GetTypeId(type)
        Case GH_TypeLib.id_string
          Return False
        Case GH_TypeLib.id_rc_matrix
          Return False
        Case GH_TypeLib.id_rc_polyline
          Return False
      End Select

      ' A Static local keeps one Type instance across all calls, so the IEnumerable type is looked
      ' up once.
      Static iEnumerable As Type = GetType(IEnumerable)
      If Not iEnumerable.IsAssignableFrom(type) Then Return False
      If (TypeOf obj Is IGH_DataTree) Then Return False
      If (TypeOf obj Is IGH_Structure) Then Return False

      Return True
    End Function

    ''' <summary>
    ''' Builds a shortcut label with modifiers always in the order Ctrl, Shift, Alt, whatever order
    ''' the flags were combined in. Keys.Control Or Keys.Alt Or Keys.F4 gives "Ctrl + Alt + F4".
    ''' Keys.None returns an empty string.
    ''' </summary>
    Public Shared Function FormatKeys(ByVal keys As Keys) As String
      If (keys = Keys.None) Then Return String.Empty

      Dim bAlt As Boolean = ((keys And Keys.Alt) = Keys.Alt)
      Dim bShift As Boolean = ((keys And Keys.Shift) = Keys.Shift)
      Dim bCtrl As Boolean = ((keys And Keys.Control) = Keys.Control)

      ' Clears the modifier flag bits so the remaining value is the bare key code that the
      ' following Select Case tests against.
      keys = keys And (Not Keys.Alt)
      keys = keys And (Not Keys.Shift)
      keys = keys And (Not Keys.Control)

      Dim cmps As New List(Of String)
      If (bCtrl) Then cmps.Add("Ctrl")
      If (bShift) Then cmps.Add("Shift")
      If (bAlt) Then cmps.Add("Alt")
      ' Bare modifier keys are key codes rather than flag bits, so they survive the masking above
      ' and have to be cleared by this explicit switch.
      Select Case keys
        Case Keys.ControlKey, Keys.LControlKey, Keys.RControlKey
          'Pressing only Ctrl should return "Ctrl", not "Ctrl + Ctrl".
          keys = Keys.None
        Case Keys.ShiftKey, Keys.LShiftKey, Keys.RShiftKey
          'Pressing only Shift should return "Shift", not "Shift + Shift".
          keys = Keys.None
        Case Keys.Menu, Keys.LMenu, Keys.RMenu
          'Pressing only Alt should return "Alt", not "Alt + Alt".
          keys = Keys.None
      End Select

      ' Digits are mapped because the enum names are D0 to D9, and arrow keys become glyphs. Any
      ' other key uses its enum name, so Keys.F5 shows as "F5" and Keys.Escape as "Escape".
      If (keys <> Keys.None) Then
        Select Case keys
          Case Keys.D0 : cmps.Add("0")
          Case Keys.D1 : cmps.Add("1")
          Case Keys.D2 : cmps.Add("2")
          Case Keys.D3 : cmps.Add("3")
          Case Keys.D4 : cmps.Add("4")
          Case Keys.D5 : cmps.Add("5")
          Case Keys.D6 : cmps.Add("6")
          Case Keys.D7 : cmps.Add("7")
          Case Keys.D8 : cmps.Add("8")
          Case Keys.D9 : cmps.Add("9")
          Case Keys.Down : cmps.Add("↓")
          Case Keys.Up : cmps.Add("↑")
          Case Keys.Left : cmps.Add("←")
          Case Keys.Right : cmps.Add("→")
          Case Else
            cmps.Add(keys.ToString())
        End Select
      End If

      ' Holding only Alt leaves the list as just ["Alt"], which joins to "Alt" with no separator.
      Return String.Join(" + ", cmps.ToArray())
    End Function

    ''' <summary>
    ''' Returns an empty string for a finite, usable double and otherwise a sentence starting with
    ''' the identifier. NaN and the two infinities are tested first because IsValidDouble rejects
    ''' them too. What IsValidDouble still rejects after those three checks is reported as the unset
    ''' constant.
    ''' </summary>
    Public Shared Function FormatDoubleValidity(ByVal val As Double, Optional ByVal identifier As String = "Number") As String
      If Double.IsNaN(val) Then Return identifier + " is equal to the NaN constant."
      If Double.IsNegativeInfinity(val) Then Return identifier + " is equal to negative infinity."
      If Double.IsPositiveInfinity(val) Then Return identifier + " is equal to positive infinity."
      If Not Rhino.RhinoMath.IsValidDouble(val) Then Return identifier + " is equal to the RhinoMath.UnsetValue constant."
      Return String.Empty
    End Function

    ''' <summary>
    ''' Checks the real part and then the imaginary part, and returns the first message found. A
    ''' complex number with a NaN real part and an infinite imaginary part therefore reports only
    ''' the real part.
    ''' </summary>
    Public Shared Function FormatComplexValidity(ByVal val As Types.Complex, Optional ByVal identifier As String = "Complex") As String
      Dim str As String = FormatDoubleValidity(val.Real, identifier + " real part")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatDoubleValidity(val.Imaginary, identifier & " imaginary part")
      If Not String.IsNullOrEmpty(str) Then Return str
      Return String.Empty
    End Function

    ''' <summary>
    ''' Follows the shared pattern: an early empty return for valid intervals, a whole-value Unset
    ''' check, then each endpoint. The singleton and decreasing conditions are tested only after
    ''' both endpoints pass, and only when the caller asks for them; the rectangle, box and arc
    ''' checks pass True for decreasing. If nothing matches, a generic sentence is returned.
    ''' </summary>
    Public Shared Function FormatIntervalValidity(ByVal val As Interval, Optional ByVal identifier As String = "Domain",
                                                  Optional ByVal testSingleton As Boolean = False, Optional ByVal testDecreasing As Boolean = False) As String
      If val.IsValid() Then Return String.Empty
      ' Unset is tested before the endpoints because its endpoints are themselves unset doubles.
      ' Testing it here names the whole interval once, instead of reporting only "domain start".
      If val = Interval.Unset Then Return identifier + " is equal to the Unset constant."

      Dim str As String
      str = FormatDoubleValidity(val.T0, identifier + " domain start")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatDoubleValidity(val.T1, identifier + " domain end")
      If Not String.IsNullOrEmpty(str) Then Return str
      If testSingleton AndAlso val.IsSingleton Then
        Return identifier + " is singleton (i.e. it has no length)."
      End If
      If testDecreasing AndAlso val.IsDecreasing Then
        Return identifier + " is decreasing."
      End If
      Return identifier + " is not valid, but I don't know why."
    End Function

    ''' <summary>
    ''' Checks X, then Y, then Z after the whole-point Unset test, and reports the first bad
    ''' coordinate. A point (1, NaN, 2) gives "Point Y-coordinate is equal to the NaN constant."
    ''' </summary>
    Public Shared Function FormatPointValidity(ByVal val As Point3d, Optional ByVal identifier As String = "Point") As String
      If val.IsValid() Then Return String.Empty
      If val = Point3d.Unset Then Return identifier + " is equal to the Point3d.Unset constant."

      Dim str As String
      str = FormatDoubleValidity(val.X, identifier + " X-coordinate")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatDoubleValidity(val.Y, identifier + " Y-coordinate")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatDoubleValidity(val.Z, identifier + " Z-coordinate")
      If Not String.IsNullOrEmpty(str) Then Return str
      Return identifier + " is not valid, but I don't know why."
    End Function

    ''' <summary>
    ''' After the component checks, testZero reports vectors that IsTiny treats as zero-length.
    ''' testUnit reports any length further than ZeroTolerance from 1, so a vector of length 1.01
    ''' gives "does not have unit-length". Both options are tested only after every component is
    ''' finite.
    ''' </summary>
    Public Shared Function FormatVectorValidity(ByVal val As Vector3d, Optional ByVal identifier As String = "Vector",
                                                Optional ByVal testZero As Boolean = False, Optional ByVal testUnit As Boolean = False) As String
      If val.IsValid() Then Return String.Empty
      If val = Vector3d.Unset Then Return identifier + " is equal to the Vector3d.Unset constant."

      Dim str As String
      str = FormatDoubleValidity(val.X, identifier + " X-component")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatDoubleValidity(val.Y, identifier + " Y-component")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatDoubleValidity(val.Z, identifier + " Z-component")
      If Not String.IsNullOrEmpty(str) Then Return str
      If testZero AndAlso val.IsTiny Then
        Return identifier + " is too short."
      End If
      If testUnit AndAlso ((Math.Abs(val.Length - 1.0) > Rhino.RhinoMath.ZeroTolerance)) Then
        Return identifier + " does not have unit-length."
      End If
      Return identifier + " is not valid, but I don't know why."
    End Function

    ''' <summary>
    ''' Checks the origin, then each axis with zero-length testing always on, and unit-length
    ''' testing when testUnitAxes is set. Then it checks the four plane-equation coefficients for
    ''' finiteness. If all of those pass, the final sentence blames the axis layout: axes X=(1,0,0)
    ''' and Y=(1,0,0) pass every component test but are not perpendicular, so they end here.
    ''' </summary>
    Public Shared Function FormatPlaneValidity(ByVal val As Rhino.Geometry.Plane, Optional ByVal identifier As String = "Plane",
                                               Optional ByVal testUnitAxes As Boolean = False) As String
      If val.IsValid() Then Return String.Empty
      If val = Rhino.Geometry.Plane.Unset Then Return identifier + " is equal to the Plane.Unset constant."

      Dim str As String
      str = FormatPointValidity(val.Origin, identifier + " origin")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatVectorValidity(val.XAxis, identifier + " X-axis", True, testUnitAxes)
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatVectorValidity(val.YAxis, identifier + " Y-axis", True, testUnitAxes)
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatVectorValidity(val.ZAxis, identifier + " Z-axis", True, testUnitAxes)
      If Not String.IsNullOrEmpty(str) Then Return str
      ' GetPlaneEquation returns four coefficients, which are checked in index order.
      Dim eq() As Double = val.GetPlaneEquation()
      str = FormatDoubleValidity(eq(0), identifier + " equation(0)")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatDoubleValidity(eq(1), identifier + " equation(1)")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatDoubleValidity(eq(2), identifier + " equation(2)")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatDoubleValidity(eq(3), identifier + " equation(3)")
      If Not String.IsNullOrEmpty(str) Then Return str
      Return identifier + " does not have perpendicular, right hand oriented axes."
    End Function

    ''' <summary>
    ''' Uses the rectangle's plane, then its X and Y intervals. Decreasing-interval reporting is on,
    ''' so an X-domain from 5 to 2 is named as decreasing when the interval check reaches that test.
    ''' </summary>
    Public Shared Function FormatRectangleValidity(ByVal val As Rhino.Geometry.Rectangle3d, Optional ByVal identifier As String = "Rectangle") As String
      If val.IsValid() Then Return String.Empty
      If val.Equals(Rectangle3d.Unset) Then Return identifier + " is equal to the Rectangle3d.Unset constant."

      Dim str As String
      str = FormatPlaneValidity(val.Plane, identifier + " plane")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatIntervalValidity(val.X, identifier + " X-domain", False, True)
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatIntervalValidity(val.Y, identifier + " Y-domain", False, True)
      If Not String.IsNullOrEmpty(str) Then Return str
      Return identifier + " is not valid, but I don't know why."
    End Function

    ''' <summary>
    ''' Both Unset and Empty are tested before the component walk, so each sentinel gets its own
    ''' sentence. Then come the plane and the three axis intervals, in X, Y, Z order.
    ''' </summary>
    Public Shared Function FormatBoxValidity(ByVal val As Rhino.Geometry.Box, Optional ByVal identifier As String = "Box") As String
      If val.IsValid() Then Return String.Empty
      If val.Equals(Box.Unset) Then Return identifier + " is equal to the Box.Unset constant."
      If val.Equals(Box.Empty) Then Return identifier + " is equal to the Box.Empty constant."

      Dim str As String
      str = FormatPlaneValidity(val.Plane, identifier + " plane")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatIntervalValidity(val.X, identifier + " X-domain", False, True)
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatIntervalValidity(val.Y, identifier + " Y-domain", False, True)
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatIntervalValidity(val.Z, identifier + " Z-domain", False, True)
      If Not String.IsNullOrEmpty(str) Then Return str
      Return identifier + " is not valid, but I don't know why."
    End Function

    ''' <summary>
    ''' Once both corner points are finite, an axis whose minimum exceeds its maximum is reported, X
    ''' first. Min (0,5,0) with Max (1,2,1) gives "Bounding Box Y-size is negative."
    ''' </summary>
    Public Shared Function FormatBoundingBoxValidity(ByVal val As Rhino.Geometry.BoundingBox, Optional ByVal identifier As String = "Bounding Box") As String
      If val.IsValid() Then Return String.Empty
      If val.Equals(BoundingBox.Unset) Then Return identifier + " is equal to the BoundingBox.Unset constant."
      If val.Equals(BoundingBox.Empty) Then Return identifier + " is equal to the BoundingBox.Empty constant."

      Dim str As String
      str = FormatPointValidity(val.Min, identifier + " Min point")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatPointValidity(val.Max, identifier + " Max point")
      If Not String.IsNullOrEmpty(str) Then Return str
      If val.Min.X > val.Max.X Then
        Return identifier + " X-size is negative."
      End If
      If val.Min.Y > val.Max.Y Then
        Return identifier + " Y-size is negative."
      End If
      If val.Min.Z > val.Max.Z Then
        Return identifier + " Z-size is negative."
      End If
      Return identifier + " is not valid, but I don't know why."
    End Function

    ''' <summary>
    ''' Checks the endpoints first, then the length; a line whose start equals its end falls below
    ''' ZeroTolerance and is reported as too short.
    ''' </summary>
    Public Shared Function FormatLineValidity(ByVal val As Rhino.Geometry.Line, Optional ByVal identifier As String = "Line") As String
      If val.IsValid() Then Return String.Empty
      If val.Equals(Line.Unset) Then Return identifier + " is equal to the Line.Unset constant."

      Dim str As String
      str = FormatPointValidity(val.From, identifier + " start point")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatPointValidity(val.To, identifier + " end point")
      If Not String.IsNullOrEmpty(str) Then Return str
      If val.Length < Rhino.RhinoMath.ZeroTolerance Then
        Return identifier + " is too short."
      End If
      Return identifier + " is not valid, but I don't know why."
    End Function

    ''' <summary>
    ''' Tests the radius before the plane. The near-zero test uses the absolute value and comes
    ''' first, so a radius of -1E-15 is reported as too small rather than negative.
    ''' </summary>
    Public Shared Function FormatCircleValidity(ByVal val As Rhino.Geometry.Circle, Optional ByVal identifier As String = "Circle") As String
      If val.IsValid() Then Return String.Empty
      If val.Equals(Circle.Unset) Then Return identifier + " is equal to the Circle.Unset constant."

      Dim str As String
      str = FormatDoubleValidity(val.Radius, identifier + " radius")
      If Not String.IsNullOrEmpty(str) Then Return str
      If Math.Abs(val.Radius) < Rhino.RhinoMath.ZeroTolerance Then
        Return identifier + " radius is too small."
      End If
      If val.Radius < 0 Then
        Return identifier + " radius is negative."
      End If
      str = FormatPlaneValidity(val.Plane, identifier + " plane")
      If Not String.IsNullOrEmpty(str) Then Return str
      Return identifier + " is not valid, but I don't know why."
    End Function

    ''' <summary>
    ''' Uses the circle's radius rules, then the angle interval with singleton and decreasing checks
    ''' on. Then the sweep angle must lie above ZeroTolerance and no more than one ZeroTolerance
    ''' beyond a full turn. The plane is checked last.
    ''' </summary>
    Public Shared Function FormatArcValidity(ByVal val As Rhino.Geometry.Arc, Optional ByVal identifier As String = "Arc") As String
      If val.IsValid() Then Return String.Empty
      If val.Equals(Arc.Unset) Then Return identifier + " is equal to the Arc.Unset constant."

      Dim str As String
      str = FormatDoubleValidity(val.Radius, identifier + " radius")
      If Not String.IsNullOrEmpty(str) Then Return str
      If Math.Abs(val.Radius) < Rhino.RhinoMath.ZeroTolerance Then
        Return identifier + " radius is too small."
      End If
      If val.Radius < 0 Then
        Return identifier + " radius is negative."
      End If
      str = FormatIntervalValidity(val.AngleDomain, identifier + " angle domain", True, True)
      If Not String.IsNullOrEmpty(str) Then Return str
      If val.Angle < Rhino.RhinoMath.ZeroTolerance Then
        Return identifier + " angle is too small."
      End If
      If val.Angle > (2 * Math.PI + Rhino.RhinoMath.ZeroTolerance) Then
        Return identifier + " angle is too large."
      End If
      str = FormatPlaneValidity(val.Plane, identifier + " plane")
      If Not String.IsNullOrEmpty(str) Then Return str
      Return identifier + " is not valid, but I don't know why."
    End Function

    ''' <summary>
    ''' Walks all sixteen entries row by row and reports the first non-finite one. A NaN at M12
    ''' gives "Transform[1,2] is equal to the NaN constant." The index is appended with no space,
    ''' unlike the other checkers.
    ''' </summary>
    Public Shared Function FormatTransformValidity(ByVal val As Rhino.Geometry.Transform, Optional ByVal identifier As String = "Transform") As String
      If val.IsValid() Then Return String.Empty
      If val.Equals(Transform.Unset) Then Return identifier + " is equal to the Transform.Unset constant."

      Dim str As String
      str = FormatDoubleValidity(val.M00, identifier & "[0,0]")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatDoubleValidity(val.M01, identifier & "[0,1]")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatDoubleValidity(val.M02, identifier & "[0,2]")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatDoubleValidity(val.M03, identifier & "[0,3]")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatDoubleValidity(val.M10, identifier & "[1,0]")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatDoubleValidity(val.M11, identifier & "[1,1]")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatDoubleValidity(val.M12, identifier & "[1,2]")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatDoubleValidity(val.M13, identifier & "[1,3]")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatDoubleValidity(val.M20, identifier & "[2,0]")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatDoubleValidity(val.M21, identifier & "[2,1]")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatDoubleValidity(val.M22, identifier & "[2,2]")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatDoubleValidity(val.M23, identifier & "[2,3]")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatDoubleValidity(val.M30, identifier & "[3,0]")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatDoubleValidity(val.M31, identifier & "[3,1]")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatDoubleValidity(val.M32, identifier & "[3,2]")
      If Not String.IsNullOrEmpty(str) Then Return str
      str = FormatDoubleValidity(val.M33, identifier & "[3,3]")
      If Not String.IsNullOrEmpty(str) Then Return str

      Return identifier + " is not valid, but I don't know why."
    End Function

    ''' <summary>
    ''' Reports negative corner indices in A, B, C, D order, then repeated indices among the listed
    ''' pairs. C and D are not compared, since a triangle face stores C equal to D. Indices larger
    ''' than a mesh's vertex count cannot be detected here, because a face carries no reference to
    ''' its mesh.
    ''' </summary>
    Public Shared Function FormatMeshFaceValidity(ByVal val As Rhino.Geometry.MeshFace, Optional ByVal identifier As String = "MeshFace") As String
      If val.IsValid() Then Return String.Empty
      If (val.A < 0) Then Return identifier + " first corner index is negative."
      If (val.B < 0) Then Return identifier + " second corner index is negative."
      If (val.C < 0) Then Return identifier + " third corner index is negative."
      If (val.D < 0) Then Return identifier + " fourth corner index is negative."
      If (val.A = val.B) Then Return identifier + " first and second corner indices are identical."
      If (val.A = val.C) Then Return identifier + " first and third corner indices are identical."
      If (val.A = val.D) Then Return identifier + " first and fourth corner indices are identical."
      If (val.B = val.C) Then Return identifier + " second and third corner indices are identical."
      If (val.B = val.D) Then Return identifier + " second and fourth corner indices are identical."
      Return identifier + " is not valid, but I don't know why."
    End Function

    ''' <summary>
    ''' Null is reported before IsValid is called, which avoids a null dereference. For an invalid
    ''' curve, the text that IsValidWithLog fills in follows the identifier and a colon.
    ''' </summary>
    Public Shared Function FormatCurveValidity(ByVal val As Rhino.Geometry.Curve, Optional ByVal identifier As String = "Curve") As String
      If (val Is Nothing) Then Return identifier + " is a null reference."
      If (val.IsValid()) Then Return String.Empty

      Dim msg As String = Nothing
      val.IsValidWithLog(msg)
      Return identifier & ": " & msg
    End Function

    Public Shared Function FormatSurfaceValidity(ByVal val As Rhino.Geometry.Surface, Optional ByVal identifier As String = "Surface") As String
      If (val Is Nothing) Then Return identifier + " is a null reference."
      If (val.IsValid()) Then Return String.Empty

      Dim msg As String = Nothing
      val.IsValidWithLog(msg)
      Return identifier & ": " & msg
    End Function

    ''' <summary>
    ''' Unlike the curve and mesh versions, it falls back to the generic sentence when the log text
    ''' is blank or whitespace, instead of returning a bare "Brep: ".
    ''' </summary>
    Public Shared Function FormatBrepValidity(ByVal val As Rhino.Geometry.Brep, Optional ByVal identifier As String = "Brep") As String
      If (val Is Nothing) Then Return identifier + " is a null reference."
      If (val.IsValid()) Then Return String.Empty

      Dim msg As String = Nothing
      val.IsValidWithLog(msg)
      If (Not String.IsNullOrWhiteSpace(msg)) Then Return identifier & ": " & msg

      Return identifier & " is not valid, but I don't know why."
    End Function

    ''' <summary>
    ''' Same blank-log fallback as the Brep check.
    ''' </summary>
    Public Shared Function FormatExtrusionValidity(ByVal val As Rhino.Geometry.Extrusion, Optional ByVal identifier As String = "Extrusion") As String
      If (val Is Nothing) Then Return identifier + " is a null reference."
      If (val.IsValid()) Then Return String.Empty

      Dim msg As String = Nothing
      val.IsValidWithLog(msg)
      If (Not String.IsNullOrWhiteSpace(msg)) Then Return identifier & ": " & msg

      Return identifier & " is not valid, but I don't know why."
    End Function

    ''' <summary>
    ''' Same blank-log fallback as the Brep check.
    ''' </summary>
    Public Shared Function FormatSubDValidity(ByVal val As Rhino.Geometry.SubD, Optional ByVal identifier As String = "SubD") As String
      If (val Is Nothing) Then Return identifier + " is a null reference."
      If (val.IsValid()) Then Return String.Empty

      Dim msg As String = Nothing
      val.IsValidWithLog(msg)
      If (Not String.IsNullOrWhiteSpace(msg)) Then Return identifier & ": " & msg

      Return identifier & " is not valid, but I don't know why."
    End Function

    ''' <summary>
    ''' Follows the curve pattern: a null check, IsValid, then the IsValidWithLog text appended as
    ''' it is.
    ''' </summary>
    Public Shared Function FormatMeshValidity(ByVal val As Rhino.Geometry.Mesh, Optional ByVal identifier As String = "Mesh") As String
      If (val Is Nothing) Then Return identifier + " is a null reference."
      If (val.IsValid()) Then Return String.Empty

      Dim msg As String = Nothing
      val.IsValidWithLog(msg)
      Return identifier & ": " & msg
    End Function

    Public Shared Function FormatPointCloudValidity(ByVal val As Rhino.Geometry.PointCloud, Optional ByVal identifier As String = "Point Cloud") As String
      If (val Is Nothing) Then Return identifier + " is a null reference."
      If (val.IsValid()) Then Return String.Empty

      Dim msg As String = Nothing
      val.IsValidWithLog(msg)
      Return identifier & ": " & msg
    End Function

    Public Shared Function FormatHatchValidity(ByVal val As Rhino.Geometry.Hatch, Optional ByVal identifier As String = "Hatch") As String
      If (val Is Nothing) Then Return identifier + " is a null reference."
      If (val.IsValid()) Then Return String.Empty

      Dim msg As String = Nothing
      val.IsValidWithLog(msg)
      Return identifier & ": " & msg
    End Function

    Public Shared Function FormatTextDotValidity(ByVal val As Rhino.Geometry.TextDot, Optional ByVal identifier As String = "Text Dot") As String
      If (val Is Nothing) Then Return identifier + " is a null reference."
      If (val.IsValid()) Then Return String.Empty

      Dim msg As String = Nothing
      val.IsValidWithLog(msg)
      Return identifier & ": " & msg
    End Function

    Public Shared Function FormatAnnotationValidity(ByVal val As Rhino.Geometry.AnnotationBase, Optional ByVal identifier As String = "Annotation") As String
      If (val Is Nothing) Then Return identifier + " is a null reference."
      If (val.IsValid()) Then Return String.Empty

      Dim msg As String = Nothing
      val.IsValidWithLog(msg)
      Return identifier & ": " & msg
    End Function

    Public Shared Function FormatClippingPlaneValidity(ByVal val As Rhino.Geometry.ClippingPlaneSurface, Optional ByVal identifier As String = "Clipping Plane") As String
      If (val Is Nothing) Then Return identifier + " is a null reference."
      If (val.IsValid()) Then Return String.Empty

      Dim msg As String = Nothing
      val.IsValidWithLog(msg)
      Return identifier & ": " & msg
    End Function

    Public Shared Function FormatLightValidity(ByVal val As Rhino.Geometry.Light, Optional ByVal identifier As String = "Light") As String
      If (val Is Nothing) Then Return identifier + " is a null reference."
      If (val.IsValid()) Then Return String.Empty

      Dim msg As String = Nothing
      val.IsValidWithLog(msg)
      Return identifier & ": " & msg
    End Function

    Public Shared Function FormatInstanceReferenceValidity(ByVal val As Rhino.Geometry.InstanceReferenceGeometry, Optional ByVal identifier As String = "Instance Reference") As String
      If (val Is Nothing) Then Return identifier + " is a null reference."
      If (val.IsValid()) Then Return String.Empty

      Dim msg As String = Nothing
      val.IsValidWithLog(msg)
      Return identifier & ": " & msg
    End Function

    Public Shared Function FormatDetailViewValidity(ByVal val As Rhino.Geometry.DetailView, Optional ByVal identifier As String = "Detail View") As String
      If (val Is Nothing) Then Return identifier + " is a null reference."
      If (val.IsValid()) Then Return String.Empty

      Dim msg As String = Nothing
      val.IsValidWithLog(msg)
      Return identifier & ": " & msg
    End Function

    ''' <summary>
    ''' Every string built by FormatString uses the invariant culture, so 1.5 prints as "1.5" even
    ''' on systems whose locale uses a decimal comma.
    ''' </summary>
    Public Shared Function DefaultCulture() As IFormatProvider
      Return CultureInfo.InvariantCulture
    End Function

    ''' <summary>
    ''' Wraps String.Format with the invariant culture; the other formatters build their text
    ''' through this method, so they share one culture.
    ''' </summary>
    Public Shared Function FormatString(ByVal text As String, ByVal ParamArray args() As Object) As String
      Return String.Format(DefaultCulture(), text, args)
    End Function

    ''' <summary>
    ''' Returns fixed English words rather than any localised Boolean text.
    ''' </summary>
    Public Shared Function FormatBoolean(ByVal data As Boolean) As String
      If (data) Then Return "True"
      Return "False"
    End Function

    ''' <summary>
    ''' This and the following wrapper overloads return a "Null …" label for a missing wrapper and
    ''' otherwise format the wrapped value.
    ''' </summary>
    Public Shared Function FormatBoolean(ByVal data As GH_Boolean) As String
      If (data Is Nothing) Then Return "Null Boolean"
      Return FormatBoolean(data.Value)
    End Function

    Public Shared Function FormatInteger(ByVal data As GH_Integer) As String
      If (data Is Nothing) Then Return "Null Integer"
      Return FormatInteger(data.Value)
    End Function

    Public Shared Function FormatInteger(ByVal data As Int32) As String
      Return FormatString("{0}", data)
    End Function

    Public Shared Function FormatMatrix(ByVal data As GH_Matrix) As String
      If (data Is Nothing) Then Return "Null Matrix"
      Return FormatMatrix(data.Value)
    End Function

    ''' <summary>
    ''' Shows only the dimensions, never the cell values: a 3-by-4 matrix prints as "matrix[3,4]".
    ''' </summary>
    Public Shared Function FormatMatrix(ByVal data As Rhino.Geometry.Matrix) As String
      If (data Is Nothing) Then Return "Null Matrix"
      Return FormatString("matrix[{0},{1}]", data.RowCount, data.ColumnCount)
    End Function

    ''' <summary>
    ''' Special single values are named before widening, because after CDbl they would no longer
    ''' match the Single constants. The unset single prints as "NaN". Other values are widened and
    ''' keep their binary error (0.1F becomes about 0.10000000149); FormatDouble then rounds that to
    ''' FormatDecimalDigits places.
    ''' </summary>
    Public Shared Function FormatSingle(ByVal data As Single) As String
      If Single.IsPositiveInfinity(data) Then Return "+Infinity"
      If Single.IsNegativeInfinity(data) Then Return "-Infinity"
      If Single.IsNaN(data) Then Return "NaN"

      If data = Rhino.RhinoMath.UnsetSingle Then Return "NaN"

      If (data = Single.MinValue) Then Return "MinValue"
      If (data = Single.MaxValue) Then Return "MaxValue"
      If (data = Single.Epsilon) Then Return "Epsilon"

      Return FormatDouble(CDbl(data))
    End Function

    Public Shared Function FormatDouble(ByVal data As GH_Number) As String
      If (data Is Nothing) Then Return "Null Number"
      Return FormatDouble(data.Value)
    End Function

    ''' <summary>
    ''' Applies its cases in a fixed order: infinities, NaN or unset, zero, the extreme constants,
    ''' whole numbers, multiples of π, e-notation, then plain rounded decimals. The first case that
    ''' matches decides the text, so a whole number such as 3.0 never reaches the π or e-notation
    ''' cases below.
    ''' </summary>
    Public Shared Function FormatDouble(ByVal data As Double) As String
      If Double.IsPositiveInfinity(data) Then Return "+Infinity"
      If Double.IsNegativeInfinity(data) Then Return "-Infinity"
      ' IsValidDouble also rejects the unset sentinel, so an unset value displays as "NaN" rather
      ' than as a huge negative number.
      If Not Rhino.RhinoMath.IsValidDouble(data) Then Return "NaN"

      If (data = 0.0) Then
        'Zero can end up as any negative epsilon or the negative form of any number that gets truncated to zero.
        If CentralSettings.FormatMultiplesOfOne Then Return "0"
        Return "0.0"
      End If

      ' These limits get names because, printed as numbers, they would appear only as long
      ' e-notation strings.
      If (data = Double.MinValue) Then Return "MinValue"
      If (data = Double.MaxValue) Then Return "MaxValue"
      If (data = Double.Epsilon) Then Return "Epsilon"

      ' A value counts as whole when it differs from its truncation by less than 1E-12, so
      ' 3.0000000000001 prints as "3". Whole values at or beyond the upper e-notation threshold
      ' still switch to e-notation.
      If (CentralSettings.FormatMultiplesOfOne) Then
        Dim integer_part As Double = Math.Truncate(data)
        Dim diff As Double = data - integer_part

        If (Math.Abs(diff) < 1.0E-12) Then
          If (data >= CentralSettings.FormatENotationUpperThreshold OrElse
            data <= -CentralSettings.FormatENotationUpperThreshold) Then
            ' With FormatENotationDigits at 3, the pattern is "0.0##e+0", so 12345678 (if above
            ' the threshold) prints as "1.235e+7".
            Return data.ToString("0.0" & New String("#"c, CentralSettings.FormatENotationDigits - 1) & "e+0", CultureInfo.InvariantCulture)
          End If
          ' The "0" format has no decimals, so -7.0 prints as "-7".
          Return FormatString("{0:0}", data)
        End If

      End If

      ' For magnitudes under 1000π, a value within 1E-12 of a multiple of π/2 is shown
      ' symbolically. The factor counts half-π steps: 3π/2 gives 3, printed "1.5 * Pi"; 4π gives
      ' 8, printed "4.0 * Pi"; ±π give "Pi" and "-Pi". A factor of 0 falls through to normal
      ' formatting.
      If CentralSettings.FormatMultiplesOfPi AndAlso System.Math.Abs(data) < 1000.0 * Math.PI Then
        ' The Static local keeps π/2 across calls.
        Static sm_pi_unit As Double = 0.5 * Math.PI
        If (Math.Abs(Math.IEEERemainder(data, sm_pi_unit)) < 1.0E-12) Then
          Dim factor As Integer = Convert.ToInt32(System.Math.Round(data / sm_pi_unit, MidpointRounding.AwayFromZero))
          Select Case factor
            Case 0
            Case -2
              Return "-Pi"
            Case 2
              Return "Pi"
            Case Else
              Dim actual_factor As Double = factor * 0.5
              Return FormatString("{0:0.0} * Pi", actual_factor)
          End Select
        End If
      End If

      ' Values above the upper threshold, or below the lower threshold but larger than 1E-64, use
      ' e-notation. Anything at or below 1E-64 skips it and rounds to zero below, so 1E-70 shows
      ' as "0.0".
      If (Math.Abs(data) > CentralSettings.FormatENotationUpperThreshold) Then
        Return data.ToString("0.0" & New String("#"c, CentralSettings.FormatENotationDigits - 1) & "e+0", CultureInfo.InvariantCulture)
      ElseIf (Math.Abs(data) < CentralSettings.FormatENotationLowerThreshold AndAlso Math.Abs(data) > 1.0E-64) Then
        Return data.ToString("0.0" & New String("#"c, CentralSettings.FormatENotationDigits - 1) & "e+0", CultureInfo.InvariantCulture)
      End If

      ' Rounds half away from zero to FormatDecimalDigits places and always keeps at least one
      ' decimal. With 4 digits, 2.71828 becomes "2.7183" and 2.5 stays "2.5".
      Dim rounded As Double = Math.Round(data, CentralSettings.FormatDecimalDigits, MidpointRounding.AwayFromZero)
      Return FormatString("{0:0.0" & New String("#"c, CentralSettings.FormatDecimalDigits - 1) & "}", rounded)
    End Function

    Public Shared Function FormatComplexNumber(ByVal data As GH_ComplexNumber) As String
      If (data Is Nothing) Then Return "Null Complex"
      Return FormatComplexNumber(data.Value)
    End Function

    ''' <summary>
    ''' Each part goes through FormatDouble, and the outer braces are escaped by doubling. The
    ''' number 1 - 2i prints as "{1, -2}" when whole-number formatting is on.
    ''' </summary>
    Public Shared Function FormatComplexNumber(ByVal num As Types.Complex) As String
      Return FormatString("{{{0}, {1}}}", FormatDouble(num.Real), FormatDouble(num.Imaginary))
    End Function

    ''' <summary>
    ''' Turns a rotation in turns into a fraction label, either in degrees or in multiples of π
    ''' radians, using the numerator and denominator that ToRatio returns, with 3600 as the limit it
    ''' is given. In degrees, 0.25 turns becomes 90 and prints "90°" when units is set. In radians
    ''' the turns are doubled, so 0.25 becomes 0.5 and prints "π/2 ㎭" when the ratio comes back as 1
    ''' and 2.
    ''' </summary>
    Friend Shared Function FormatTurns(turns As Double, degrees As Boolean, units As Boolean) As String
      Dim denominator As Double = Double.NaN
      Dim text As String = String.Empty

      If degrees Then
        Dim ratio = GH_Convert.ToRatio(turns * 360.0, denominator, 3600)

        ' Zero, and any ratio with denominator 1, prints without a fraction bar.
        If ratio.Item1 = 0.0 OrElse ratio.Item2 = 1.0 Then
          text = FormattableString.Invariant($"{ratio.Item1}")
        Else
          text = FormattableString.Invariant($"{ratio.Item1}/{ratio.Item2}")
        End If

        If units Then
          text &= "°"
        End If

      Else
        Dim ratio = GH_Convert.ToRatio(turns * 2.0, denominator, 3600)

        If ratio.Item1 = 0.0 Then
          text = "0"

        ElseIf Math.Abs(ratio.Item1) = 1.0 Then
          ' A numerator of ±1 is written as a bare π symbol, "π" rather than "1π".
          text = If(ratio.Item1 < 0, "-π", "π")
          If ratio.Item2 <> 1.0 Then
            text &= FormattableString.Invariant($"/{ratio.Item2}")
            ' A space separates the fraction from the unit sign only when a denominator was
            ' written, giving "π/2 ㎭" but "π㎭".
            If units Then
              text &= " "
            End If
          End If

        Else
          ' Other numerators are written in front of π: 2 turns give "4π", and a ratio of 3 over 2
          ' gives "3/2 π".
          If ratio.Item2 = 1.0 Then
            text = FormattableString.Invariant($"{ratio.Item1}π")
          Else
            text = FormattableString.Invariant($"{ratio.Item1}/{ratio.Item2} π")
          End If
        End If

        If units Then
          text &= "㎭"  'CJK SQUARE RAD
        End If
      End If

      Return text
    End Function

    Public Shared Function FormatColour(ByVal data As GH_Colour) As String
      If (data Is Nothing) Then Return "Null Colour"
      Return FormatColour(data.Value)
    End Function

    ''' <summary>
    ''' Known named colours print their name. Colours built from channel values (IsNamedColor is
    ''' false even for pure red) print as "R,G,B". Alpha is appended in parentheses only when it is
    ''' below 255, so alpha 64 red 128 prints "128,0,0 (64)".
    ''' </summary>
    Public Shared Function FormatColour(ByVal data As System.Drawing.Color) As String
      If (data.IsNamedColor) Then Return data.Name

      If (data.A < 255) Then
        Return FormatString("{0},{1},{2} ({3})", data.R, data.G, data.B, data.A)
      Else
        Return FormatString("{0},{1},{2}", data.R, data.G, data.B)
      End If
    End Function

    ''' <summary>
    ''' Gives an empty string for Color.Empty, "#RRGGBB" when opaque, and otherwise "#RRGGBBAA" with
    ''' alpha last. Red at alpha 128 prints as "#FF000080".
    ''' </summary>
    Friend Shared Function FormatColourHex(ByVal data As System.Drawing.Color) As String
      If data.IsEmpty Then Return String.Empty
      If data.A = 255 Then
        Return String.Format("#{0:X2}{1:X2}{2:X2}", data.R, data.G, data.B).ToString(System.Globalization.CultureInfo.InvariantCulture)
      End If
      Return String.Format("#{0:X2}{1:X2}{2:X2}{3:X2}", data.R, data.G, data.B, data.A).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A colour built from a name returns that name directly. Any other colour is looked up by its
    ''' ARGB value in the reflected table, so channel values 255,0,0 at full alpha yield "Red". A
    ''' colour differing only in alpha (254) finds nothing, and name is left as Nothing.
    ''' </summary>
    Public Shared Function TryGetName(color As Color, <Out> ByRef name As String) As Boolean
      name = Nothing
      If color.IsNamedColor Then
        name = color.Name
        Return True
      End If
      Return ColorNames.TryGetValue(color.ToArgb(), name)
    End Function

    Public Shared Function FormatDate(ByVal data As GH_Time) As String
      If (data Is Nothing) Then Return "Null Date"
      Return FormatDate(data.Value)
    End Function

    ''' <summary>
    ''' A value that GH_Convert.IsPureTime accepts is shown as a duration: its ticks become a
    ''' TimeSpan, the whole days are counted, and the clock part follows. One day and three hours
    ''' prints as "1 day + 03:00:00".
    ''' </summary>
    Public Shared Function FormatDate(ByVal data As Date) As String
      If GH_Convert.IsPureTime(data) Then
        Dim span As New TimeSpan(data.Ticks)
        ' Floor keeps partial days out of the day count; the remainder appears in the HH:mm:ss
        ' part.
        Dim day_count As Integer = Convert.ToInt32(Math.Floor(span.TotalDays))

        Select Case day_count
          Case 0 : Return data.ToString("HH:mm:ss")
          Case 1 : Return FormatString("{0} day + ", day_count) + data.ToString("HH:mm:ss")
          Case Else : Return FormatString("{0} days + ", day_count) + data.ToString("HH:mm:ss")
        End Select
      End If

      Dim date_ext As String = String.Empty

      ' The ordinal suffix is chosen from the last digit of the day number, except that days 11, 12
      ' and 13 take "th".
      Select Case data.Day.ToString().Last()
        Case "1"c : date_ext = "st"
        Case "2"c : date_ext = "nd"
        Case "3"c : date_ext = "rd"
        Case Else : date_ext = "th"
      End Select
      If (data.Day >= 11 AndAlso data.Day <= 13) Then date_ext = "th"

      If GH_Convert.IsPureDate(data) Then
        ' The suffix and the year are placed inside quotes, so the date format treats them as
        ' literal text. Unquoted, the "d" in "nd" would be read as a day specifier. The result is
        ' weekday, month name, day with suffix and year.
        Return data.ToString(FormatString("dddd, MMMM d""{0}"" ""{1}""", date_ext, data.Year))
      End If

      ' Dates that have a time component get the clock time appended in parentheses after the
      ' year.
      Return data.ToString(FormatString("dddd, MMMM d""{0}"" ""{1}"" (HH:mm:ss)", date_ext, data.Year))
    End Function

    Public Shared Function FormatInterval(ByVal data As GH_Interval) As String
      If (data Is Nothing) Then Return "Null Domain"
      Return FormatInterval(data.Value)
    End Function

    Public Shared Function FormatInterval(ByVal data As Interval) As String
      Return FormatInterval(data.T0, data.T1)
    End Function

    ''' <summary>
    ''' Both ends go through FormatDouble, so 0 to 10 prints as "0 To 10" or "0.0 To 10.0",
    ''' depending on FormatMultiplesOfOne.
    ''' </summary>
    Public Shared Function FormatInterval(ByVal t0 As Double, ByVal t1 As Double) As String
      Return FormatString("{0} To {1}", FormatDouble(t0), FormatDouble(t1))
    End Function

    ''' <summary>
    ''' An invalid 2D interval is caught before its parts are read. A valid one prints each
    ''' direction in escaped braces, for example "u:{0 To 1} v:{0 To 2}".
    ''' </summary>
    Public Shared Function FormatInterval(ByVal data As GH_Interval2D) As String
      If (data Is Nothing) Then Return "Null Domain²"
      If (Not data.IsValid) Then Return "Invalid Domain²"

      Dim domain_u As String = FormatInterval(data.Value.U.T0, data.Value.U.T1)
      Dim domain_v As String = FormatInterval(data.Value.V.T0, data.Value.V.T1)
      Return FormatString("u:{{{0}}} v:{{{1}}}", domain_u, domain_v)
    End Function

    ''' <summary>
    ''' A referenced point describes where it comes from instead of its coordinates. For curve-based
    ''' references, a negative index means a standalone curve and a non-negative index means a Brep
    ''' edge. Unknown reference kinds print "Invalid Reference".
    ''' </summary>
    Public Shared Function FormatPoint(ByVal data As GH_Point) As String
      If (data Is Nothing) Then Return "Null Point"
      If (data.IsReferencedGeometry) Then
        Select Case (data.ReferenceData.m_RefType)
          Case GH_PointRefType.point_object : Return "Referenced Point"
          Case GH_PointRefType.curve_ratio, GH_PointRefType.curve_dist_start, GH_PointRefType.curve_dist_end
            If (data.ReferenceData.m_RefIndex < 0) Then Return "Point on Curve"
            Return "Point on Edge"
          Case GH_PointRefType.srf_param : Return "Point on Surface"
          Case Else : Return "Invalid Reference"
        End Select
      End If

      Return FormatPoint(data.Value)
    End Function

    ''' <summary>
    ''' Invalid points, including the unset point, print "Null Point". Valid ones print as "{x, y,
    ''' z}" with a space after each comma, each coordinate formatted by FormatDouble.
    ''' </summary>
    Public Shared Function FormatPoint(ByVal data As Point3d) As String
      If Not data.IsValid Then Return "Null Point"

      Dim x As String = FormatDouble(data.X)
      Dim y As String = FormatDouble(data.Y)
      Dim z As String = FormatDouble(data.Z)

      Return FormatString("{{{0}, {1}, {2}}}", x, y, z)
    End Function

#If MODEL_CONTENT Then
    ''' <summary>
    ''' Compiled only when MODEL_CONTENT is defined, like the other annotation formatters inside
    ''' this conditional block.
    ''' </summary>
    Public Shared Function FormatHatch(ByVal data As Types.GH_Hatch) As String
      If (data Is Nothing) Then Return "Null Hatch"
      Dim sRef As String = String.Empty
      If (data.IsReferencedGeometry) Then sRef = "Referenced "
      Return FormatString("{0}Hatch", sRef)
    End Function
#End If

    ''' <summary>
    ''' Prints only the point count, for example "Pointcloud (P:120)".
    ''' </summary>
    Public Shared Function FormatPointCloud(ByVal data As Rhino.Geometry.PointCloud) As String
      If (data Is Nothing) Then Return "Null Pointcloud"
      Return FormatString("Pointcloud (P:{0})", data.Count)
    End Function

    ''' <summary>
    ''' A call with a single argument binds to this overload rather than to the one with an optional
    ''' prefix, so it returns the raw plain text alone.
    ''' </summary>
    Public Shared Function FormatTextEntity(ByVal data As Rhino.Geometry.TextEntity) As String
      If (data Is Nothing) Then Return "Null Text Entity"
      Return data.PlainText
    End Function

#If MODEL_CONTENT Then
    ''' <summary>
    ''' Referenced entities pass "Referenced " as a prefix, which selects the two-argument overload
    ''' below.
    ''' </summary>
    Public Shared Function FormatTextEntity(ByVal data As GH_TextEntity) As String
      If (data Is Nothing) Then Return "Null Text Entity"
      Dim sRef As String = String.Empty
      If (data.IsReferencedGeometry) Then sRef = "Referenced "

      Return FormatTextEntity(data.Value, sRef)
    End Function
#End If

    ''' <summary>
    ''' Reached only when a prefix is supplied explicitly. It adds a null check, a validity check
    ''' and an "Empty" label for blank text on top of what the one-argument overload does.
    ''' </summary>
    Public Shared Function FormatTextEntity(ByVal data As Rhino.Geometry.TextEntity, Optional prefix As String = "") As String
      If (data Is Nothing) Then Return "Null Text Entity"
      If Not data.IsValid Then Return "Invalid Text Entity"
      If (String.IsNullOrWhiteSpace(data.PlainText)) Then Return FormatString("{0}Empty Text Entity", prefix)
      Return FormatString("{0}Text Entity ({1})", prefix, data.PlainText)
    End Function

#If MODEL_CONTENT Then
    ''' <summary>
    ''' The dot's text goes in parentheses; blank or whitespace-only text gives just "Text Dot" with
    ''' any reference prefix.
    ''' </summary>
    Public Shared Function FormatTextDot(ByVal data As GH_TextDot) As String
      If (data Is Nothing) Then Return "Null Text Dot"
      Dim sRef As String = String.Empty
      If (data.IsReferencedGeometry) Then sRef = "Referenced "
      If (String.IsNullOrWhiteSpace(data.Value.Text)) Then Return FormatString("{0}Text Dot", sRef)
      Return FormatString("{0}Text Dot ({1})", sRef, data.Value.Text)
    End Function

    Public Shared Function FormatLeader(ByVal data As Types.GH_Leader) As String
      If (data Is Nothing) Then Return "Null Leader"
      Dim sRef As String = String.Empty
      If (data.IsReferencedGeometry) Then sRef = "Referenced "
      Return FormatString("{0}Leader", sRef)
    End Function

    ''' <summary>
    ''' The "0.00####" format shows two to six decimals, so 12.5 prints as "12.50" and 1.23456789 as
    ''' "1.234568".
    ''' </summary>
    Public Shared Function FormatDimension(ByVal data As Types.GH_Dimension) As String
      If (data Is Nothing) Then Return "Null Dimension"
      If (data.Value Is Nothing) Then Return "Invalid Dimension"

      Dim sRef As String = String.Empty
      If (data.IsReferencedGeometry) Then sRef = "Referenced "

      Return FormatString("{0}Dimension (V:{1:0.00####})", sRef, data.Value.NumericValue)
    End Function

    ''' <summary>
    ''' The length is followed by the active document's unit symbol, for example "Linear Dimension
    ''' (L:25.40 mm)".
    ''' </summary>
    Public Shared Function FormatLinearDimension(ByVal data As Types.GH_LinearDimension) As String
      If (data Is Nothing) Then Return "Null Linear Dimension"
      If (data.Value Is Nothing) Then Return "Invalid Linear Dimension"

      Dim sRef As String = String.Empty
      If (data.IsReferencedGeometry) Then sRef = "Referenced "

      Return FormatString("{0}Linear Dimension (L:{1:0.00####} {2})", sRef, data.Value.NumericValue, RhinoUnitSymbol())
    End Function

    ''' <summary>
    ''' The letter shows what the number measures: D for diameter annotations, R for radius. Other
    ''' annotation types get no value.
    ''' </summary>
    Public Shared Function FormatRadialDimension(ByVal data As Types.GH_RadialDimension) As String
      If (data Is Nothing) Then Return "Null Radial Dimension"
      If (data.Value Is Nothing) Then Return "Invalid Radial Dimension"

      Dim sRef As String = String.Empty
      If (data.IsReferencedGeometry) Then sRef = "Referenced "

      Select Case data.Value.AnnotationType
        Case AnnotationType.Diameter : Return FormatString("{0}Radial Dimension (D:{1:0.00####} {2})", sRef, data.Value.NumericValue, RhinoUnitSymbol())
        Case AnnotationType.Radius : Return FormatString("{0}Radial Dimension (R:{1:0.00####} {2})", sRef, data.Value.NumericValue, RhinoUnitSymbol())
        Case Else : Return FormatString("{0}Radial Dimension", sRef)
      End Select
    End Function

    ''' <summary>
    ''' NumericValue is taken as radians and converted to degrees with two decimals, so π/2 prints
    ''' "90.00°".
    ''' </summary>
    Public Shared Function FormatAngularDimension(ByVal data As Types.GH_AngularDimension) As String
      If (data Is Nothing) Then Return "Null Angular Dimension"
      If (data.Value Is Nothing) Then Return "Invalid Angular Dimension"

      Dim sRef As String = String.Empty
      If (data.IsReferencedGeometry) Then sRef = "Referenced "
      Return FormatString("{0}Angular Dimension (A:{1:0.00}°)", sRef, Rhino.RhinoMath.ToDegrees(data.Value.NumericValue))
    End Function

    ''' <summary>
    ''' The letter names the measured axis; an unrecognised direction prints the value with no
    ''' letter.
    ''' </summary>
    Public Shared Function FormatOrdinateDimension(ByVal data As Types.GH_OrdinateDimension) As String
      If (data Is Nothing) Then Return "Null Ordinate Dimension"
      If (data.Value Is Nothing) Then Return "Invalid Ordinate Dimension"

      Dim sRef As String = String.Empty
      If (data.IsReferencedGeometry) Then sRef = "Referenced "

      Select Case data.Value.Direction
        Case OrdinateDimension.MeasuredDirection.Xaxis : Return FormatString("{0}Ordinate Dimension (X:{1:0.00####} {2})", sRef, data.Value.NumericValue, RhinoUnitSymbol())
        Case OrdinateDimension.MeasuredDirection.Yaxis : Return FormatString("{0}Ordinate Dimension (Y:{1:0.00####} {2})", sRef, data.Value.NumericValue, RhinoUnitSymbol())
        Case Else : Return FormatString("{0}Ordinate Dimension ({1:0.00####} {2})", sRef, data.Value.NumericValue, RhinoUnitSymbol())
      End Select
    End Function

    Public Shared Function FormatCentermark(ByVal data As Types.GH_Centermark) As String
      If (data Is Nothing) Then Return "Null Centermark"
      Dim sRef As String = String.Empty
      If (data.IsReferencedGeometry) Then sRef = "Referenced "
      Return FormatString("{0}Centermark", sRef)
    End Function

    Public Shared Function FormatClippingPlane(ByVal data As Types.GH_ClippingPlane) As String
      If (data Is Nothing) Then Return "Null Clipping Plane"
      Dim sRef As String = String.Empty
      If (data.IsReferencedGeometry) Then sRef = "Referenced "
      Return String.Format("{0}Clipping Plane", sRef)
    End Function

    ''' <summary>
    ''' When the block definition is available, its Path value is shown in parentheses.
    ''' </summary>
    Public Shared Function FormatInstanceReference(ByVal data As Types.GH_InstanceReference) As String
      If (data Is Nothing) Then Return "Null Block Instance"
      Dim sRef As String = String.Empty
      If (data.IsReferencedGeometry) Then sRef = "Referenced "

      If (data.InstanceDefinition IsNot Nothing) Then
        Return FormatString("{0}Block Instance ({1})", sRef, data.InstanceDefinition.Path)
      End If
      Return FormatString("{0}Block Instance", sRef)
    End Function

    Public Shared Function FormatDetailView(ByVal data As Types.GH_DetailView) As String
      If (data Is Nothing) Then Return "Null Detail View"
      Dim sRef As String = String.Empty
      If (data.IsReferencedGeometry) Then sRef = "Referenced "
      Return FormatString("{0}Detail View", sRef)
    End Function
#End If


    ''' <summary>
    ''' Vectors print with no spaces after the commas, "{1,0,0}", which tells them apart from points
    ''' at a glance.
    ''' </summary>
    Public Shared Function FormatVector(ByVal data As GH_Vector) As String
      If (data Is Nothing) Then Return "Null Vector"
      Return FormatVector(data.Value)
    End Function

    Public Shared Function FormatVector(ByVal data As Vector3d) As String
      If Not data.IsValid Then Return "Null Vector"

      Dim x As String = FormatDouble(data.X)
      Dim y As String = FormatDouble(data.Y)
      Dim z As String = FormatDouble(data.Z)

      Return FormatString("{{{0},{1},{2}}}", x, y, z)
    End Function

    Public Shared Function FormatPlane(ByVal data As Types.GH_Plane) As String
      If (data Is Nothing) Then Return "Null Plane"
      Return FormatPlane(data.Value)
    End Function

    ''' <summary>
    ''' Planes at the world origin are matched exactly against the standard world planes. "World XZ"
    ''' is found by its axes, with X along world X and Y along world Z. Any other plane prints its
    ''' origin and normal to two decimals, for example "O(1.00,2.00,3.00) Z(0.00,0.00,1.00)".
    ''' </summary>
    Public Shared Function FormatPlane(ByVal data As Rhino.Geometry.Plane) As String
      If Not data.IsValid Then Return "Null Plane"

      If (data.Origin = Point3d.Origin) Then
        If (data = Plane.WorldXY) Then Return "World XY"
        If (data = Plane.WorldYZ) Then Return "World YZ"
        If (data = Plane.WorldZX) Then Return "World ZX"
        If (data.XAxis = Vector3d.XAxis AndAlso data.YAxis = Vector3d.ZAxis) Then Return "World XZ"
      End If

      Return FormatString("O({0:0.00},{1:0.00},{2:0.00}) Z({3:0.00},{4:0.00},{5:0.00})",
                          data.OriginX, data.OriginY, data.OriginZ, data.ZAxis.X, data.ZAxis.Y, data.ZAxis.Z)
    End Function

    Public Shared Function FormatLine(ByVal data As Types.GH_Line) As String
      If (data Is Nothing) Then Return "Null Line"
      Return FormatLine(data.Value)
    End Function

    ''' <summary>
    ''' The length uses two to six decimals and the document unit symbol, giving "Line(L:10.00 mm)".
    ''' </summary>
    Public Shared Function FormatLine(ByVal data As Line) As String
      If Not data.IsValid() Then Return "Invalid Line"
      Return FormatString("Line(L:{0:0.00####} {1})", data.Length, RhinoUnitSymbol())
    End Function

    Public Shared Function FormatCircle(ByVal data As Types.GH_Circle) As String
      If (data Is Nothing) Then Return "Null Circle"
      Return FormatCircle(data.Value)
    End Function

    Public Shared Function FormatCircle(ByVal data As Circle) As String
      If Not data.IsValid Then Return "Invalid Circle"
      Return FormatString("Circle(R:{0:0.00####} {1})", data.Radius, RhinoUnitSymbol())
    End Function

    Public Shared Function FormatArc(ByVal data As Types.GH_Arc) As String
      If (data Is Nothing) Then Return "Null Arc"
      Return FormatArc(data.Value)
    End Function

    ''' <summary>
    ''' Reports radius with units and sweep angle in degrees, for example "Arc(R:5.00 mm
    ''' A:90.00°)".
    ''' </summary>
    Public Shared Function FormatArc(ByVal data As Arc) As String
      If Not data.IsValid Then Return "Invalid Arc"
      Return FormatString("Arc(R:{0:0.00####} {1}  A:{2:0.00}°)", data.Radius, RhinoUnitSymbol(), data.AngleDegrees)
    End Function

    ''' <summary>
    ''' The label becomes "Edge" when the wrapper records a non-negative reference edge index, or
    ''' when the value itself is a BrepEdge.
    ''' </summary>
    Public Shared Function FormatCurve(ByVal data As Types.GH_Curve) As String
      If (data Is Nothing) Then Return "Null Curve"
      Dim sType As String = "Curve"
      If (data.ReferenceEdge >= 0) Then sType = "Edge"
      If TypeOf data.Value Is Rhino.Geometry.BrepEdge Then sType = "Edge"

      Dim sRef As String = String.Empty
      If (data.IsReferencedGeometry) Then sRef = "Referenced "

      Return FormatCurve(data.Value, sRef, sType)
    End Function

    ''' <summary>
    ''' Tests shape kinds in priority order. An arc is tested before an ellipse, so a circle is
    ''' called "Circular" rather than "Elliptical". A linear curve whose polyline has exactly two
    ''' points is "Line-like"; collinear multi-segment curves are "Linear". Otherwise the text is
    ''' built from adjectives, where Periodic replaces Closed and planarity uses a 0.001 tolerance,
    ''' giving for example "Referenced Closed Planar Curve".
    ''' </summary>
    Public Shared Function FormatCurve(ByVal data As Rhino.Geometry.Curve, Optional ByVal prefix As String = "", Optional name As String = "Curve") As String
      If (data Is Nothing) Then Return FormatString("Null {0}", name)
      If Not data.IsValid Then Return FormatString("Invalid {0}", name)

      If (data.IsArc) Then
        If data.IsClosed Then Return FormatString("{0}Circular {1}", prefix, name)
        Return FormatString("{0}Arc-like {1}", prefix, name) 'The idea here is to 'pre-empt' people saying that a NurbsCurve is not an arc.
      End If

      If (data.IsEllipse) Then Return FormatString("{0}Elliptical {1}", prefix, name)

      If (data.IsLinear) Then
        Dim pLn As Polyline = Nothing
        If (data.TryGetPolyline(pLn)) AndAlso pLn.Count = 2 Then
          Return FormatString("{0}Line-like {1}", prefix, name) 'The idea here is to 'pre-empt' people saying that a PolyLineCurve is not a line.
        End If
        Return FormatString("{0}Linear {1}", prefix, name)
      End If

      If data.IsPolyline Then
        Return FormatString("{0}Polyline {1}", prefix, name)
      End If

      Dim sClosed As String = String.Empty
      Dim sPlanar As String = String.Empty

      If (data.IsClosed) Then sClosed = "Closed "
      If (data.IsPeriodic) Then sClosed = "Periodic "
      If (data.IsPlanar(0.001)) Then sPlanar = "Planar "

      Return FormatString("{0}{1}{2}{3}", prefix, sClosed, sPlanar, name)
    End Function

    Public Shared Function FormatSurface(ByVal data As Types.GH_Surface) As String
      If (data Is Nothing) Then Return "Null Surface"
      If (data.IsReferencedGeometry) Then Return "Referenced Surface"
      Return FormatSurface(data.Value)
    End Function

    ''' <summary>
    ''' Takes a Brep: a single face is "Untrimmed" when IsSurface holds and "Trimmed" otherwise, and
    ''' more than one face gives "PolySurface". The rational and periodic slots are left empty.
    ''' </summary>
    Public Shared Function FormatSurface(ByVal data As Brep) As String
      If (data Is Nothing) Then Return "Null Surface"
      If Not data.IsValid() Then Return "Invalid Surface"

      If (data.Faces.Count = 1) Then
        Dim sTrimmed As String = ""
        Dim sRat As String = ""
        Dim sPer As String = ""

        If data.IsSurface Then
          sTrimmed = "Untrimmed "
        Else
          sTrimmed = "Trimmed "
        End If

        Return FormatString("{0}{1}{2}Surface", sTrimmed, sRat, sPer)
      End If

      Return "PolySurface"
    End Function

    Public Shared Function FormatBrep(ByVal data As Types.GH_Brep) As String
      If (data Is Nothing) Then Return "Null Brep"
      If (data.IsReferencedGeometry) Then Return "Referenced Brep"
      Return FormatBrep(data.Value)
    End Function

    ''' <summary>
    ''' A single-face Brep is described as a surface. Otherwise IsSolid decides between "Closed
    ''' Brep" and "Open Brep".
    ''' </summary>
    Public Shared Function FormatBrep(ByVal data As Brep) As String
      If (data Is Nothing) Then Return "Null Brep"
      If Not data.IsValid() Then Return "Invalid Brep"

      If (data.Faces.Count = 1) Then Return FormatSurface(data)
      If data.IsSolid Then Return "Closed Brep"
      Return "Open Brep"
    End Function

    Public Shared Function FormatExtrusion(ByVal data As Types.GH_Extrusion) As String
      If (data Is Nothing) Then Return "Null Extrusion"
      If (data.IsReferencedGeometry) Then Return "Referenced Extrusion"
      Return FormatExtrusion(data.Value)
    End Function

    Public Shared Function FormatExtrusion(ByVal data As Extrusion) As String
      If (data Is Nothing) Then Return "Null Extrusion"
      If Not data.IsValid() Then Return "Invalid Extrusion"

      If data.IsSolid Then Return "Closed Extrusion"
      Return "Open Extrusion"
    End Function

    Public Shared Function FormatSubD(ByVal data As Types.GH_SubD) As String
      If (data Is Nothing) Then Return "Null SubD"
      If (data.IsReferencedGeometry) Then Return "Referenced SubD"
      Return FormatSubD(data.Value)
    End Function

    ''' <summary>
    ''' Reports open or closed and the face count, so a six-face solid gives "Closed SubD with 6
    ''' faces" and one face gives "Closed single face Sub-D".
    ''' </summary>
    Public Shared Function FormatSubD(ByVal data As Rhino.Geometry.SubD) As String
      If (data Is Nothing) Then Return "Null Sub-D"
      If Not data.IsValid() Then Return "Invalid Sub-D"
      Dim solid = If(data.IsSolid, "Closed", "Open")
      If data.Faces.Count = 1 Then
        Return solid & " single face Sub-D"
      End If
      Return solid & " SubD with " & data.Faces.Count & " faces"
    End Function

    Public Shared Function FormatBox(ByVal data As Types.GH_Box) As String
      If (data Is Nothing) Then Return "Null Box"
      If (data.IsReferencedGeometry) Then Return "Referenced Box"
      Return FormatBox(data.Value)
    End Function

    ''' <summary>
    ''' Counts axes whose interval has zero length: three make a "Singular Box", two a "Linear Box",
    ''' one a "Flat Box", and none a plain "Box".
    ''' </summary>
    Public Shared Function FormatBox(ByVal data As Box) As String
      If Not data.IsValid() Then Return "Invalid Box"

      Dim line_x As Boolean = data.X.IsSingleton
      Dim line_y As Boolean = data.Y.IsSingleton
      Dim line_z As Boolean = data.Z.IsSingleton
      If (line_x And line_y And line_z) Then Return "Singular Box"

      If (line_x And line_y) Then Return "Linear Box"
      If (line_x And line_z) Then Return "Linear Box"
      If (line_y And line_z) Then Return "Linear Box"

      If (line_x Or line_y Or line_z) Then Return "Flat Box"
      Return "Box"
    End Function

    Public Shared Function FormatMesh(ByVal data As Types.GH_Mesh) As String
      If (data Is Nothing) Then Return "Null Mesh"
      Dim sRef As String = String.Empty
      If (data.IsReferencedGeometry) Then sRef = "Referenced "
      Return FormatMesh(data.Value, sRef)
    End Function

    ''' <summary>
    ''' Reports vertex and face counts, separated by two spaces, for example "Mesh (V:8  F:6)".
    ''' </summary>
    Public Shared Function FormatMesh(ByVal data As Mesh, Optional ByVal sPrefix As String = "") As String
      If (data Is Nothing) Then Return "Null Mesh"
      If Not data.IsValid() Then Return "Invalid Mesh"
      Return FormatString("{0}Mesh (V:{1}  F:{2})", sPrefix, data.Vertices.Count, data.Faces.Count)
    End Function

    ''' <summary>
    ''' Triangles show three indices as "T{0;1;2}" and quads four as "Q{0;1;2;3}". Invalid faces
    ''' show all four indices, so the bad one can be spotted.
    ''' </summary>
    Public Shared Function FormatMeshFace(ByVal data As Types.GH_MeshFace) As String
      If (data Is Nothing) Then Return "Null face"
      If (data.IsValid) Then
        If data.Value.IsTriangle Then
          Return FormatString("T{{{0};{1};{2}}}", data.Value.A, data.Value.B, data.Value.C)
        Else
          Return FormatString("Q{{{0};{1};{2};{3}}}", data.Value.A, data.Value.B, data.Value.C, data.Value.D)
        End If
      Else
        Return FormatString("Invalid{{{0};{1};{2};{3}}}", data.Value.A, data.Value.B, data.Value.C, data.Value.D)
      End If

    End Function

    Public Shared Function FormatPointCloud(ByVal data As GH_PointCloud) As String
      If (data Is Nothing) Then Return "Null Point Cloud"
      Dim sRef As String = String.Empty
      If (data.IsReferencedGeometry) Then sRef = "Referenced "
      Return FormatPointCloud(data.Value, sRef)
    End Function

    ''' <summary>
    ''' A count of zero or less adds "Empty " after the prefix, giving "Empty Point Cloud (P:0)".
    ''' </summary>
    Public Shared Function FormatPointCloud(ByVal data As PointCloud, Optional ByVal prefix As String = "") As String
      If (data Is Nothing) Then Return "Null Point Cloud"
      If Not data.IsValid() Then Return "Invalid Point Cloud"

      Dim sEmpty As String = String.Empty
      If (data.Count <= 0) Then sEmpty = "Empty "
      Return FormatString("{0}{1}Point Cloud (P:{2})", prefix, sEmpty, data.Count)
    End Function

    ''' <summary>
    ''' The reference state is tested before validity, so a referenced item always reads "Referenced
    ''' &lt;type&gt;" here, whatever its validity.
    ''' </summary>
    Public Shared Function FormatGeometry(ByVal data As IGH_GeometricGoo) As String
      If (data Is Nothing) Then Return "Null Geometry"
      If (data.IsReferencedGeometry) Then Return "Referenced " & data.TypeName
      If Not data.IsValid Then Return "Invalid " & data.TypeName
      Return data.TypeName
    End Function

    ''' <summary>
    ''' Shortens a path to about maxLength characters by dropping whole folders just after the root,
    ''' keeping the root and the file name. With maxLength 20, "C:\Users\Docs\Projects\a.gh"
    ''' measures 27, loses "Users\" (21), then loses "Docs\" (16), and becomes "C:\Projects\a.gh".
    ''' Relative paths are first resolved to full paths.
    ''' </summary>
    Public Shared Function FormatFilePath(ByVal path As String, ByVal maxLength As Int32) As String
      Try
        Dim full_path As String = System.IO.Path.GetFullPath(path)
        Dim fname As String = System.IO.Path.GetFileName(full_path)

        ' A file name that alone reaches maxLength is returned by itself, even if it is longer
        ' than the limit.
        If (fname.Length >= maxLength) Then Return fname

        ' After splitting, the separator is put back on every component except the last, so
        ' joining the list rebuilds the path and the length sums count separators.
        Dim cmps As New List(Of String)(full_path.Split(System.IO.Path.DirectorySeparatorChar))
        For c As Int32 = 0 To (cmps.Count - 2)
          cmps(c) &= System.IO.Path.DirectorySeparatorChar
        Next c

        Dim ellipsis As Boolean = False
        ' At least two components always remain, the root and the file name, so a long file name
        ' plus root can still exceed maxLength.
        While (cmps.Count > 2)
          Dim length As Int32 = 0
          For Each cmp As String In cmps
            length += cmp.Length
          Next cmp

          If (ellipsis) Then length += 2
          If (length <= maxLength) Then Exit While

          cmps.RemoveAt(1)
        End While

        Dim cmp_string As String = String.Empty
        For c As Int32 = 0 To (cmps.Count - 1)
          cmp_string += cmps(c)
          If (c = 0) AndAlso (ellipsis) Then
            cmp_string += "…" & System.IO.Path.DirectorySeparatorChar
          End If
        Next c

        Return cmp_string
      Catch ex As Exception
        ' Any failure, such as GetFullPath rejecting the input, returns the original string
        ' unchanged.
        Return path
      End Try
    End Function

    ''' <summary>
    ''' Shortens a path until its drawn width in the given font fits maxWidth. Each pass keeps
    ''' everything up to the first separator, drops the next two characters and inserts "…".
    ''' Starting from "C:\abcdef\x.gh", the first pass gives "C:\…cdef\x.gh" and the second
    ''' "C:\…def\x.gh", because each later pass also drops the previous ellipsis. Width comes from
    ''' GH_FontServer.StringWidth.
    ''' </summary>
    Public Shared Function FormatFilePath(ByVal path As String, ByVal maxWidth As Int32, ByVal font As Font) As String
      Try
        Dim ix As Int32 = path.IndexOf(System.IO.Path.DirectorySeparatorChar)

        While True
          Dim width As Int32 = GH_FontServer.StringWidth(path, font)
          If (width <= maxWidth) Then Return path

          ' The separator index is found once in the original path. The prefix before the ellipsis
          ' never changes, so that index stays correct on every pass.
          Dim a As String = path.Substring(0, ix + 1)
          Dim b As String = path.Substring(ix + 3)

          path = FormatString("{0}…{1}", a, b)
        End While
      Catch ex As Exception
        ' Because path is reassigned inside the loop, an exception here returns whatever shortened
        ' form the path had reached, not the original input.
        Return path
      End Try
    End Function

  End Class
End Namespace
