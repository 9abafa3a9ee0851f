' Holds one expression value (boolean, integer, double, string, complex, point, plane, or an
' unknown object) as a boxed object plus a type tag. Constructors set both together. Each typed
' accessor checks the tag before unboxing and throws InvalidCastException on a mismatch, apart
' from the int/double conversions it defines. _String renders the value as text and ToGoo wraps it
' in the matching Grasshopper goo type. Evaluate reparses string content and replaces both fields
' in place when parsing yields a non-null result.
Namespace Grasshopper.Kernel.Expressions
  Public Class GH_Variant
#Region "private members"
    ''' <summary>
    ''' _data and _type must agree, because every accessor unboxes _data according to _type, so a
    ''' mismatched pair makes DirectCast throw. Friend access lets the object initializer in
    ''' Duplicate set both directly.
    ''' </summary>
    Friend _data As Object = Nothing
    Friend _type As GH_VariantType = GH_VariantType.null
#End Region

#Region "constructors"
    Public Sub New()
    End Sub
    Public Sub New(value As Boolean)
      _data = value
      _type = GH_VariantType.bool
    End Sub
    Public Sub New(value As Integer)
      _data = value
      _type = GH_VariantType.int
    End Sub
    Public Sub New(value As Double)
      _data = value
      _type = GH_VariantType.double
    End Sub
    ''' <summary>
    ''' A null string is stored as empty, so _String and ToGoo never receive Nothing under the
    ''' string tag.
    ''' </summary>
    Public Sub New(value As String)
      If value Is Nothing Then
        _data = String.Empty
      Else
        _data = value
      End If
      _type = GH_VariantType.string
    End Sub
    Public Sub New(value As Types.Complex)
      _data = value
      _type = GH_VariantType.complex
    End Sub
    Public Sub New(value As Rhino.Geometry.Point3d)
      _data = value
      _type = GH_VariantType.point
    End Sub
    ''' <summary>
    ''' Vectors share the point tag: the value is stored as a Point3d and _Vector converts it back,
    ''' so a variant cannot tell a vector from a point.
    ''' </summary>
    Public Sub New(value As Rhino.Geometry.Vector3d)
      _data = New Rhino.Geometry.Point3d(value.X, value.Y, value.Z)
      _type = GH_VariantType.point
    End Sub
    Public Sub New(value As Rhino.Geometry.Plane)
      _data = value
      _type = GH_VariantType.plane
    End Sub

    ''' <summary>
    ''' Shares the other instance's boxed object and tag without going through typed accessors, so
    ''' an unknown-tagged value carries over unchanged.
    ''' </summary>
    Public Sub New(other As GH_Variant)
      _data = other._data
      _type = other._type
    End Sub

    ''' <summary>
    ''' Each known tag is rebuilt through its typed accessor and constructor. Unknown keeps the same
    ''' object reference through the initializer, and any unlisted tag yields a null variant.
    ''' </summary>
    Public Function Duplicate() As GH_Variant
      Select Case _type
        Case GH_VariantType.unknown : Return New GH_Variant With {._data = _data, ._type = _type}
        Case GH_VariantType.null : Return New GH_Variant
        Case GH_VariantType.bool : Return New GH_Variant(_Bool)
        Case GH_VariantType.int : Return New GH_Variant(_Int)
        Case GH_VariantType.double : Return New GH_Variant(_Double)
        Case GH_VariantType.string : Return New GH_Variant(_String)
        Case GH_VariantType.point : Return New GH_Variant(_Point)
        Case GH_VariantType.complex : Return New GH_Variant(_Complex)
        Case GH_VariantType.plane : Return New GH_Variant(_Plane)
        Case Else : Return New GH_Variant()
      End Select
    End Function
#End Region

#Region "properties"
    Public ReadOnly Property IsNumeric As Boolean
      Get
        If _type = GH_VariantType.double Then Return True
        If _type = GH_VariantType.int Then Return True
        Return False
      End Get
    End Property
    Public ReadOnly Property Type As GH_VariantType
      Get
        Return _type
      End Get
    End Property

    ''' <summary>
    ''' Unboxes with no tag check, so T must match the stored runtime type exactly. For example,
    ''' Data(Of Double) on an int-tagged variant throws, because a boxed Integer cannot be unboxed
    ''' as Double.
    ''' </summary>
    Public Function Data(Of T)() As T
      Return DirectCast(_data, T)
    End Function
    Public ReadOnly Property _Bool As Boolean
      Get
        If _type = GH_VariantType.bool Then Return DirectCast(_data, Boolean)
        Throw New InvalidCastException("Variant cannot be cast to Boolean")
      End Get
    End Property
    Public ReadOnly Property _Int As Integer
      Get
        If _type = GH_VariantType.int Then Return DirectCast(_data, Integer)
        ' Convert.ToInt32 rounds to the nearest integer with ties to even, so 2.5 gives 2 and 3.5
        ' gives 4. Values outside the Int32 range throw OverflowException.
        If _type = GH_VariantType.double Then Return Convert.ToInt32(DirectCast(_data, Double))
        Throw New InvalidCastException("Variant cannot be cast to Integer")
      End Get
    End Property
    Public ReadOnly Property _Double As Double
      Get
        If _type = GH_VariantType.double Then Return DirectCast(_data, Double)
        ' Integer widens implicitly to Double, so a stored 7 returns 7.0.
        If _type = GH_VariantType.int Then Return DirectCast(_data, Integer)
        Throw New InvalidCastException("Variant cannot be cast to Double")
      End Get
    End Property
    Public ReadOnly Property _String As String
      Get
        If _type = GH_VariantType.string Then Return DirectCast(_data, String)
        If _type = GH_VariantType.null Then Return String.Empty
        ' Rounding to 12 decimals before formatting hides floating point noise. For example, 0.1 +
        ' 0.2 is stored as 0.30000000000000004 but prints as 0.3.
        If _type = GH_VariantType.double Then Return Math.Round(DirectCast(_data, Double), 12).ToString
        If _type = GH_VariantType.int Then Return DirectCast(_data, Integer).ToString
        If _type = GH_VariantType.bool Then Return DirectCast(_data, Boolean).ToString
        If _type = GH_VariantType.point Then
          Dim p As Rhino.Geometry.Point3d = DirectCast(_data, Rhino.Geometry.Point3d)
          ' Doubled braces are literal in String.Format, so point (1, 2, 3) renders as {1, 2, 3}.
          ' Point coordinates are not rounded, unlike plane components.
          Return String.Format("{{{0}, {1}, {2}}}", p.X, p.Y, p.Z)
        End If
        ' Plane text is the origin followed by the X, Y and Z axes as four brace groups joined by
        ' semicolons. Each component is rounded to three decimals by R, so 0.70710678 becomes
        ' 0.707.
        If _type = GH_VariantType.plane Then
          Dim p As Rhino.Geometry.Plane = DirectCast(_data, Rhino.Geometry.Plane)
          Dim o As String = String.Format("{{{0}, {1}, {2}}}", R(p.Origin.X), R(p.Origin.Y), R(p.Origin.Z))
          Dim x As String = String.Format("{{{0}, {1}, {2}}}", R(p.XAxis.X), R(p.XAxis.Y), R(p.XAxis.Z))
          Dim y As String = String.Format("{{{0}, {1}, {2}}}", R(p.YAxis.X), R(p.YAxis.Y), R(p.YAxis.Z))
          Dim z As String = String.Format("{{{0}, {1}, {2}}}", R(p.ZAxis.X), R(p.ZAxis.Y), R(p.ZAxis.Z))
          Return String.Format("{0};{1};{2};{3}", o, x, y, z)
        End If
        If _type = GH_VariantType.complex Then
          Return GH_Format.FormatComplexNumber(DirectCast(_data, Types.Complex))
        End If
        ' The unknown tag and any unlisted tag fall through to the empty string.
        Return String.Empty
      End Get
    End Property
    Private Function R(num As Double) As Double
      Return Math.Round(num, 3)
    End Function
    Public ReadOnly Property _Complex As Types.Complex
      Get
        If _type = GH_VariantType.complex Then Return DirectCast(_data, Types.Complex)
        Throw New InvalidCastException("Variant cannot be cast to Complex")
      End Get
    End Property
    Public ReadOnly Property _Point As Rhino.Geometry.Point3d
      Get
        If _type = GH_VariantType.point Then Return DirectCast(_data, Rhino.Geometry.Point3d)
        Throw New InvalidCastException("Variant cannot be cast to Point")
      End Get
    End Property
    Public ReadOnly Property _Vector As Rhino.Geometry.Vector3d
      Get
        If _type = GH_VariantType.point Then Return New Rhino.Geometry.Vector3d(DirectCast(_data, Rhino.Geometry.Point3d))
        Throw New InvalidCastException("Variant cannot be cast to Vector")
      End Get
    End Property
    Public ReadOnly Property _Plane As Rhino.Geometry.Plane
      Get
        If _type = GH_VariantType.plane Then Return DirectCast(_data, Rhino.Geometry.Plane)
        Throw New InvalidCastException("Variant cannot be cast to Plane")
      End Get
    End Property
#End Region

#Region "methods"
    ''' <summary>
    ''' Text from ToString always matches _String, including its rounding rules.
    ''' </summary>
    Public Overrides Function ToString() As String
      Return Me._String
    End Function
    ''' <summary>
    ''' The null tag and any unlisted tag return Nothing, while unknown data is wrapped unchanged in
    ''' GH_ObjectWrapper.
    ''' </summary>
    Public Function ToGoo() As Types.IGH_Goo
      If _type = GH_VariantType.null Then Return Nothing
      If _type = GH_VariantType.unknown Then Return New Types.GH_ObjectWrapper(_data)
      If _type = GH_VariantType.bool Then Return New Types.GH_Boolean(DirectCast(_data, Boolean))
      If _type = GH_VariantType.int Then Return New Types.GH_Integer(DirectCast(_data, Int32))
      If _type = GH_VariantType.double Then Return New Types.GH_Number(DirectCast(_data, Double))
      If _type = GH_VariantType.string Then Return New Types.GH_String(DirectCast(_data, String))
      If _type = GH_VariantType.point Then Return New Types.GH_Point(DirectCast(_data, Rhino.Geometry.Point3d))
      If _type = GH_VariantType.plane Then Return New Types.GH_Plane(DirectCast(_data, Rhino.Geometry.Plane))
      If _type = GH_VariantType.complex Then Return New Types.GH_ComplexNumber(DirectCast(_data, Types.Complex))

      Return Nothing
    End Function
    ''' <summary>
    ''' Only string-tagged variants are reparsed, by passing the text and True to ParseExpression.
    ''' If it returns Nothing or a null-tagged variant, the current contents stay untouched and
    ''' False reports that nothing changed.
    ''' </summary>
    Public Function Evaluate() As Boolean
      If _type <> GH_VariantType.string Then Return False

      Dim v As GH_Variant = GH_Convert.ParseExpression(Me._String, True)
      If v Is Nothing Then Return False
      If v.Type = GH_VariantType.null Then Return False

      ' Both fields are taken from the parsed variant together, so tag and data stay consistent
      ' and the variant's kind may change from string to whatever the parser produced.
      Me._data = v._data
      Me._type = v._type

      Return True
    End Function
#End Region

  End Class
End Namespace
