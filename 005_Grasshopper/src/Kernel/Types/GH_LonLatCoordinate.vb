' Holds a longitude/latitude pair in degrees as Grasshopper data. Every assignment goes through
' the property setters, which pass each value to Trigonometry's wrapping helpers before storing
' it. Validity, text, casting and serialisation all read and write through those two properties.
' Casting accepts points (X as longitude, Y as latitude), Rhino earth anchor points, and text in
' the hemisphere-letter form that ToString produces, and it casts out to a Point3d on the XY
' plane.
Imports System.Globalization
Imports System.Windows.Forms

Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros

Imports GH_IO.Serialization

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects


Namespace Grasshopper.Kernel.Types
  Public Class GH_LonLatCoordinate
    Implements IGH_Goo

#Region " Constructors "
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Assigns through the properties rather than the fields, so both values pass the setters'
    ''' wrapping. The parameterless constructor leaves both values at 0.
    ''' </summary>
    Public Sub New(longitude As Double, latitude As Double)
      Me.Longitude = longitude
      Me.Latitude = latitude
    End Sub

#End Region

#Region " Implicit Members "
    Public Function Duplicate() As IGH_Goo Implements IGH_Goo.Duplicate
      Return New GH_LonLatCoordinate(Longitude, Latitude)
    End Function
    Public Function EmitProxy() As IGH_GooProxy Implements IGH_Goo.EmitProxy
      Return Nothing
    End Function
#End Region

#Region " Values "
    Private m_latitude As Double
    Private m_longitude As Double

    Public Property Latitude As Double
      Get
        Return m_latitude
      End Get
      Set(value As Double)
        m_latitude = Trigonometry.WrapDegrees90(value)
      End Set
    End Property

    Public Property Longitude As Double
      Get
        Return m_longitude
      End Get
      Set(value As Double)
        m_longitude = Trigonometry.WrapDegrees180(value)
      End Set
    End Property
#End Region

#Region " Sphere parameters "
    ''' <summary>
    ''' Converts longitude degrees to radians: 90° gives π/2 and -180° gives -π.
    ''' </summary>
    Public ReadOnly Property SphereUParameter As Double
      Get
        Return Math.PI * (Longitude / 180.0)
      End Get
    End Property

    ''' <summary>
    ''' Equivalent to latitude in radians: 45° gives (π/2)·0.5 = π/4, and ±90° gives ±π/2.
    ''' </summary>
    Public ReadOnly Property SphereVParameter As Double
      Get
        Return (Math.PI / 2.0) * (Latitude / 90.0)
      End Get
    End Property
#End Region

#Region " Validity "
    ''' <summary>
    ''' Rejects values that RhinoMath.IsValidDouble refuses (non-finite or unset) before the range
    ''' checks. IsValidWhyNot runs the same tests in the same order and returns Nothing when all of
    ''' them pass.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean Implements IGH_Goo.IsValid
      Get
        If RhinoMath.IsValidDouble(Latitude) = False Then Return False
        If RhinoMath.IsValidDouble(Longitude) = False Then Return False
        If Longitude < -180 Then Return False
        If Longitude > +180 Then Return False
        If Latitude < -90 Then Return False
        If Latitude > +90 Then Return False
        Return True
      End Get
    End Property
    Public ReadOnly Property IsValidWhyNot As String Implements IGH_Goo.IsValidWhyNot
      Get
        If RhinoMath.IsValidDouble(Latitude) = False Then Return "Invalid Latitude"
        If RhinoMath.IsValidDouble(Longitude) = False Then Return "Invalid Longitude"
        If Longitude < -180 Then Return "Longitude too small"
        If Longitude > +180 Then Return "Longitude too large"
        If Latitude < -90 Then Return "Latitude too small"
        If Latitude > +90 Then Return "Latitude too large"
        Return Nothing
      End Get
    End Property
#End Region

#Region " Presentation "
    Public Overrides Function ToString() As String Implements IGH_Goo.ToString
      ' The hemisphere letters come from the sign, and the magnitudes are printed with Math.Abs,
      ' so the sign survives only as a letter.
      Dim E As String = "E", N As String = "N"
      If Longitude < 0 Then E = "W"
      If Latitude < 0 Then N = "S"

      Return GH_Format.FormatString(
        "{0:0.0#}°{1}, {2:0.0#}°{3}", {
        Math.Abs(Longitude), E,
        Math.Abs(Latitude), N
        })
    End Function

    Public ReadOnly Property TypeName As String Implements IGH_Goo.TypeName
      Get
        Return "Location"
      End Get
    End Property

    Public ReadOnly Property TypeDescription As String Implements IGH_Goo.TypeDescription
      Get
        Return "Represents a location on Earth specified as longitude/latitude coordinates"
      End Get
    End Property
#End Region

#Region " Casting "
    Public Function ScriptVariable() As Object Implements IGH_Goo.ScriptVariable
      Return New Point2d(Me.Longitude, Me.Latitude)
    End Function

    Public Function CastFrom(source As Object) As Boolean Implements IGH_Goo.CastFrom
      If source Is Nothing Then Return False

      '1. Try normal casting
      Dim pt As Point3d
      If GH_Convert.ToPoint3d(source, pt, GH_Conversion.Both) Then
        Me.Longitude = pt.X
        Me.Latitude = pt.Y
        Return True
      End If

      '2. Try casting anchor points.
      Dim ancPt As EarthAnchorPoint = TryCast(source, EarthAnchorPoint)
      If ancPt IsNot Nothing Then
        Me.Longitude = ancPt.EarthBasepointLongitude
        Me.Latitude = ancPt.EarthBasepointLatitude
        Return True
      End If

      '3. Try casting string
      If TypeOf (source) Is String OrElse TypeOf (source) Is GH_String Then
        Dim ghStr As String = source.ToString()
        ' The pattern needs text, a degree sign, one letter, a comma and space, more text, a
        ' degree sign and one letter. The hemisphere is taken from whether 'E' or 'S' appears
        ' anywhere in the string: longitude is negated unless 'E' is present, and latitude is
        ' negated when 'S' is present.
        If ghStr Like "?*°?, ?*°?" Then
          Dim ePos As Boolean = ghStr.Contains("E")
          Dim sPos As Boolean = ghStr.Contains("S")
          Dim o1 As Integer = ghStr.IndexOf("°") 'assume valid data
          Dim o2 As Integer = ghStr.IndexOf("°", o1 + 1)
          ' The second number starts four characters past the first degree sign (degree sign,
          ' letter, comma, space), and this check keeps the Substring length from going negative.
          ' Example: '4.5°W, 52.25°N' gives o1 = 3, o2 = 12, l1 = '4.5' and l2 = '52.25'. With no
          ' E, longitude becomes -4.5, and with no S, latitude stays 52.25.
          If o2 < o1 + 4 Then Return False
          Dim l1 As String = ghStr.Substring(0, o1)
          Dim l2 As String = ghStr.Substring(o1 + 4, o2 - (o1 + 4))
          Dim lng As Double
          ' Parses with the invariant culture, so the decimal separator must be a period.
          If (Not Double.TryParse(l1, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, lng)) Then Return False
          Dim lat As Double
          If (Not Double.TryParse(l2, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, lat)) Then Return False
          If Not ePos Then lng = -lng
          If sPos Then lat = -lat
          Me.Longitude = lng
          Me.Latitude = lat
          Return True
        End If
      End If

      Return False
    End Function

    Public Function CastTo(Of T)(ByRef target As T) As Boolean Implements IGH_Goo.CastTo
      ' Serves only targets that can hold the type in GH_TypeLib.t_rc_point3d. The point is boxed
      ' as Object so that DirectCast to the generic T compiles, and Z is fixed at 0.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_point3d) Then
        Dim pt As Object = New Point3d(Me.Longitude, Me.Latitude, 0)
        target = DirectCast(pt, T)
        Return True
      End If

      Return False
    End Function
#End Region

#Region " Serialisation "
    Public Function Write(writer As GH_IWriter) As Boolean Implements IGH_Goo.Write
      writer.SetDouble("Longitude", Me.Longitude)
      writer.SetDouble("Latitude", Me.Latitude)
      Return True
    End Function

    Public Function Read(reader As GH_IReader) As Boolean Implements IGH_Goo.Read
      Dim lat As Double
      Dim lng As Double
      ' The locals start at 0 and the TryGetDouble results are ignored, so Read reports True even
      ' when a key is missing.
      reader.TryGetDouble("Longitude", lng)
      reader.TryGetDouble("Latitude", lat)
      Me.Longitude = lng
      Me.Latitude = lat
      Return True
    End Function
#End Region

  End Class
End Namespace
