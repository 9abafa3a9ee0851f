' Models a length-unit setting as an immutable structure that can name a Rhino unit system, a
' scaled or custom unit, or a deferred "model units"/"page units" reference, and applies it to a
' Rhino document. One integer field holds either the unit system (zero or positive) or a negated
' active space (negative), and the scale lives in a separate factor field where zero means
' "default of 1". ToString, ToLengthUnit and the To*UnitSystem helpers derive their results from
' BaseSystem, Factor and MetersPerUnit. AdjustDocumentUnitSystem changes the document's units and
' then rescales every unit-dependent setting by the ratio from ModelUnitSystem.Scale. Write and
' Read persist the same fields, and Read must restore space, system and factor in that order.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Grasshopper.Rhinoceros.Model

Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Render
Imports Rhino.Display
Imports GH_IO.Types
Imports GH_IO.Serialization
Imports Grasshopper.Kernel

Namespace Grasshopper.Rhinoceros
  Partial Public NotInheritable Class ModelUnitSystem

    ''' <summary>
    ''' Defines an immutable type that represents a unit scale.
    ''' </summary>
    Public Structure Value
      Implements GH_IO.GH_ISerializable, IComparable

      ''' <summary>
      ''' The preset values are built once and handed out by the shared properties near the end. The
      ''' model and page presets go through the active-space constructor, so their BaseSystem reads
      ''' as Unset.
      ''' </summary>
      Private Shared ReadOnly _Unset As Value = New Value(UnitSystem.Unset, Nothing)
      Private Shared ReadOnly _ModelUnits As Value = New Value(Rhino.DocObjects.ActiveSpace.ModelSpace, Nothing)
      Private Shared ReadOnly _PageUnits As Value = New Value(Rhino.DocObjects.ActiveSpace.PageSpace, Nothing)
      Private Shared ReadOnly _None As Value = New Value(UnitSystem.None, Nothing)
      ''' <summary>
      ''' Pixels shares BaseSystem None with the None preset and differs only by Name, which is
      ''' enough for Equals to tell them apart.
      ''' </summary>
      Private Shared ReadOnly _Pixels As Value = New Value(UnitSystem.None, "Pixels")
      Private Shared ReadOnly _Meters As Value = New Value(UnitSystem.Meters, Nothing)
      Private Shared ReadOnly _Millimeters As Value = New Value(UnitSystem.Millimeters, Nothing)
      Private Shared ReadOnly _Feet As Value = New Value(UnitSystem.Feet, Nothing)
      Private Shared ReadOnly _Inches As Value = New Value(UnitSystem.Inches, Nothing)

      ''' <summary>
      ''' Gets a hash code from the attributes of this unit system value.
      ''' </summary>
      Public Overrides Function GetHashCode() As Int32
        ' XORs the structural hashes of the same four components Equals compares, so equal values
        ' always hash alike.
        Dim qc = StructuralComparisons.StructuralEqualityComparer
        Return qc.GetHashCode(Name) _
          Xor qc.GetHashCode(ActiveSpace) _
          Xor qc.GetHashCode(BaseSystem) _
          Xor qc.GetHashCode(Factor)
      End Function

      Public Overrides Function Equals(other As Object) As Boolean
        Return TypeOf other Is Value AndAlso Equals(CType(other, Value))
      End Function

      Public Overloads Function Equals(ByVal other As Value) As Boolean
        Dim qc = StructuralComparisons.StructuralEqualityComparer
        ' The comparer falls back to each value's own Equals, and Double.Equals treats NaN as
        ' equal to NaN. Two Unset values, whose Factor is NaN, therefore compare equal.
        Return qc.Equals(Name, other.Name) _
          AndAlso qc.Equals(ActiveSpace, other.ActiveSpace) _
          AndAlso qc.Equals(BaseSystem, other.BaseSystem) _
          AndAlso qc.Equals(Factor, other.Factor)
      End Function

      Public Function CompareTo(obj As Object) As Int32 Implements IComparable.CompareTo
        ' Any non-Value argument, including Nothing, is rejected with an ArgumentException instead
        ' of being ordered.
        If Not (TypeOf obj Is Value) Then Throw New ArgumentException()
        Return CompareTo(CType(obj, Value))
      End Function

      Public Function CompareTo(ByVal other As Value) As Int32
        ' Orders values by their physical size in meters. None and Unset have NaN here, and
        ' Double.CompareTo sorts NaN before every number.
        Return MetersPerUnit.CompareTo(other.MetersPerUnit)
      End Function

      Public Overrides Function ToString() As String
        ' An explicit Name wins over every derived label. Only an out-of-range system ranks before
        ' it.
        If Not [Enum].IsDefined(GetType(UnitSystem), BaseSystem) Then Return "<Invalid>"
        If Not Name Is Nothing Then Return Name
        If BaseSystem = UnitSystem.Unset Then
          If ActiveSpace = Rhino.DocObjects.ActiveSpace.ModelSpace Then Return "Model Units"
          If ActiveSpace = Rhino.DocObjects.ActiveSpace.PageSpace Then Return "Page Units"
          Return "<Unset>"
        ElseIf _Factor = 0 Then
          If BaseSystem = UnitSystem.CustomUnits Then Return "??"
          Return ModelUnitSystem.Format(BaseSystem)
        End If

        ' For CustomUnits the factor is a meters-per-unit value, so the label is expressed in
        ' meters. For example, a custom unit of 0.25 m shows the ratio of 0.25 followed by the
        ' meters name.
        Dim unitName = If(BaseSystem = UnitSystem.CustomUnits,
                          ModelUnitSystem.Format(Rhino.UnitSystem.Meters),
                          ModelUnitSystem.Format(BaseSystem))

        Return If(Factor = 1,
                  unitName,
                  ModelUnitSystem.FormatRatio(Factor) + " " + unitName)


      End Function

      ''' <summary>
      ''' Gets the current symbol used to postfix scalar values.
      ''' </summary>
      Public ReadOnly Property Symbol() As String
        Get
          ' Only BaseSystem is used, so a scaled unit such as 2 feet gets the same symbol as plain
          ' feet.
          Return GH_Format.RhinoUnitSymbol(BaseSystem)
        End Get
      End Property
#Region "Serialization"

      Private _Name As String
      ''' <summary>
      ''' Holds either a UnitSystem value when zero or positive, or the negated ActiveSpace when
      ''' negative. ActiveSpace and BaseSystem both decode this single field.
      ''' </summary>
      Private _System As Integer
      ''' <summary>
      ''' Zero means "not set" and is read back as 1 by Factor. For CustomUnits it holds meters per
      ''' unit, for other systems a multiple of the base unit.
      ''' </summary>
      Private _Factor As Double

      Public ReadOnly Property Name() As String
        Get
          Return _Name
        End Get
      End Property


      Public Property ActiveSpace() As Rhino.DocObjects.ActiveSpace
        Get
          ' Non-negative storage means a concrete unit system, so there is no active space.
          ' Otherwise the sign is flipped back to recover the space.
          Return If(_System >= 0, Rhino.DocObjects.ActiveSpace.None, CType(-_System, Rhino.DocObjects.ActiveSpace))
        End Get
        Private Set(value As Rhino.DocObjects.ActiveSpace)
          If Not [Enum].IsDefined(GetType(Rhino.DocObjects.ActiveSpace), value) Then _System = 0
          If Not ActiveSpace = value Then
            ' Storing a space negated makes BaseSystem read Unset. The following Factor assignment
            ' is therefore ignored by the Factor setter, and Factor reads NaN.
            _System = -CType(value, Integer)
            Factor = Double.NaN
          End If
        End Set
      End Property


      Public Property BaseSystem() As UnitSystem
        Get
          ' A negative field means an active-space reference, which has no concrete unit system.
          Return If(_System < 0,
                    UnitSystem.Unset,
                    CType(CByte(_System), UnitSystem))
        End Get
        Private Set(value As UnitSystem)
          If Not [Enum].IsDefined(GetType(UnitSystem), value) Then _System = 255
          If Not BaseSystem = value Then _System = CType(value, Integer)
        End Set
      End Property


      ''' <summary>
      ''' Gets the scale factor to a base system unit.
      ''' </summary>
      Public Property Factor() As Double
        Get
          ' Unset yields NaN so comparisons and scales involving it produce no number. None is
          ' always 1, and an unset stored factor of zero reads as 1.
          Return If(BaseSystem = UnitSystem.Unset,
                    Double.NaN,
                    If(BaseSystem = Rhino.UnitSystem.None,
                       1,
                       If(_Factor = Nothing, 1, _Factor)))
        End Get
        Private Set(value As Double)
          ' Only the magnitude is kept, so a factor of -2 is stored as 2. Assignments on None or
          ' Unset are ignored.
          If Not BaseSystem = UnitSystem.Unset AndAlso
             Not BaseSystem = Rhino.UnitSystem.None Then _Factor = Math.Abs(value)
        End Set
      End Property

      ''' <summary>
      ''' Gets or sets the scale for one unit represented as a number of meters.
      ''' </summary>
      Public Property MetersPerUnit() As Double
        Get
          Select Case BaseSystem
            Case UnitSystem.None
              Return Double.NaN
            Case UnitSystem.CustomUnits
              ' Custom units store their meters-per-unit directly as the factor.
              Return Factor
            Case UnitSystem.Unset
              Return Double.NaN
            Case Else
              ' Example: Feet with Factor 2 gives 2 × 0.3048 = 0.6096 meters.
              Return Factor * RhinoMath.MetersPerUnit(BaseSystem)
          End Select
        End Get
        Private Set(value As Double)
          Select Case BaseSystem
            Case UnitSystem.CustomUnits
              Factor = value
            Case UnitSystem.None, UnitSystem.Unset
            Case Else
              ' This is the inverse of the getter. Setting 0.01 on Millimeters stores a factor of
              ' 0.01 / 0.001 = 10.
              Factor = value / RhinoMath.MetersPerUnit(BaseSystem)
          End Select
        End Set
      End Property

      Public Sub New(ByVal activeSpace As Rhino.DocObjects.ActiveSpace, Optional ByVal name As String = Nothing)
        _Name = name
        Me.ActiveSpace = activeSpace
      End Sub

      Public Sub New(ByVal unitSystem As Rhino.UnitSystem, Optional ByVal name As String = Nothing)
        _Name = name
        BaseSystem = unitSystem
      End Sub

      Public Sub New(lengthUnit As LengthUnit)
        Dim meterPerUnit = Double.NaN
        ' BaseSystem must be assigned before MetersPerUnit, because that setter branches on the
        ' base system. Known systems keep a zero factor, which reads as 1.
        BaseSystem = lengthUnit.ToUnitSystem(meterPerUnit)
        If BaseSystem = Rhino.UnitSystem.CustomUnits Then
          _Name = lengthUnit.Name
          MetersPerUnit = meterPerUnit
        End If
      End Sub

      Public Sub New(ByVal unitSystem As Rhino.UnitSystem, ByVal name As String, ByVal factor As Double)
        _Name = name
        BaseSystem = unitSystem
        ' A custom unit with a NaN factor falls back to 1 meter per unit. For None or Unset the
        ' factor is discarded by the setter.
        Me.Factor = If(unitSystem = Rhino.UnitSystem.CustomUnits AndAlso
                       Double.IsNaN(factor), 1, factor)
      End Sub

      Public Sub New(other As Value, Optional name As String = Nothing, Optional factor? As Double = Nothing)
        _Name = other.Name
        ' Copies the raw fields so that an active-space reference and an unset zero factor survive
        ' unchanged.
        _System = other._System
        _Factor = other._Factor

        If Not name Is Nothing Then _Name = name
        If factor.HasValue Then
          ' The effective factor of the source is multiplied, so a source whose stored factor is
          ' zero counts as 1. A NaN or zero multiplier turns the copy into Unset, whose Factor
          ' reads NaN.
          _Factor = other.Factor * factor.Value
          If Double.IsNaN(factor.Value) OrElse factor.Value = 0 Then BaseSystem = Rhino.UnitSystem.Unset
        End If
      End Sub

#End Region

      ''' <summary>
      ''' Adjusts a document's unit system scale and scales existing 
      ''' geometry based on the unit system represented in this state.
      ''' </summary>
      Public Sub AdjustDocumentUnitSystem(ByVal document As RhinoDoc, ByVal space As Rhino.DocObjects.ActiveSpace, Optional ByVal scale As Boolean = False)
        If document Is Nothing Then Throw New ArgumentNullException("document")
        If space = Rhino.DocObjects.ActiveSpace.None Then
          ' An unspecified space follows the document's current space. Any value other than
          ' PageSpace is treated as model space.
          space = If(document.ActiveSpace = Rhino.DocObjects.ActiveSpace.PageSpace, Rhino.DocObjects.ActiveSpace.PageSpace, Rhino.DocObjects.ActiveSpace.ModelSpace)
        ElseIf Not space = Rhino.DocObjects.ActiveSpace.PageSpace Then
          space = Rhino.DocObjects.ActiveSpace.ModelSpace
        End If
        Dim affectsModel = Not space = Rhino.DocObjects.ActiveSpace.PageSpace

        ' Captures the document's current units before they are changed. The ratio computed
        ' afterwards depends on this old state.
        Dim target = New ModelUnitSystem(space, document)
        ' A factor of exactly 1 maps onto a built-in Rhino system. Any other factor, including
        ' custom units, is installed as a named custom system with its meters-per-unit value.
        If Factor = 1 Then
          If affectsModel Then
            document.AdjustModelUnitSystem(BaseSystem, scale)
          Else
            document.AdjustPageUnitSystem(BaseSystem, scale)
          End If
        Else
          document.SetCustomUnitSystem(affectsModel, Name, MetersPerUnit, scale)
        End If

        ' Ratio from the old units to the new ones. Example: document in meters, this value
        ' Millimeters gives 1000 × (1 / 1) = 1000. The settings below are rescaled by it whatever
        ' the scale argument was.
        Dim r = ModelUnitSystem.Scale(target, CType(Me, ModelUnitSystem))
        If r = 1 Then Return

        ' Scale the rest of stuff

        ' Scale ground plane at world XY
        If affectsModel Then
          Dim gp = document.RenderSettings.GroundPlane
          ' Ground plane altitude is a model-space length, so it is scaled only when model units
          ' change.
          gp.Altitude = gp.Altitude * r
        End If

        ' Scale named construction planes
        If affectsModel Then
          For Each cplane In document.NamedConstructionPlanes
            ' Each plane is scaled about the world origin and then passed back through Add so the
            ' table holds the scaled plane.
            ConvertUnits(cplane, r)
            document.NamedConstructionPlanes.Add(cplane)
          Next
        End If

        ' Scale doc's default grid spacing
        If affectsModel Then
          ' Grid defaults are read, scaled and written back as a whole.
          Dim gd = document.GetGridDefaults()
          gd.GridSpacing *= r
          gd.SnapSpacing *= r
          document.SetGridDefaults(gd)
        End If

        ' Scale view camera and detail views
        For Each view As RhinoView In document.Views
          Dim pageView = TryCast(view, RhinoPageView)
          If pageView IsNot Nothing Then
            ' A model-unit change rescales the detail viewports on each layout and commits each
            ' one. A page-unit change rescales only the layout's own camera.
            If affectsModel Then
              ' Scale detail geometry
              For Each detail In pageView.GetDetailViews()
                ConvertUnits(detail.Viewport, r)
                detail.CommitViewportChanges()
              Next
            Else
              If Not affectsModel Then
                ' Scale page view camera
                ConvertUnits(view.MainViewport, r)
              End If
            End If
          ElseIf affectsModel Then
            ' Ordinary model views are affected only by a model-unit change.
            ConvertUnits(view.MainViewport, r)
          End If
        Next

        If affectsModel Then
          ' Scale custom linetypes 
          For Each docLinetype In document.Linetypes
            ' Tables are modified only for linetypes whose lengths actually changed, as reported
            ' by ConvertUnits.
            If ConvertUnits(docLinetype, r) Then
              document.Linetypes.Modify(
                docLinetype,
                docLinetype.Index,
                True)
            End If
          Next

          ' Scale custom section styles
          For Each docLayer In document.Layers
            ' Layers without a custom section style, or whose style has no boundary linetype, are
            ' skipped.
            Dim customSection = docLayer.GetCustomSectionStyle()
            If customSection Is Nothing Then Continue For
            Dim boundaryLinetype = customSection.GetBoundaryLinetype()
            If boundaryLinetype Is Nothing Then Continue For
            If ConvertUnits(boundaryLinetype, r) Then
              customSection.SetBoundaryLinetype(boundaryLinetype)
              docLayer.SetCustomSectionStyle(customSection)
              document.Layers.Modify(
                docLayer,
                docLayer.Index,
                True)
            End If
          Next
          For Each docSection In document.SectionStyles
            Dim boundaryLinetype = docSection.GetBoundaryLinetype()
            If boundaryLinetype Is Nothing Then Continue For
            If ConvertUnits(boundaryLinetype, r) Then
              docSection.SetBoundaryLinetype(boundaryLinetype)
              document.SectionStyles.Modify(
                docSection,
                docSection.Index,
                True)
            End If
          Next
        End If


        If affectsModel Then
          ' Scale doc's hatch scale
          document.ModelSpaceHatchScale *= r
          For Each pattern In document.HatchPatterns
            ' Only line-fill patterns measured in model distances with no unit system of their own
            ' are rescaled. Of each hatch line, only the dash lengths are multiplied.
            If pattern.AlwaysModelDistances AndAlso
                pattern.PatternUnitSystem = UnitSystem.None AndAlso
                pattern.FillType = HatchPatternFillType.Lines Then

              Dim hatchLines = pattern.HatchLines.ToArray()
              For Each patternLine In hatchLines
                patternLine.SetDashes(patternLine.GetDashes.Select(Function(x) x * r))
              Next
              pattern.SetHatchLines(hatchLines)
              document.HatchPatterns.Modify(
                pattern,
                pattern.Index,
                True)
            End If
          Next
        End If

        If affectsModel Then
          ' Scale doc's text scale
          document.ModelSpaceTextScale *= r
          For Each dimstyle In document.DimStyles
            ' Every dimension style's scale is multiplied, whether or not it was changed from its
            ' default.
            dimstyle.DimensionScale *= r
            document.DimStyles.Modify(
              dimstyle,
              dimstyle.Index,
              True)
          Next

          ' Scale existing objects
          Dim obs As New ObjectEnumeratorSettings()
          ' This branch runs only for model units, so the filter always resolves to model space
          ' here. Hidden and locked objects are included, while reference objects, lights, grips
          ' and phantoms are left out.
          obs.SpaceFilter = If(affectsModel, Rhino.DocObjects.ActiveSpace.ModelSpace, Rhino.DocObjects.ActiveSpace.PageSpace)
          obs.ActiveObjects = True
          obs.ReferenceObjects = False
          obs.HiddenObjects = True
          obs.LockedObjects = True
          obs.IncludeLights = False
          obs.IncludeGrips = False
          obs.IncludePhantoms = False
          obs.ObjectTypeFilter = Rhino.DocObjects.ObjectType.AnyObject
          For Each obj In document.Objects.GetObjectList(obs)
            ' Objects tied to a viewport are skipped because they belong to a particular view
            ' rather than to model space.
            If affectsModel AndAlso obj.Attributes.ViewportId <> Guid.Empty Then Continue For

            Dim customLinetype = obj.Attributes.GetCustomLinetype()
            If customLinetype IsNot Nothing AndAlso
                ConvertUnits(customLinetype, r) Then
              obj.Attributes.SetCustomLinetype(customLinetype)
            End If

            Dim customSection = obj.Attributes.GetCustomSectionStyle()
            Dim boundaryLinetype = If(customSection Is Nothing, Nothing, customSection.GetBoundaryLinetype())
            If boundaryLinetype IsNot Nothing AndAlso
                ConvertUnits(boundaryLinetype, r) Then
              customSection.SetBoundaryLinetype(boundaryLinetype)
              obj.Attributes.SetCustomSectionStyle(customSection)
            End If

            Dim annotationObj = TryCast(obj, Rhino.DocObjects.AnnotationObjectBase)
            If annotationObj IsNot Nothing Then
              Dim annotationGeometry As AnnotationBase = annotationObj.AnnotationGeometry
              ' Only annotations that override the style's dimension scale need their own scale
              ' adjusted. The others follow the already rescaled dimension style.
              If annotationGeometry.IsPropertyOverridden(DimensionStyle.Field.DimensionScale) Then
                annotationGeometry.DimensionScale *= r
              End If
            End If

            ' Every enumerated object is committed, even when none of its attributes changed.
            obj.CommitChanges()
          Next

        End If
      End Sub


      Private Shared Sub ConvertUnits(cplane As ConstructionPlane, scaleFactor As Double)
        Dim basePlane = cplane.Plane
        ' The plane is scaled about the world origin, and the local copy is assigned back to the
        ' construction plane.
        basePlane.Transform(Transform.Scale(Point3d.Origin, scaleFactor))
        cplane.Plane = basePlane
        cplane.GridSpacing *= scaleFactor
        cplane.SnapSpacing *= scaleFactor
      End Sub

      Private Shared Sub ConvertUnits(viewport As RhinoViewport, scaleFactor As Double)
        Using vi As New ViewportInfo(viewport)
          Dim xf As Transform = Transform.Scale(Point3d.Origin, scaleFactor)
          ' Moves the camera with a uniform scale about the world origin.
          vi.TransformCamera(xf)

          ' A parallel projection's extents are lengths, so the frustum bounds and clipping
          ' distances are multiplied as well. Perspective views keep their frustum.
          If vi.IsParallelProjection Then
            Dim left As Double, right As Double, bottom As Double, top As Double, clipNear As Double, clipFar As Double
            vi.GetFrustum(left, right, bottom, top, clipNear, clipFar)
            vi.SetFrustum(left * scaleFactor, right * scaleFactor, bottom * scaleFactor, top * scaleFactor, clipNear * scaleFactor, clipFar * scaleFactor)
          End If

          viewport.SetViewProjection(vi, False)
        End Using

        ' The viewport's own construction plane is rescaled with the same helper used for named
        ' planes.
        Dim cplane As ConstructionPlane = viewport.GetConstructionPlane()
        ConvertUnits(cplane, scaleFactor)
        viewport.SetConstructionPlane(cplane)
      End Sub

      ' Returns True if linetype was modified.
      Private Shared Function ConvertUnits(lineStyle As Linetype, scaleFactor As Double) As Boolean
        ' scale segment sizes
        Dim modified As Boolean = False
        ' Width is scaled only when it has no unit system of its own.
        If lineStyle.WidthUnits = UnitSystem.Unset Then
          lineStyle.Width *= scaleFactor
          modified = True
        End If
        ' Segment lengths change only for linetypes measured in model distances. Such a linetype
        ' is reported as modified even when it has no segments.
        If lineStyle.AlwaysModelDistances Then
          For i = 0 To lineStyle.SegmentCount - 1
            Dim length As Double, isDash As Boolean
            lineStyle.GetSegment(i, length, isDash)
            lineStyle.SetSegment(i, length * scaleFactor, isDash)
          Next
          modified = True
        End If
        Return modified
      End Function

      ''' <summary>
      ''' Gets a LengthUnit that represents the same unit system as this one.
      ''' </summary>
      ''' <returns>A LengthUnit value.</returns>
      Public Function ToLengthUnit() As LengthUnit
        If BaseSystem = UnitSystem.Unset Then Return LengthUnit.Unset
        If BaseSystem = UnitSystem.None Then Return LengthUnit.None
        ' A scaled built-in unit such as 2 feet is also exported as a custom unit, expressed in
        ' meters via MetersPerUnit.
        If BaseSystem = UnitSystem.CustomUnits OrElse Not Factor = 1 Then
          Return LengthUnit.FromCustomUnitSystem(Name, MetersPerUnit, UnitSystem.Meters)
        End If
        Return LengthUnit.FromKnownUnitSystem(BaseSystem)
      End Function

      ''' <summary>
      ''' Gets the compatible BaseSystem for the value and returns
      ''' the meters per unit as a reference parameter.
      ''' </summary>
      ''' <param name="meterPerUnit">The variable to receive the meter per unit scale.
      ''' If the unit system matches a Rhino.UnitSystem value, this variable will default
      ''' to 1 meter (1.0).</param>
      ''' <returns>The BaseSystem if the unit system matches a Rhino.UnitSystem value, 
      ''' UnitSystem.CustomUnits when the unit system does not match,
      ''' or UnitSystem.Unset.</returns>
      Public Function ToUnitSystem(<Out> ByRef meterPerUnit As Double) As UnitSystem
        ' Assigned before the Unset check, so Unset reports 1.0.
        meterPerUnit = 1.0R
        If BaseSystem = UnitSystem.Unset Then Return UnitSystem.Unset
        ' Any Factor other than exactly 1 is reported as CustomUnits; Millimeters gives 0.001 and
        ' keeps its base system.
        meterPerUnit = Factor * RhinoMath.UnitScale(BaseSystem, UnitSystem.Meters)
        Return If(Factor <> 1.0R, UnitSystem.CustomUnits, BaseSystem)
      End Function

      ''' <summary>
      ''' Gets the compatible BaseSystem for the value.
      ''' </summary>
      ''' <param name="factor">The factor to receive the scale.
      ''' If the unit system is not valid, this variable will default
      ''' to 1.</param>
      ''' <returns>The BaseSystem if the unit system is valid.</returns>
      Public Function ToNonCustomUnitSystem(<Out> ByRef factor As Double) As UnitSystem
        factor = 1.0R
        If BaseSystem = UnitSystem.Unset Then Return UnitSystem.Unset
        ' The factor is taken before the mapping. Custom units therefore return Meters together
        ' with their meters-per-unit, so 0.25 m per unit yields Meters and 0.25.
        factor = Me.Factor
        Return If(BaseSystem = UnitSystem.CustomUnits, UnitSystem.Meters, BaseSystem)
      End Function

      Friend Function ToDraftingUnitSystem(<Out> ByRef factor As Double) As UnitSystem
        ' Reduces every unit to either inches or millimeters, with the factor converted to that
        ' target.
        Dim base As UnitSystem = ToNonCustomUnitSystem(factor)
        If base = UnitSystem.None Then
          factor = 1
          Return base
        ElseIf IsImperial(base) Then
          ' Example: Feet with factor 1 gives 1 × UnitScale(Feet, Inches) × (1 / 1) = 12 inches.
          factor *= ModelUnitSystem.Scale(New ModelUnitSystem.Value(base), Inches)
          Return UnitSystem.Inches
        Else
          ' Metric, custom-as-meters and all other systems land here. Meters with factor 2 gives
          ' 2000 millimeters, while Unset gives NaN because Unset's Factor is NaN.
          factor *= ModelUnitSystem.Scale(New ModelUnitSystem.Value(base), Millimeters)
          Return UnitSystem.Millimeters
        End If
      End Function

      Private Function Write(writer As GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
        ModelData.Write(writer, "Name", _Name)
        ' Default states are written as missing entries: no space, an Unset system, and a zero
        ' stored factor all produce no entry.
        ModelData.Write(writer, "ActiveSpace", If(ActiveSpace = Rhino.DocObjects.ActiveSpace.None, CType(Nothing, Rhino.DocObjects.ActiveSpace?), ActiveSpace))
        ModelData.Write(writer, "BaseSystem", If(BaseSystem = UnitSystem.Unset, CType(Nothing, UnitSystem?), BaseSystem))
        ModelData.Write(writer, "MetersPerUnit", If(_Factor = Nothing, CType(Nothing, Double?), MetersPerUnit))
        ModelData.Write(writer, "Factor", If(_Factor = Nothing, CType(Nothing, Double?), Factor))
        Return True
      End Function

      Private Function Read(reader As GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
        ModelData.Read(reader, "Name", _Name)
        Dim space As Rhino.DocObjects.ActiveSpace? = Nothing
        ModelData.Read(reader, "ActiveSpace", space)
        ' A missing entry yields the default space, which matches a fresh value and so leaves the
        ' field unchanged.
        ActiveSpace = space.GetValueOrDefault()
        Dim storedSystem As UnitSystem? = Nothing
        ModelData.Read(reader, "BaseSystem", storedSystem)
        ' If a space was just restored, the system already reads Unset. The setter then sees no
        ' change and keeps the negative encoding.
        BaseSystem = storedSystem.GetValueOrDefault(UnitSystem.Unset)
        Dim storedMetersPerUnit As Double? = Nothing
        ModelData.Read(reader, "MetersPerUnit", storedMetersPerUnit)
        ' Runs after BaseSystem is restored because the setter divides by that system's unit
        ' length.
        MetersPerUnit = storedMetersPerUnit.GetValueOrDefault()
        Dim storedFactor As Double? = Nothing
        ModelData.Read(reader, "Factor", storedFactor)
        ' The stored factor overwrites the one derived from meters. A missing entry becomes zero,
        ' which reads back as the default of 1.
        _Factor = storedFactor.GetValueOrDefault()
        Return True
      End Function

      Public Shared ReadOnly Property Unset As Value
        Get
          Return _Unset
        End Get
      End Property

      Public Shared ReadOnly Property ModelUnits As Value
        Get
          Return _ModelUnits
        End Get
      End Property

      Public Shared ReadOnly Property PageUnits As Value
        Get
          Return _PageUnits
        End Get
      End Property

      Public Shared ReadOnly Property None As Value
        Get
          Return _None
        End Get
      End Property

      Friend Shared ReadOnly Property Pixels As Value
        Get
          Return _Pixels
        End Get
      End Property

      Public Shared ReadOnly Property Meters As Value
        Get
          Return _Meters
        End Get
      End Property

      Public Shared ReadOnly Property Millimeters As Value
        Get
          Return _Millimeters
        End Get
      End Property

      Public Shared ReadOnly Property Feet As Value
        Get
          Return _Feet
        End Get
      End Property

      Public Shared ReadOnly Property Inches As Value
        Get
          Return _Inches
        End Get
      End Property

      Public Shared Operator =(left As Value, right As Value) As Boolean
        ' Both operators defer to the structural Equals, so NaN factors and names take part in the
        ' comparison.
        Return left.Equals(right)
      End Operator

      Public Shared Operator <>(left As Value, right As Value) As Boolean
        Return Not left.Equals(right)
      End Operator
    End Structure

  End Class

End Namespace
