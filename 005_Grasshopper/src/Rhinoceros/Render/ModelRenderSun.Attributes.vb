' Holds the render sun's settings as nullable values and converts them to and from Rhino's Sun,
' Light and the Grasshopper serializer. Angles are stored as fractions of a half turn (degrees
' divided by 180), and the public properties convert both ways, so a latitude of 45 is kept as
' 0.25. Manual mode is not a stored flag: it is true exactly when an azimuth or altitude angle is
' stored, and setting it installs or clears those angles. For a non-manual sun, Direction and the
' angles derived from it come from a temporary Rhino sun built through ToLight and ToSun from
' latitude, longitude and date. Equality, hashing and serialization all work on the stored values
' rather than the degree properties.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Render

Namespace Grasshopper.Rhinoceros.Render
  Partial Public NotInheritable Class ModelRenderSun
    Inherits ModelContent

    Public NotInheritable Class Attributes : Inherits ModelContent.Attributes
      Implements IEquatable(Of Attributes), Kernel.Equivalence.IEquivatable(Of Attributes)

#Region "Details"
    Public Overrides Function ToDetails() As String
      Dim details As New List(Of String)
      Return String.Join(Environment.NewLine, details.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) $"  {x}"))
    End Function
    ''' <summary>
    ''' A non-manual sun with a date shows hour and minute, such as "Sun 14:05". A manual sun shows
    ''' its altitude to one decimal, such as "Sun ∠30.0°". Anything else falls back to the base
    ''' text.
    ''' </summary>
    Public Overrides Function ToString() As String
      Dim name As ModelContentName = Path
      Dim text As String = If(name.IsDefaultOrEmpty, "Sun", CType(Path, String))
      If Manual.HasValue AndAlso Not Manual = True Then
        If DateTime.HasValue Then Return String.Format("{0} {1:00}:{2:00}", text, DateTime.Value.Hour, DateTime.Value.Minute)
      ElseIf Altitude.HasValue Then
        Return String.Format("{0} ∠{1:0.0}°", text, Altitude.Value)
      End If
      Return MyBase.ToString()
    End Function
#End Region

    ''' <summary>
    ''' Every instance starts with the same fixed runtime id and the path "Sun". All sun values
    ''' start unset, and Manual reads False.
    ''' </summary>
    Public Sub New()
      RuntimeId = CType(New Guid("62EE2CF6-B855-4549-A277-E2BBF609F328"), ModelContentId)
      Path = CType("Sun", ModelContentName)
    End Sub

#Region "Implementations"
#Region "Parameter Implementation"
#Region "Enabled"
    Public Property Enabled As Boolean?
#End Region
#Region "Intensity"
    Public Property Intensity As Double?
#End Region
#Region "Manual"
    ''' <summary>
    ''' Derived and never Nothing: True exactly when an azimuth or altitude angle is stored.
    ''' </summary>
    Public Property Manual As Boolean?
      Get
        Return _AzimuthAngle.HasValue OrElse _AltitudeAngle.HasValue
      End Get
      Set(value As Boolean?)
        ' Setting Nothing or False clears both angles; setting True on a sun that is already
        ' manual changes nothing.
        If Manual = value Then Return
        If value Then
          ' The direction is captured before the angles change, because once angles are stored
          ' Direction switches to the manual formula. A sun positioned by date therefore keeps
          ' pointing the same way after switching to manual.
          Dim previousDirection = Me.Direction
          _AzimuthAngle = 0.0
          ' Defaults are azimuth 0 and altitude -0.5 half turns, which is -90 degrees. They remain
          ' when no previous direction could be computed.
          _AltitudeAngle = -0.5
          If previousDirection.HasValue Then Me.Direction = previousDirection
        Else
          _AzimuthAngle = Nothing
          _AltitudeAngle = Nothing
        End If
      End Set
    End Property
#End Region
#Region "North"
    Public Property North As Double?
      Get
        If Not _NorthAngle.HasValue Then Return Nothing
        ' The getter feeds cosine and sine back through Atan2Pi in the same argument order the
        ' setter used, which undoes the setter's mapping, then scales to degrees and normalizes.
        Return Trigonometry.NormalizeDegrees360(Trigonometry.Atan2Pi(Trigonometry.CosPi(_NorthAngle.Value), Trigonometry.SinPi(_NorthAngle.Value)) * 180)
      End Get
      Set(value As Double?)
        If value.HasValue Then
          _NorthAngle = Trigonometry.Atan2Pi(Trigonometry.CosPi(value.Value / 180), Trigonometry.SinPi(value.Value / 180))
        Else
          _NorthAngle = Nothing
        End If
      End Set
    End Property
#End Region
#Region "Azimuth"
    Public Property Azimuth As Double?
      Get
        ' A non-manual azimuth is recovered from the computed direction: the horizontal components
        ' are divided by the altitude's cosine and North's stored angle is subtracted, the reverse
        ' of how Direction composes them. It is Nothing when no direction can be computed.
        Dim isManual = Me.Manual
        If Not isManual = True Then
          Dim sunDirection = Me.Direction
          If Not sunDirection.HasValue Then Return Nothing
          Dim cosAltitude = Trigonometry.CosPi(Trigonometry.AsinPi((-sunDirection.Value.Z)))
          Dim x As Double = (-sunDirection.Value.X) / cosAltitude
          Dim y As Double = (-sunDirection.Value.Y) / cosAltitude
          Dim ret = Trigonometry.Atan2Pi(x, y) - _NorthAngle.GetValueOrDefault(0.0)
          Return Trigonometry.NormalizeDegrees360((ret * 180))
        Else
          If isManual = True Then
            ' A manual sun returns its stored angle in degrees, normalized, without adding North.
            Return Trigonometry.NormalizeDegrees360((_AzimuthAngle.GetValueOrDefault(0.0) * 180))
          Else
            Return Nothing
          End If
        End If
      End Get
      Set(value As Double?)
        If value.HasValue Then
          ' Switching to manual first may install default angles or angles taken from the previous
          ' direction, and then only the azimuth is overwritten. A date-positioned sun set to
          ' azimuth 180 therefore keeps its computed altitude.
          Manual = True
          _AzimuthAngle = Trigonometry.Atan2Pi(Trigonometry.SinPi((value.GetValueOrDefault / 180)), Trigonometry.CosPi((value.GetValueOrDefault / 180)))
        Else
          ' Clearing only the azimuth leaves a stored altitude, so the sun can stay manual.
          _AzimuthAngle = Nothing
        End If
      End Set
    End Property
#End Region
#Region "Altitude"
    Public Property Altitude As Double?
      Get
        Dim isManual = Me.Manual
        If Not isManual = True Then
          Dim sunDirection = Me.Direction
          If Not sunDirection.HasValue Then Return Nothing
          Return Trigonometry.AsinPi((-sunDirection.Value.Z)) * 180
        Else
          If isManual = True Then
            ' Without a stored altitude, the default of -0.5 half turns reads back as -90 degrees.
            Return _AltitudeAngle.GetValueOrDefault(-0.5) * 180
          Else
            Return Nothing
          End If
        End If
      End Get
      Set(value As Double?)
        If value.HasValue Then
          Manual = True
          ' 30 degrees passes WrapDegrees90 and is stored as 30/180, about 0.1667.
          _AltitudeAngle = Trigonometry.WrapDegrees90(value.GetValueOrDefault) / 180
        Else
          _AltitudeAngle = Nothing
        End If
      End Set
    End Property
#End Region
#Region "Direction"
    Public Property Direction As Vector3d?
      Get
        Dim isManual = Me.Manual
        If Not isManual = True Then
          ' A non-manual direction needs latitude, longitude and date; if any one is missing the
          ' result is Nothing.
          If Not Latitude.HasValue OrElse Not Longitude.HasValue OrElse Not DateTime.HasValue Then Return Nothing
          ' The direction comes from a temporary Rhino sun built by ToSun, so it follows Rhino's
          ' own sun calculation for that place and time.
          Using light As Light = ToLight()
            Return light.Direction
          End Using
        Else
          If isManual = True Then
            ' Stored azimuth and north are added as raw half-turn values; a missing azimuth or
            ' north counts as 0.
            Dim azimuthRadians As Double = _AzimuthAngle.GetValueOrDefault + _NorthAngle.GetValueOrDefault
            Dim altitudeRadians As Double = _AltitudeAngle.GetValueOrDefault(-0.5)
            Dim cosAltitude As Double = Trigonometry.CosPi(altitudeRadians)
            ' The vector points from the sun toward the ground: azimuth 0, north 0 and altitude 45
            ' degrees give (0, -0.7071, -0.7071).
            Return New Vector3d(
              -Trigonometry.SinPi(azimuthRadians) * cosAltitude,
              -Trigonometry.CosPi(azimuthRadians) * cosAltitude,
              -Trigonometry.SinPi(altitudeRadians)
            )
          Else
            Return Nothing
          End If
        End If
      End Get
      Set(value As Vector3d?)
        If value.HasValue Then
          Dim vector As Vector3d = value.Value
          ' A zero vector cannot be unitized and leaves the angles as they were.
          If vector.Unitize Then
            Dim altitudeRadians As Double = Trigonometry.AsinPi((-vector.Z))
            Dim cosAltitude As Double = Trigonometry.CosPi(altitudeRadians)
            Dim x As Double = (-vector.X) / cosAltitude
            Dim y As Double = (-vector.Y) / cosAltitude
            ' North's stored angle is subtracted so that reading Direction back, which adds it,
            ' returns the same vector.
            Dim azimuthRadians As Double = Trigonometry.Atan2Pi(x, y) - _NorthAngle.GetValueOrDefault(0.0)
            ' Storing both angles makes the sun manual even though Manual itself is never assigned
            ' here.
            _AzimuthAngle = azimuthRadians
            _AltitudeAngle = altitudeRadians
          End If
        Else
          _AzimuthAngle = Nothing
          _AltitudeAngle = Nothing
        End If
      End Set
    End Property
#End Region
#Region "Latitude"
    Public Property Latitude As Double?
      Get
        If Not _LatitudeAngle.HasValue Then Return Nothing
        Return _LatitudeAngle.Value * 180
      End Get
      Set(value As Double?)
        ' 45 degrees passes WrapDegrees90 and is stored as 0.25, reading back as 45; Nothing
        ' clears the value.
        _LatitudeAngle = If(value.HasValue, Trigonometry.WrapDegrees90(value.Value) / 180, New Double?)
      End Set
    End Property
#End Region
#Region "Longitude"
    Public Property Longitude As Double?
      Get
        If Not _LongitudeAngle.HasValue Then Return Nothing
        Return _LongitudeAngle.Value * 180
      End Get
      Set(value As Double?)
        ' Uses WrapDegrees180 before dividing, so -120 is stored as about -0.6667.
        _LongitudeAngle = If(value.HasValue, Trigonometry.WrapDegrees180(value.Value) / 180, New Double?)
      End Set
    End Property
#End Region
#Region "Time Zone"
    Public Property TimeZone As Double?
#End Region
#Region "Daylight Saving Enabled"
    Public Property DaylightSavingEnabled As Boolean?
#End Region
#Region "Daylight Saving Minutes"
    Public Property DaylightSavingMinutes As Integer?
#End Region
#Region "Date Time"
    Public Property DateTime As System.DateTime?
    ''' <summary>
    ''' Reads the stored date as civil time and converts it to UTC. An Unspecified value loses the
    ''' zone hours (and the saving minutes when enabled) and is relabelled Utc; a Local value goes
    ''' through the machine's own zone; Utc or Nothing passes through. For example, 14:00 with zone
    ''' 2 and 60 saving minutes becomes 11:00 UTC.
    ''' </summary>
    Friend ReadOnly Property UtcDateTime As System.DateTime?
      Get
        Dim time = Me.DateTime
        Select Case time?.Kind
          Case System.DateTimeKind.Unspecified
            If TimeZone IsNot Nothing Then time = time.Value.AddHours(-TimeZone.Value)
            ' An unset DaylightSavingEnabled passes this test but fails the inner one, so minutes
            ' apply only when saving is explicitly True.
            If DaylightSavingEnabled Is Nothing OrElse DaylightSavingEnabled Then
              If DaylightSavingMinutes IsNot Nothing AndAlso DaylightSavingEnabled IsNot Nothing Then time = time.Value.AddMinutes(-DaylightSavingMinutes.Value)
            End If
            time = New System.DateTime(time.Value.Ticks, System.DateTimeKind.Utc)
          Case System.DateTimeKind.Local
            time = time.Value.ToUniversalTime
        End Select
        Return time
      End Get
    End Property
    ''' <summary>
    ''' The reverse mapping. Local values go to UTC first; UTC values then gain the zone hours and
    ''' any enabled saving minutes and are relabelled Unspecified. An Unspecified value is already
    ''' civil and is returned as is. 11:00 UTC with zone 2 and 60 minutes gives 14:00.
    ''' </summary>
    Friend ReadOnly Property CivilDateTime As System.DateTime?
      Get
        Dim time = Me.DateTime
        Select Case time?.Kind
          Case System.DateTimeKind.Local
            time = time.Value.ToUniversalTime
            If TimeZone IsNot Nothing Then time = time.Value.AddHours(TimeZone.Value)
            If DaylightSavingEnabled Is Nothing OrElse DaylightSavingEnabled Then
              If DaylightSavingMinutes IsNot Nothing AndAlso DaylightSavingEnabled IsNot Nothing Then time = time.Value.AddMinutes(DaylightSavingMinutes.Value)
            End If
            time = New System.DateTime(time.Value.Ticks, System.DateTimeKind.Unspecified)
          Case System.DateTimeKind.Utc
            If TimeZone IsNot Nothing Then time = time.Value.AddHours(TimeZone.Value)
            If DaylightSavingEnabled Is Nothing OrElse DaylightSavingEnabled Then
              If DaylightSavingMinutes IsNot Nothing AndAlso DaylightSavingEnabled IsNot Nothing Then time = time.Value.AddMinutes(DaylightSavingMinutes.Value)
            End If
            time = New System.DateTime(time.Value.Ticks, System.DateTimeKind.Unspecified)
        End Select
        Return time
      End Get
    End Property
    ''' <summary>
    ''' The sun's local date with its Kind changed to Unspecified, matching how civil times are kept
    ''' in DateTime.
    ''' </summary>
    Friend Shared Function GetCivilDateTime(sun As Rhino.Render.Sun) As System.DateTime
      Return System.DateTime.SpecifyKind(sun.GetDateTime(DateTimeKind.Local), DateTimeKind.Unspecified)
    End Function
    ''' <summary>
    ''' Local input is converted to UTC, and UTC input is moved into the sun's own zone and saving,
    ''' so the sun's zone and saving settings must already be final. Unspecified input is taken as
    ''' civil time directly.
    ''' </summary>
    Friend Shared Sub SetCivilDateTime(sun As Rhino.Render.Sun, time As System.DateTime)
      If time.Kind = DateTimeKind.Local Then time = time.ToUniversalTime
      If time.Kind = DateTimeKind.Utc Then
        time = time.AddHours(sun.TimeZone)
        If sun.DaylightSavingOn Then time = time.AddMinutes(sun.DaylightSavingMinutes)
      End If
      ' Rebuilding drops fractions of a second and the Kind, and clamps the year to 1971 through
      ' 2105: 1950-06-21 12:00 becomes 1971-06-21 12:00.
      time = New System.DateTime(RhinoMath.Clamp(time.Year, 1971, 2105), time.Month, time.Day, time.Hour, time.Minute, time.Second)
      ' The sun is written only when the civil time actually changes.
      If System.DateTime.Compare(time, GetCivilDateTime(sun)) <> 0 Then
        sun.SetDateTime(time, DateTimeKind.Local)
      End If
    End Sub
#End Region
#End Region
#End Region

#Region "Equivalence"
    Protected Overrides Function GetHashCode(comparer As System.Collections.IEqualityComparer) As Integer
      ' XOR of the base hash and every stored field, using the half-turn angles rather than the
      ' degree properties, so it agrees with Equivalents.
      Return MyBase.GetHashCode(comparer) Xor
        comparer.GetHashCode(_Enabled) Xor
        comparer.GetHashCode(_Intensity) Xor
        comparer.GetHashCode(_NorthAngle) Xor
        comparer.GetHashCode(_AzimuthAngle) Xor
        comparer.GetHashCode(_AltitudeAngle) Xor
        comparer.GetHashCode(_LatitudeAngle) Xor
        comparer.GetHashCode(_LongitudeAngle) Xor
        comparer.GetHashCode(_TimeZone) Xor
        comparer.GetHashCode(_DaylightSavingEnabled) Xor
        comparer.GetHashCode(_DaylightSavingMinutes) Xor
        comparer.GetHashCode(_DateTime)
    End Function
    Protected Overrides Function Equals(other As Object, comparer As System.Collections.IEqualityComparer) As Boolean
      ' An object that is not sun Attributes reaches Equivalents as Nothing through TryCast.
      Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
    End Function
    Private Overloads Function Equals(other As Attributes) As Boolean Implements System.IEquatable(Of Attributes).Equals
      Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
    End Function
    Friend Overloads Function Equivalents(other As Attributes, comparer As Kernel.Equivalence.IEquivalenceComparer) As Boolean
      ' Compares the same stored fields as the hash, stopping at the first one that differs.
      If Not MyBase.Equivalents(other, comparer) Then Return False
      If Not comparer.Equivalents(_Enabled, other._Enabled) Then Return False
      If Not comparer.Equivalents(_Intensity, other._Intensity) Then Return False
      If Not comparer.Equivalents(_AzimuthAngle, other._AzimuthAngle) Then Return False
      If Not comparer.Equivalents(_AltitudeAngle, other._AltitudeAngle) Then Return False
      If Not comparer.Equivalents(_NorthAngle, other._NorthAngle) Then Return False
      If Not comparer.Equivalents(_LatitudeAngle, other._LatitudeAngle) Then Return False
      If Not comparer.Equivalents(_LongitudeAngle, other._LongitudeAngle) Then Return False
      If Not comparer.Equivalents(_TimeZone, other._TimeZone) Then Return False
      If Not comparer.Equivalents(_DaylightSavingEnabled, other._DaylightSavingEnabled) Then Return False
      If Not comparer.Equivalents(_DaylightSavingMinutes, other._DaylightSavingMinutes) Then Return False
      If Not comparer.Equivalents(_DateTime, other._DateTime) Then Return False
      Return True
    End Function
    Private Function ModelContent_Equivalence_Equivalents(other As Attributes, comparer As Kernel.Equivalence.IEquivalenceComparer) As Boolean Implements Kernel.Equivalence.IEquivatable(Of Attributes).Equivalents
      Return Equivalents(other, comparer)
    End Function
#End Region

#Region "Conversion"
    Friend Shared Function From(document As Rhino.RhinoDoc) As Attributes
      ' No document gives Nothing; otherwise the document's render sun is read.
      If document Is Nothing Then Return Nothing
      Return From(document.RenderSettings.Sun)
    End Function
    Friend Shared Function From(sun As Rhino.Render.Sun) As Attributes
      ' Initializer order matters. North comes first. For a non-manual sun, Azimuth and Altitude
      ' are assigned 0 only to be cleared when Manual False follows, so such a sun ends with no
      ' stored angles. For a manual sun, the Azimuth setter already switches to manual and the
      ' later Manual True changes nothing.
      Return New Attributes With {
        .Enabled = sun.Enabled,
        .Intensity = sun.Intensity,
        .North = sun.North,
        .Azimuth = If(sun.ManualControlOn, sun.Azimuth, 0),
        .Altitude = If(sun.ManualControlOn, sun.Altitude, 0),
        .Manual = sun.ManualControlOn,
        .Latitude = sun.Latitude,
        .Longitude = sun.Longitude,
        .TimeZone = sun.TimeZone,
        .DaylightSavingEnabled = sun.DaylightSavingOn,
        .DaylightSavingMinutes = sun.DaylightSavingMinutes,
        .DateTime = GetCivilDateTime(sun)
      }
    End Function
    Friend Function ToSun(Optional sun As Rhino.Render.Sun = Nothing) As Rhino.Render.Sun
      If sun Is Nothing Then
        ' A fresh sun uses maximum accuracy and starts at the fallback sun's J2000 civil time, so
        ' an unset date still gives a defined position.
        sun = New Rhino.Render.Sun With {.Accuracy = Rhino.Render.Sun.Accuracies.Maximum}
        SetCivilDateTime(sun, _Active.DateTime.Value)
      End If
      If _Enabled.HasValue Then sun.Enabled = Enabled.Value
      If _Intensity.HasValue Then sun.Intensity = Intensity.Value
      If _NorthAngle.HasValue Then sun.North = North.Value
      If _LatitudeAngle.HasValue Then sun.Latitude = Latitude.Value
      If _LongitudeAngle.HasValue Then sun.Longitude = Longitude.Value
      ' Zone and saving are copied before the date, because SetCivilDateTime converts UTC and
      ' local input using the sun's current values.
      If _TimeZone.HasValue Then sun.TimeZone = TimeZone.Value
      If _DaylightSavingEnabled.HasValue Then sun.DaylightSavingOn = DaylightSavingEnabled.Value
      If _DaylightSavingMinutes.HasValue Then sun.DaylightSavingMinutes = DaylightSavingMinutes.Value
      If _DateTime.HasValue Then SetCivilDateTime(sun, DateTime.Value)
      ' Manual is never Nothing, so the mode is always written; azimuth and altitude are copied
      ' only when stored.
      If Manual.HasValue Then
        sun.ManualControlOn = Manual.Value
        If _AzimuthAngle.HasValue Then sun.Azimuth = Azimuth.Value
        If _AltitudeAngle.HasValue Then sun.Altitude = Altitude.Value
      End If
      Return sun
    End Function

    Friend Shared Function From(light As Light) As Attributes
      ' A temporary manual sun takes the light's direction as its vector, is read back into
      ' attributes, and is then disposed.
      Using sun As New Rhino.Render.Sun With {.Enabled = light.IsEnabled, .Intensity = light.Intensity, .ManualControlOn = True, .Vector = light.Direction}
        Return From(sun)
      End Using
    End Function
    Friend Function ToLight() As Light
      ' ToSun builds a new sun on each call, and it is disposed here once its light has been
      ' taken.
      Using sun As Rhino.Render.Sun = ToSun()
        Dim light As Light = sun.Light
        light.Name = If(Me.Path.ToString, String.Empty)
        Dim model As New ModelUnitSystem(Rhino.DocObjects.ActiveSpace.ModelSpace, Instances.ActiveRhinoDoc)
        Dim scale As Double = ModelUnitSystem.Scale(New ModelUnitSystem.Value(UnitSystem.AstronomicalUnits, Nothing), model)
        Dim anchor As Point3d = If(Instances.ActiveRhinoDoc?.EarthAnchorPoint.ModelBasePoint, Point3d.Origin)
        ' The light is placed one astronomical unit from the earth anchor (or from the origin
        ' without an active document), on the side the light comes from.
        light.Location = anchor - (light.Direction * scale) 'SunDirection is a unit vector, so we multiply by the required distance
        Return light
      End Using
    End Function
#End Region

#Region "Implementations"
#Region "Parameter Implementation"
#Region "North"
    ''' <summary>
    ''' These fields hold angles in half turns; azimuth and altitude both Nothing is what makes the
    ''' sun non-manual.
    ''' </summary>
    Private _NorthAngle As Double?
#End Region
#Region "Azimuth"
    Private _AzimuthAngle As Double?
#End Region
#Region "Altitude"
    Private _AltitudeAngle As Double?
#End Region
#Region "Latitude"
    Private _LatitudeAngle As Double?
#End Region
#Region "Longitude"
    Private _LongitudeAngle As Double?
#End Region
#End Region
#End Region

#Region "Serialization"
    ''' <summary>
    ''' Writes the stored half-turn angles, not degrees, under the property names; ReadData reads
    ''' the same keys back into the same fields.
    ''' </summary>
    Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
      MyBase.WriteData(writer)
      ModelData.Write(writer, NameOf(Enabled), _Enabled)
      ModelData.Write(writer, NameOf(Intensity), _Intensity)
      ModelData.Write(writer, NameOf(North), _NorthAngle)
      ModelData.Write(writer, NameOf(Azimuth), _AzimuthAngle)
      ModelData.Write(writer, NameOf(Altitude), _AltitudeAngle)
      ModelData.Write(writer, NameOf(Latitude), _LatitudeAngle)
      ModelData.Write(writer, NameOf(Longitude), _LongitudeAngle)
      ModelData.Write(writer, NameOf(TimeZone), _TimeZone)
      ModelData.Write(writer, NameOf(DaylightSavingEnabled), _DaylightSavingEnabled)
      ModelData.Write(writer, NameOf(DaylightSavingMinutes), _DaylightSavingMinutes)
      ModelData.Write(writer, NameOf(DateTime), _DateTime)
      Return True
    End Function
    Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
      MyBase.ReadData(reader)
      ModelData.Read(reader, NameOf(Enabled), _Enabled)
      ModelData.Read(reader, NameOf(Intensity), _Intensity)
      ModelData.Read(reader, NameOf(North), _NorthAngle)
      ModelData.Read(reader, NameOf(Azimuth), _AzimuthAngle)
      ModelData.Read(reader, NameOf(Altitude), _AltitudeAngle)
      ModelData.Read(reader, NameOf(Latitude), _LatitudeAngle)
      ModelData.Read(reader, NameOf(Longitude), _LongitudeAngle)
      ModelData.Read(reader, NameOf(TimeZone), _TimeZone)
      ModelData.Read(reader, NameOf(DaylightSavingEnabled), _DaylightSavingEnabled)
      ModelData.Read(reader, NameOf(DaylightSavingMinutes), _DaylightSavingMinutes)
      ModelData.Read(reader, NameOf(DateTime), _DateTime)
      Return True
    End Function
#End Region

    Public Overrides Function ToModelData() As ModelData
      ' Wraps these attributes in a new sun content object.
      Return New ModelRenderSun(Me)
    End Function

    End Class

  End Class
End Namespace
