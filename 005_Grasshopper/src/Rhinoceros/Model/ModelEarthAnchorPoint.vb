' Wraps a Rhino document's single earth anchor point (its geographic location) as Grasshopper
' model content. Location values live in the nested Attributes type as nullable fields, so any
' part that was never set stays Nothing. Attributes.From reads a document anchor, and the nested
' ModelContentEnabler pulls it from a document or pushes it back, also copying latitude and
' longitude to the document sun. Baking goes through the same push path, and every instance
' resolves to the one id held by Default, because a document has only one earth anchor.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Runtime

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Grasshopper.NullCoalescingOperator
Imports Grasshopper.Rhinoceros.Model

Namespace Grasshopper.Rhinoceros.Model
  <TypeName("Earth Location"), TypeDescription("Rhino earth location")>
  Public NotInheritable Class ModelEarthAnchorPoint : Inherits ModelContent : Implements IGH_BakeAwareData

    Friend Shared Property [Default] As ModelEarthAnchorPoint
    Private Shared ReadOnly _DefaultAttribs As New Attributes
    Friend Shared ReadOnly SharedContentEnabler As ModelContentEnabler
    Shared Sub New()
      ' The new Attributes becomes a ModelEarthAnchorPoint through the widening operator declared
      ' below. Its world XY compass makes the model origin the base point, with X as east and Y as
      ' north.
      ModelEarthAnchorPoint.Default = New Attributes With {.ModelCompass = Plane.WorldXY}
      SharedContentEnabler = New ModelContentEnabler()
    End Sub

    Public Function ToAttributes() As Attributes
      Return DirectCast(Me.Attribs.Clone(), Attributes)
    End Function

#Region "Constructors"
    ''' <summary>
    ''' The shared default attributes set no latitude, longitude, elevation or compass, so all of
    ''' those properties read as Nothing.
    ''' </summary>
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub
    Public Sub New(ByVal attributes As Attributes)
      MyBase.New(attributes)
    End Sub
    ''' <summary>
    ''' Attributes.From fills only the parts the anchor reports as set: the model compass or the
    ''' earth location.
    ''' </summary>
    Public Sub New(ByVal anchorPoint As EarthAnchorPoint)
      MyBase.New(Attributes.From(anchorPoint))
    End Sub
    Public Shared Shadows Widening Operator CType(ByVal attributes As Attributes) As ModelEarthAnchorPoint
      If attributes Is Nothing Then Return Nothing
      Return New ModelEarthAnchorPoint(attributes)
    End Operator
#End Region

    ''' <summary>
    ''' A null anchor gives Nothing. Any other anchor is converted to Attributes first and then goes
    ''' through the Attributes widening operator.
    ''' </summary>
    Public Shared Shadows Widening Operator CType(ByVal anchorPoint As EarthAnchorPoint) As ModelEarthAnchorPoint
      If anchorPoint Is Nothing Then Return Nothing
      Return CType(Attributes.From(anchorPoint), ModelEarthAnchorPoint)
    End Operator

#Region "Protected Properties"
    ''' <summary>
    ''' Shadows the base property to type it as Attributes. The DirectCast throws if the base ever
    ''' holds a different attributes type.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(ByVal value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property
#End Region

    ''' <summary>
    ''' Origin is the model base point, X axis is model east and Y axis is model north, as
    ''' SubPushContent writes them.
    ''' </summary>
    Public ReadOnly Property ModelCompass As Plane?
      Get
        Return Attribs.ModelCompass
      End Get
    End Property

#Region "Rhino.Commands.EarthAnchorPoint Compatibility"
    ''' <summary>
    ''' Returned in degrees, converted back from the stored angle by Attributes.Latitude.
    ''' </summary>
    Public ReadOnly Property Latitude As Double?
      Get
        Return Attribs.Latitude
      End Get
    End Property

    Public ReadOnly Property Longitude As Double?
      Get
        Return Attribs.Longitude
      End Get
    End Property

    Public ReadOnly Property Elevation As Double?
      Get
        Return Attribs.Elevation
      End Get
    End Property

    Public ReadOnly Property ElevationCoordinateSystem As EarthCoordinateSystem?
      Get
        Return Attribs.ElevationCoordinateSystem
      End Get
    End Property

    ''' <summary>
    ''' Multiplies the stored longitude angle by π instead of Trigonometry.Degrees. It is Nothing
    ''' whenever no longitude is set, and it is hidden from the editor and the debugger.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never), DebuggerBrowsable(DebuggerBrowsableState.Never)>
    Public ReadOnly Property SphereUParameter As Double?
      Get
        Return If(Not Attribs._LongitudeAngle Is Nothing, Attribs._LongitudeAngle * Math.PI, Nothing)
      End Get
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), DebuggerBrowsable(DebuggerBrowsableState.Never)>
    Public ReadOnly Property SphereVParameter As Double?
      Get
        Return If(Not Attribs._LatitudeAngle Is Nothing, Attribs._LatitudeAngle * Math.PI, Nothing)
      End Get
    End Property

#Region "Formatting"
    ''' <summary>
    ''' The member names are printed through ToString, so they must stay as the single letters shown
    ''' in the formatted output.
    ''' </summary>
    Private Enum Direction
      N = 0
      E = 1
      S = 2
      W = 3
    End Enum

    ''' <summary>
    ''' The cardinal letter is taken from the sign before clamping. Clamping keeps the sign, so the
    ''' two stay consistent, and zero counts as north.
    ''' </summary>
    Private Shared Function FormatDMSLatitude(ByVal value As Double) As String
      Dim cardinal As Direction = If(value < 0, Direction.S, Direction.N)
      value = RhinoMath.Clamp(value, -90, 90)
      Return FormatDMS(value, cardinal)
    End Function

    Friend Shared Function FormatDegreesLatitude(ByVal value As Double) As String
      Dim cardinal As Direction = If(value < 0, Direction.S, Direction.N)
      value = RhinoMath.Clamp(value, -90, 90)
      Return FormatDegreesLatitudeOrLongitude(value, cardinal)
    End Function

    ''' <summary>
    ''' Same as latitude but clamped to ±180. A negative value is west, for example -75 gives W.
    ''' </summary>
    Private Shared Function FormatDMSLongitude(ByVal value As Double) As String
      Dim cardinal As Direction = If(value < 0, Direction.W, Direction.E)
      value = RhinoMath.Clamp(value, -180, 180)
      Return FormatDMS(value, cardinal)
    End Function

    Friend Shared Function FormatDegreesLongitude(ByVal value As Double) As String
      Dim cardinal As Direction = If(value < 0, Direction.W, Direction.E)
      value = RhinoMath.Clamp(value, -180, 180)
      Return FormatDegreesLatitudeOrLongitude(value, cardinal)
    End Function

    ''' <summary>
    ''' Worked example for -33.8688: d = 33, then 0.8688 × 60 = 52.128 gives m = 52, then 0.128 × 60
    ''' gives s = 7.68. The output is 33° 52' 7.68"S, followed by the signed original value in
    ''' parentheses.
    ''' </summary>
    Private Shared Function FormatDMS(ByVal value As Double, ByVal cardinal As Direction) As String
      Dim f As Double = value
      value = Math.Abs(value)
      Dim d As Double = Math.Truncate(value)
      value = (value - d) * 60
      Dim m As Double = Math.Truncate(value)
      Dim s As Double = (value - m) * 60
      Return String.Format("{0:N0}° {1:N0}' {2:N2}""{3} ({4}°)", d, m, s, cardinal.ToString(), GH_Format.FormatDouble(f))
    End Function

    ''' <summary>
    ''' Prints the absolute value with default number formatting and no rounding. For example, -12.5
    ''' west becomes 12.5°W.
    ''' </summary>
    Private Shared Function FormatDegreesLatitudeOrLongitude(ByVal value As Double, ByVal cardinal As Direction) As String
      Return String.Format("{0}°{1}", Math.Abs(value), cardinal.ToString())
    End Function

    ''' <summary>
    ''' The unit display name is lowercased after the number.
    ''' </summary>
    Private Shared Function FormatElevation(ByVal value As Double, ByVal units As ModelUnitSystem) As String
      Return String.Format("{0:N3} {1}", GH_Format.FormatDouble(value), units.DisplayName.ToLower())
    End Function
#End Region
#End Region

#Region "Creation / Casting"
    ''' <summary>
    ''' First tries the generic model content cast. If that fails, a Grasshopper plane becomes an
    ''' anchor that holds only a compass, with no earth location. Any other input returns Nothing.
    ''' </summary>
    Public Shared Shadows Function Cast(ByVal source As Object) As ModelEarthAnchorPoint
      Dim val As ModelEarthAnchorPoint = ModelContent.Cast(Of Attributes, ModelEarthAnchorPoint)(source)
      If Not val Is Nothing Then Return val

      If GetType(GH_Plane).IsAssignableFrom(source.[GetType]()) Then
        Dim anchorPoint As Plane = DirectCast(source, GH_Plane).Value
        Return New Attributes With {
          .ModelCompass = anchorPoint
        }
      End If

      Return Nothing
    End Function

#End Region

#Region "Bake"
    ''' <summary>
    ''' An invalid anchor is baked only if the user agrees. The push uses the bake context, and
    ''' success means the external id parsed to a non-empty Guid.
    ''' </summary>
    Private Function BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, <Out> ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(Me.TypeName.ToLowerInvariant()) Then
        Return False
      End If
      Dim context = PushContentContext.Bake.Content(doc, att)
      Dim externalId As String = Nothing
      If Me.PushContent(context, externalId) Then
        obj_guid = Guid.Parse(externalId)
      End If
      Return (obj_guid <> Guid.Empty)
    End Function
#End Region

#Region "IToString"
    ''' <summary>
    ''' Shows the type name, followed by " : " and the display name when there is one.
    ''' </summary>
    Public Overrides Function TooltipString() As String
      Dim build As String = Me.TypeName
      If Not String.IsNullOrWhiteSpace(Me.DisplayName) Then
        build &= String.Format(" : {0}", Me.DisplayName)
      End If

      Return build
    End Function
    Public Overrides Function ToString() As String
      Return Me.DisplayName
    End Function
#End Region

#Region "IReferencable"
    ''' <summary>
    ''' The earth anchor refers to no other content, so nothing is added to the set.
    ''' </summary>
    Friend Overrides Sub GetReferences(ByVal references As ISet(Of ModelContentId))
    End Sub
#End Region

#Region "ModelContent"
    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property

    Friend NotInheritable Class ModelContentEnabler : Inherits ModelContent.ModelContentEnabler(Of ModelEarthAnchorPoint, EarthAnchorPoint)

      ''' <summary>
      ''' Ignores the content, because every earth anchor maps to the one Default id.
      ''' </summary>
      Protected Overrides Function SubId(content As EarthAnchorPoint) As Guid
        Return ModelEarthAnchorPoint.Default.Id.Value
      End Function
      ''' <summary>
      ''' Any id other than the Default one yields Nothing. Otherwise the anchor is read fresh from
      ''' the referenced document.
      ''' </summary>
      Protected Overrides Function SubPullContent(reference As ModelContentId) As ModelEarthAnchorPoint
        If reference.ContentId <> ModelEarthAnchorPoint.Default.Id Then Return Nothing
        Dim target As Rhino.DocObjects.EarthAnchorPoint = reference.Document.EarthAnchorPoint
        Return New ModelEarthAnchorPoint(target)
      End Function
      ''' <summary>
      ''' With only Find permission, nothing is written, but the Default id is still returned with
      ''' True. With Add or Modify, the document's current anchor is edited field by field. Null
      ''' fields leave the document's existing values untouched, and the edited anchor is assigned
      ''' back to the document at the end.
      ''' </summary>
      Protected Overrides Function SubPushContent(ByVal modelContent As ModelEarthAnchorPoint, ByVal context As PushContentContext, <Out> ByRef externalId As String) As Boolean
        Dim find As Boolean = context.Permisions.HasFlag(PushContentPermissions.Find)
        Dim add As Boolean = context.Permisions.HasFlag(PushContentPermissions.Add)
        Dim modify As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)
        '--------------------------------------------------------------------------------------------------------------
        Dim content As EarthAnchorPoint = context.Target.EarthAnchorPoint
        If add OrElse modify Then
          ' A default path is treated as "no name" and does not overwrite the document name.
          If Not modelContent.Path.IsDefault Then content.Name = modelContent.Path
          If Not modelContent.Notes Is Nothing Then content.Description = modelContent.Notes
          ' Compass origin, X axis and Y axis map to the base point, east and north. This is the
          ' inverse of GetModelCompass in Attributes.From.
          If modelContent.ModelCompass.HasValue Then
            content.ModelBasePoint = modelContent.ModelCompass.Value.Origin
            content.ModelEast = modelContent.ModelCompass.Value.XAxis
            content.ModelNorth = modelContent.ModelCompass.Value.YAxis
          End If
          ' Each earth value is written only when present, so a partial anchor, such as one that
          ' holds only a compass, keeps the document's location.
          If modelContent.Latitude.HasValue Then content.EarthBasepointLatitude = modelContent.Latitude.Value
          If modelContent.Longitude.HasValue Then content.EarthBasepointLongitude = modelContent.Longitude.Value
          If modelContent.Elevation.HasValue Then content.EarthBasepointElevation = modelContent.Elevation.Value
          If modelContent.ElevationCoordinateSystem.HasValue Then content.EarthBasepointElevationCoordinateSystem = modelContent.ElevationCoordinateSystem.Value
          'ALSO SET SUN
          If modelContent.Latitude.HasValue Then context.Target.Lights.Sun.Latitude = modelContent.Latitude.Value
          ' The sun is moved to the same longitude so that sun calculations use the new location.
          If modelContent.Longitude.HasValue Then context.Target.Lights.Sun.Longitude = modelContent.Longitude.Value
          '--------------------------------------------------------------------------------------------------------------
          context.Target.EarthAnchorPoint = content
        End If

        ' The Default id is returned whether or not anything was written. BakeGeometry parses this
        ' text into the baked object's Guid.
        externalId = ModelEarthAnchorPoint.Default.Id.ToString

        Return True
      End Function

      ''' <summary>
      ''' Reports no content type category for the earth anchor.
      ''' </summary>
      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return ContentType.None
        End Get
      End Property
    End Class
#End Region

#Region "ModelData"
    Public NotInheritable Class Attributes : Inherits ModelContent.Attributes

      ''' <summary>
      ''' A default name is invalid. An empty name is accepted, so the document's unnamed earth anchor
      ''' can be read.
      ''' </summary>
      Protected Friend Overrides Function IsValidContentName(value As ModelContentName, parent As Boolean?) As Boolean
        If value.IsDefault Then Return False
        If value.IsEmpty Then Return True
        Return MyBase.IsValidContentName(value, parent)
      End Function

#Region "IToString"
      ''' <summary>
      ''' Uses the name, or the notes if there is no name, then " : ", then degree-minute-second
      ''' coordinates when both latitude and longitude exist. With neither text nor coordinates, it
      ''' returns "Unknown".
      ''' </summary>
      Public Overrides Function ToString() As String
        Dim explicitName As String = String.Empty
        If Not String.IsNullOrWhiteSpace(Me.Name) Then
          explicitName = Me.Name
        ElseIf Not String.IsNullOrWhiteSpace(Me.Notes) Then
          explicitName = Me.Notes
        End If
        If Not String.IsNullOrEmpty(explicitName) Then explicitName += " : "
        If Me.Latitude.HasValue AndAlso Me.Longitude.HasValue Then
          explicitName += String.Format("{0}, {1}", ModelEarthAnchorPoint.FormatDMSLatitude(Me.Latitude.Value), ModelEarthAnchorPoint.FormatDMSLongitude(Me.Longitude.Value))
        End If

        If Not String.IsNullOrEmpty(explicitName) Then Return explicitName

        Return "Unknown"
      End Function
#End Region

#Region "Constructors"
      Public Sub New()
        MyBase.New()
        ' Every Attributes instance gets this same fixed runtime id, matching the single anchor a
        ' document holds.
        Me.RuntimeId = CType(New Guid("03B53031-A1E8-4DFD-94CC-0320B8AD9002"), ModelContentId)
      End Sub
#End Region

#Region "Rhino.DocObjects.EarthAnchorPoint Compatibility"
      ''' <summary>
      ''' Stored as the degree value divided by Trigonometry.Degrees, after WrapDegrees90. The
      ''' getter multiplies back, so a value read back may differ from the value set if it was out
      ''' of range.
      ''' </summary>
      Public Property Latitude As Double?
        Get
          Return If(Not _LatitudeAngle Is Nothing, _LatitudeAngle * Trigonometry.Degrees, Nothing)
        End Get
        Set(ByVal value As Double?)
          _LatitudeAngle = If(Not value Is Nothing, New Double?(Trigonometry.WrapDegrees90(value.Value) / Trigonometry.Degrees), Nothing)
        End Set
      End Property
      Friend _LatitudeAngle As Double?

      Public Property Longitude As Double?
        Get
          Return If(Not _LongitudeAngle Is Nothing, _LongitudeAngle * Trigonometry.Degrees, Nothing)
        End Get
        Set(ByVal value As Double?)
          ' Round-trips the degree fraction through SinPi and CosPi and back through Atan2Pi. This
          ' keeps only the direction of the angle, not how many whole turns it includes.
          _LongitudeAngle = If(Not value Is Nothing, New Double?(Trigonometry.Atan2Pi(Trigonometry.SinPi(value.Value / Trigonometry.Degrees), Trigonometry.CosPi(value.Value / Trigonometry.Degrees))), Nothing)
        End Set
      End Property
      Friend _LongitudeAngle As Double?

      ''' <summary>
      ''' Elevation and its coordinate system are stored as given, with no normalization.
      ''' </summary>
      Public Property Elevation As Double?
      Public Property ElevationCoordinateSystem As EarthCoordinateSystem?
      Public Property ModelCompass As Plane?
#End Region

      ''' <summary>
      ''' Wraps these attributes as model content, which is the route the widening operator uses.
      ''' </summary>
      Public Overrides Function ToModelData() As ModelData
        Return New ModelEarthAnchorPoint(Me)
      End Function

      ''' <summary>
      ''' A null anchor gives Nothing. The ModelLocationIsSet and EarthLocationIsSet checks decide
      ''' which parts are filled, and all earth values (latitude, longitude, elevation, coordinate
      ''' system) depend only on the second check. Latitude and longitude pass through their
      ''' setters, so they are normalized on the way in.
      ''' </summary>
      Friend Shared Shadows Function From(ByVal anchorPoint As EarthAnchorPoint) As Attributes
        If anchorPoint Is Nothing Then Return Nothing
        Dim compass As Vector3d = Nothing
        anchorPoint.GetEarthAnchorPlane(compass)
        Dim modelLocationSet As Boolean = anchorPoint.ModelLocationIsSet()
        Dim earthLocationSet As Boolean = anchorPoint.EarthLocationIsSet()
        Return New Attributes With {
          .Path = anchorPoint.Name,
          .Notes = anchorPoint.Description,
          .ModelCompass = If(Not modelLocationSet, New Nullable(Of Plane)(), New Nullable(Of Plane)(anchorPoint.GetModelCompass())),
          .Latitude = If(Not earthLocationSet, New Nullable(Of Double)(), New Nullable(Of Double)(anchorPoint.EarthBasepointLatitude)),
          .Longitude = If(Not earthLocationSet, New Nullable(Of Double)(), New Nullable(Of Double)(anchorPoint.EarthBasepointLongitude)),
          .Elevation = If(Not earthLocationSet, New Nullable(Of Double)(), New Nullable(Of Double)(anchorPoint.EarthBasepointElevation)),
          .ElevationCoordinateSystem = If(Not earthLocationSet, New Nullable(Of EarthCoordinateSystem)(), New Nullable(Of EarthCoordinateSystem)(anchorPoint.EarthBasepointElevationCoordinateSystem))
        }
      End Function

#Region "Serialization"

      ''' <summary>
      ''' The base data is written first, and a failure there stops the write. Values are stored
      ''' under their property names, with latitude and longitude in degrees.
      ''' </summary>
      Protected Overrides Function WriteData(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then Return False
        ModelData.Write(writer, NameOf(ModelCompass), Me.ModelCompass)
        ModelData.Write(writer, NameOf(Latitude), Me.Latitude)
        ModelData.Write(writer, NameOf(Longitude), Me.Longitude)
        ModelData.Write(writer, NameOf(Elevation), Me.Elevation)
        ModelData.Write(writer, NameOf(ElevationCoordinateSystem), Me.ElevationCoordinateSystem)
        Return True
      End Function
      ''' <summary>
      ''' Reads the same keys in the same order as WriteData. Latitude and longitude go back through
      ''' their setters, so stored degrees are normalized again.
      ''' </summary>
      Protected Overrides Function ReadData(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False
        ModelData.Read(reader, NameOf(ModelCompass), Me.ModelCompass)
        ModelData.Read(reader, NameOf(Latitude), Me.Latitude)
        ModelData.Read(reader, NameOf(Longitude), Me.Longitude)
        ModelData.Read(reader, NameOf(Elevation), Me.Elevation)
        ModelData.Read(reader, NameOf(ElevationCoordinateSystem), Me.ElevationCoordinateSystem)
        Return True
      End Function
#End Region

    End Class

#End Region

  End Class
End Namespace
