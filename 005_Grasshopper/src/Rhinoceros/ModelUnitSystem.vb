' Represents a Rhino unit system as a Grasshopper goo value. The nested Value structure packs
' either a concrete UnitSystem or a negated model/page space reference into one integer, together
' with an optional name and a scale factor. ModelUnitSystem wraps one Value and forwards its
' read-only properties to it. Values come from RhinoDoc settings, LengthUnit, UnitSystem, strings
' or other goo through the constructors and Cast, and AdjustDocumentUnitSystem pushes them back
' into a document. Conversions between base system, factor and meters per unit all pass through
' the Factor and MetersPerUnit accessors, so a stored factor of zero reads as one.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports GH_IO
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros

  ''' <summary>
  ''' Goo wrapper around one Value; equality, hashing, display text and serialization all come from
  ''' that Value.
  ''' </summary>
  <TypeName("Unit System")>
  <TypeDescription("Rhino Unit System")>
  Public NotInheritable Class ModelUnitSystem
    Inherits ModelValue

    ''' <summary>
    ''' All setters are private, so after construction a Value changes only through its
    ''' GH_ISerializable Read.
    ''' </summary>
    Public Structure Value
      Implements GH_ISerializable, IComparable

      ''' <summary>
      ''' Holds a UnitSystem member when zero or positive and the negated ActiveSpace when negative.
      ''' ActiveSpace and BaseSystem both decode it, so at most one of them is meaningful at a time.
      ''' </summary>
      Private _System As Integer
      ''' <summary>
      ''' Multiplier on the base unit, or meters per unit for a custom base; zero means not set and
      ''' reads back as 1.0 through Factor, though Write and ToString still tell the raw zero apart.
      ''' </summary>
      Private _Factor As Double
      Private _Name As String

      ''' <summary>
      ''' A space reference: BaseSystem then reads as Unset and Factor as NaN for this Value.
      ''' </summary>
      Public Sub New(activeSpace As ActiveSpace, Optional name As String = Nothing)
        _Name = name
        Me.ActiveSpace = activeSpace
      End Sub
      Public Sub New(unitSystem As UnitSystem, Optional name As String = Nothing)
        _Name = name
        Me.BaseSystem = unitSystem
      End Sub
      ''' <summary>
      ''' LengthUnit.ToUnitSystem reports meters per unit through the out argument; name and size
      ''' are kept only for a custom result, since a known system is fully described by its enum
      ''' member.
      ''' </summary>
      Public Sub New(lengthUnit As LengthUnit)
        Dim meterPerUnit As Double = Double.NaN
        Me.BaseSystem = lengthUnit.ToUnitSystem(meterPerUnit)
        If Me.BaseSystem = UnitSystem.CustomUnitSystem Then
          _Name = lengthUnit.Name
          Me.MetersPerUnit = meterPerUnit
        End If
      End Sub
      ''' <summary>
      ''' Used for document custom units, where factor is meters per custom unit; a NaN factor on a
      ''' custom system becomes 1.0, one meter per unit. The Factor setter stores the magnitude and
      ''' ignores Unset and None.
      ''' </summary>
      Public Sub New(unitSystem As UnitSystem, name As String, factor As Double)
        _Name = name
        Me.BaseSystem = unitSystem
        Me.Factor = If(unitSystem = UnitSystem.CustomUnitSystem AndAlso Double.IsNaN(factor), 1.0, factor)
      End Sub
      ''' <summary>
      ''' Derives a variant of another Value. factor multiplies the other's effective Factor, so a
      ''' stored zero counts as 1: Millimeters with factor 2 gives _Factor 2. A NaN or zero factor
      ''' turns the result into an Unset base system.
      ''' </summary>
      Public Sub New(other As Value, Optional name As String = Nothing, Optional factor As Double? = Nothing)
        _Name = other.Name
        _System = other._System
        _Factor = other._Factor
        If name IsNot Nothing Then _Name = name
        If factor IsNot Nothing Then
          _Factor = other.Factor * factor.Value
          If Double.IsNaN(factor.Value) OrElse factor.Value = 0.0 Then
            Me.BaseSystem = UnitSystem.Unset
          End If
        End If
      End Sub
      ''' <summary>
      ''' Writes this unit system into the model or page settings. A Factor of exactly 1 on a
      ''' non-custom system uses the document's plain adjust calls; anything else goes through
      ''' SetCustomUnitSystem with Name and MetersPerUnit, so Feet with factor 3 becomes a custom
      ''' unit of about 0.9144 m. scale decides whether existing geometry is rescaled.
      ''' </summary>
      Public Sub AdjustDocumentUnitSystem(document As RhinoDoc, space As ActiveSpace, Optional scale As Boolean = False)
        If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))
        ' ActiveSpace.None follows the document's current space; any other value that is not
        ' PageSpace is treated as ModelSpace.
        If space = ActiveSpace.None Then
          space = If(document.ActiveSpace = ActiveSpace.PageSpace, ActiveSpace.PageSpace, ActiveSpace.ModelSpace)
        ElseIf space <> ActiveSpace.PageSpace Then
          space = ActiveSpace.ModelSpace
        End If
        Dim adjustModel = (space <> ActiveSpace.PageSpace)
        Dim us As New ModelUnitSystem(space, document)
        If Me.Factor = 1.0 AndAlso Me.BaseSystem <> UnitSystem.CustomUnitSystem Then
          If adjustModel Then
            document.AdjustModelUnitSystem(Me.BaseSystem, scale)
          Else
            document.AdjustPageUnitSystem(Me.BaseSystem, scale)
          End If
        Else
          document.SetCustomUnitSystem(adjustModel, Me.Name, Me.MetersPerUnit, scale)
        End If
      End Sub
      ''' <summary>
      ''' Scales a construction plane about the world origin. Plane is a structure, so the
      ''' transformed copy must be assigned back, and grid and snap spacing are multiplied by the
      ''' same factor.
      ''' </summary>
      Private Shared Sub ConvertUnits(cplane As ConstructionPlane, scaleFactor As Double)
        Dim plane As Plane = cplane.Plane
        plane.Transform(Transform.Scale(Point3d.Origin, scaleFactor))
        cplane.Plane = plane
        cplane.GridSpacing *= scaleFactor
        cplane.SnapSpacing *= scaleFactor
      End Sub
      ''' <summary>
      ''' Scales the viewport camera about the origin through a ViewportInfo copy that is then
      ''' applied back. A parallel projection's frustum extents set the visible size, so they are
      ''' multiplied too; the construction plane goes through the overload above.
      ''' </summary>
      Private Shared Sub ConvertUnits(viewport As Rhino.Display.RhinoViewport, scaleFactor As Double)
        Using info As New ViewportInfo(viewport)
          Dim xf = Transform.Scale(Point3d.Origin, scaleFactor)
          info.TransformCamera(xf)
          If info.IsParallelProjection Then
            Dim l, r, b, t, n, f As Double
            info.GetFrustum(l, r, b, t, n, f)
            info.SetFrustum(l * scaleFactor, r * scaleFactor, b * scaleFactor, t * scaleFactor, n * scaleFactor, f * scaleFactor)
          End If
          ' False keeps the view's target location from being recomputed from the new projection.
          viewport.SetViewProjection(info, False)
        End Using
        Dim cplane = viewport.GetConstructionPlane()
        ConvertUnits(cplane, scaleFactor)
        viewport.SetConstructionPlane(cplane)
      End Sub
      ''' <summary>
      ''' Returns True when anything was scaled: the width when its units are unset and, for
      ''' linetypes measured in model distances, every segment length, with each segment's gap flag
      ''' kept.
      ''' </summary>
      Private Shared Function ConvertUnits(linetype As Linetype, scaleFactor As Double) As Boolean
        Dim result = False
        If linetype.WidthUnits = UnitSystem.Unset Then
          linetype.Width *= scaleFactor
          result = True
        End If
        If linetype.AlwaysModelDistances Then
          For segmentIndex As Integer = 0 To linetype.SegmentCount - 1
            Dim length As Double, isGap As Boolean
            linetype.GetSegment(segmentIndex, length, isGap)
            linetype.SetSegment(segmentIndex, length * scaleFactor, isGap)
          Next
          result = True
        End If
        Return result
      End Function
      ''' <summary>
      ''' Unset and None map to their LengthUnit counterparts. A custom base or any factor other
      ''' than 1 becomes a custom LengthUnit defined in meters, e.g. Feet with factor 3 gives about
      ''' 0.9144 m per unit; plain systems map to their known LengthUnit.
      ''' </summary>
      Public Function ToLengthUnit() As LengthUnit
        If Me.BaseSystem = UnitSystem.Unset Then Return LengthUnit.Unset
        If Me.BaseSystem = UnitSystem.None Then Return LengthUnit.None
        If Me.BaseSystem = UnitSystem.CustomUnitSystem OrElse Me.Factor <> 1.0 Then
          Return LengthUnit.FromCustomUnitSystem(Me.Name, Me.MetersPerUnit, UnitSystem.Meters)
        End If
        Return LengthUnit.FromKnownUnitSystem(Me.BaseSystem)
      End Function
      ''' <summary>
      ''' meterPerUnit is Factor times the base scale to meters: Inches with factor 1 gives 0.0254
      ''' and returns Inches, while factor 2 gives 0.0508 and returns CustomUnitSystem. Unset
      ''' returns Unset with meterPerUnit 1.0.
      ''' </summary>
      Public Function ToUnitSystem(<Out> ByRef meterPerUnit As Double) As UnitSystem
        meterPerUnit = 1.0
        If Me.BaseSystem = UnitSystem.Unset Then
          Return UnitSystem.Unset
        End If
        meterPerUnit = Me.Factor * RhinoMath.UnitScale(Me.BaseSystem, UnitSystem.Meters)
        If Me.Factor <> 1.0 Then
          Return UnitSystem.CustomUnitSystem
        End If
        Return Me.BaseSystem
      End Function
      ''' <summary>
      ''' Expresses the unit as a known system times factor; a custom base becomes Meters because
      ''' its Factor already holds meters per unit. Unset yields Unset with factor 1.0.
      ''' </summary>
      Public Function ToNonCustomUnitSystem(<Out> ByRef factor As Double) As UnitSystem
        factor = 1.0
        If Me.BaseSystem = UnitSystem.Unset Then
          Return UnitSystem.Unset
        End If
        factor = Me.Factor
        If Me.BaseSystem = UnitSystem.CustomUnitSystem Then
          Return UnitSystem.Meters
        End If
        Return Me.BaseSystem
      End Function
      ''' <summary>
      ''' Moves the unit onto a drafting system: None stays None with factor 1, imperial systems
      ''' become Inches, and everything else, including custom meters and printer units, becomes
      ''' Millimeters. Feet gives factor 12 in Inches; a custom 0.5 m unit gives 0.5 in Meters, then
      ''' 500 in Millimeters.
      ''' </summary>
      Friend Function ToDraftingUnitSystem(<Out> ByRef factor As Double) As UnitSystem
        Dim us = Me.ToNonCustomUnitSystem(factor)
        If us = UnitSystem.None Then
          factor = 1.0
          Return us
        ElseIf IsImperial(us) Then
          ' New Value(us, Nothing) widens to ModelUnitSystem through the conversion operator and
          ' has factor 1, so Scale applies only the base-system ratio.
          factor *= ModelUnitSystem.Scale(New Value(us, Nothing), Inches)
          Return UnitSystem.Inches
        Else
          factor *= ModelUnitSystem.Scale(New Value(us, Nothing), Millimeters)
          Return UnitSystem.Millimeters
        End If
      End Function

      ''' <summary>
      ''' The shared instances are built once; being structures, callers receive copies.
      ''' </summary>
      Public Shared ReadOnly Property Unset As Value
        Get
          Return _Unset
        End Get
      End Property
      Private Shared ReadOnly _Unset As New Value(UnitSystem.Unset)

      Public Shared ReadOnly Property ModelUnits As Value
        Get
          Return _ModelUnits
        End Get
      End Property
      ''' <summary>
      ''' Model and page references carry no concrete system; ToString shows them as Model Units and
      ''' Page Units, and Cast maps those strings back to these instances.
      ''' </summary>
      Private Shared ReadOnly _ModelUnits As New Value(ActiveSpace.ModelSpace)

      Public Shared ReadOnly Property PageUnits As Value
        Get
          Return _PageUnits
        End Get
      End Property
      Private Shared ReadOnly _PageUnits As New Value(ActiveSpace.PageSpace)

      Public Shared ReadOnly Property None As Value
        Get
          Return _None
        End Get
      End Property
      Private Shared ReadOnly _None As New Value(UnitSystem.None)

      Friend Shared ReadOnly Property Pixels As Value
        Get
          Return _Pixels
        End Get
      End Property
      ''' <summary>
      ''' The None system plus a name; the name makes it unequal to None and is what ToString prints
      ''' and Cast recognises.
      ''' </summary>
      Private Shared ReadOnly _Pixels As New Value(UnitSystem.None, "Pixels")

      Public Shared ReadOnly Property Meters As Value
        Get
          Return _Meters
        End Get
      End Property
      Private Shared ReadOnly _Meters As New Value(UnitSystem.Meters)
      Public Shared ReadOnly Property Millimeters As Value
        Get
          Return _Millimeters
        End Get
      End Property
      Private Shared ReadOnly _Millimeters As New Value(UnitSystem.Millimeters)
      Public Shared ReadOnly Property Feet As Value
        Get
          Return _Feet
        End Get
      End Property
      Private Shared ReadOnly _Feet As New Value(UnitSystem.Feet)
      Public Shared ReadOnly Property Inches As Value
        Get
          Return _Inches
        End Get
      End Property
      Private Shared ReadOnly _Inches As New Value(UnitSystem.Inches)

      Public Shared Operator =(left As Value, right As Value) As Boolean
        Return left.Equals(right)
      End Operator
      Public Shared Operator <>(left As Value, right As Value) As Boolean
        Return Not left.Equals(right)
      End Operator
      Public Overrides Function Equals(other As Object) As Boolean
        Return TypeOf other Is Value AndAlso Me.Equals(CType(other, Value))
      End Function
      ''' <summary>
      ''' Compares effective Name, ActiveSpace, BaseSystem and Factor, not raw fields, so a stored
      ''' factor of 0 equals an explicit 1. Boxed Double equality treats NaN as equal to NaN, so two
      ''' Unset Values match when their names and spaces match.
      ''' </summary>
      Public Overloads Function Equals(other As Value) As Boolean
        Dim c As System.Collections.IEqualityComparer = StructuralComparisons.StructuralEqualityComparer
        Return c.Equals(Me.Name, other.Name) AndAlso
               c.Equals(Me.ActiveSpace, other.ActiveSpace) AndAlso
               c.Equals(Me.BaseSystem, other.BaseSystem) AndAlso
               c.Equals(Me.Factor, other.Factor)
      End Function
      ''' <summary>
      ''' XOR of the same four effective properties Equals uses, so equal Values hash alike.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Dim c As System.Collections.IEqualityComparer = StructuralComparisons.StructuralEqualityComparer
        Return c.GetHashCode(Me.Name) Xor
               c.GetHashCode(Me.ActiveSpace) Xor
               c.GetHashCode(Me.BaseSystem) Xor
               c.GetHashCode(Me.Factor)
      End Function
      Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        If (TypeOf obj IsNot Value) Then Throw New ArgumentException()
        Return Me.CompareTo(CType(obj, Value))
      End Function
      ''' <summary>
      ''' Orders by MetersPerUnit; None and Unset give NaN, which Double.CompareTo places before
      ''' every number, so they sort first.
      ''' </summary>
      Public Function CompareTo(other As Value) As Integer
        Return Me.MetersPerUnit.CompareTo(other.MetersPerUnit)
      End Function
      ''' <summary>
      ''' Precedence: undefined enum, explicit name, space reference, raw unset factor, then the
      ''' base name prefixed by a non-unit factor. A custom base is labelled in meters because its
      ''' factor is meters per unit, so a 0.5 m custom unit shows FormatRatio(0.5) before the meter
      ''' name.
      ''' </summary>
      Public Overrides Function ToString() As String
        If (Not [Enum].IsDefined(GetType(UnitSystem), Me.BaseSystem)) Then Return "<Invalid>"
        If (Me.Name IsNot Nothing) Then Return Me.Name
        If Me.BaseSystem = UnitSystem.Unset Then
          If Me.ActiveSpace = ActiveSpace.ModelSpace Then Return "Model Units"
          If Me.ActiveSpace = ActiveSpace.PageSpace Then Return "Page Units"
          Return "<Unset>"
        End If
        ' Only a raw zero reaches here, which means no size was ever stored.
        If Me._Factor = 0.0 Then
          If Me.BaseSystem = UnitSystem.CustomUnitSystem Then Return "??" 'Rhino doesn't know about user-specified custom unit system base :(
          Return ModelUnitSystem.Format(Me.BaseSystem)
        End If
        Dim formatted = If(Me.BaseSystem = UnitSystem.CustomUnitSystem, ModelUnitSystem.Format(UnitSystem.Meters), ModelUnitSystem.Format(Me.BaseSystem))
        If Me.Factor = 1.0 Then Return formatted
        Return ModelUnitSystem.FormatRatio(Me.Factor) & " " & formatted
      End Function
      ''' <summary>
      ''' Depends on the base system alone, so a factor is not reflected in the symbol.
      ''' </summary>
      Public ReadOnly Property Symbol As String
        Get
          Return GH_Format.RhinoUnitSymbol(Me.BaseSystem)
        End Get
      End Property
      Public ReadOnly Property Name As String
        Get
          Return _Name
        End Get
      End Property
      ''' <summary>
      ''' A negative _System decodes as a space; any non-negative value means no space.
      ''' </summary>
      Public Property ActiveSpace As ActiveSpace
        Get
          If _System >= 0 Then Return ActiveSpace.None
          Return CType(-_System, ActiveSpace)
        End Get
        Private Set(value As ActiveSpace)
          If Not [Enum].IsDefined(GetType(ActiveSpace), value) Then
            _System = UnitSystem.None
          End If
          ' Assigning a space replaces any stored base system, since both share _System.
          If Me.ActiveSpace <> value Then
            _System = 0 - value
            Me.Factor = Double.NaN
          End If
        End Set
      End Property
      ''' <summary>
      ''' A negative _System is a space reference and reads as Unset; assigning a system overwrites
      ''' the space.
      ''' </summary>
      Public Property BaseSystem As UnitSystem
        Get
          If _System < 0 Then Return UnitSystem.Unset
          Return CType(_System, UnitSystem)
        End Get
        Private Set(value As UnitSystem)
          If Not [Enum].IsDefined(GetType(UnitSystem), value) Then
            _System = UnitSystem.Unset
          End If
          If Me.BaseSystem <> value Then
            _System = value
          End If
        End Set
      End Property
      ''' <summary>
      ''' Unset reads NaN and None reads 1.0 whatever is stored; the setter ignores both and keeps
      ''' magnitudes only, so a negative factor becomes positive.
      ''' </summary>
      Public Property Factor As Double
        Get
          If Me.BaseSystem = UnitSystem.Unset Then Return Double.NaN
          If Me.BaseSystem = UnitSystem.None Then Return 1.0
          Return If(Me._Factor = 0.0, 1.0, Me._Factor)
        End Get
        Private Set(value As Double)
          If Me.BaseSystem = UnitSystem.Unset OrElse Me.BaseSystem = UnitSystem.None Then Exit Property
          _Factor = Math.Abs(value)
        End Set
      End Property
      ''' <summary>
      ''' Custom systems keep meters per unit directly in Factor; known systems scale the base, so
      ''' Millimeters with factor 25.4 gives 0.0254. The setter inverts this: 0.0254 on Millimeters
      ''' stores 25.4, while None and Unset ignore it.
      ''' </summary>
      Public Property MetersPerUnit As Double
        Get
          Select Case Me.BaseSystem
            Case UnitSystem.None : Return Double.NaN
            Case UnitSystem.CustomUnitSystem : Return Me.Factor
            Case UnitSystem.Unset : Return Double.NaN
            Case Else : Return Me.Factor * RhinoMath.MetersPerUnit(Me.BaseSystem)
          End Select
        End Get
        Private Set(value As Double)
          Select Case Me.BaseSystem
            Case UnitSystem.CustomUnitSystem : Me.Factor = value
            Case UnitSystem.None : Exit Select
            Case UnitSystem.Unset : Exit Select
            Case Else : Me.Factor = value / RhinoMath.MetersPerUnit(Me.BaseSystem)
          End Select
        End Set
      End Property

      ''' <summary>
      ''' Entries are written by name. ActiveSpace None, BaseSystem Unset and a raw zero factor are
      ''' written as empty nullables so Read restores the defaults; MetersPerUnit is written too,
      ''' though Read lets the stored Factor win.
      ''' </summary>
      Private Function Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write

        ModelData.Write(writer, NameOf(Name), Me.Name)
        ModelData.Write(writer, NameOf(ActiveSpace), If(Me.ActiveSpace = ActiveSpace.None, CType(Nothing, ActiveSpace?), Me.ActiveSpace))
        ModelData.Write(writer, NameOf(BaseSystem), If(Me.BaseSystem = UnitSystem.Unset, CType(Nothing, UnitSystem?), Me.BaseSystem))
        ModelData.Write(writer, NameOf(MetersPerUnit), If(Me._Factor = 0.0, CType(Nothing, Double?), Me.MetersPerUnit))
        ModelData.Write(writer, NameOf(Factor), If(Me._Factor = 0.0, CType(Nothing, Double?), Me.Factor))

        Return True
      End Function
      ''' <summary>
      ''' ActiveSpace is restored first, and BaseSystem overwrites _System only when the stored
      ''' system differs, so an absent BaseSystem (read as Unset) leaves a Model or Page Units
      ''' reference intact. MetersPerUnit goes through its setter, then _Factor is set straight from
      ''' the stored Factor, which wins; an absent Factor restores the unset zero.
      ''' </summary>
      Private Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read

        ModelData.Read(reader, NameOf(Name), _Name)
        Dim storedSpace As ActiveSpace? = Nothing
        ModelData.Read(reader, NameOf(ActiveSpace), storedSpace)
        Me.ActiveSpace = storedSpace.GetValueOrDefault()
        Dim storedSystem As UnitSystem? = Nothing
        ModelData.Read(reader, NameOf(BaseSystem), storedSystem)
        Me.BaseSystem = storedSystem.GetValueOrDefault(UnitSystem.Unset)
        Dim storedMetersPerUnit As Double? = Nothing
        ModelData.Read(reader, NameOf(MetersPerUnit), storedMetersPerUnit)
        Me.MetersPerUnit = storedMetersPerUnit.GetValueOrDefault()
        Dim storedFactor As Double? = Nothing
        ModelData.Read(reader, NameOf(Factor), storedFactor)
        _Factor = storedFactor.GetValueOrDefault()

        Return True
      End Function

    End Structure

#Region "construction"


    Public Sub New()
    End Sub

    Public Sub New(attributes As Value)
      _Value = attributes
    End Sub
    ''' <summary>
    ''' Reads the model or page unit system from a document. Without a document both spaces fall
    ''' back to Millimeters and any other space throws; with one, None follows the document's active
    ''' space.
    ''' </summary>
    Public Sub New(space As ActiveSpace, document As RhinoDoc)
      If document Is Nothing Then
        Select Case space
          Case ActiveSpace.ModelSpace
            _Value = New Value(UnitSystem.Millimeters)
          Case ActiveSpace.PageSpace
            _Value = New Value(UnitSystem.Millimeters)
          Case Else
            Throw New ArgumentException(NameOf(space))
        End Select
        Return
      End If
      Select Case space
        Case ActiveSpace.None
          space = If(document.ActiveSpace = ActiveSpace.PageSpace, ActiveSpace.PageSpace, ActiveSpace.ModelSpace)
        Case ActiveSpace.PageSpace, ActiveSpace.ModelSpace
        Case Else : Throw New ArgumentException(NameOf(space))
      End Select
      Dim us = If(space = ActiveSpace.ModelSpace, document.ModelUnitSystem, document.PageUnitSystem)
      Dim unitName As String = String.Empty, unitFactor As Double = 1.0
      ' A custom system keeps its name and meters per unit only when the document reports them;
      ' otherwise the plain enum member is stored with the factor unset.
      If us = UnitSystem.CustomUnitSystem AndAlso document.GetCustomUnitSystem(space = ActiveSpace.ModelSpace, unitName, unitFactor) Then
        _Value = New Value(us, unitName, unitFactor)
      Else
        _Value = New Value(us, Nothing)
      End If
    End Sub
    Public Sub AdjustDocumentUnitSystem(document As RhinoDoc, space As ActiveSpace, Optional scale As Boolean = False)
      _Value.AdjustDocumentUnitSystem(document, space, scale)
    End Sub
    ''' <summary>
    ''' Reads the space's unit system from source and writes it into target; a null source copies
    ''' the Millimeters fallback, and a null source with ActiveSpace.None throws.
    ''' </summary>
    Public Shared Sub Copy(source As RhinoDoc, target As RhinoDoc, space As ActiveSpace)
      'use default scale=false for faithful reproduction
      Dim us = New ModelUnitSystem(space, source)
      us.AdjustDocumentUnitSystem(target, space, False)
    End Sub

    ''' <summary>
    ''' Override for IGH_Goo.ScriptVariable: this is used by GhPython script component to pick up "terminal" classes
    ''' </summary>
    Protected Friend Overrides Function ScriptVariable() As Object
      ' Scripts get the Value structure rather than this wrapper; Cast uses the same call to
      ' unwrap goo.
      Return _Value
    End Function

    ''' <summary>
    ''' Multiplier from source units to target units: the base-system ratio times source factor over
    ''' target factor. Feet to Inches gives 12, and Feet with factor 3 to Inches gives 36; an Unset
    ''' side contributes a NaN factor, so the result is NaN.
    ''' </summary>
    Friend Shared Function Scale(source As ModelUnitSystem, target As ModelUnitSystem) As Double
      Dim result = RhinoMath.UnitScale(source.BaseSystem, target.BaseSystem)
      result *= (source.Factor / target.Factor)
      Return result
    End Function
    ''' <summary>
    ''' None and Unset show their enum names; every other system uses the Grasshopper unit name.
    ''' </summary>
    Private Shared Function Format(us As UnitSystem) As String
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
    ''' Chooses between the decimal text and a fraction from GH_Convert.ToRatio with denominators up
    ''' to ten to the configured decimal digits. Either form gets a ≈ prefix when its error exceeds
    ''' the tolerance constant; the more precise decimal wins, otherwise the shorter string wins and
    ''' a tie goes to the fraction.
    ''' </summary>
    Private Shared Function FormatRatio(value As Double) As String
      Dim l As String = GH_Format.FormatDouble(value)
      Dim pError As Double = 0
      Dim pair = GH_Convert.ToRatio(value, pError, CULng(10 ^ CentralSettings.FormatDecimalDigits))
      ' A zero numerator means no usable fraction, so the decimal text is returned unchanged.
      If pair.Item1 = 0 Then Return l

      Dim approx = If(pError > 1.7763568394002503E-15, "≈", String.Empty)
      Dim r As String = If(pair.Item2 = 1, String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}{1}", approx, pair.Item1), String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}{1}/{2}", approx, pair.Item1, pair.Item2))
      Dim v As Double = value, e As Double = 0
      ' The decimal's error is measured by parsing its text back; if parsing fails the error stays
      ' 0, and the decimal wins whenever the fraction has any error.
      If Double.TryParse(l, System.Globalization.NumberStyles.Float Or System.Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.InvariantCulture, v) Then
        e = Math.Abs(value - v)
        If e > 1.7763568394002503E-15 Then l = "≈" & l
      End If
      If e < pError Then Return l 'prefer more precise, "normal" representation
      If r.Length < l.Length Then Return r
      If r.Length > l.Length Then Return l
      Return r 'ratio is nicer
    End Function

    ''' <summary>
    ''' Only the listed SI-prefixed systems count as metric; the rest, including custom, printer,
    ''' None and Unset, return False.
    ''' </summary>
    Friend Shared Function IsMetric(us As UnitSystem) As Boolean
      Select Case us
        Case UnitSystem.Angstroms
          Return True
        Case UnitSystem.Nanometers
          Return True
        Case UnitSystem.Microns
          Return True
        Case UnitSystem.Millimeters
          Return True
        Case UnitSystem.Centimeters
          Return True
        Case UnitSystem.Decimeters
          Return True
        Case UnitSystem.Meters
          Return True
        Case UnitSystem.Dekameters
          Return True
        Case UnitSystem.Hectometers
          Return True
        Case UnitSystem.Kilometers
          Return True
        Case UnitSystem.Megameters
          Return True
        Case UnitSystem.Gigameters
          Return True
        Case Else
          Return False
      End Select
    End Function
    ''' <summary>
    ''' ToDraftingUnitSystem sends these systems to Inches; anything else goes to Millimeters there.
    ''' </summary>
    Friend Shared Function IsImperial(us As UnitSystem) As Boolean
      Select Case us
        Case UnitSystem.Microinches
          Return True
        Case UnitSystem.Mils
          Return True
        Case UnitSystem.Inches
          Return True
        Case UnitSystem.Feet
          Return True
        Case UnitSystem.Yards
          Return True
        Case UnitSystem.Miles
          Return True
        Case Else
          Return False
      End Select
    End Function
    ''' <summary>
    ''' Printer points and picas only.
    ''' </summary>
    Friend Shared Function IsPrinter(us As UnitSystem) As Boolean
      Select Case us
        Case UnitSystem.PrinterPoints
          Return True
        Case UnitSystem.PrinterPicas
          Return True
        Case Else
          Return False
      End Select
    End Function

    ''' <summary>
    ''' The two widening conversions let a Value stand wherever a ModelUnitSystem is expected and
    ''' the reverse, as Cast and ToDraftingUnitSystem rely on.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Value) As ModelUnitSystem
      Return New ModelUnitSystem(attributes)
    End Operator
    Public Shared Widening Operator CType(us As ModelUnitSystem) As Value
      Return us._Value
    End Operator

    ''' <summary>
    ''' The LengthUnit test runs first, so any T that can hold a LengthUnit, Object included,
    ''' receives a LengthUnit. A UnitSystem target succeeds only when Factor is exactly 1, so scaled
    ''' units and Unset with its NaN factor fail; other targets go to the base class.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean

      If GetType(T).IsAssignableFrom(GetType(LengthUnit)) Then
        target = CType(CObj(_Value.ToLengthUnit()), T)
        Return True
      ElseIf GetType(T).IsAssignableFrom(GetType(UnitSystem)) Then
        If _Value.Factor = 1 Then
          target = CType(CObj(_Value.BaseSystem), T)
          Return True
        End If
        Return False
      End If

      Return MyBase.CastTo(target)
    End Function
    ''' <summary>
    ''' A unit system by its name, in any case ("millimeters", "Feet"); numbers are not names.
    ''' </summary>
    Private Shared Function TryParse(text As String, ByRef result As UnitSystem) As Boolean
      ' Leading digits and minus signs are refused before Enum.TryParse, which would accept
      ' numeric text; IsDefined then rejects comma-combined names that do not form a single
      ' member.
      If String.IsNullOrWhiteSpace(text) OrElse Char.IsDigit(text.Trim()(0)) OrElse text.Trim().StartsWith("-") Then Return False
      Return [Enum].TryParse(text.Trim(), True, result) AndAlso [Enum].IsDefined(GetType(UnitSystem), result)
    End Function

    ''' <summary>
    ''' Unwraps goo through ScriptVariable, then converts a LengthUnit, UnitSystem, boxed Value or
    ''' string; anything else, or an unrecognised string, gives Nothing. Strings cover the Model
    ''' Units, Page Units and Pixels labels that ToString produces, plus enum names in any case.
    ''' </summary>
    Public Shared Function Cast(source As Object) As ModelUnitSystem
      If TypeOf (source) Is IGH_Goo Then
        source = CType(source, IGH_Goo).ScriptVariable()
      End If

      'support types: LengthUnit, UnitSystem, system string, system nullable and system attributes
      If TypeOf source Is LengthUnit Then
        Return New Value(CType(source, LengthUnit))
      ElseIf TypeOf source Is UnitSystem Then
        Return New Value(CType(source, UnitSystem), Nothing)
      ElseIf TypeOf source Is Value? Then
        ' A boxed Value matches this nullable type test.
        Return CType(source, Value?)
      ElseIf TypeOf source Is String Then
        Dim text As String = CStr(source)
        If String.Equals(text, "Model Units", StringComparison.OrdinalIgnoreCase) Then
          Return Value.ModelUnits
        ElseIf String.Equals(text, "Page Units", StringComparison.OrdinalIgnoreCase) Then
          Return Value.PageUnits
        ElseIf String.Equals(text, "Pixels", StringComparison.OrdinalIgnoreCase) Then
          Return Value.Pixels
        Else
          Dim parsed As UnitSystem = UnitSystem.Unset
          Return If(TryParse(text, parsed), New ModelUnitSystem(New Value(parsed, Nothing)), Nothing)
        End If
      End If
      Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' The whole state of the goo; every public property reads from this copy.
    ''' </summary>
    Private _Value As Value

    ''' <summary>
    ''' The detailed form appears only for a concrete, named unit with a known size in meters,
    ''' adding the formatted factor and the base system's symbol after the display name.
    ''' </summary>
    Public Overrides Function TooltipString() As String
      Return If(Me.BaseSystem <> UnitSystem.Unset AndAlso Me.BaseSystem <> UnitSystem.None AndAlso Not String.IsNullOrEmpty(Me.Name) AndAlso Not Double.IsNaN(Me.MetersPerUnit),
                              String.Format("{0} : {1} ({2} {3})", Me.TypeName, Me.DisplayName, FormatRatio(Me.Factor), _Value.Symbol),
                              String.Format("{0} : {1}", Me.TypeName, Me.DisplayName))
    End Function
    Public Overrides Function GetHashCode() As Integer
      Return _Value.GetHashCode()
    End Function
    ''' <summary>
    ''' Equal only to another ModelUnitSystem whose Value matches under Value.Equals; TryCast
    ''' applies no user conversion, so a boxed Value compares unequal.
    ''' </summary>
    Public Overrides Function Equals(other As Object) As Boolean
      Dim goo As ModelUnitSystem = TryCast(other, ModelUnitSystem)
      If goo Is Nothing Then Return False
      Return goo._Value.Equals(Me._Value)
    End Function
    ''' <summary>
    ''' Invalid only for an undefined base system or an infinite factor; Unset, with its NaN factor,
    ''' still counts as valid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        If Not [Enum].IsDefined(GetType(UnitSystem), Me.BaseSystem) Then Return False
        If Me.Factor = Double.PositiveInfinity OrElse Me.Factor = Double.NegativeInfinity Then Return False
        Return True
      End Get
    End Property
    ''' <summary>
    ''' Hidden from property grids; the text is Value.ToString, including its Model Units, Page
    ''' Units and name cases.
    ''' </summary>
    <Browsable(False)>
    Public Overrides ReadOnly Property DisplayName() As String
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
    ''' Both directions hand the wrapped Value to ModelValue's helpers, so the stored entries are
    ''' those of Value's own Write and Read.
    ''' </summary>
    Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean
      Return ModelValue.WriteValue(writer, _Value)
    End Function
    Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean
      Return ModelValue.ReadValue(reader, _Value)
    End Function

  End Class

End Namespace
