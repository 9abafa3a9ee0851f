' Wraps the host document's earth anchor point (name, notes, model compass plane, latitude,
' longitude, elevation and its coordinate system) as model content. Values live in the nested
' Attributes class as nullables, so an unset host field stays unset. Latitude and longitude are
' stored as fractions of 180 degrees and turned back into degrees or sphere radians on read. Host
' data comes in through Attributes.From and goes out through ModelContentEnabler.SubPushContent,
' which writes into the target document's anchor point and sun. Every anchor maps to the one id of
' the shared Default instance.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.Caching
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters.Hints
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Types.Transforms
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Render
Imports Rhino.Render.ChangeQueue
Imports Rhino.DocObjects.Linetype
Imports Rhino.DocObjects.Tables
Imports Rhino.FileIO
Imports Rhino.UI
Imports System.Drawing.Drawing2D

Namespace Grasshopper.Rhinoceros.Model

  ''' <summary>
  ''' Represents a Rhino Earth Location
  ''' </summary>
  <TypeName("Earth Location")>
  <TypeDescription("Rhino earth location")>
  Partial Public NotInheritable Class ModelEarthAnchorPoint
    Inherits ModelContent
    Implements Grasshopper.Kernel.IGH_BakeAwareData

#Region "Construction"

#Region "Attributes"
    ''' <summary>
    ''' Serialization attributes for a <see cref="ModelEarthAnchorPoint"/>
    ''' </summary>
    Partial Public NotInheritable Class Attributes
      Inherits ModelContent.Attributes

#Region "Construction"

      ''' <summary>
      ''' A default name is rejected and an empty one accepted; any other name is left to the base
      ''' rule.
      ''' </summary>
      Protected Friend Overrides Function IsValidContentName(value As ModelContentName, parent As Boolean?) As Boolean
        If value.IsDefault Then
          Return False
        ElseIf value.IsEmpty Then
          Return True
        End If
        Return MyBase.IsValidContentName(value, parent)
      End Function

      Public Overrides Function ToString() As String
        Dim result As String = String.Empty
        If Not Me.Path.IsDefaultOrEmpty Then
          result = Me.Path
        End If
        If Not String.IsNullOrEmpty(result) Then
          result += " : "
        End If
        ' Coordinates are shown only when both latitude and longitude are set; one alone adds
        ' nothing.
        If Me.Latitude.HasValue Then
          If Me.Longitude.HasValue Then
            result += String.Format("{0}, {1}",
              FormatDMSLatitude(Me.Latitude),
              FormatDMSLongitude(Me.Longitude))
          End If
        End If
        ' Neither a path nor a full coordinate pair gives "Unknown".
        If Not String.IsNullOrEmpty(result) Then Return result
        Return "Unknown"
      End Function

      Public Sub New()
        ' Every Attributes instance gets this same fixed runtime id.
        Me.RuntimeId = CType(New Guid("03B53031-A1E8-4DFD-94CC-0320B8AD9002"), ModelContentId)
      End Sub

#End Region

#Region "Properties"


      ''' <summary>
      ''' Latitude in degrees [-90, 90]
      ''' </summary>
      Public Property Latitude As Double?
        Get
          ' Stored as a fraction of 180 degrees, so a stored 0.25 reads back as 45.
          If Not Me._LatitudeAngle.HasValue Then Return Nothing
          Return Me._LatitudeAngle * 180.0
        End Get
        Set(ByVal value As Double?)
          ' The value goes through Trigonometry.WrapDegrees90 before division; Nothing clears the
          ' stored angle.
          Me._LatitudeAngle = If(value.HasValue, Trigonometry.WrapDegrees90(value.Value) / 180.0, CType(Nothing, Double?))
        End Set
      End Property

      ''' <summary>
      ''' Longitude in degrees [-180, 180]
      ''' </summary>
      Public Property Longitude As Double?
        Get
          ' A stored -0.5 reads back as -90.
          If Not Me._LongitudeAngle.HasValue Then Return Nothing
          Return Me._LongitudeAngle * 180.0
        End Get
        Set(value As Double?)
          ' Same scheme as latitude but wrapped with WrapDegrees180.
          Me._LongitudeAngle = If(value.HasValue, Trigonometry.WrapDegrees180(value.Value) / 180.0, CType(Nothing, Double?))
        End Set
      End Property

      ''' <summary>
      ''' Gets or sets the <see cref="ModelEarthAnchorPoint"/> elevation
      ''' </summary>
      Public Property Elevation As Double?

      ''' <summary>
      ''' Gets or sets the <see cref="ModelEarthAnchorPoint"/> elevation <see cref="EarthCoordinateSystem"/>
      ''' </summary>
      Public Property ElevationCoordinateSystem As EarthCoordinateSystem?

      ''' <summary>
      ''' Gets or sets the <see cref="ModelEarthAnchorPoint"/> model compass plane
      ''' </summary>
      Public Property ModelCompass As Plane?

#End Region

#Region "Methods"

      ''' <inheritdoc />
      Public Overrides Function ToModelData() As ModelData
        ' Builds model content around these attributes through the Attributes constructor.
        Return New ModelEarthAnchorPoint(Me)
      End Function

#Region "From"

      ''' <summary>
      ''' A missing host anchor yields Nothing rather than empty attributes.
      ''' </summary>
      Friend Shared Shadows Function From(anchorPoint As EarthAnchorPoint) As Attributes
        If anchorPoint Is Nothing Then Return Nothing

        Dim modelCompassNorth As Vector3d
        anchorPoint.GetEarthAnchorPlane(modelCompassNorth)

        ' Each group is filled only when the host reports it as set; otherwise it stays Nothing,
        ' and SubPushContent later skips Nothing fields, leaving those host values alone.
        Dim isCompaasSet As Boolean = anchorPoint.ModelLocationIsSet()
        Dim isEarthLocationIsSet As Boolean = anchorPoint.EarthLocationIsSet()

        ' A missing host name or description becomes an empty string.
        Return New Attributes() With {
            .Path = If(anchorPoint.Name, String.Empty),
            .Notes = If(anchorPoint.Description, String.Empty),
            .ModelCompass = If(Not isCompaasSet, CType(Nothing, Plane?), anchorPoint.GetModelCompass()),
            .Latitude = If(Not isEarthLocationIsSet, CType(Nothing, Double?), anchorPoint.EarthBasepointLatitude),
            .Longitude = If(Not isEarthLocationIsSet, CType(Nothing, Double?), anchorPoint.EarthBasepointLongitude),
            .Elevation = If(Not isEarthLocationIsSet, CType(Nothing, Double?), anchorPoint.EarthBasepointElevation),
            .ElevationCoordinateSystem = If(Not isEarthLocationIsSet, CType(Nothing, EarthCoordinateSystem?), anchorPoint.EarthBasepointElevationCoordinateSystem)
        }
      End Function

#End Region

#Region "IO methods"

      ''' <inheritdoc />
      Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        ' Base data is written first; if it fails nothing else is written.
        If Not MyBase.WriteData(writer) Then Return False
        ModelData.Write(writer, "ModelCompass", Me._ModelCompass)
        ' Latitude and longitude go through the degree properties, not the stored fractions, so
        ' the saved values are in degrees.
        ModelData.Write(writer, "Latitude", Me.Latitude)
        ModelData.Write(writer, "Longitude", Me.Longitude)
        ModelData.Write(writer, "Elevation", Me._Elevation)
        ModelData.Write(writer, "ElevationCoordinateSystem", Me._ElevationCoordinateSystem)
        Return True
      End Function

      ''' <inheritdoc />
      Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        ' Keys are read under the same names WriteData uses; a failed base read stops before any
        ' of them.
        If Not MyBase.ReadData(reader) Then Return False
        ModelData.Read(reader, "ModelCompass", Me._ModelCompass)
        ModelData.Read(reader, "Latitude", Me.Latitude)
        ModelData.Read(reader, "Longitude", Me.Longitude)
        ModelData.Read(reader, "Elevation", Me._Elevation)
        ModelData.Read(reader, "ElevationCoordinateSystem", Me._ElevationCoordinateSystem)
        Return True
      End Function

#End Region

#End Region

    End Class

#End Region

    Public Function ToAttributes() As Attributes
      Return DirectCast(Me.Attribs.Clone(), Attributes)
    End Function

#End Region

#Region "Properties"

    ''' <summary>
    ''' Typed view of the base attributes; the DirectCast relies on every constructor passing an
    ''' Attributes instance.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    ''' <summary>
    ''' Returns the same shared empty attributes the parameterless constructor starts from.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return Me._DefaultAttribs
      End Get
    End Property

#End Region

#Region "Shared"

#Region "Construction"

    ''' <summary>
    ''' Declared before Default so it is initialised first in textual order.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes

    ''' <summary>
    ''' Built through the widening conversion from Attributes, with only a world XY compass set; its
    ''' Id is the single anchor id used by the content enabler.
    ''' </summary>
    Friend Shared Property [Default] As ModelEarthAnchorPoint = New Attributes() With {
      .ModelCompass = Plane.WorldXY
    }

#End Region

#End Region

#Region "Construction"

    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub

    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    ''' <summary>
    ''' Reads the host anchor through Attributes.From, so host fields that are not set arrive as
    ''' Nothing.
    ''' </summary>
    Public Sub New(anchorPoint As EarthAnchorPoint)
      MyBase.New(Attributes.From(anchorPoint))
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' These read-only properties pass straight through to the typed attributes.
    ''' </summary>
    Public ReadOnly Property ModelCompass As Plane?
      Get
        Return Me.Attribs.ModelCompass
      End Get
    End Property

    Public ReadOnly Property Latitude As Double?
      Get
        Return Me.Attribs.Latitude
      End Get
    End Property

    Public ReadOnly Property Longitude As Double?
      Get
        Return Me.Attribs.Longitude
      End Get
    End Property

    Public ReadOnly Property Elevation As Double?
      Get
        Return Me.Attribs.Elevation
      End Get
    End Property

    Public ReadOnly Property ElevationCoordinateSystem As EarthCoordinateSystem?
      Get
        Return Me.Attribs.ElevationCoordinateSystem
      End Get
    End Property

    <EditorBrowsable(EditorBrowsableState.Never)>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)>
    Public ReadOnly Property SphereUParameter As Double?
      Get
        ' Fraction times π gives radians: longitude -90 is stored as -0.5 and returns -π/2.
        If Not Me.Attribs._LongitudeAngle.HasValue Then Return Nothing
        Return Me.Attribs._LongitudeAngle.Value * Math.PI
      End Get
    End Property

    <EditorBrowsable(EditorBrowsableState.Never)>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)>
    Public ReadOnly Property SphereVParameter As Double?
      Get
        ' Latitude 45 is stored as 0.25 and returns π/4.
        If Not Me.Attribs._LatitudeAngle.HasValue Then Return Nothing
        Return Me.Attribs._LatitudeAngle.Value * Math.PI
      End Get
    End Property

#End Region

#Region "Static Methods"

    ''' <summary>
    ''' The cardinal is picked from the sign before clamping; the clamp only limits magnitude, so
    ''' the direction never flips. -30 gives South.
    ''' </summary>
    Private Shared Function FormatDMSLatitude(value As Double) As String
      Dim cardinal As Direction = If(value < 0.0, Direction.South, Direction.North)
      value = RhinoMath.Clamp(value, -90, 90)
      Return FormatDMS(value, cardinal)
    End Function

    ''' <summary>
    ''' Same cardinal rule as the DMS version but formatted as decimal degrees.
    ''' </summary>
    Friend Shared Function FormatDegreesLatitude(value As Double) As String
      Dim cardinal As Direction = If(value < 0.0, Direction.South, Direction.North)
      value = RhinoMath.Clamp(value, -90, 90)
      Return FormatDegreesLatitudeOrLongitude(value, cardinal)
    End Function

    Private Shared Function FormatDMSLongitude(value As Double) As String
      Dim cardinal As Direction = If(value < 0.0, Direction.West, Direction.East)
      value = RhinoMath.Clamp(value, -180, 180)
      Return FormatDMS(value, cardinal)
    End Function

    Friend Shared Function FormatDegreesLongitude(value As Double) As String
      Dim cardinal As Direction = If(value < 0.0, Direction.West, Direction.East)
      value = RhinoMath.Clamp(value, -180, 180)
      Return FormatDegreesLatitudeOrLongitude(value, cardinal)
    End Function

    ''' <summary>
    ''' Example: -33.8675 → d = 33, (0.8675 × 60) = 52.05 → m = 52, 0.05 × 60 = 3 → "33° 52'
    ''' 3.00"South (-33.8675°)"; the parenthesised part keeps the signed input.
    ''' </summary>
    Private Shared Function FormatDMS(value As Double,
      cardinal As Direction) As String

      Dim degrees As Double = value
      value = Math.Abs(value)
      Dim d As Double = Math.Truncate(value)
      value = (value - d) * 60.0
      Dim m As Double = Math.Truncate(value)
      Dim s As Double = (value - m) * 60.0
      Return String.Format("{0:N0}° {1:N0}' {2:N2}""{3} ({4}°)", d, m, s, cardinal.ToString(), GH_Format.FormatDouble(degrees))
    End Function

    Private Shared Function FormatDegreesLatitudeOrLongitude(value As Double,
      cardinal As Direction) As String

      ' The sign is dropped and carried by the cardinal name instead, so -12.5 with West becomes
      ' "12.5°West".
      Return String.Format("{0}°{1}",
                           Math.Abs(value),
                           cardinal.ToString())
    End Function

    ''' <summary>
    ''' Puts the unit display name, lower-cased, after the value.
    ''' </summary>
    Private Shared Function FormatElevation(value As Double, units As ModelUnitSystem) As String
      Return String.Format("{0:N3} {1}",
                           GH_Format.FormatDouble(value),
                           units.DisplayName.ToLower())
    End Function


#End Region

#Region "Methods"


#Region "Explicit cast"

    ''' <summary>
    ''' Nothing converts to Nothing rather than an empty anchor.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Attributes) As ModelEarthAnchorPoint
      Return If(attributes Is Nothing, Nothing, New ModelEarthAnchorPoint(attributes))
    End Operator

    Public Shared Widening Operator CType(anchorPoint As EarthAnchorPoint) As ModelEarthAnchorPoint
      ' The If yields Attributes, which is then turned into a ModelEarthAnchorPoint by the
      ' operator above.
      Return If(anchorPoint Is Nothing, Nothing, Attributes.From(anchorPoint))
    End Operator

#End Region

#Region "As Cast"

    ''' <summary>
    ''' Cast an object as <see cref="ModelEarthAnchorPoint "/>
    ''' </summary>
    ''' <param name="source">object to cast</param>
    Public Shared Shadows Function Cast(source As Object) As ModelEarthAnchorPoint
      ' The general content cast is tried first; only if it gives nothing is a plane considered.
      Dim result As ModelEarthAnchorPoint = ModelContent.Cast(Of ModelEarthAnchorPoint.Attributes, ModelEarthAnchorPoint)(source)
      If result IsNot Nothing Then Return result
      ' A plane becomes an anchor with only the compass set; latitude, longitude and elevation
      ' stay Nothing.
      If GetType(GH_Plane).IsAssignableFrom(source.GetType) Then
        Dim gooSource As GH_Plane = source
        Dim value As Plane = gooSource.Value
        Return New ModelEarthAnchorPoint.Attributes With {
          .ModelCompass = value
        }
      End If
      Return Nothing
    End Function

#End Region

#Region "IO"

    Private Function BakeGeometry(doc As Rhino.RhinoDoc,
      att As Rhino.DocObjects.ObjectAttributes,
      ByRef obj_guid As Guid) As Boolean Implements Kernel.IGH_BakeAwareData.BakeGeometry
      ' An invalid anchor is baked only if the user accepts baking invalid objects of this type
      ' name.
      If Not Me.IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(Me.TypeName.ToLowerInvariant()) Then Return False
      Dim context As PushContentContext = PushContentContext.Bake.Content(doc, Nothing)
      Dim externalId As String = Nothing
      ' The pushed id comes back as a braced Guid string, which Guid.Parse accepts.
      If CType(Me, ModelContent).PushContent(context, externalId) Then obj_guid = Guid.Parse(externalId)
      ' Success is judged by a non-empty id, not by the push result alone.
      Return obj_guid <> Guid.Empty
    End Function

#End Region

#Region "String methods"

    ''' <summary>
    ''' The type name stands alone when the display name is blank or whitespace.
    ''' </summary>
    Public Overrides Function TooltipString() As String
      Dim result As String = Me.TypeName
      If Not String.IsNullOrWhiteSpace(Me.DisplayName) Then
        result += String.Format(" : {0}", Me.DisplayName)
      End If
      Return result
    End Function

    Public Overrides Function ToString() As String
      Return Me.DisplayName
    End Function

#End Region

#Region "References"

    ''' <summary>
    ''' An earth anchor refers to no other model content, so the set is left as it is.
    ''' </summary>
    Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
      ' Do nothing 
      Return
    End Sub

#End Region

#End Region

#Region "IModelContent interface"

    ''' <summary>
    ''' Links ModelEarthAnchorPoint to the host EarthAnchorPoint for pulling from and pushing to
    ''' documents.
    ''' </summary>
    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelContent.ModelContentEnabler(Of ModelEarthAnchorPoint, EarthAnchorPoint)

      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return ContentType.None
        End Get
      End Property

      ''' <summary>
      ''' A document has one anchor, so every host anchor maps to the Default id.
      ''' </summary>
      Protected Overrides Function SubId(content As EarthAnchorPoint) As Guid
        Return [Default].Id.Value
      End Function

      Protected Overrides Function SubPullContent(reference As ModelContentId) As ModelEarthAnchorPoint
        ' Only the Default id resolves; the current anchor of the referenced document is read
        ' fresh each time.
        If reference.ContentId <> [Default].Id Then Return Nothing
        Return New ModelEarthAnchorPoint(reference.Document.EarthAnchorPoint)
      End Function

      ''' <summary>
      ''' Without Add or Modify permission nothing is written, but the call still succeeds and
      ''' returns the id.
      ''' </summary>
      Protected Overrides Function SubPushContent(modelContent As ModelEarthAnchorPoint, context As PushContentContext, ByRef externalId As String) As Boolean
        Dim canFind As Boolean = context.Permisions.HasFlag(PushContentPermissions.Find)
        Dim canAdd As Boolean = context.Permisions.HasFlag(PushContentPermissions.Add)
        Dim canModify As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)

        Dim earhAnchorPoint As EarthAnchorPoint = context.Target.EarthAnchorPoint
        If canAdd OrElse canModify Then
          ' Name, description
          If Not modelContent.Path.IsDefault Then earhAnchorPoint.Name = modelContent.Path
          If modelContent.Notes IsNot Nothing Then earhAnchorPoint.Description = modelContent.Notes
          ' Compass
          If modelContent.ModelCompass.HasValue Then
            earhAnchorPoint.ModelBasePoint = modelContent.ModelCompass.Value.Origin
            earhAnchorPoint.ModelEast = modelContent.ModelCompass.Value.XAxis
            earhAnchorPoint.ModelNorth = modelContent.ModelCompass.Value.YAxis
          End If
          ' Each earth field is written only when set, so Nothing keeps the host's existing value.
          If modelContent.Latitude.HasValue Then earhAnchorPoint.EarthBasepointLatitude = modelContent.Latitude.Value
          If modelContent.Longitude.HasValue Then earhAnchorPoint.EarthBasepointLongitude = modelContent.Longitude.Value
          If modelContent.Elevation.HasValue Then earhAnchorPoint.EarthBasepointElevation = modelContent.Elevation.Value
          If modelContent.ElevationCoordinateSystem.HasValue Then earhAnchorPoint.EarthBasepointElevationCoordinateSystem = modelContent.ElevationCoordinateSystem.Value
          ' The sun takes the same latitude and longitude as the anchor.
          If modelContent.Latitude.HasValue Then context.Target.Lights.Sun.Latitude = modelContent.Latitude
          If modelContent.Longitude.HasValue Then context.Target.Lights.Sun.Longitude = modelContent.Longitude
          ' The edited anchor is assigned back to the document after all fields are set.
          context.Target.EarthAnchorPoint = earhAnchorPoint
        End If
        ' The id is the Default Id in braces, the form BakeGeometry parses.
        externalId = $"{{{ModelEarthAnchorPoint.Default.Id}}}"
        Return True
      End Function

    End Class

    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property

    ''' <summary>
    ''' One enabler instance serves every ModelEarthAnchorPoint through ContentEnabler.
    ''' </summary>
    Friend Shared ReadOnly SharedContentEnabler As New ModelContentEnabler

#End Region

  End Class

End Namespace
