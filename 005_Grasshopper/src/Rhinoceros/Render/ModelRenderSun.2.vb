' Exposes the document's render sun as Grasshopper model content. The nested Attributes keep the
' sun's enabling, position, location and time fields in a Properties store, and the outer class
' only reads them through Attribs. A pull converts the sun found in the render settings after
' UpdateDefaults through Attributes.From. A push writes the attributes back into that same sun
' object. Civil-time helpers convert between the stored UTC date and local civil time by adding or
' subtracting an offset built from the time zone and daylight-saving fields. The preview members
' draw nothing and report an empty box.
#Region "Imports"
Imports System.Runtime.InteropServices
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Rhino.DocObjects
#End Region

Namespace Grasshopper.Rhinoceros.Render
  <TypeName("Render Sun")>
  <TypeDescription("Rhino sun")>
  Partial Public NotInheritable Class ModelRenderSun
    Inherits ModelContent
    Implements IGH_PreviewData

#Region " ToString "
    ''' <summary>
    ''' Returns whatever Attribs.Duplicate yields, narrowed to the sun Attributes type, rather than
    ''' handing out the Attribs instance itself.
    ''' </summary>
    Public Function ToAttributes() As Attributes
      Return CType(Attribs.Duplicate, Attributes)
    End Function
    ''' <summary>
    ''' Retypes the base attribute storage. The getter narrows MyBase.Attribs and the setter writes
    ''' straight to it, so both views share one value. The narrowing cast fails if the base holds a
    ''' different Attributes type.
    ''' </summary>
    Protected Shadows Property Attribs() As Attributes
      Get
        Return CType(MyBase.Attribs, Attributes)
      End Get
      Set(ByVal value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property
    ''' <summary>
    ''' Each call builds a new, unset Attributes of the nested sun type.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes() As ModelData.Attributes
      Get
        Return New Attributes()
      End Get
    End Property
    ''' <summary>
    ''' Each read-only property in this run forwards to the property of the same name on Attribs, so
    ''' it is Nothing whenever the attributes leave that value unset.
    ''' </summary>
    Public ReadOnly Property Enabled As Nullable(Of Boolean)
      Get
        Return Attribs.Enabled
      End Get
    End Property
    Public ReadOnly Property Intensity As Nullable(Of Double)
      Get
        Return Attribs.Intensity
      End Get
    End Property

    Public ReadOnly Property Manual As Nullable(Of Boolean)
      Get
        Return Attribs.Manual
      End Get
    End Property
    Public ReadOnly Property North As Nullable(Of Double)
      Get
        Return Attribs.North
      End Get
    End Property
    Public ReadOnly Property Azimuth As Nullable(Of Double)
      Get
        Return Attribs.Azimuth
      End Get
    End Property
    Public ReadOnly Property Altitude As Nullable(Of Double)
      Get
        Return Attribs.Altitude
      End Get
    End Property
    Public ReadOnly Property [Direction] As Nullable(Of Rhino.Geometry.Vector3d)
      Get
        Return Attribs.Direction
      End Get
    End Property

    Public ReadOnly Property Latitude As Nullable(Of Double)
      Get
        Return Attribs.Latitude
      End Get
    End Property
    Public ReadOnly Property Longitude As Nullable(Of Double)
      Get
        Return Attribs.Longitude
      End Get
    End Property
    Public ReadOnly Property TimeZone As Nullable(Of Double)
      Get
        Return Attribs.TimeZone
      End Get
    End Property
    Public ReadOnly Property DaylightSavingEnabled As Nullable(Of Boolean)
      Get
        Return Attribs.DaylightSavingEnabled
      End Get
    End Property
    Public ReadOnly Property DaylightSavingMinutes As Nullable(Of Integer)
      Get
        Return Attribs.DaylightSavingMinutes
      End Get
    End Property
    ''' <summary>
    ''' Returns the stored DateTime, which ToDetails and ToString label as UTC. A local civil time
    ''' comes from Attributes.CivilDateTime or GetCivilDateTime instead.
    ''' </summary>
    Public ReadOnly Property [DateTime] As Nullable(Of Date)
      Get
        Return Attribs.DateTime
      End Get
    End Property

    ''' <summary>
    ''' Default and Active are separate shared slots, each read through
    ''' GH_Upgrade.RenderMisc.ReturnExisting. Default passes False and Active passes True.
    ''' </summary>
    Private Shared g_default As ModelRenderSun
    Friend Shared ReadOnly Property [Default]() As ModelRenderSun
      Get
        Return GH_Upgrade.RenderMisc.ReturnExisting(g_default, False)
      End Get
    End Property
    Private Shared g_active As ModelRenderSun
    Friend Shared ReadOnly Property Active() As ModelRenderSun
      Get
        Return GH_Upgrade.RenderMisc.ReturnExisting(g_active, True)
      End Get
    End Property

    ''' <summary>
    ''' Lets any sun Attributes convert implicitly. SubPullContent relies on this to return the
    ''' result of Attributes.From.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(ByVal attributes As Attributes) As ModelRenderSun
      Return New ModelRenderSun(attributes)
    End Operator

    ''' <summary>
    ''' Only a target type of exactly Attributes succeeds; any other type returns False. The cast
    ''' through Object is needed because a generic T cannot be converted from Attributes directly.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(<Out> ByRef target As T) As Boolean
      If (GetType(T) Is GetType(Attributes)) Then
        target = CType(CType(Attribs.Duplicate(), Object), T)
        Return True
      End If
      Return False
    End Function
    Public Shared Shadows Function Cast(ByVal source As Object) As ModelRenderSun
      Return ModelData.Cast(Of ModelRenderSun)(source)
    End Function
#End Region

#Region " IGH_PreviewData "
    ''' <summary>
    ''' Together with the two empty draw methods, the empty box gives the sun no preview geometry.
    ''' These members are Private, so they are reached only through IGH_PreviewData.
    ''' </summary>
    Private ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Rhino.Geometry.BoundingBox.Empty
      End Get
    End Property
    Private Sub DrawViewportWires(ByVal args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
    End Sub
    Private Sub DrawViewportMeshes(ByVal args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub
#End Region

    ''' <summary>
    ''' Adds nothing to the reference set.
    ''' </summary>
    Friend Overrides Sub GetReferences(ByVal references As ISet(Of ModelContentId))
    End Sub

#Region " ModelContentEnabler "
    ''' <summary>
    ''' One shared enabler instance serves all sun content.
    ''' </summary>
    Private Shared ReadOnly g_contentEnabler As New ModelContentEnabler()
    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return g_contentEnabler
      End Get
    End Property
    Friend Class ModelContentEnabler
      Inherits ModelContent.ModelContentEnabler(Of ModelRenderSun, Rhino.Render.Sun)

      Public Overrides ReadOnly Property ContentType() As ContentType
        Get
          Return ContentType.RenderSun
        End Get
      End Property

      ''' <summary>
      ''' Ignores the sun argument, so every sun maps to the document's default render settings id.
      ''' </summary>
      Protected Overrides Function SubId(ByVal content As Rhino.Render.Sun) As Guid
        Return Rhino.RhinoDoc.DefaultRenderSettingsID
      End Function

      Protected Overrides Function SubPullContent(ByVal reference As ModelContentId) As ModelRenderSun
        ' Calls UpdateDefaults before reading Sun, just as SubPushContent does, so a pull and a
        ' push touch the same sun object.
        Dim settings As Rhino.Render.RenderSettings = reference.Document.RenderSettings.UpdateDefaults()
        Dim sun As Rhino.Render.Sun = settings.Sun

        Return Attributes.From(sun)
      End Function
      Protected Overrides Function SubPushContent(ByVal modelContent As ModelRenderSun, ByVal context As PushContentContext, <Out> ByRef externalId As String) As Boolean
        Dim document As Rhino.RhinoDoc = context.Document
        Dim settings As Rhino.Render.RenderSettings = document.RenderSettings.UpdateDefaults()
        Dim sun As Rhino.Render.Sun = settings.Sun
        ' Hands the document's sun to ToSun, which puts the attribute values into it.
        modelContent.Attribs.ToSun(sun)

        ' No external id is produced, and the push reports success once the sun has been handed
        ' over.
        externalId = String.Empty
        Return True
      End Function
    End Class
#End Region

#Region "Attributes"
    Public NotInheritable Class Attributes
      Inherits ModelContent.Attributes
      Implements IEquatable(Of Attributes), Kernel.Equivalence.IEquivatable(Of Attributes)

      ''' <summary>
      ''' Lists every set field, whatever the value of Manual. Numeric fields print whenever they
      ''' are set, zero included. Example: Intensity 0 gives "Intensity = 0", while an unset
      ''' Intensity is left out.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim b As Text.StringBuilder = New Text.StringBuilder()

        ' Please note do not localize, with the exception of "Enabled" / "Disabled", which are user-facing words.

        If ((Me.Enabled) OrElse (False = Me.Enabled)) Then b.Append($"Enabled = {If(True = Me.Enabled, "Enabled", "Disabled")}; ")
        ' A nullable Double used as a condition is True when nonzero and False for zero or
        ' Nothing. The extra comparison with 0 catches zero, so any set value prints.
        If ((Me.Intensity) OrElse (CDbl(0) = Me.Intensity)) Then b.Append($"Intensity = {Me.Intensity}; ")

        If ((Me.Manual) OrElse (False = Me.Manual)) Then b.Append($"Manual = {If(True = Me.Manual, "Enabled", "Disabled")}; ")
        If ((Me.North) OrElse (CDbl(0) = Me.North)) Then b.Append($"North = {Me.North}; ")
        If ((Me.Azimuth) OrElse (CDbl(0) = Me.Azimuth)) Then b.Append($"Azimuth = {Me.Azimuth}; ")
        If ((Me.Altitude) OrElse (CDbl(0) = Me.Altitude)) Then b.Append($"Altitude = {Me.Altitude}; ")
        ' Direction must both have a value and pass IsValid; an invalid vector is left out.
        If ((Me.Direction.HasValue) AndAlso (Me.Direction.Value.IsValid)) Then b.Append($"Direction = {Me.Direction.Value}; ")

        If ((Me.Latitude) OrElse (CDbl(0) = Me.Latitude)) Then b.Append($"Latitude = {Me.Latitude}; ")
        If ((Me.Longitude) OrElse (CDbl(0) = Me.Longitude)) Then b.Append($"Longitude = {Me.Longitude}; ")
        If ((Me.TimeZone) OrElse (CDbl(0) = Me.TimeZone)) Then b.Append($"Time Zone = {Me.TimeZone}; ")
        If ((Me.DaylightSavingEnabled) OrElse (False = Me.DaylightSavingEnabled)) Then b.Append($"Daylight Saving (Enabled) = {If(True = Me.DaylightSavingEnabled, "Enabled", "Disabled")}; ")
        If ((Me.DaylightSavingMinutes) OrElse (CInt(0) = Me.DaylightSavingMinutes)) Then b.Append($"Daylight Saving (Minutes) = {Me.DaylightSavingMinutes}; ")
        ' DateTime.MinValue counts as "no date" and is omitted. Other dates use default
        ' formatting, unlike the "u" format in ToString.
        If ((Me.DateTime.HasValue) AndAlso (System.DateTime.MinValue <> Me.DateTime.Value)) Then b.Append($"Date&Time (Utc) = {Me.DateTime.Value}; ")

        If (0 = b.Length) Then Return String.Empty
        b.Length -= 2
        Return b.ToString()
      End Function
      ''' <summary>
      ''' Unlike ToDetails, this always prints Enabled, prints raw Boolean values instead of
      ''' Enabled/Disabled, and chooses which fields to show by Manual.
      ''' </summary>
      Public Overrides Function ToString() As String
        Dim b As Text.StringBuilder = New Text.StringBuilder()

        If (True) Then b.Append($"Enabled = {Me.Enabled}; ")
        If ((Me.Intensity) OrElse (CDbl(0) = Me.Intensity)) Then b.Append($"Intensity = {Me.Intensity}; ")

        If ((Me.Manual) OrElse (False = Me.Manual)) Then b.Append($"Manual = {Me.Manual}; ")

        ' Manual True shows the position fields; False or unset shows the location and time
        ' fields. Example: Enabled True, Manual False and Latitude 47 give "Enabled = True; Manual
        ' = False; Latitude = 47".
        If (Me.Manual) Then
          If ((Me.North) OrElse (CDbl(0) = Me.North)) Then b.Append($"North = {Me.North}; ")

          If ((Me.Azimuth) OrElse (CDbl(0) = Me.Azimuth)) Then b.Append($"Azimuth = {Me.Azimuth}; ")
          If ((Me.Altitude) OrElse (CDbl(0) = Me.Altitude)) Then b.Append($"Altitude = {Me.Altitude}; ")

          If ((Me.Direction.HasValue) AndAlso (Me.Direction.Value.IsValid)) Then b.Append($"Direction = {Me.Direction.Value}; ")
        Else
          If ((Me.Latitude) OrElse (CDbl(0) = Me.Latitude)) Then b.Append($"Latitude = {Me.Latitude}; ")
          If ((Me.Longitude) OrElse (CDbl(0) = Me.Longitude)) Then b.Append($"Longitude = {Me.Longitude}; ")
          If ((Me.TimeZone) OrElse (CDbl(0) = Me.TimeZone)) Then b.Append($"Time Zone = {Me.TimeZone}; ")
          If ((Me.DaylightSavingEnabled) OrElse (False = Me.DaylightSavingEnabled)) Then b.Append($"Daylight Saving (Enabled) = {Me.DaylightSavingEnabled}; ")
          If ((Me.DaylightSavingMinutes) OrElse (CInt(0) = Me.DaylightSavingMinutes)) Then b.Append($"Daylight Saving (Minutes) = {Me.DaylightSavingMinutes}; ")

          ' Formats the date with the universal sortable "u" pattern.
          If ((Me.DateTime.HasValue) AndAlso (System.DateTime.MinValue <> Me.DateTime.Value)) Then b.Append($"Date&Time (Utc) = {Me.DateTime.Value.ToString("u")}; ")
        End If

        ' Guards the trim of the final "; " separator against an empty builder.
        If (0 = b.Length) Then Return String.Empty
        b.Length -= 2
        Return b.ToString()
      End Function

#Region " Create, Cast, ToString "
      Public Sub New()
      End Sub

      ''' <summary>
      ''' Each property in this run reads and writes the entry of the same name in Properties.Items,
      ''' and Nothing marks it unset.
      ''' </summary>
      Public Property Enabled As Nullable(Of Boolean)
        Get
          Return Properties.Items.Enabled.Value
        End Get
        Set(ByVal value As Nullable(Of Boolean))
          Properties.Items.Enabled.Value = value
        End Set
      End Property
      Public Property Intensity As Nullable(Of Double)
        Get
          Return Properties.Items.Intensity.Value
        End Get
        Set(ByVal value As Nullable(Of Double))
          Properties.Items.Intensity.Value = value
        End Set
      End Property

      Public Property Manual As Nullable(Of Boolean)
        Get
          Return Properties.Items.Manual.Value
        End Get
        Set(ByVal value As Nullable(Of Boolean))
          Properties.Items.Manual.Value = value
        End Set
      End Property
      Public Property North As Nullable(Of Double)
        Get
          Return Properties.Items.North.Value
        End Get
        Set(ByVal value As Nullable(Of Double))
          Properties.Items.North.Value = value
        End Set
      End Property
      Public Property Azimuth As Nullable(Of Double)
        Get
          Return Properties.Items.Azimuth.Value
        End Get
        Set(ByVal value As Nullable(Of Double))
          Properties.Items.Azimuth.Value = value
        End Set
      End Property
      Public Property Altitude As Nullable(Of Double)
        Get
          Return Properties.Items.Altitude.Value
        End Get
        Set(ByVal value As Nullable(Of Double))
          Properties.Items.Altitude.Value = value
        End Set
      End Property
      Public Property [Direction] As Nullable(Of Rhino.Geometry.Vector3d)
        Get
          Return Properties.Items.Direction.Value
        End Get
        Set(ByVal value As Nullable(Of Rhino.Geometry.Vector3d))
          Properties.Items.Direction.Value = value
        End Set
      End Property

      Public Property Latitude As Nullable(Of Double)
        Get
          Return Properties.Items.Latitude.Value
        End Get
        Set(ByVal value As Nullable(Of Double))
          Properties.Items.Latitude.Value = value
        End Set
      End Property
      Public Property Longitude As Nullable(Of Double)
        Get
          Return Properties.Items.Longitude.Value
        End Get
        Set(ByVal value As Nullable(Of Double))
          Properties.Items.Longitude.Value = value
        End Set
      End Property
      Public Property TimeZone As Nullable(Of Double)
        Get
          Return Properties.Items.TimeZone.Value
        End Get
        Set(ByVal value As Nullable(Of Double))
          Properties.Items.TimeZone.Value = value
        End Set
      End Property
      Public Property DaylightSavingEnabled As Nullable(Of Boolean)
        Get
          Return Properties.Items.DaylightSavingEnabled.Value
        End Get
        Set(ByVal value As Nullable(Of Boolean))
          Properties.Items.DaylightSavingEnabled.Value = value
        End Set
      End Property
      Public Property DaylightSavingMinutes As Nullable(Of Integer)
        Get
          Return Properties.Items.DaylightSavingMinutes.Value
        End Get
        Set(ByVal value As Nullable(Of Integer))
          Properties.Items.DaylightSavingMinutes.Value = value
        End Set
      End Property
      Public Property [DateTime] As Nullable(Of Date)
        Get
          Return Properties.Items.DateTime.Value
        End Get
        Set(ByVal value As Nullable(Of Date))
          Properties.Items.DateTime.Value = value
        End Set
      End Property


      ' Partial implementation of date/time fix (only utc: native sun coords are local civil, but some callers expect utc)
      Friend ReadOnly Property UtcDateTime As Nullable(Of Date)
        Get
          ' User provided a CivilDateTime, return the local Utc time.
          If Properties.CivilDateTime.Value.HasValue Then
            ' ToUniversalTime uses the machine's local time zone for Local or Unspecified kinds.
            ' It does not use the TimeZone or daylight-saving fields of these attributes.
            Return CType(Properties.CivilDateTime.Value, Date).ToUniversalTime()
          End If
          ' Without a stored civil time, the stored DateTime is returned unchanged, Nothing
          ' included.
          Return Properties.DateTime.Value
        End Get
      End Property
      Friend ReadOnly Property CivilDateTime As Nullable(Of Date)
        ' No complete solution.
        ' := Rhino.Display.Sun does not have a way to initialize both location and civil date together.
        '    'Rhino.Render.Sun' is not derived from it and contains no overloads either.
        '    Sun's current implementation of location and date are tightly coupled onto a Utc basis.
        '    Thus if we speak in terms of the Local/Civil (native) time we have to be VERY careful that the conversion
        '    back-and-forth between Utc is NOT ADJUSTED by the Time Shift AND Daylight Savings (DST).
        ' That is in order to round-trip Civil times we cannot directly use 'read/write' the DisplaySun.DateTime property,
        ' rather we must do a lazied initialization of the DisplaySun's location first, and then assign the Civil/Native time.
        '
        ' Partial solution
        ' ,utilizing the DisplaySun member functions to assign the location and date, and then assign the local/civil/native time.
        Get
          ' A stored civil time always wins over the one derived below.
          If Properties.CivilDateTime.Value.HasValue Then
            Return Properties.CivilDateTime.Value.Value
          End If

          Dim utc As Nullable(Of Date) = Properties.DateTime.Value
          ' Without a stored date there is nothing to shift, so the result is Nothing.
          If Not (utc.HasValue) Then Return Nothing
          ' An unset longitude or latitude is passed as 0.
          Dim lon As Double = Properties.Longitude.Value.GetValueOrDefault()
          Dim lat As Double = Properties.Latitude.Value.GetValueOrDefault()
          Dim sun As New Rhino.Display.Sun()

          ' SetPositionOnly only decides whether a value is returned. The result is the stored
          ' time shifted by the sun's zone and daylight saving, and a failed position gives Nothing.
          If (sun.SetPositionOnly(utc.Value, lon, lat)) Then
            ' Unset zone and minutes count as 0, and an unset daylight flag counts as False.
            ' Example: stored 12:00, TimeZone 2, daylight saving on with 60 minutes gives 12:00 +
            ' 2 h + 60 min = 15:00.
            Return utc.Value.Add(CivilOffset(Properties.TimeZone.Value.GetValueOrDefault(), Properties.DaylightSavingEnabled.Value.GetValueOrDefault(), Properties.DaylightSavingMinutes.Value.GetValueOrDefault()))
          End If
          Return Nothing
        End Get
      End Property
      ''' <summary>
      ''' Reads from a render sun and turns DaylightSavingHours into minutes by multiplying by 60.
      ''' When SetPositionOnly fails, it returns the UTC time unshifted, whereas CivilDateTime gives
      ''' Nothing in that case. Example: 17:00 with TimeZone -5 and daylight saving off gives 12:00.
      ''' </summary>
      Friend Shared Function GetCivilDateTime(ByVal sun As Rhino.Render.Sun) As Date
        ' Initialize with the Utc time captured in seperate variable.
        Dim utc As Date = sun.DateTime
        Dim lon As Double = sun.Longitude
        Dim lat As Double = sun.Latitude
        Dim ds As New Rhino.Display.Sun()
        If (ds.SetPositionOnly(utc, lon, lat)) Then Return utc.Add(CivilOffset(sun.TimeZone, sun.DaylightSaving, 60 * sun.DaylightSavingHours))
        Return utc
      End Function
      ''' <summary>
      ''' Uses the sun's current TimeZone, DaylightSaving and DaylightSavingHours, so those must be
      ''' set before this call. Changing them afterwards shifts what GetCivilDateTime returns.
      ''' Example: civil 15:00 with zone 2 and 1 daylight hour stores 12:00. GetCivilDateTime then
      ''' gives 15:00 back if the zone fields are unchanged and SetPositionOnly succeeds.
      ''' </summary>
      Friend Shared Sub SetCivilDateTime(ByVal sun As Rhino.Render.Sun, ByVal time As Date)
        ' The civil time is shifted back by the sun's zone and daylight saving and stored as UTC.
        sun.DateTime = time.Subtract(CivilOffset(sun.TimeZone, sun.DaylightSaving, 60 * sun.DaylightSavingHours))
      End Sub
      ''' <summary>
      ''' The zone is in hours and may be fractional: 5.5 gives 5:30. The daylight minutes are added
      ''' only when the flag is True, so 5.5 plus 30 minutes gives 6:00. Negative zones give
      ''' negative offsets.
      ''' </summary>
      Private Shared Function CivilOffset(ByVal zone As Double, ByVal daylightSaving As Boolean, ByVal daylightSavingMinutes As Double) As TimeSpan
        Dim offset As TimeSpan = TimeSpan.FromHours(zone)
        If (daylightSaving) Then offset = offset.Add(TimeSpan.FromMinutes(daylightSavingMinutes))
        Return offset
      End Function

      ''' <summary>
      ''' An object that is not an Attributes arrives as Nothing through TryCast, and so compares
      ''' unequal.
      ''' </summary>
      Protected Overrides Function Equals(ByVal other As Object, ByVal comparer As IEqualityComparer) As Boolean
        Return Equals(TryCast(other, Attributes), comparer)
      End Function
      Private Overloads Function Equals(ByVal other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        ' Equality without a comparer forwards Nothing as the comparer argument.
        Return Equals(other, Nothing)
      End Function
      ''' <summary>
      ''' The same reference is equal at once. Otherwise other must be non-null and pass the base
      ''' check, and Properties.Compare must return 0.
      ''' </summary>
      Private Overloads Function Equals(ByVal other As Attributes, ByVal comparer As IEqualityComparer) As Boolean
        If (Not Object.ReferenceEquals(Me, other)) Then
          If (CObj(other) Is Nothing) Then Return False
          If (Not MyBase.Equals(other, comparer)) Then Return False
          Dim result As Boolean
          Dim value As Integer = Properties.Compare(Me, other, comparer, result)
          If (0 <> value) Then Return False
        End If
        Return True
      End Function
      ''' <summary>
      ''' Follows the same steps as Equals but with an equivalence comparer.
      ''' </summary>
      Friend Overloads Function Equivalents(ByVal other As Attributes, ByVal comparer As Kernel.Equivalence.IEquivalenceComparer) As Boolean Implements Kernel.Equivalence.IEquivatable(Of Attributes).Equivalents
        If (Not Object.ReferenceEquals(Me, other)) Then
          If (CObj(other) Is Nothing) Then Return False
          If (Not MyBase.Equivalents(other, comparer)) Then Return False
          Dim result As Boolean
          Dim value As Integer = Properties.Compare(Me, other, comparer, result)
          If (0 <> value) Then Return False
        End If
        Return True
      End Function

      ''' <summary>
      ''' Reads the sun from the document's render settings after UpdateDefaults and delegates to
      ''' the overload that takes a sun.
      ''' </summary>
      Friend Shared Shadows Function [From](ByVal document As Rhino.RhinoDoc) As Attributes
        Return From(document.RenderSettings.UpdateDefaults().Sun)
      End Function
      ''' <summary>
      ''' Copies the render sun field by field, and Manual mirrors UsePosition. DateTime is copied
      ''' from the sun as well.
      ''' </summary>
      Friend Shared Shadows Function [From](ByVal sun As Rhino.Render.Sun) As Attributes
        ' CivilDateTime is never assigned here, so the CivilDateTime getter derives its value from
        ' the copied DateTime and zone fields.
        Dim result As Attributes = New Attributes()
        result.Enabled = sun.Enabled
        result.Intensity = sun.Intensity
        result.Manual = sun.UsePosition

        result.North = sun.NorthDegrees

        result.Azimuth = sun.AzimuthDegrees
        result.Altitude = sun.AltitudeDegrees

        result.Direction = sun.SunLightDirection
        result.Latitude = sun.Latitude
        result.Longitude = sun.Longitude
        result.TimeZone = sun.TimeZone
        result.DaylightSavingEnabled = sun.DaylightSaving
        ' Hours become minutes: 1 daylight-saving hour is stored as 60.
        result.DaylightSavingMinutes = (60 * sun.DaylightSavingHours)
        result.DateTime = sun.DateTime
        Return result
      End Function
      ''' <summary>
      ''' Returns Nothing for any light.
      ''' </summary>
      Friend Shared Shadows Function [From](ByVal light As Rhino.Geometry.Light) As Attributes
        Return Nothing
      End Function
#End Region

      ''' <summary>
      ''' Serialization goes entirely through the Properties store, both for writing and for
      ''' reading.
      ''' </summary>
      Protected Overrides Function WriteData(ByVal writer As GH_IWriter) As Boolean
        Return Properties.Write(writer)
      End Function
      Protected Overrides Function ReadData(ByVal reader As GH_IReader) As Boolean
        Return Properties.Read(reader)
      End Function

      ''' <summary>
      ''' Wraps these attributes as the content attributes of a new ModelData.
      ''' </summary>
      Public Overrides Function ToModelData() As ModelData
        Return New ModelData() With {
          .ContentAttributes = Me
        }
      End Function
    End Class
#End Region

  End Class
End Namespace
