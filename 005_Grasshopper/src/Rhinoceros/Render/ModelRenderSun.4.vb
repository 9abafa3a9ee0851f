' Wraps a set of sun attributes as Grasshopper model content. Every public property forwards to
' the Attributes object held by the base class, so the wrapper keeps no sun state of its own. Cast
' turns Grasshopper lights, vectors and times into sun attributes, and ToTexture feeds render
' output. Draw previews the sun as a sprite placed one astronomical unit from the document's earth
' anchor. The nested enabler ties content to the one render sun of a Rhino document: it pulls that
' sun by a fixed id and pushes only values that are set and differ from what the document already
' holds.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Utility
Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Render
Imports System.Drawing

Namespace Grasshopper.Rhinoceros.Render
  <TypeName("Render Sun")>
  <TypeDescription("Rhino sun")>
  Partial Public NotInheritable Class ModelRenderSun
    Inherits ModelContent
    Implements IGH_PreviewData

#Region "Constructor"
#Region "Core"
    ''' <summary>
    ''' Shared attribute set with every nullable sun value unset. It is handed to the parameterless
    ''' constructor and reported as DefaultAttributes.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes
    Public Shadows Function ToAttributes() As Attributes
      Return CType(Attribs.Clone, Attributes)
    End Function
    ''' <summary>
    ''' Narrows the base attribute object to the sun's Attributes type; CType throws if the base
    ''' holds any other attribute type.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return CType(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property
#End Region

#Region "Enabled"
    ''' <summary>
    ''' Each read-only property here returns the matching Attributes value unchanged, so Nothing
    ''' means "not set" rather than false or zero.
    ''' </summary>
    Public ReadOnly Property Enabled As Boolean?
      Get
        Return Attribs.Enabled
      End Get
    End Property
#End Region

#Region "Intensity"
    Public ReadOnly Property Intensity As Double?
      Get
        Return Attribs.Intensity
      End Get
    End Property
#End Region

#Region "Manual"
    Public ReadOnly Property Manual As Boolean?
      Get
        Return Attribs.Manual
      End Get
    End Property
#End Region

#Region "North"
    Public ReadOnly Property North As Double?
      Get
        Return Attribs.North
      End Get
    End Property
#End Region

#Region "Azimuth"
    Public ReadOnly Property Azimuth As Double?
      Get
        Return Attribs.Azimuth
      End Get
    End Property
#End Region

#Region "Altitude"
    Public ReadOnly Property Altitude As Double?
      Get
        Return Attribs.Altitude
      End Get
    End Property
#End Region

#Region "Direction"
    ''' <summary>
    ''' Computed by Attributes on each read. It is Nothing only for a non-manual sun that lacks
    ''' latitude, longitude or date.
    ''' </summary>
    Public ReadOnly Property Direction As Vector3d?
      Get
        Return Attribs.Direction
      End Get
    End Property
#End Region

#Region "Latitude"
    Public ReadOnly Property Latitude As Double?
      Get
        Return Attribs.Latitude
      End Get
    End Property
#End Region

#Region "Longitude"
    Public ReadOnly Property Longitude As Double?
      Get
        Return Attribs.Longitude
      End Get
    End Property
#End Region

#Region "Time Zone"
    Public ReadOnly Property TimeZone As Double?
      Get
        Return Attribs.TimeZone
      End Get
    End Property
#End Region

#Region "Daylight Saving Enabled"
    Public ReadOnly Property DaylightSavingEnabled As Boolean?
      Get
        Return Attribs.DaylightSavingEnabled
      End Get
    End Property
#End Region

#Region "Daylight Saving Minutes"
    Public ReadOnly Property DaylightSavingMinutes As Integer?
      Get
        Return Attribs.DaylightSavingMinutes
      End Get
    End Property
#End Region

#Region "Date Time"
    Public ReadOnly Property DateTime As System.DateTime?
      Get
        Return Attribs.DateTime
      End Get
    End Property
#End Region

    ''' <summary>
    ''' Uses the shared default attributes instead of allocating a new set.
    ''' </summary>
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub
    ''' <summary>
    ''' Wraps the given attributes directly; the widening conversion from Attributes goes through
    ''' here.
    ''' </summary>
    Protected Friend Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

#End Region

#Region "Defaults"
    ''' <summary>
    ''' Noon on 1 January 2000 with Kind Unspecified, so the date code treats it as civil time in
    ''' the sun's own zone. ToSun starts every new Rhino sun at this time through _Active.
    ''' </summary>
    Friend Shared ReadOnly Property J2000Epoch As New System.DateTime(2000, 1, 1, 12, 0, 0)

    ''' <summary>
    ''' Its Id is the one id the enabler gives every document sun. All values other than Enabled and
    ''' Intensity stay unset, so pushing it changes nothing else.
    ''' </summary>
    Friend Shared ReadOnly Property [Default] As ModelRenderSun = New Attributes With {.Enabled = True, .Intensity = 1.0} 'Default directional light: intensity = 1
    ''' <summary>
    ''' Fallback for when no document is open: equator, prime meridian, zone 0, no daylight saving,
    ''' north at 90 and the J2000 epoch. The Attributes initializer becomes a ModelRenderSun through
    ''' the widening operator.
    ''' </summary>
    Private Shared ReadOnly Property _Active As ModelRenderSun = New Attributes With {.Enabled = True, .Intensity = 1.0, .North = 90.0, .Latitude = 0.0, .Longitude = 0.0, .TimeZone = 0.0, .DaylightSavingEnabled = False, .DaylightSavingMinutes = 0, .DateTime = J2000Epoch}
    Friend Shared ReadOnly Property Active As ModelRenderSun
      Get
        ' Read on every call, so the result follows whichever document is active at that moment
        ' and its current render settings.
        Dim document As Rhino.RhinoDoc = Instances.ActiveRhinoDoc
        If document IsNot Nothing Then
          Return Attributes.From(document)
        Else
          Return _Active
        End If
      End Get
    End Property
#End Region

#Region "Conversion"
    Public Shared Widening Operator CType(attributes As Attributes) As ModelRenderSun
      ' Nothing maps to Nothing instead of to a wrapper around no attributes.
      Return If(attributes Is Nothing, Nothing, New ModelRenderSun(attributes))
    End Operator
    Public Shared Shadows Function Cast(source As Object) As ModelRenderSun
      ' Content that already is, or casts through the base to, sun attributes is returned first;
      ' the type checks run only when that gives Nothing.
      Dim sun = ModelContent.Cast(Of Attributes, ModelRenderSun)(source)
      If sun IsNot Nothing Then
        Return sun
      ElseIf GetType(GH_Light).IsAssignableFrom(source.GetType) Then
        Dim light = CType(source, GH_Light).Value
        ' Only sun lights convert; any other light falls through to the final Nothing.
        If light.IsSunLight Then
          ' Manual is set before Direction, so the Manual setter's default angles are replaced at
          ' once by angles taken from the light direction. A zero direction leaves those defaults
          ' in place.
          Return New Attributes With {.Enabled = light.IsEnabled, .Manual = True, .Direction = light.Direction}
        End If
      ElseIf GetType(GH_Vector).IsAssignableFrom(source.GetType) Then
        Dim vector = CType(source, GH_Vector).Value
        ' A bare vector is read as a manual sun direction and is always enabled.
        Return New Attributes With {.Enabled = True, .Manual = True, .Direction = vector}
      ElseIf GetType(GH_Time).IsAssignableFrom(source.GetType) Then
        Dim time = CType(source, GH_Time).Value
        ' A time becomes a sun positioned by date. Manual False clears any stored azimuth and
        ' altitude, so Direction stays Nothing until latitude and longitude are also set.
        Return New Attributes With {.Enabled = True, .Manual = False, .DateTime = time}
      End If
      Return Nothing
    End Function


#End Region

#Region "Methods"
    Friend Function ToTexture() As RenderTexture
      Dim texture = CType(RenderContentType.NewContentFromTypeId(ContentUuids.PhysicalSkyTextureType), RenderTexture)
      texture.Name = DisplayName
      ' show-sun falls back to true when Enabled is unset.
      texture.Fields.Set("show-sun", Enabled.GetValueOrDefault(True))
      ' Without a date the texture keeps whatever date it was created with.
      If DateTime.HasValue Then texture.Fields.Set("date", DateTime.Value)
      ' X carries latitude and Y carries longitude, each 0 when unset; latitude 52 with no
      ' longitude gives (52, 0).
      Dim latlong = Vector2d.Zero
      If Latitude.HasValue Then latlong.X = Latitude.Value
      If Longitude.HasValue Then latlong.Y = Longitude.Value
      texture.Fields.Set("latlong", latlong)
      Return texture
    End Function
#End Region

#Region "Draw"
    Private ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' Uses the bounds of all objects in the active document, or an empty box when the object
        ' table is Nothing.
        Return If(Instances.ActiveRhinoDoc.Objects?.BoundingBox, BoundingBox.Empty)
      End Get
    End Property
    Private Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      ' The sun is drawn only in the wire pass; the mesh pass draws nothing.
      Draw(args.Pipeline, args.Color, args.Thickness, args.Selected)
    End Sub
    Private Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub

    Private Sub Draw(pipeline As Rhino.Display.DisplayPipeline, wireColor As System.Drawing.Color, wireThickness As Integer, selected As Boolean)
      ' The Finally pops the transform pushed first, so every early Return inside still leaves the
      ' pipeline's transform stack balanced.
      Try
        ' Start with a clean transform, without object transform.
        pipeline.PushModelTransform(Rhino.Geometry.Transform.Identity)

        ' Get the active viewport in the display pipeline.
        Dim viewport As RhinoViewport = pipeline.Viewport
        ' Prefers the document of the view being drawn and falls back to the active document; with
        ' neither there is no earth anchor to place the icon by.
        Dim doc As RhinoDoc = If(viewport.ParentView?.Document, Instances.ActiveRhinoDoc)
        If doc Is Nothing Then Return

        Dim modelSpace As New ModelUnitSystem(ActiveSpace.ModelSpace, doc)
        ' Conversion between astronomical units and the model-space unit system, used as the
        ' icon's distance from the anchor.
        Dim scale As Double = ModelUnitSystem.Scale(New ModelUnitSystem.Value(UnitSystem.AstronomicalUnits, Nothing), modelSpace)

        ' Don't draw the light if it's behind the camera.
        Dim near_ As Plane = Plane.Unset
        ' Without a near plane the behind-camera test cannot be made, so nothing is drawn.
        If Not viewport.GetFrustumNearPlane(near_) Then Return

        ' Figure out how big the light's icon should be drawn.
        Dim portLeft, portRight, unused As Integer
        ' Only the left and right edges are kept; the other four outputs share one throwaway
        ' variable.
        viewport.GetScreenPort(portLeft, portRight, unused, unused, unused, unused)

        Dim isPerspective As Boolean = viewport.IsPerspectiveProjection
        Dim dpiScale As Single = pipeline.DpiScale

        ' Get a transform from value world to screen coordinates.
        ' Ideally DisplayPipeline.GetClippingPlaneEquations() would make this
        ' redundant, but I forgot how it works.
        Dim m = pipeline.GetOpenGLWorldToClip(False)
        ' m is read column by column: indices 0 to 3 fill column 0, so m(12), m(13) and m(14) land
        ' in M03, M13 and M23, the translation column of the Transform.
        Dim worldToScreen As New Transform With {
    .M00 = m(0), .M10 = m(1), .M20 = m(2), .M30 = m(3),
    .M01 = m(4), .M11 = m(5), .M21 = m(6), .M31 = m(7),
    .M02 = m(8), .M12 = m(9), .M22 = m(10), .M32 = m(11),
    .M03 = m(12), .M13 = m(13), .M23 = m(14), .M33 = m(15)}

        ' worldToScreen is also a linear tansform, so we can get from screen
        ' coordinates to world with its inverse.
        Dim screenToWorld As Transform
        worldToScreen.TryGetInverse(screenToWorld)

        ' The temporary light built from the attributes is disposed when drawing ends.
        Using light = Attribs.ToLight()

          ' Pick a spot along the light direction to draw an icon.
          Dim anchor As Point3d = doc.EarthAnchorPoint.ModelBasePoint
          ' The light direction points from the sun toward the scene, so subtracting it puts the
          ' icon on the sun's side of the anchor. A direction of (0, 0, -1) with a scale of 1000
          ' places the icon 1000 units straight above the anchor.
          Dim distance As Double = 1.0 * scale
          Dim lightColor As System.Drawing.Color = light.Diffuse
          Dim lightDirection As Vector3d = light.Direction
          ' Unitizing makes the icon's distance exactly one astronomical unit in model units,
          ' whatever length the light vector had.
          lightDirection.Unitize()

          ' Find the location of the icon.
          Dim iconPoint As Point3d = anchor - (lightDirection * distance)

          ' If the light is behind the camera, then don't draw it. I'm not
          ' entirely sure this code is correct, but I think it tests that
          ' iconPoint is forward from camera:
          '
          ' https://www.i-programmer.info/babbages-bag/492-plane.html?start=2
          If near_.DistanceTo(iconPoint) > 0 Then Return

          ' Find the location on the screen of the icon.
          Dim iconScreen As Point3d = worldToScreen * iconPoint

          ' Get exactly 1 unit along screen's z-axis away from the camera.
          iconPoint = screenToWorld * New Point3d(iconScreen.X, iconScreen.Y, Math.Min(iconScreen.Z, 0.9999998807907104))

          ' Find how many world units 1 pixel is at the iconPoint's depth.
          Dim modelScale As Double = Double.NaN
          ' iconPoint now has the same screen x and y with its depth capped by Math.Min, so an
          ' icon already nearer than the cap keeps its own depth.
          If Not viewport.GetWorldToScreenScale(iconPoint, modelScale) Then Return

          ' Take into acount the system DPI (probably because everything else has to).
          modelScale /= dpiScale

          ' Make the sprite about 10% of the viewport's width.
          Dim spriteScale = dpiScale * (portRight - portLeft) * 0.1
          ' With a 1000-pixel-wide port at DPI scale 1 the sprite is 100; a 100 mm lens doubles it
          ' to 200, and parallel views skip the lens factor.
          If isPerspective Then spriteScale *= viewport.Camera35mmLensLength / 50.0

          ' Draw a sun symbol.
          pipeline.DrawSprite(FuzzySprite, iconPoint, CSng(spriteScale), Color.FromArgb(240, lightColor), False)

          ' Draw a handle so we can tell it's selected.
          If selected Then
            ' Move iconPoint 1 unit closer to camera so the handle draws on top (probably unnecessary).
            iconPoint = screenToWorld * New Point3d(iconScreen.X, iconScreen.Y, Math.Min(iconScreen.Z, 0.9999998211860657))
            ' The handle's point size is a tenth of the sprite size (20 in the example above),
            ' drawn in the wire colour and thickness.
            pipeline.DrawPoint(iconPoint, PointStyle.RoundSimple, wireColor, Color.Empty, CSng(spriteScale * 0.1), wireThickness, 0, 0, True, True)
          End If
        End Using
      Finally
        pipeline.PopModelTransform()
      End Try

    End Sub

    ''' <summary>
    ''' Loaded once for the type and shared by every sun preview.
    ''' </summary>
    Friend Shared ReadOnly FuzzySprite As New DisplayBitmap(My.Resources.Res_ObjectIcons.FuzzySprite_64x64)
#End Region

#Region "References"
    ''' <summary>
    ''' Left empty because a sun refers to no other model content.
    ''' </summary>
    Friend Overrides Sub GetReferences(references As Generic.ISet(Of ModelContentId))
    End Sub
#End Region

#Region "Content Enabler"
    ''' <summary>
    ''' Registered once when the type is initialized, mapping Rhino's Sun type to the nested
    ''' enabler; the value Add returns is kept and handed out by ContentEnabler.
    ''' </summary>
    Private Shared ReadOnly SharedContentEnabler As ModelContentEnabler = Global.Grasshopper.Rhinoceros.ModelContentEnabler.Add(Of ModelContentEnabler)(GetType(Rhino.Render.Sun), New ModelContentEnabler)

    Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property

    Friend Class ModelContentEnabler
      Inherits ModelContent.ModelContentEnabler(Of ModelRenderSun, Rhino.Render.Sun)

      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return Global.Grasshopper.Rhinoceros.ContentType.None
        End Get
      End Property

      Protected Overrides Function SubId(content As Rhino.Render.Sun) As System.Guid
        ' Every Rhino sun gets Default's id, so a document is treated as holding exactly one sun.
        Return [Default].Id.Value
      End Function
      Protected Overrides Function SubPullContent(reference As ModelContentId) As ModelRenderSun
        ' Only references carrying that one id resolve; the sun is then read from the referenced
        ' document's render settings.
        If reference.ContentId <> [Default].Id Then Return Nothing
        Return CType(Attributes.From(reference.Document), ModelRenderSun)
      End Function
      ''' <summary>
      ''' Writes the content into the target document's sun and reports the fixed id back through
      ''' externalId.
      ''' </summary>
      Protected Overrides Function SubPushContent(modelContent As ModelRenderSun, context As PushContentContext, ByRef externalId As String) As Boolean
        Dim allowAdd As Boolean = context.Permisions.HasFlag(PushContentPermissions.Add)
        Dim allowModify As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)

        Dim id = modelContent.RuntimeId(context.Target)
        ' With Find and Modify both allowed, content whose runtime id in the target is known but
        ' differs from the sun id is refused with False.
        If context.Permisions.HasFlag(PushContentPermissions.Find) Then
          'Find by id
          If allowModify AndAlso id.HasValue Then
            If id.Value <> [Default].Id Then
              Return False
            End If
          End If
        End If

        ' Each value is copied only when set and different from the document's value, so unset
        ' values leave the document untouched.
        If allowAdd OrElse allowModify Then
          Dim sun = context.Target.RenderSettings.Sun
          If modelContent.Enabled.HasValue AndAlso modelContent.Enabled.Value <> sun.Enabled Then sun.Enabled = modelContent.Enabled.Value
          If modelContent.Intensity.HasValue AndAlso modelContent.Intensity.Value <> sun.Intensity Then sun.Intensity = modelContent.Intensity.Value
          If modelContent.North.HasValue AndAlso modelContent.North.Value <> sun.North Then sun.North = modelContent.North.Value
          ' Manual is applied before the branch, so the resulting mode decides whether azimuth and
          ' altitude or the geographic and time values are written; the other group stays as the
          ' document had it.
          If modelContent.Manual.HasValue AndAlso modelContent.Manual.Value <> sun.ManualControlOn Then sun.ManualControlOn = modelContent.Manual.Value
          If sun.ManualControlOn Then
            If modelContent.Azimuth.HasValue AndAlso modelContent.Azimuth.Value <> sun.Azimuth Then sun.Azimuth = modelContent.Azimuth.Value
            If modelContent.Altitude.HasValue AndAlso modelContent.Altitude.Value <> sun.Altitude Then sun.Altitude = modelContent.Altitude.Value
          Else
            If modelContent.Latitude.HasValue AndAlso modelContent.Latitude.Value <> sun.Latitude Then sun.Latitude = modelContent.Latitude.Value
            If modelContent.Longitude.HasValue AndAlso modelContent.Longitude.Value <> sun.Longitude Then sun.Longitude = modelContent.Longitude.Value
            If modelContent.TimeZone.HasValue AndAlso modelContent.TimeZone.Value <> sun.TimeZone Then
              ' A NaN zone is replaced by one derived from the sun's longitude, which may already
              ' have been updated above; longitude -120 gives zone -8.
              Dim zone = If(Not Double.IsNaN(modelContent.TimeZone.Value), modelContent.TimeZone.Value, sun.Longitude / 15)
              If zone <> sun.TimeZone Then sun.TimeZone = zone
            End If
            If modelContent.DaylightSavingEnabled.HasValue AndAlso modelContent.DaylightSavingEnabled.Value <> sun.DaylightSavingOn Then sun.DaylightSavingOn = modelContent.DaylightSavingEnabled.Value
            If modelContent.DaylightSavingMinutes.HasValue AndAlso modelContent.DaylightSavingMinutes.Value <> sun.DaylightSavingMinutes Then sun.DaylightSavingMinutes = modelContent.DaylightSavingMinutes.Value
            ' Runs after zone and daylight saving are written, because SetCivilDateTime converts
            ' UTC or local input using the sun's current zone and saving values.
            If modelContent.DateTime.HasValue Then Attributes.SetCivilDateTime(sun, modelContent.DateTime.Value)
          End If
        End If

        'On success, return an external reference to the new runtime content instance
        externalId = $"{{{[Default].Id}}}"
        ' True is returned whenever the id check passes, including when neither Add nor Modify is
        ' allowed and nothing was written.
        Return True
      End Function
    End Class
#End Region

  End Class
End Namespace
