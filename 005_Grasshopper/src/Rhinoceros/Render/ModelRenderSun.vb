' Models the render sun as Grasshopper content whose Attributes keep every setting as a plain
' nullable value, with angles in degrees. GetSun copies those values onto a Rhino Sun, switching
' its manual mode so each group is written in the matching mode. ToLight and ToTexture turn the
' values into a light or a physical sky texture. The preview places a sprite one astronomical unit
' from the document's earth anchor along the light direction. The nested enabler maps the single
' document sun to one fixed id and pulls it from, or pushes changes into, the document's render
' settings.
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Render
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Linq
Imports GH_IO
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Render
  ''' <summary>
  ''' Represents the Rhino render Sun.
  ''' </summary>
  <TypeName("Render Sun")>
  <TypeDescription("Rhino sun")>
  Public NotInheritable Class ModelRenderSun
    Inherits ModelContent
    Implements Kernel.IGH_PreviewData

    Public Shadows Function ToAttributes() As Attributes
      Return DirectCast(Attribs.Clone(), Attributes)
    End Function
#Region "content"
    ''' <summary>
    ''' DirectCast needs the base to hold sun Attributes; any other attribute type throws.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set
        MyBase.Attribs = Value
      End Set
    End Property
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property
    ''' <summary>
    ''' Attribute set shared by every instance made with the parameterless constructor.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes

    ''' <summary>
    ''' These forwarders return the Attributes values unchanged; Nothing means the value is not set.
    ''' </summary>
    Public ReadOnly Property Enabled As Boolean?
      Get
        Return Attribs.Enabled
      End Get
    End Property
    Public ReadOnly Property Intensity As Double?
      Get
        Return Attribs.Intensity
      End Get
    End Property
    Public ReadOnly Property Manual As Boolean?
      Get
        Return Attribs.Manual
      End Get
    End Property
    Public ReadOnly Property North As Double?
      Get
        Return Attribs.North
      End Get
    End Property
    Public ReadOnly Property Azimuth As Double?
      Get
        Return Attribs.Azimuth
      End Get
    End Property
    Public ReadOnly Property Altitude As Double?
      Get
        Return Attribs.Altitude
      End Get
    End Property
    ''' <summary>
    ''' Computed by Attributes from azimuth and altitude, so it is Nothing unless both are set.
    ''' </summary>
    Public ReadOnly Property Direction As Vector3d?
      Get
        Return Attribs.Direction
      End Get
    End Property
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
    Public ReadOnly Property [DateTime] As Date?
      Get
        Return Attribs.DateTime
      End Get
    End Property
    Public ReadOnly Property TimeZone As Double?
      Get
        Return Attribs.TimeZone
      End Get
    End Property
    Public ReadOnly Property DaylightSavingEnabled As Boolean?
      Get
        Return Attribs.DaylightSavingEnabled
      End Get
    End Property
    Public ReadOnly Property DaylightSavingMinutes As Integer?
      Get
        Return Attribs.DaylightSavingMinutes
      End Get
    End Property
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub
    Protected Friend Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub
#End Region
#Region "default"
    ''' <summary>
    ''' Only Enabled and Intensity are set; its Id is the single id the enabler gives the document
    ''' sun.
    ''' </summary>
    Friend Shared Property [Default] As ModelRenderSun = New Attributes With {
      .Enabled = True,
      .Intensity = 1.0
    }
    Friend Shared ReadOnly Property J2000Epoch As New Date(2000, 1, 1, 12, 0, 0)
    ''' <summary>
    ''' The active document's sun; with no document, the full fallback: equator, prime meridian,
    ''' zone 0, no daylight saving and J2000 noon.
    ''' </summary>
    Friend Shared ReadOnly Property Active As ModelRenderSun
      Get
        Dim document As Rhino.RhinoDoc = Instances.ActiveRhinoDoc
        ' Read on each call, so the result follows the currently active document.
        If document IsNot Nothing Then Return Attributes.From(document)
        Return New Attributes With {.Enabled = True, .Intensity = 1.0, .North = 90.0, .Latitude = 0.0, .Longitude = 0.0, .TimeZone = 0.0, .DaylightSavingEnabled = False, .DaylightSavingMinutes = 0, .DateTime = J2000Epoch}
      End Get
    End Property
#End Region
    Public Shared Widening Operator CType(attributes As Attributes) As ModelRenderSun
      Return If(attributes Is Nothing, Nothing, New ModelRenderSun(attributes))
    End Operator
    Public Shared Shadows Function Cast(source As Object) As ModelRenderSun
      ' Nothing is handled before GetType is called on the source.
      If source Is Nothing Then Return Nothing
      Dim sun = ModelContent.Cast(Of Attributes, ModelRenderSun)(source)
      ' Content that casts through the base to sun attributes wins before the light check.
      If sun IsNot Nothing Then Return sun
      If GetType(GH_Light).IsAssignableFrom(source.GetType) Then
        Dim light = DirectCast(source, GH_Light).Value
        ' Lights that are not sun lights give Nothing.
        If Not light.IsSunLight Then Return Nothing
        ' Manual is a plain flag here. Direction is assigned while North is still unset, so the
        ' derived azimuth gets no north adjustment.
        Return New Attributes With {
          .Enabled = light.IsEnabled,
          .Manual = True,
          .Direction = light.Direction
        }
      End If
      Return Nothing
    End Function
    ''' <summary>
    ''' Copies every set value onto the given sun. Geographic values and the date are written with
    ''' manual control off, and azimuth and altitude with it on. The mode ends as Manual when that
    ''' is set, otherwise as the sun had it on entry.
    ''' </summary>
    Private Sub GetSun(sun As Rhino.Render.Sun)
      Dim wasManual As Boolean = sun.ManualControlOn
      If Enabled IsNot Nothing Then sun.Enabled = CBool(Enabled)
      If Intensity IsNot Nothing Then sun.Intensity = CDbl(Intensity)
      If North IsNot Nothing Then sun.North = CDbl(North)
      sun.ManualControlOn = False
      If Latitude IsNot Nothing Then sun.Latitude = CDbl(Latitude)
      If Longitude IsNot Nothing Then sun.Longitude = CDbl(Longitude)
      If TimeZone IsNot Nothing Then sun.TimeZone = CDbl(TimeZone)
      If DaylightSavingEnabled IsNot Nothing Then sun.DaylightSavingOn = CBool(DaylightSavingEnabled)
      If DaylightSavingMinutes IsNot Nothing Then sun.DaylightSavingMinutes = CInt(DaylightSavingMinutes)
      ' The date goes to SetDateTime as Local with no year clamping or zone conversion.
      If [DateTime] IsNot Nothing Then sun.SetDateTime(CDate([DateTime]), DateTimeKind.Local)
      sun.ManualControlOn = True
      If Azimuth IsNot Nothing Then sun.Azimuth = CDbl(Azimuth)
      If Altitude IsNot Nothing Then sun.Altitude = CDbl(Altitude)
      ' With Manual unset, a sun that entered in manual mode leaves in manual mode, even though
      ' the date was also written.
      sun.ManualControlOn = If(Manual, wasManual)
    End Sub
    Friend Function ToLight() As Rhino.Geometry.Light
      ' A fresh default sun receives this content's values and is disposed once its light has been
      ' taken.
      Using sun = New Rhino.Render.Sun
        GetSun(sun)
        Dim light = sun.Light
        light.Name = If(Me.Path.ToString(), String.Empty)
        Dim units = New ModelUnitSystem(ActiveSpace.ModelSpace, Instances.ActiveRhinoDoc)
        Dim sunUnits = New ModelUnitSystem.Value(Rhino.UnitSystem.AstronomicalUnits, Nothing)
        ' Meters per astronomical unit divided by meters per model unit gives model units per
        ' astronomical unit: about 1.496e11 for a model in meters, or 1.496e8 in kilometers.
        Dim factor = sunUnits.MetersPerUnit / units.MetersPerUnit
        ' Without an active document the world origin serves as the anchor.
        Dim sunPoint = If(Instances.ActiveRhinoDoc IsNot Nothing, Instances.ActiveRhinoDoc.EarthAnchorPoint.ModelBasePoint,
                                Point3d.Origin)
        ' Subtracting the direction moves from the anchor back toward the sun.
        light.Location = sunPoint - light.Direction * factor
        Return light
      End Using
    End Function
    Friend Function ToTexture() As Rhino.Render.RenderTexture
      Dim texture = CType(Rhino.Render.RenderContentType.NewContentFromTypeId(ContentUuids.PhysicalSkyTextureType), Rhino.Render.RenderTexture)
      texture.Name = Me.DisplayName
      ' show-sun is true when Enabled is unset, and the date is written only when present.
      texture.Fields.Set("show-sun", If(Enabled, True))
      If [DateTime] IsNot Nothing Then texture.Fields.Set("date", CDate([DateTime]))
      Dim latLong = Vector2d.Zero
      ' Latitude goes to X and longitude to Y, each 0 when unset.
      If Latitude IsNot Nothing Then latLong.X = CDbl(Latitude)
      If Longitude IsNot Nothing Then latLong.Y = CDbl(Longitude)
      texture.Fields.Set("latlong", latLong)
      Return texture
    End Function

#Region "preview"
    Private ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements Kernel.IGH_PreviewData.ClippingBox
      Get
        ' Bounds of all objects in the active document, or an empty box when the object table is
        ' Nothing.
        Return If(Instances.ActiveRhinoDoc.Objects?.BoundingBox, Rhino.Geometry.BoundingBox.Empty)
      End Get
    End Property
    Private Sub DrawViewportWires(args As Kernel.GH_PreviewWireArgs) Implements Kernel.IGH_PreviewData.DrawViewportWires
      ' Selection is inferred from wire thickness: anything thicker than the pipeline's default
      ' curve thickness counts as selected. A default of 1 with wires drawn at 2 therefore shows
      ' the handle.
      Call Draw(args.Pipeline, args.Color, args.Thickness, args.Thickness > args.Pipeline.DefaultCurveThickness)
    End Sub
    ''' <summary>
    ''' Draws nothing; the sun appears only in the wire pass.
    ''' </summary>
    Private Sub DrawViewportMeshes(args As Kernel.GH_PreviewMeshArgs) Implements Kernel.IGH_PreviewData.DrawViewportMeshes
    End Sub
    Private Sub Draw(pipeline As Rhino.Display.DisplayPipeline, wireColor As Color, wireThickness As Integer, selected As Boolean)
      ' The Finally pops the pushed identity transform on every exit, including the early Returns.
      Try
        pipeline.PushModelTransform(Rhino.Geometry.Transform.Identity)
        Dim viewport = pipeline.Viewport
        ' Prefers the document of the view being drawn and falls back to the active document.
        Dim doc = If(viewport.ParentView?.Document, Instances.ActiveRhinoDoc)
        If doc Is Nothing Then Return
        Dim Units = New ModelUnitSystem(ActiveSpace.ModelSpace, doc)
        Dim sunUnits = New ModelUnitSystem.Value(Rhino.UnitSystem.AstronomicalUnits, Nothing)
        Dim factor = sunUnits.MetersPerUnit / Units.MetersPerUnit
        Dim frustum As Plane = Plane.Unset
        ' No near plane means the behind-camera test cannot be made, so nothing is drawn.
        If Not viewport.GetFrustumNearPlane(frustum) Then Return
        Dim screenPortLeft As Integer
        Dim screenPortRight As Integer
        Dim screenPortOther As Integer
        ' Only the left and right edges are used; the other four outputs go to one throwaway
        ' variable.
        viewport.GetScreenPort(screenPortLeft, screenPortRight, screenPortOther, screenPortOther, screenPortOther, screenPortOther)
        Dim perspective = viewport.IsPerspectiveProjection
        Dim projScale = pipeline.DpiScale
        Dim clip = pipeline.GetOpenGLWorldToClip(False)
        ' The 16 values are column-major: clip(4) to clip(7) fill column 1, and clip(12) to
        ' clip(14) become the translation column M03, M13 and M23.
        Dim glToScreen = New Transform With {
            .M00 = CDbl(clip(0)),
            .M01 = CDbl(clip(4)),
            .M02 = CDbl(clip(8)),
            .M03 = CDbl(clip(12)),
            .M10 = CDbl(clip(1)),
            .M11 = CDbl(clip(5)),
            .M12 = CDbl(clip(9)),
            .M13 = CDbl(clip(13)),
            .M20 = CDbl(clip(2)),
            .M21 = CDbl(clip(6)),
            .M22 = CDbl(clip(10)),
            .M23 = CDbl(clip(14)),
            .M30 = CDbl(clip(3)),
            .M31 = CDbl(clip(7)),
            .M32 = CDbl(clip(11)),
            .M33 = CDbl(clip(15))
        }
        Dim screenToGl As Transform
        ' The inverse brings screen-space points with adjusted depth back into world space.
        glToScreen.TryGetInverse(screenToGl)
        ' The light is rebuilt through ToLight for each draw and disposed afterwards.
        Using light = ToLight()


          Dim earthScale = 1.0
          Dim lightPosition = doc.EarthAnchorPoint.ModelBasePoint
          ' One astronomical unit in model units, the same distance ToLight uses.
          Dim lightScale = earthScale * factor
          Dim lightColor = light.Diffuse
          Dim direction = (light.Direction): direction.Unitize()


          ' Direction (0, 0, -1) with a factor of 1000 gives a point 1000 units above the anchor.
          Dim worldPt = lightPosition - direction * lightScale
          Dim dist2 = frustum.DistanceTo(worldPt)
          ' A positive signed distance from the near plane ends the draw without a sprite.
          If dist2 > 0.0 Then Return

          Dim glPt = glToScreen * worldPt
          ' Same screen x and y with depth capped by Math.Min; points already nearer keep their
          ' own depth.
          worldPt = screenToGl * New Point3d(glPt.X, glPt.Y, Math.Min(glPt.Z, 0.9999998807907104))

          Dim screenSize_2d = Double.NaN
          ' No world-to-screen scale at that point means no sprite.
          If Not viewport.GetWorldToScreenScale(worldPt, screenSize_2d) Then Return

          screenSize_2d /= projScale
          ' About a tenth of the port width times the DPI scale: 1000 pixels at scale 1 gives 100,
          ' and a 100 mm lens in perspective doubles it to 200.
          Dim screenSize = projScale * (screenPortRight - screenPortLeft) * 0.1
          If perspective Then screenSize *= viewport.Camera35mmLensLength / 50.0

          pipeline.DrawSprite(FuzzySprite, worldPt, CSng(screenSize), Color.FromArgb(240, lightColor), False)


          If selected Then
            ' Recomputed with a slightly smaller depth cap than the sprite's point.
            worldPt = screenToGl * New Point3d(glPt.X, glPt.Y, Math.Min(glPt.Z, 0.9999998211860657))
            ' Handle size is a tenth of the sprite, drawn in the wire colour and thickness.
            pipeline.DrawPoint(worldPt, Rhino.Display.PointStyle.ActivePoint, wireColor, Color.Empty, CSng(screenSize * 0.1), CSng(wireThickness), 0, 0, True, True)
          End If
        End Using

      Finally
        pipeline.PopModelTransform()
      End Try
    End Sub
    ''' <summary>
    ''' Loaded once for the type and shared by every sun preview.
    ''' </summary>
    Private Shared ReadOnly FuzzySprite As New Rhino.Display.DisplayBitmap(My.Resources.Res_ObjectIcons.FuzzySprite_64x64)
#End Region
    ''' <summary>
    ''' Registered when the type is initialized, mapping Rhino's Sun type to the nested enabler.
    ''' </summary>
    Friend Shared ReadOnly SharedContentEnabler As Rhinoceros.ModelContentEnabler = Rhinoceros.ModelContentEnabler.Add(Of ModelContentEnabler)(GetType(Rhino.Render.Sun), New ModelContentEnabler())
    Friend Overrides ReadOnly Property ContentEnabler As Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property

    ''' <summary>
    ''' Left empty because a sun refers to no other model content.
    ''' </summary>
    Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
    End Sub

    Friend Class ModelContentEnabler
      Inherits ModelContent.ModelContentEnabler(Of ModelRenderSun, Rhino.Render.Sun)
      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return Rhinoceros.ContentType.None
        End Get
      End Property

      Protected Overrides Function SubId(content As Rhino.Render.Sun) As Guid
        ' Every Rhino sun gets Default's id, so a document holds exactly one sun as far as this
        ' enabler is concerned.
        Return [Default].Id.Value
      End Function
      Protected Overrides Function SubPullContent(reference As ModelContentId) As ModelRenderSun
        ' Only the sun id resolves; the Attributes read from the document become content through
        ' the widening conversion.
        Return If(reference.ContentId <> [Default].Id,
                  Nothing,
                  Attributes.From(reference.Document))
      End Function

      Protected Overrides Function SubPushContent(modelContent As ModelRenderSun, context As PushContentContext, ByRef externalId As String) As Boolean
        Dim canAdd = context.Permisions.HasFlag(PushContentPermissions.Add)
        Dim canModify = context.Permisions.HasFlag(PushContentPermissions.Modify)

        Dim runtimeId = modelContent.RuntimeId(context.Target)

        ' With Find and Modify allowed, a known runtime id other than the sun id refuses the push.
        If context.Permisions.HasFlag(PushContentPermissions.Find) AndAlso
           canModify AndAlso
           runtimeId IsNot Nothing AndAlso
           runtimeId.Value <> [Default].Id Then Return False
        ' Nothing is written unless Add or Modify is allowed, and each value is copied only when
        ' set and different.
        If canAdd OrElse canModify Then
          Dim sun = context.Target.RenderSettings.Sun
          If modelContent.Enabled IsNot Nothing AndAlso modelContent.Enabled <> sun.Enabled Then
            sun.Enabled = CBool(modelContent.Enabled)
          End If
          If modelContent.Intensity IsNot Nothing AndAlso modelContent.Intensity <> sun.Intensity Then
            sun.Intensity = CDbl(modelContent.Intensity)
          End If
          If modelContent.North IsNot Nothing AndAlso modelContent.North <> sun.North Then
            sun.North = CDbl(modelContent.North)
          End If
          ' The final mode is fixed before any write: Manual when set, otherwise the document's
          ' current mode.
          Dim manualControl = If(modelContent.Manual, sun.ManualControlOn)
          If modelContent.Azimuth IsNot Nothing AndAlso modelContent.Azimuth <> sun.Azimuth Then
            ' Azimuth and altitude are written with manual control on; the geographic and time
            ' values that follow are written with it off.
            sun.ManualControlOn = True
            sun.Azimuth = CDbl(modelContent.Azimuth)
          End If
          If modelContent.Altitude IsNot Nothing AndAlso modelContent.Altitude <> sun.Altitude Then
            sun.ManualControlOn = True
            sun.Altitude = CDbl(modelContent.Altitude)
          End If
          If modelContent.Latitude IsNot Nothing AndAlso modelContent.Latitude <> sun.Latitude Then
            sun.ManualControlOn = False
            sun.Latitude = CDbl(modelContent.Latitude)
          End If
          If modelContent.Longitude IsNot Nothing AndAlso modelContent.Longitude <> sun.Longitude Then
            sun.ManualControlOn = False
            sun.Longitude = CDbl(modelContent.Longitude)
          End If
          ' The date is compared with the sun's local date and is written before the zone and
          ' saving values that follow are updated.
          If modelContent.DateTime IsNot Nothing AndAlso modelContent.DateTime <> sun.GetDateTime(DateTimeKind.Local) Then
            sun.ManualControlOn = False
            Dim dt = CDate(modelContent.DateTime)
            ' The year is clamped to 1971 through 2105 and fractions of a second are dropped:
            ' 1950-06-21 12:00:00.5 becomes 1971-06-21 12:00:00.
            dt = New Date(Rhino.RhinoMath.Clamp(dt.Year, 1971, 2105), dt.Month, dt.Day, dt.Hour, dt.Minute, dt.Second)
            sun.SetDateTime(dt, DateTimeKind.Local)
          End If
          If modelContent.TimeZone IsNot Nothing AndAlso modelContent.TimeZone <> sun.TimeZone Then
            sun.ManualControlOn = False
            sun.TimeZone = CDbl(modelContent.TimeZone)
          End If
          If modelContent.DaylightSavingEnabled IsNot Nothing AndAlso modelContent.DaylightSavingEnabled <> sun.DaylightSavingOn Then
            sun.ManualControlOn = False
            sun.DaylightSavingOn = CBool(modelContent.DaylightSavingEnabled)
          End If
          If modelContent.DaylightSavingMinutes IsNot Nothing AndAlso modelContent.DaylightSavingMinutes <> sun.DaylightSavingMinutes Then
            sun.ManualControlOn = False
            sun.DaylightSavingMinutes = CInt(modelContent.DaylightSavingMinutes)
          End If
          ' Restores the mode chosen before the writes. A manual sun with Manual unset whose
          ' latitude changes is switched off for that write and back on here.
          If manualControl <> sun.ManualControlOn Then sun.ManualControlOn = manualControl
        End If

        ' Reports the fixed sun id and returns True whenever the id check passed, even when
        ' nothing was allowed to be written.
        externalId = [Default].Id.ToString
        Return True
      End Function
    End Class
    ''' <summary>
    ''' Plain nullable values with angles in degrees; Direction is the only computed property.
    ''' </summary>
    Public NotInheritable Class Attributes
      Inherits ModelContent.Attributes
      Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)
#Region "override"
      Public Overrides Function ToDetails() As String
        Dim details As New List(Of String)
        Return String.Join(Environment.NewLine, details.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) "  " & x))
      End Function
      Public Overrides Function ToString() As String
        Dim identity = If(Me.Path.IsDefaultOrEmpty, "Sun", CStr(Me.Path))
        ' Manual explicitly False shows the time, such as "Sun 14:05", or the base text when no
        ' date is set. A manual sun, or one with Manual unset, shows its altitude, such as "Sun
        ' ∠30.0°".
        If Manual IsNot Nothing AndAlso CBool(Manual) = False Then
          If DateTime IsNot Nothing Then
            Return $"{identity} {CDate(DateTime).Hour:00}:{CDate(DateTime).Minute:00}"
          End If
          Return MyBase.ToString()
        End If
        If Altitude IsNot Nothing Then
          Return $"{identity} ∠{CDbl(Altitude):0.0}°"
        End If
        Return MyBase.ToString()
      End Function
#End Region
      Public Sub New()
        ' Every instance gets the same fixed runtime id and the path "Sun".
        Me.RuntimeId = CType(New Guid("62EE2CF6-B855-4549-A277-E2BBF609F328"), ModelContentId)
        Me.Path = "Sun"
      End Sub
#Region "properties"
      Public Property Enabled As Boolean?
      Public Property Intensity As Double?
      ''' <summary>
      ''' A stored flag, independent of Azimuth and Altitude; assigning those or Direction leaves it
      ''' unchanged.
      ''' </summary>
      Public Property Manual As Boolean?
      Public Property North As Double?
      Public Property Azimuth As Double?
      Public Property Altitude As Double?
      Public Property Direction As Vector3d?
        Get
          ' Needs both azimuth and altitude; either one missing gives Nothing.
          If Azimuth Is Nothing OrElse Altitude Is Nothing Then Return Nothing
          Dim azimuthAngle = Rhino.RhinoMath.ToRadians(CDbl(Me.Azimuth))
          Dim altitudeAngle = Rhino.RhinoMath.ToRadians(CDbl(Me.Altitude))
          If Me.North IsNot Nothing Then
            azimuthAngle += Math.PI / 2 - CDbl(Me.North)
          End If
          ' Points from the sun toward the ground: azimuth 90 and altitude 0 with North unset give
          ' (-1, 0, 0).
          Return New Vector3d(-Math.Cos(altitudeAngle) * Math.Sin(azimuthAngle), -Math.Cos(altitudeAngle) * Math.Cos(azimuthAngle), -Math.Sin(altitudeAngle))
        End Get
        Set
          ' Nothing clears both angles.
          If Value Is Nothing Then
            Azimuth = Nothing
            Altitude = Nothing
          Else
            Dim vector = Value.Value
            Dim altitudeAngle = Math.Asin(-vector.Z)
            Dim x = vector.X / -Math.Cos(altitudeAngle)
            Dim y = vector.Y / -Math.Cos(altitudeAngle)
            ' (-1, 0, 0) gives altitude 0, x = 1 and y = 0, so atan2 yields 90 degrees, matching
            ' the getter example.
            Dim azimuthAngle = Math.Atan2(x, y)
            ' Negative results are moved into 0 to 360 degrees, so an atan2 of -90 degrees becomes
            ' 270.
            If azimuthAngle < 0 Then azimuthAngle += 2 * Math.PI
            If Me.North IsNot Nothing Then
              azimuthAngle -= (Math.PI / 2 - CDbl(Me.North))
            End If
            ' Only Azimuth and Altitude are stored; Manual is left as it was.
            Me.Azimuth = Rhino.RhinoMath.ToDegrees(azimuthAngle)
            Me.Altitude = Rhino.RhinoMath.ToDegrees(altitudeAngle)
          End If
        End Set
      End Property
      Public Property Latitude As Double?
      Public Property Longitude As Double?
      Public Property [DateTime] As Date?
      Public Property TimeZone As Double?
      Public Property DaylightSavingEnabled As Boolean?
      Public Property DaylightSavingMinutes As Integer?
#End Region

      Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
        ' XOR of the base hash and every stored value. Direction is left out because it is
        ' computed from the others.
        Return MyBase.GetHashCode(comparer) Xor
               comparer.GetHashCode(Enabled) Xor
               comparer.GetHashCode(Intensity) Xor
               comparer.GetHashCode(Manual) Xor
               comparer.GetHashCode(North) Xor
               comparer.GetHashCode(Azimuth) Xor
               comparer.GetHashCode(Altitude) Xor
               comparer.GetHashCode(Latitude) Xor
               comparer.GetHashCode(Longitude) Xor
               comparer.GetHashCode(TimeZone) Xor
               comparer.GetHashCode([DateTime]) Xor
               comparer.GetHashCode(DaylightSavingEnabled) Xor
               comparer.GetHashCode(DaylightSavingMinutes)
      End Function
      Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        ' An object that is not sun Attributes reaches Equivalents as Nothing through TryCast.
        Return Equivalents(TryCast(other, ModelRenderSun.Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function
      Private Function IEquatableEquals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function
      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean
        ' Compares the same values as the hash, stopping at the first one that differs.
        If Not MyBase.Equivalents(other, comparer) Then Return False
        If Not comparer.Equivalents(Enabled, other.Enabled) Then Return False
        If Not comparer.Equivalents(Intensity, other.Intensity) Then Return False
        If Not comparer.Equivalents(Manual, other.Manual) Then Return False
        If Not comparer.Equivalents(North, other.North) Then Return False
        If Not comparer.Equivalents(Azimuth, other.Azimuth) Then Return False
        If Not comparer.Equivalents(Altitude, other.Altitude) Then Return False
        If Not comparer.Equivalents(Latitude, other.Latitude) Then Return False
        If Not comparer.Equivalents(Longitude, other.Longitude) Then Return False
        If Not comparer.Equivalents(TimeZone, other.TimeZone) Then Return False
        If Not comparer.Equivalents(DateTime, other.DateTime) Then Return False
        If Not comparer.Equivalents(DaylightSavingEnabled, other.DaylightSavingEnabled) Then Return False
        If Not comparer.Equivalents(DaylightSavingMinutes, other.DaylightSavingMinutes) Then Return False
        Return True
      End Function
      Private Function IEquivatable_Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return Equivalents(other, comparer)
      End Function

      Friend Shared Function From(document As Rhino.RhinoDoc) As Attributes
        ' No document gives Nothing; otherwise the document's render sun is read.
        Return If(document Is Nothing, Nothing, From(document.RenderSettings.Sun))
      End Function
      Friend Shared Function From(sun As Rhino.Render.Sun) As Attributes
        ' Copies azimuth and altitude whatever the sun's mode, and the date as the sun's local
        ' date.
        Return New ModelRenderSun.Attributes() With {
.Enabled = sun.Enabled,
.Intensity = sun.Intensity,
.Manual = sun.ManualControlOn,
.North = sun.North,
.Azimuth = sun.Azimuth,
.Altitude = sun.Altitude,
.Latitude = sun.Latitude,
.Longitude = sun.Longitude,
.DateTime = sun.GetDateTime(DateTimeKind.Local),
.TimeZone = sun.TimeZone,
.DaylightSavingEnabled = sun.DaylightSavingOn,
.DaylightSavingMinutes = sun.DaylightSavingMinutes
}
      End Function
      Friend Shared Function From(light As Rhino.Geometry.Light) As Attributes
        ' A temporary manual sun takes the light's direction as its vector so the sun fills in
        ' azimuth and altitude.
        Dim sun = New Rhino.Render.Sun() With {
.Enabled = light.IsEnabled,
.Intensity = light.Intensity,
.ManualControlOn = True,
.Vector = light.Direction
}
        ' The temporary sun is disposed after its values have been read.
        Using sun
          Return From(sun)
        End Using
      End Function

#Region "IO"
      ''' <summary>
      ''' Degree values are written under fixed key names, and ReadData reads the same keys back
      ''' into the same properties.
      ''' </summary>
      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
        MyBase.WriteData(writer)
        ModelData.Write(writer, "Enabled", Me.Enabled)
        ModelData.Write(writer, "Intensity", Me.Intensity)
        ModelData.Write(writer, "Manual", Me.Manual)
        ModelData.Write(writer, "North", Me.North)
        ModelData.Write(writer, "Azimuth", Me.Azimuth)
        ModelData.Write(writer, "Altitude", Me.Altitude)
        ModelData.Write(writer, "Latitude", Me.Latitude)
        ModelData.Write(writer, "Longitude", Me.Longitude)
        ModelData.Write(writer, "DateTime", Me.DateTime)
        ModelData.Write(writer, "TimeZone", Me.TimeZone)
        ModelData.Write(writer, "DaylightSavingEnabled", Me.DaylightSavingEnabled)
        ModelData.Write(writer, "DaylightSavingMinutes", Me.DaylightSavingMinutes)
        Return True
      End Function
      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        MyBase.ReadData(reader)
        ModelData.Read(reader, "Enabled", Me.Enabled)
        ModelData.Read(reader, "Intensity", Me.Intensity)
        ModelData.Read(reader, "Manual", Me.Manual)
        ModelData.Read(reader, "North", Me.North)
        ModelData.Read(reader, "Azimuth", Me.Azimuth)
        ModelData.Read(reader, "Altitude", Me.Altitude)
        ModelData.Read(reader, "Latitude", Me.Latitude)
        ModelData.Read(reader, "Longitude", Me.Longitude)
        ModelData.Read(reader, "DateTime", Me.DateTime)
        ModelData.Read(reader, "TimeZone", Me.TimeZone)
        ModelData.Read(reader, "DaylightSavingEnabled", Me.DaylightSavingEnabled)
        ModelData.Read(reader, "DaylightSavingMinutes", Me.DaylightSavingMinutes)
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
