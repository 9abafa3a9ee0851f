' Defines two value types for the expression parser: a point and a plane. Each can be duplicated,
' turned into a string, and converted to an OpenNURBS object or to Grasshopper goo. VAR_Point
' stores its coordinates as three plain doubles, reads and writes them under the keys X, Y and Z,
' and converts itself into either GH_Point or On3dPoint. VAR_Plane gets its origin and axes from
' GH_Plane and adds only the parser conversions. Neither type can become a Double; both throw when
' asked.
Imports Grasshopper.Kernel.Types
Imports RMA.OpenNURBS

Namespace Grasshopper.Kernel.Expressions
  Public Class VAR_Point : Implements IGH_Goo, IGH_ParserVariant
    Protected m_X As Double
    Protected m_Y As Double
    Protected m_Z As Double
    Public Sub New(ByVal nX As Double, ByVal nY As Double, ByVal nZ As Double)
      m_X = nX
      m_Y = nY
      m_Z = nZ
    End Sub
    ''' <summary>
    ''' A Nothing point leaves all three coordinates at their default of zero.
    ''' </summary>
    Public Sub New(ByVal nP As IOn3dPoint)
      If nP Is Nothing Then Return
      m_X = nP.x
      m_Y = nP.y
      m_Z = nP.z
    End Sub
    ''' <summary>
    ''' The copy has its own coordinates, so later X, Y or Z changes on either instance do not
    ''' affect the other.
    ''' </summary>
    Public Function DuplicateVariantPoint() As VAR_Point
      Return New VAR_Point(m_X, m_Y, m_Z)
    End Function
    Public Function DuplicateVariant() As IGH_ParserVariant Implements IGH_ParserVariant.DuplicateVariant
      Return DuplicateVariantPoint()
    End Function
    Public Function Duplicate() As IGH_Goo Implements IGH_Goo.Duplicate
      Return DuplicateVariantPoint()
    End Function
    Public Function EmitProxy() As IGH_GooProxy Implements IGH_Goo.EmitProxy
      Return Nothing
    End Function
    Public ReadOnly Property VariantType() As GH_VariantType
      Get
        Return GH_VariantType.Point
      End Get
    End Property
    Public ReadOnly Property IsNumeric() As Boolean
      Get
        Return False
      End Get
    End Property
    Public Property X() As Double
      Get
        Return m_X
      End Get
      Set(ByVal value As Double)
        m_X = value
      End Set
    End Property
    Public Property Y() As Double
      Get
        Return m_Y
      End Get
      Set(ByVal value As Double)
        m_Y = value
      End Set
    End Property
    Public Property Z() As Double
      Get
        Return m_Z
      End Get
      Set(ByVal value As Double)
        m_Z = value
      End Set
    End Property
    Public ReadOnly Property IsValid() As Boolean Implements IGH_Goo.IsValid
      Get
        Return True
      End Get
    End Property
    Public ReadOnly Property TypeDescription() As String Implements IGH_Goo.TypeDescription
      Get
        Return "Point data used in expressions"
      End Get
    End Property
    Public ReadOnly Property TypeName() As String Implements IGH_Goo.TypeName
      Get
        Return "Point"
      End Get
    End Property
    Public Overrides Function ToString() As String Implements IGH_Goo.ToString
      ' The doubled braces produce literal braces, so X=1, Y=2.5, Z=0 gives "{1, 2.5, 0}".
      Return String.Format("{{{0}, {1}, {2}}}", X, Y, Z)
    End Function
    Public Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.Serialization.IGH_Writeable.Write
      writer.SetDouble("X", m_X)
      writer.SetDouble("Y", m_Y)
      writer.SetDouble("Z", m_Z)
      Return True
    End Function
    ''' <summary>
    ''' Expects the same three keys that Write stores.
    ''' </summary>
    Public Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.Serialization.IGH_Readable.Read
      m_X = reader.GetDouble("X")
      m_Y = reader.GetDouble("Y")
      m_Z = reader.GetDouble("Z")
      Return True
    End Function
    ''' <summary>
    ''' Accepts anything GH_Convert can turn into a point, in either conversion mode. On failure it
    ''' returns False and leaves the current coordinates unchanged.
    ''' </summary>
    Public Function CastFrom(ByVal source As Object) As Boolean Implements IGH_Goo.CastFrom
      Dim v As IOn3dPoint = GH_Convert.ToOn3dPoint(source, GH_Conversion.Both)
      If v Is Nothing Then Return False
      m_X = v.x
      m_Y = v.y
      m_Z = v.z
      Return True
    End Function
    ''' <summary>
    ''' The GH_Point test runs first, so a target type that accepts both point types gets a
    ''' GH_Point. For example, CastTo(Of Object) yields a GH_Point. Any target type matching neither
    ''' test returns False.
    ''' </summary>
    Public Function CastTo(Of T)(ByRef target As T) As Boolean Implements Types.IGH_Goo.CastTo
      If GetType(T).IsAssignableFrom(GetType(Types.GH_Point)) Then
        ' A non-null GH_Point target is updated in place rather than replaced, so the caller's existing
        ' instance gets the new coordinates.
        If target Is Nothing Then
          Dim pp As New Types.GH_Point
          pp.SetPoint(X, Y, Z)
          target = DirectCast(CObj(pp), T)
          Return True
        Else
          ' A non-null target that is not a GH_Point, such as some other goo held in a broader
          ' type, is replaced by a new GH_Point.
          Dim gh As Types.GH_Point = TryCast(CObj(target), Types.GH_Point)
          If gh Is Nothing Then
            gh = New Types.GH_Point
            target = DirectCast(CObj(gh), T)
          End If
          gh.SetPoint(X, Y, Z)
          Return True
        End If
      End If
      ' An existing On3dPoint target receives the coordinates through Set, so the caller's object
      ' changes in place.
      If GetType(T).IsAssignableFrom(GetType(On3dPoint)) Then
        If target Is Nothing Then
          Dim pp As New On3dPoint(X, Y, Z)
          target = DirectCast(CObj(pp), T)
          Return True
        Else
          Dim gh As On3dPoint = DirectCast(CObj(target), On3dPoint)
          gh.Set(X, Y, Z)
          Return True
        End If
      End If
      Return False
    End Function
    Public Function VariantToDouble() As Double Implements IGH_ParserVariant.VariantToDouble
      ' Every call throws, so a point can never stand where a plain number is needed.
      Throw (New Exception("Point cannot be cast to Double"))
    End Function
    Public Function VariantToString() As String Implements IGH_ParserVariant.VariantToString
      Return ToString()
    End Function
    Public Function VariantToObject() As Object Implements IGH_ParserVariant.VariantToObject
      ' Each call builds a new On3dPoint, so changing the result does not change this variant.
      Return New On3dPoint(m_X, m_Y, m_Z)
    End Function
    Public Function VariantToGoo() As IGH_Goo Implements IGH_ParserVariant.VariantToGoo
      Return New GH_Point(m_X, m_Y, m_Z)
    End Function
  End Class

  ''' <summary>
  ''' Origin and axes come from the GH_Plane base. This class only adds the parser-variant members
  ''' on top of it.
  ''' </summary>
  Public Class VAR_Plane : Inherits Types.GH_Plane : Implements IGH_ParserVariant
    Public Sub New(ByVal nP As IOnPlane)
      MyBase.New(nP)
    End Sub
    Public Function DuplicateVariant() As IGH_ParserVariant Implements IGH_ParserVariant.DuplicateVariant
      ' Copies itself by passing Me to the IOnPlane constructor, which yields an independent
      ' plane.
      Return New VAR_Plane(Me)
    End Function
    Public ReadOnly Property VariantType() As GH_VariantType
      Get
        Return GH_VariantType.Plane
      End Get
    End Property
    Public ReadOnly Property IsNumeric() As Boolean
      Get
        Return False
      End Get
    End Property
    ''' <summary>
    ''' Rounds to two decimals for display only, so 1.236 shows as 1.24. The stored plane values are
    ''' not changed.
    ''' </summary>
    Private Function R(ByVal d As Double) As Double
      Return Math.Round(d, 2)
    End Function
    Public Function VariantToDouble() As Double Implements IGH_ParserVariant.VariantToDouble
      Throw (New Exception("Plane cannot be cast to Double"))
    End Function
    ''' <summary>
    ''' Produces four brace-wrapped triples separated by semicolons: origin, x axis, y axis, z axis.
    ''' A world XY plane at the origin gives "{0, 0, 0};{1, 0, 0};{0, 1, 0};{0, 0, 1}".
    ''' </summary>
    Public Function VariantToString() As String Implements IGH_ParserVariant.VariantToString
      Dim p1 As String = String.Format("{{{0}, {1}, {2}}}", R(origin.x), R(origin.y), R(origin.z))
      Dim p2 As String = String.Format("{{{0}, {1}, {2}}}", R(xaxis.x), R(xaxis.y), R(xaxis.z))
      Dim p3 As String = String.Format("{{{0}, {1}, {2}}}", R(yaxis.x), R(yaxis.y), R(yaxis.z))
      Dim p4 As String = String.Format("{{{0}, {1}, {2}}}", R(zaxis.x), R(zaxis.y), R(zaxis.z))
      Return String.Format("{0};{1};{2};{3}", p1, p2, p3, p4)
    End Function
    Public Function VariantToObject() As Object Implements IGH_ParserVariant.VariantToObject
      Return New OnPlane(Me)
    End Function
    Public Function VariantToGoo() As IGH_Goo Implements IGH_ParserVariant.VariantToGoo
      Return New Types.GH_Plane(Me)
    End Function
  End Class
End Namespace
