Imports Rhino.Display
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports GH_IO.Serialization
Imports Rhino

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Defines a basic vector force element.
  ''' </summary>
  Public Class GH_VectorForce
    Inherits GH_FieldElement

    Private m_chord As Line

    ''' <summary>
    ''' Initializes an empty vector
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Duplicates this instance.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_FieldElement
      Return New GH_VectorForce() With {.IsLimited = IsLimited, .Limits = Limits, .Chord = Chord}
    End Function

    ''' <summary>
    ''' The end points define a straight line element through which a force is applied.
    ''' </summary>
    Public Property Chord As Line
      Get
        Return m_chord
      End Get
      Set(value As Line)
        m_chord = value
      End Set
    End Property

    ''' <summary>
    ''' Gets the label that represents the field element type.
    ''' </summary>
    Public Overrides ReadOnly Property ElementGuid As Guid
      Get
        ' A fixed value, identical for every instance, that tags the element type.
        Return New Guid("{9BB29014-FF5A-445d-9D99-A7D124ABC906}")
      End Get
    End Property

    ''' <summary>
    ''' Gets the bounding box for the field element.
    ''' </summary>
    Public Overrides ReadOnly Property BoundingBox As Rhino.Geometry.BoundingBox
      Get
        Return Chord.BoundingBox
      End Get
    End Property

    ''' <summary>
    ''' Calculates the vector force exerted on a particular location by this element.
    ''' </summary>
    ''' <param name="location">Location of which to test.</param>
    ''' <returns>Force encountered at given location.</returns>
    Public Overrides Function Force(location As Point3d) As Vector3d
      ' The force is the same at every location: the chord vector itself, so its length is the
      ' magnitude. A chord from (0,0,0) to (0,0,2) pushes with (0,0,2) everywhere, and a
      ' zero-length chord gives no force.
      Return Chord.Direction
    End Function

    ''' <summary>
    ''' Writes the items of the object to an archive.
    ''' </summary>
    ''' <returns>True on success, False on failure.</returns>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' These key names are shared with Read; renaming one on either side breaks loading of saved
      ' data.
      writer.SetDouble("X0", Chord.FromX)
      writer.SetDouble("Y0", Chord.FromY)
      writer.SetDouble("Z0", Chord.FromZ)
      writer.SetDouble("X1", Chord.ToX)
      writer.SetDouble("Y1", Chord.ToY)
      writer.SetDouble("Z1", Chord.ToZ)
      Return MyBase.Write(writer)
    End Function

    ''' <summary>
    ''' Reads the items of the object from an archive.
    ''' </summary>
    ''' <returns>True on success, False on failure.</returns>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim x0 As Double
      ' The TryGetDouble results are not checked, so a missing coordinate does not fail the read.
      reader.TryGetDouble("X0", x0)

      Dim y0 As Double
      reader.TryGetDouble("Y0", y0)

      Dim z0 As Double
      reader.TryGetDouble("Z0", z0)


      Dim x1 As Double
      reader.TryGetDouble("X1", x1)

      Dim y1 As Double
      reader.TryGetDouble("Y1", y1)

      Dim z1 As Double
      reader.TryGetDouble("Z1", z1)

      m_chord = New Line(x0, y0, z0, x1, y1, z1)

      Return MyBase.Read(reader)
    End Function

    ''' <summary>
    ''' Draws the vector force.
    ''' </summary>
    Public Overrides Sub DrawViewportWires(args As GH_PreviewWireArgs)
      Dim scale As Double
      Dim p As Plane
      If args.Viewport.GetWorldToScreenScale(Chord.From, scale) AndAlso scale > 0 AndAlso args.Viewport.GetFrustumNearPlane(p) Then
        p.Origin = Chord.From
        ' Dividing by the world-to-screen scale keeps the circle a fixed size on screen; at 0.5
        ' pixels per unit the radius is 6 units. The scale > 0 test guards this division.
        Dim r As Double = 3.0 / scale
        args.Pipeline.DrawCircle(New Circle(p, r), args.Color, 2)
      End If

      ' A zero-length chord has no direction for an arrow, so only the start circle is drawn.
      If Chord.Length > 0 Then
        If args.Viewport.GetWorldToScreenScale(Chord.To, scale) AndAlso scale > 0 Then
          args.Pipeline.DrawLineArrow(Chord, args.Color, 2, 10.0 / scale)
        End If
      End If
    End Sub
  End Class

  ''' <summary>
  ''' Defines a swirling force around an axis.
  ''' </summary>
  Public Class GH_SpinForce
    Inherits GH_FieldElement

    Private m_plane As Plane
    Private m_strength As Double
    Private m_radius As Double
    Private m_decay As Double

    ''' <summary>
    ''' Initializes an empty spin force.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Duplicates this instance.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_FieldElement
      ' Base-class limit settings are copied along with the swirl settings.
      Return New GH_SpinForce() With {.IsLimited = IsLimited, .Limits = Limits, .Plane = Plane, .Radius = Radius, .Strength = Strength, .Decay = Decay}
    End Function

    ''' <summary>
    ''' The base plane orients a swirl force around the Z axis.
    ''' </summary>
    Public Property Plane As Plane
      Get
        Return m_plane
      End Get
      Set(value As Plane)
        m_plane = value
      End Set
    End Property
    ''' <summary>
    ''' Swirl force effects do not exceed this radius.
    ''' </summary>
    Public Property Radius As Double
      Get
        Return m_radius
      End Get
      Set(value As Double)
        m_radius = value
      End Set
    End Property
    ''' <summary>
    ''' The spin strength is measured at the plane origin.
    ''' </summary>
    ''' <remarks>Positive values will spin in clockwise order around the Z axis. Negative values will be anti-clockwise.</remarks>
    Public Property Strength As Double
      Get
        Return m_strength
      End Get
      Set(value As Double)
        m_strength = value
      End Set
    End Property
    ''' <summary>
    ''' The decay influences the strength of the swirl. A higher value means more decay. A value of 0 means no decay at all.
    ''' </summary>
    Public Property Decay As Double
      Get
        Return m_decay
      End Get
      Set(value As Double)
        m_decay = value
      End Set
    End Property

    ''' <summary>
    ''' Gets the label that represents the field element type.
    ''' </summary>
    Public Overrides ReadOnly Property ElementGuid As Guid
      Get
        Return New Guid("{2447CEA4-865E-4180-86E9-77E20294F69F}")
      End Get
    End Property

    ''' <summary>
    ''' Gets the bounding box for the field element.
    ''' </summary>
    Public Overrides ReadOnly Property BoundingBox As Rhino.Geometry.BoundingBox
      Get
        ' The box covers a flat circle of 1.5 times the radius in the plane, so it has no
        ' thickness along the plane Z axis.
        Dim c As Circle = New Circle(Plane, Radius * 1.5)
        Return c.BoundingBox
      End Get
    End Property

    ''' <summary>
    ''' Calculates the vector force exerted on a particular location by this element.
    ''' </summary>
    ''' <param name="location">Location of which to test.</param>
    ''' <returns>Force encountered at given location.</returns>
    Public Overrides Function Force(location As Point3d) As Vector3d
      If Strength = 0 Then
        Return Vector3d.Zero
      End If
      ' Besides meaning no field, this check keeps the division by Radius below from dividing by
      ' zero.
      If Radius = 0 Then
        Return Vector3d.Zero
      End If

      ' Distance is measured in 3D to the plane origin, so height above the plane also weakens the
      ' force.
      Dim d As Double = Plane.Origin.DistanceTo(location)
      ' At the origin there is no radial direction to rotate, so no force is returned.
      If d < 1.0E-32 Then
        Return Vector3d.Zero
      End If

      Dim t As Double = d / Radius
      ' The strength halves each time the distance grows by Radius/Decay. For example, Strength
      ' 10, Radius 5 and Decay 1 give 10 at the origin, 5 at distance 5 and 2.5 at distance 10.
      ' With Decay 0 the strength stays 10 at every distance.
      Dim s As Double = Strength * Math.Pow(2, t * (-Decay))

      ' Projecting onto the plane drops the axial part. A point straight above or below the origin
      ' projects onto the origin, Unitize fails and no force results.
      Dim v As Vector3d = Plane.ClosestPoint(location) - Plane.Origin
      If Not v.Unitize() Then
        Return Vector3d.Zero
      End If
      ' A quarter turn about the plane Z axis turns the radial direction into the tangential one.
      ' The sign of Strength then sets the spin direction.
      v.Rotate(-0.5 * Math.PI, Plane.ZAxis)
      v *= s

      Return v
    End Function

    ''' <summary>
    ''' Writes the items of the object to an archive.
    ''' </summary>
    ''' <returns>True on success, False on failure.</returns>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetDouble("CX", Plane.OriginX)
      writer.SetDouble("CY", Plane.OriginY)
      writer.SetDouble("CZ", Plane.OriginZ)
      writer.SetDouble("XX", Plane.XAxis.X)
      writer.SetDouble("XY", Plane.XAxis.Y)
      writer.SetDouble("XZ", Plane.XAxis.Z)
      writer.SetDouble("YX", Plane.YAxis.X)
      writer.SetDouble("YY", Plane.YAxis.Y)
      writer.SetDouble("YZ", Plane.YAxis.Z)
      writer.SetDouble("Strength", Strength)
      writer.SetDouble("Radius", Radius)
      writer.SetDouble("Decay", Decay)
      Return MyBase.Write(writer)
    End Function

    ''' <summary>
    ''' Reads the items of the object from an archive.
    ''' </summary>
    ''' <returns>True on success, False on failure.</returns>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim O As Point3d
      O.X = reader.GetDouble("CX")
      O.Y = reader.GetDouble("CY")
      O.Z = reader.GetDouble("CZ")
      Dim X As Vector3d
      X.X = reader.GetDouble("XX")
      X.Y = reader.GetDouble("XY")
      X.Z = reader.GetDouble("XZ")
      Dim Y As Vector3d
      Y.X = reader.GetDouble("YX")
      Y.Y = reader.GetDouble("YY")
      Y.Z = reader.GetDouble("YZ")

      ' Only the X and Y axes are stored; the Z axis is derived from them. The keys must match
      ' those written in Write.
      Plane = New Plane(O, X, Y)
      Strength = reader.GetDouble("Strength")
      Radius = reader.GetDouble("Radius")
      Decay = reader.GetDouble("Decay")
      Return MyBase.Read(reader)
    End Function

    ''' <summary>
    ''' Draws the spin force.
    ''' </summary>
    Public Overrides Sub DrawViewportWires(args As GH_PreviewWireArgs)
      ' Without a radius there is no circle, so the origin is marked with a cross.
      If Radius = 0 Then
        args.Pipeline.DrawPoint(Plane.Origin, PointStyle.X, 4, args.Color)
        Return
      End If

      Dim c0 As Circle = New Circle(Plane, Radius)
      ' Markers sit on a circle at 90% of the radius, inside the drawn outline.
      Dim c1 As Circle = New Circle(Plane, Radius * 0.9)

      args.Pipeline.DrawCircle(c0, args.Color, 2)

      For i As Integer = 0 To 10
        ' i runs from 0 to 10, so t spans 0 to 2π inclusive and the last marker lands on the
        ' first.
        Dim t As Double = CDbl(i) / 10 * 2 * Math.PI

        Dim p As Point3d = c1.PointAt(t)
        Dim v As Vector3d = c1.TangentAt(t)

        ' Marker direction follows the sign of Strength; zero strength draws plain points instead.
        If Strength < 0 Then
          args.Pipeline.DrawMarker(p, v, args.Color, 2, 10.0)
        ElseIf Strength = 0 Then
          args.Pipeline.DrawPoint(p, PointStyle.Simple, 4, args.Color)
        Else
          args.Pipeline.DrawMarker(p, -v, args.Color, 2, 10.0)
        End If
      Next
    End Sub
  End Class
End Namespace
