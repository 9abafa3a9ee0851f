' Converts loosely typed values into dates, Guids, colors, cultures, text, intervals and Rhino
' geometry for the GH_Convert class; each function returns a Boolean for success and writes the
' result through a ByRef argument. The "Primary" routines accept only the exact native type or its
' Grasshopper wrapper. They find it by comparing the type id from GetTypeId against GH_TypeLib
' constants. The interval "Secondary" routine also derives a domain from curves, shapes, numbers
' and text. The dispatch functions at the top choose primary, secondary or both converters from a
' GH_Conversion level, and the Both case tries primary first.
Imports System.Runtime.InteropServices
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Expressions
Imports Rhino.Collections
Imports Rhino.Geometry

Namespace Grasshopper.Kernel
  Partial Public NotInheritable Class GH_Convert

#Region "System.DateTime"
    ''' <summary>
    ''' Dispatches on conversion_level. Primary or Secondary runs only that converter. Both tries
    ''' ToDate_Primary and falls back to ToDate_Secondary only when the first fails. Any other
    ''' level, or a failed conversion, reaches the final Return False.
    ''' </summary>
    Public Shared Function ToDate(ByVal data As Object, <Out()> ByRef destination As Date, ByVal conversion_level As GH_Conversion) As Boolean
      Select Case conversion_level
        ' The single-line If has no Else, so a failed conversion leaves the Select and falls
        ' through to Return False instead of trying the other converter.
        Case GH_Conversion.Primary : If (ToDate_Primary(data, destination)) Then Return True
        Case GH_Conversion.Secondary : If (ToDate_Secondary(data, destination)) Then Return True
        Case GH_Conversion.Both
          If (ToDate_Primary(data, destination)) Then Return True
          If (ToDate_Secondary(data, destination)) Then Return True
      End Select
      Return False
    End Function
#End Region

#Region "System.Guid"
    ''' <summary>
    ''' Same dispatch rule as ToDate, delegating to the Guid converters.
    ''' </summary>
    Public Shared Function ToGUID(ByVal data As Object, <Out()> ByRef destination As Guid, ByVal conversion_level As GH_Conversion) As Boolean
      Select Case conversion_level
        Case GH_Conversion.Primary : If (ToGUID_Primary(data, destination)) Then Return True
        Case GH_Conversion.Secondary : If (ToGUID_Secondary(data, destination)) Then Return True
        Case GH_Conversion.Both
          If (ToGUID_Primary(data, destination)) Then Return True
          If (ToGUID_Secondary(data, destination)) Then Return True
      End Select
      Return False
    End Function
#End Region

#Region "System.Drawing.Color"
    ''' <summary>
    ''' Same dispatch rule as ToDate, delegating to the Color converters.
    ''' </summary>
    Public Shared Function ToColor(ByVal data As Object, <Out()> ByRef destination As Color, ByVal conversion_level As GH_Conversion) As Boolean
      Select Case conversion_level
        Case GH_Conversion.Primary : If (ToColor_Primary(data, destination)) Then Return True
        Case GH_Conversion.Secondary : If (ToColor_Secondary(data, destination)) Then Return True
        Case GH_Conversion.Both
          If (ToColor_Primary(data, destination)) Then Return True
          If (ToColor_Secondary(data, destination)) Then Return True
      End Select
      Return False
    End Function
#End Region

#Region "System.Globalization.CultureInfo"
    ''' <summary>
    ''' Same dispatch rule as ToDate, delegating to the CultureInfo converters.
    ''' </summary>
    Public Shared Function ToCulture(ByVal data As Object, <Out()> ByRef destination As System.Globalization.CultureInfo, ByVal conversion_level As GH_Conversion) As Boolean
      Select Case conversion_level
        Case GH_Conversion.Primary : If (ToCulture_Primary(data, destination)) Then Return True
        Case GH_Conversion.Secondary : If (ToCulture_Secondary(data, destination)) Then Return True
        Case GH_Conversion.Both
          If (ToCulture_Primary(data, destination)) Then Return True
          If (ToCulture_Secondary(data, destination)) Then Return True
      End Select
      Return False
    End Function
#End Region

#Region "System.String"
    ''' <summary>
    ''' Same dispatch rule as ToDate, delegating to the String converters.
    ''' </summary>
    Public Shared Function ToString(ByVal data As Object, <Out()> ByRef destination As String, ByVal conversion_level As GH_Conversion) As Boolean
      Select Case conversion_level
        Case GH_Conversion.Primary : If (ToString_Primary(data, destination)) Then Return True
        Case GH_Conversion.Secondary : If (ToString_Secondary(data, destination)) Then Return True
        Case GH_Conversion.Both
          If (ToString_Primary(data, destination)) Then Return True
          If (ToString_Secondary(data, destination)) Then Return True
      End Select
      Return False
    End Function
#End Region

#Region "Rhino.Geometry.Interval"
    ''' <summary>
    ''' Accepts only a native Interval or a GH_Interval wrapper; curves, numbers and text are left
    ''' to ToInterval_Secondary.
    ''' </summary>
    Public Shared Function ToInterval_Primary(ByVal data As Object, ByRef rc As Rhino.Geometry.Interval) As Boolean
      If (data Is Nothing) Then Return False

      ' GetTypeId maps the runtime type to a Guid, so each test below is a Guid comparison against
      ' a GH_TypeLib constant rather than a type test.
      Dim id As Guid = GetTypeId(data.GetType())
      If (id = GH_TypeLib.id_rc_interval) Then rc = CType(data, Rhino.Geometry.Interval) : Return True
      If (id = GH_TypeLib.id_gh_interval) Then rc = CType(data, GH_Interval).Value : Return True

      Return False
    End Function
    Public Shared Function ToInterval_Secondary(ByVal data As Object, ByRef rc As Interval) As Boolean
      If (data Is Nothing) Then Return False

      Dim id As Guid = GetTypeId(data.GetType())
      Dim v As Double

      ' Only these exact curve type ids match here; any other Curve subclass is left to the
      ' ToCurve_Secondary fallback further down.
      If (id = GH_TypeLib.id_rc_curve) OrElse _
         (id = GH_TypeLib.id_rc_linecurve) OrElse _
         (id = GH_TypeLib.id_rc_arccurve) OrElse _
         (id = GH_TypeLib.id_rc_polylinecurve) OrElse _
         (id = GH_TypeLib.id_rc_nurbscurve) OrElse _
         (id = GH_TypeLib.id_rc_polycurve) Then
        rc = CType(data, Rhino.Geometry.Curve).Domain : Return True
      End If
      If (id = GH_TypeLib.id_gh_curve) Then
        Dim crv As Rhino.Geometry.Curve = CType(data, GH_Curve).Value
        ' An empty GH_Curve wrapper still counts as success, giving Interval.Unset instead of a
        ' domain.
        If (crv Is Nothing) Then rc = Rhino.Geometry.Interval.Unset Else rc = crv.Domain
        Return True
      End If

      ' Lines get the unit interval [0, 1] whatever their length.
      If (id = GH_TypeLib.id_rc_line) OrElse (id = GH_TypeLib.id_gh_line) Then rc = New Rhino.Geometry.Interval(0.0, 1.0) : Return True
      ' The domain runs over segment indices: a polyline through 4 points has 3 segments and gives
      ' [0, 3].
      If (id = GH_TypeLib.id_rc_polyline) Then rc = New Rhino.Geometry.Interval(0.0, CType(data, Polyline).SegmentCount) : Return True

      ' Circles and ellipses get a full turn in radians, 0 to 2π, whatever their size.
      If (id = GH_TypeLib.id_rc_circle) OrElse _
         (id = GH_TypeLib.id_rc_ellipse) OrElse _
         (id = GH_TypeLib.id_gh_circle) Then rc = New Interval(0.0, 2.0 * System.Math.PI) : Return True

      ' Arcs give their angle domain, not a length.
      If (id = GH_TypeLib.id_rc_arc) Then rc = CType(data, Rhino.Geometry.Arc).AngleDomain : Return True
      If (id = GH_TypeLib.id_gh_arc) Then rc = CType(data, GH_Arc).Value.AngleDomain : Return True


      ' A single number n becomes [0, n]; for example 5 gives [0, 5].
      If (id = GH_TypeLib.id_double) Then rc = New Interval(0.0, CDbl(data)) : Return True
      If (id = GH_TypeLib.id_gh_number) Then rc = New Interval(0.0, CType(data, GH_Number).Value) : Return True
      If (id = GH_TypeLib.id_int32) Then rc = New Interval(0.0, CInt(data)) : Return True
      If (id = GH_TypeLib.id_gh_int) Then rc = New Interval(0.0, CType(data, GH_Integer).Value) : Return True

      ' Text either parses or fails outright; a failed parse returns False without trying the
      ' curve or number fallbacks below.
      If (id = GH_TypeLib.id_string) OrElse (id = GH_TypeLib.id_gh_string) Then
        If (TryParseIntervalString(data.ToString, rc) = True) Then Return True
        Return False
      End If


      ' Fallbacks for anything not matched above: first a curve's domain, then a number as an
      ' upper bound from zero.
      Dim rc_crv As Rhino.Geometry.Curve = Nothing
      If (GH_Convert.ToCurve_Secondary(data, rc_crv) = True) Then
        rc = rc_crv.Domain
        Return True
      End If

      ' v is filled only here, and used as in the numeric cases above.
      If (GH_Convert.ToDouble_Secondary(data, v) = True) Then
        rc = New Interval(0.0, v)
        Return True
      End If

      Return False
    End Function
    ''' <summary>
    ''' Parses interval text such as "unit", "7", "2 to 5", "2;5", "2:5", "2,5" or a bracketed
    ''' "[2,5]". Each bound is passed to ParseExpression and must come back numeric and not NaN.
    ''' Null or empty text fails at once.
    ''' </summary>
    Friend Shared Function TryParseIntervalString(ByVal text As String, ByRef dest As Rhino.Geometry.Interval) As Boolean
      If (text Is Nothing) Then Return False
      If (text.Length = 0) Then Return False

      ' The keyword check ignores case and all spaces, so "Unit Interval" and "unitdomain" both
      ' give [0, 1].
      Dim sig As String = text.ToUpperInvariant.Replace(" ", "")
      If (sig = "UNIT") OrElse (sig = "UNITINTERVAL") OrElse (sig = "UNITDOMAIN") Then
        dest = New Interval(0.0, 1.0)
        Return True
      End If

      ' Every recognised separator is rewritten to the single character », so one Split handles
      ' them all. " to " must have spaces on both sides and matches only in the three casings
      ' listed.
      text = text.Trim
      text = text.Replace(";", "»")
      text = text.Replace(":", "»")
      text = text.Replace(" to ", "»")
      text = text.Replace(" To ", "»")
      text = text.Replace(" TO ", "»")
      ' A comma becomes a separator only when no other separator was found, so "1,5 to 3" keeps
      ' its comma inside the first token.
      If (Not text.Contains("»") AndAlso text.Contains(",")) Then
        text = text.Replace(",", "»")
      End If
      ' RemoveEmptyEntries drops blanks left by doubled or edge separators, so "2;;5" still yields
      ' two tokens.
      Dim tokens() As String = text.Split(New Char() {"»"c}, StringSplitOptions.RemoveEmptyEntries)
      If (tokens Is Nothing) Then Return False

      Dim txt_a As String = String.Empty
      Dim txt_b As String = String.Empty

      Select Case tokens.Length
        Case 0 : Return False
        ' One token is an upper bound from zero, so "7" becomes [0, 7]. Three or more tokens, as
        ' in "1;2;3", fail.
        Case 1 : txt_a = "0" : txt_b = tokens(0)
        Case 2 : txt_a = tokens(0) : txt_b = tokens(1)
        Case Else : Return False
      End Select

      Dim n0 As GH_Variant = ParseExpression(txt_a, True)
      Dim n1 As GH_Variant = ParseExpression(txt_b, True)

      ' A non-numeric bound may come from brackets left on the tokens. Trace: "[2,5]" becomes
      ' "[2»5]". The tokens "[2" and "5]" fail to parse, the brackets are stripped, and the
      ' recursive call parses "2»5" as [2, 5].
      If (n0.IsNumeric = False OrElse n1.IsNumeric = False) Then

        'Test for enclosure
        If (text.StartsWith("[") AndAlso text.EndsWith("]")) Then
          ' TrimStart and TrimEnd remove every leading or trailing bracket of that kind, so
          ' "[[2,5]]" is unwrapped in one step. Each recursion removes at least two characters, so
          ' it ends.
          text = text.TrimStart("["c)
          text = text.TrimEnd("]"c)
          Return TryParseIntervalString(text, dest)
        End If

        'Test for enclosure
        If (text.StartsWith("{") AndAlso text.EndsWith("}")) Then
          text = text.TrimStart("{"c)
          text = text.TrimEnd("}"c)
          Return TryParseIntervalString(text, dest)
        End If

        'Test for enclosure
        If (text.StartsWith("(") AndAlso text.EndsWith(")")) Then
          text = text.TrimStart("("c)
          text = text.TrimEnd(")"c)
          Return TryParseIntervalString(text, dest)
        End If


        Return False
      End If


      ' A numeric variant can still hold NaN, which is rejected for either bound. The bounds are
      ' used in the order given, so "5 to 2" builds Interval(5, 2).
      Dim bound_a As Double = n0._Double
      If (Double.IsNaN(bound_a) = True) Then Return False

      Dim bound_b As Double = n1._Double
      If (Double.IsNaN(bound_b) = True) Then Return False

      dest = New Interval(bound_a, bound_b)
      Return True
    End Function
#End Region

#Region "Rhino.Geometry.UVInterval"
    ''' <summary>
    ''' A UV interval arrives either as the UVInterval type itself or wrapped in GH_Interval2D,
    ''' whose Value is returned.
    ''' </summary>
    Public Shared Function ToUVInterval_Primary(ByVal data As Object, ByRef rc As Grasshopper.Kernel.Types.UVInterval) As Boolean
      If (data Is Nothing) Then Return False

      Dim id As Guid = GetTypeId(data.GetType())
      If (id = GH_TypeLib.id_gh_uvinterval) Then rc = CType(data, Grasshopper.Kernel.Types.UVInterval) : Return True
      If (id = GH_TypeLib.id_gh_interval2D) Then rc = CType(data, GH_Interval2D).Value : Return True

      Return False
    End Function
#End Region

#Region "Matrix"
    Public Shared Function ToMatrix_Primary(ByVal data As Object, ByRef rc As Rhino.Geometry.Matrix) As Boolean
      If (data Is Nothing) Then Return False
      Dim id As Guid = GetTypeId(data.GetType())

      If (id = GH_TypeLib.id_rc_matrix) Then
        rc = CType(data, Rhino.Geometry.Matrix)
        Return True
      End If

      ' The GH_Matrix id is looked up from GetType on every call rather than read from a
      ' GH_TypeLib constant.
      If (id = GetTypeId(GetType(GH_Matrix))) Then
        rc = CType(data, GH_Matrix).Value
        Return True
      End If

      Return False
    End Function
#End Region

#Region "Rhino.Geometry.Box"
    ''' <summary>
    ''' The Box, Point3d, Vector3d, Plane, Circle, Line and Rectangle3d converters all follow one
    ''' rule. They accept the native struct or its single GH_ wrapper, whose Value is returned, and
    ''' convert nothing else at primary level.
    ''' </summary>
    Public Shared Function ToBox_Primary(ByVal data As Object, ByRef rc As Rhino.Geometry.Box) As Boolean
      If (data Is Nothing) Then Return False

      Dim id As Guid = GetTypeId(data.GetType())

      If (id = GH_TypeLib.id_rc_box) Then
        rc = CType(data, Rhino.Geometry.Box)
        Return True
      End If

      If (id = GH_TypeLib.id_gh_box) Then
        rc = CType(data, GH_Box).Value
        Return True
      End If

      Return False
    End Function
#End Region

#Region "Rhino.Geometry.Point"
    Public Shared Function ToPoint3d_Primary(ByVal data As Object, ByRef rc As Rhino.Geometry.Point3d) As Boolean
      If (data Is Nothing) Then Return False

      Dim id As Guid = GetTypeId(data.GetType())

      If (id = GH_TypeLib.id_rc_point3d) Then
        rc = CType(data, Rhino.Geometry.Point3d)
        Return True
      End If

      If (id = GH_TypeLib.id_gh_point) Then
        rc = CType(data, GH_Point).Value
        Return True
      End If

      Return False
    End Function
#End Region

#Region "Rhino.Geometry.Vector"
    Public Shared Function ToVector3d_Primary(ByVal data As Object, ByRef rc As Rhino.Geometry.Vector3d) As Boolean
      If (data Is Nothing) Then Return False

      Dim id As Guid = GetTypeId(data.GetType())

      If (id = GH_TypeLib.id_rc_vector3d) Then
        rc = CType(data, Rhino.Geometry.Vector3d)
        Return True
      End If

      If (id = GH_TypeLib.id_gh_vector) Then
        rc = CType(data, GH_Vector).Value
        Return True
      End If

      Return False
    End Function
#End Region

#Region "Rhino.Geometry.Plane"
    Public Shared Function ToPlane_Primary(ByVal data As Object, ByRef rc As Rhino.Geometry.Plane) As Boolean
      If (data Is Nothing) Then Return False

      Dim id As Guid = GetTypeId(data.GetType())

      If (id = GH_TypeLib.id_rc_plane) Then
        rc = CType(data, Rhino.Geometry.Plane)
        Return True
      End If

      If (id = GH_TypeLib.id_gh_plane) Then
        rc = CType(data, GH_Plane).Value
        Return True
      End If

      Return False
    End Function

#End Region

#Region "Rhino.Geometry.BoundingBox"
    ''' <summary>
    ''' Only the native BoundingBox is accepted; no wrapper type is checked.
    ''' </summary>
    Public Shared Function ToBoundingBox_Primary(ByVal data As Object, ByRef rc As Rhino.Geometry.BoundingBox) As Boolean
      If (data Is Nothing) Then Return False

      If (GetTypeId(data.GetType()) = GH_TypeLib.id_rc_boundingbox) Then
        rc = CType(data, Rhino.Geometry.BoundingBox)
        Return True
      End If

      Return False
    End Function
#End Region

#Region "Rhino.Geometry.Circle"
    Public Shared Function ToCircle_Primary(ByVal data As Object, ByRef rc As Rhino.Geometry.Circle) As Boolean
      If (data Is Nothing) Then Return False

      Dim id As Guid = GetTypeId(data.GetType())

      If (id = GH_TypeLib.id_rc_circle) Then
        rc = CType(data, Rhino.Geometry.Circle)
        Return True
      End If

      If (id = GH_TypeLib.id_gh_circle) Then
        rc = CType(data, GH_Circle).Value
        Return True
      End If

      Return False
    End Function
#End Region

#Region "Rhino.Geometry.Line"
    Public Shared Function ToLine_Primary(ByVal data As Object, ByRef rc As Rhino.Geometry.Line) As Boolean
      If (data Is Nothing) Then Return False

      Dim id As Guid = GetTypeId(data.GetType())

      If (id = GH_TypeLib.id_rc_line) Then
        rc = CType(data, Rhino.Geometry.Line)
        Return True
      End If

      If (id = GH_TypeLib.id_gh_line) Then
        rc = CType(data, GH_Line).Value
        Return True
      End If

      Return False
    End Function

#End Region

#Region "Rhino.Geometry.Rectangle3d"
    Public Shared Function ToRectangle3d_Primary(ByVal data As Object, ByRef rc As Rhino.Geometry.Rectangle3d) As Boolean
      If (data Is Nothing) Then Return False

      Dim id As Guid = GetTypeId(data.GetType())

      If (id = GH_TypeLib.id_rc_rectangle) Then
        rc = CType(data, Rhino.Geometry.Rectangle3d)
        Return True
      End If

      If (id = GH_TypeLib.id_gh_rectangle) Then
        rc = CType(data, GH_Rectangle).Value
        Return True
      End If

      Return False
    End Function
#End Region

#Region "Rhino.Geometry.Arc"
    Public Shared Function ToArc_Primary(ByVal data As Object, ByRef rc As Rhino.Geometry.Arc) As Boolean
      If (data Is Nothing) Then Return False

      Dim id As Guid = GetTypeId(data.GetType())

      If (id = GH_TypeLib.id_rc_arc) Then
        rc = CType(data, Rhino.Geometry.Arc)
        Return True
      End If
      ' An ArcCurve is accepted too, giving its Arc property rather than the curve object.
      If (id = GH_TypeLib.id_rc_arccurve) Then
        rc = CType(data, ArcCurve).Arc
        Return True
      End If
      If (id = GH_TypeLib.id_gh_arc) Then
        rc = CType(data, GH_Arc).Value
        Return True
      End If

      Return False
    End Function
#End Region

#Region "Rhino.Geometry.Curve"
    ''' <summary>
    ''' Exact type ids are checked first, and the TypeOf test afterwards catches any other Curve
    ''' subclass. A GH_Curve wrapper returns its Value even when that is Nothing, and still reports
    ''' success.
    ''' </summary>
    Public Shared Function ToCurve_Primary(ByVal data As Object, ByRef rc As Rhino.Geometry.Curve) As Boolean
      If (data Is Nothing) Then Return False

      Dim id As Guid = GetTypeId(data.GetType())

      If (id = GH_TypeLib.id_rc_curve) Then rc = CType(data, Rhino.Geometry.Curve) : Return True
      If (id = GH_TypeLib.id_rc_arccurve) Then rc = CType(data, ArcCurve) : Return True
      If (id = GH_TypeLib.id_rc_linecurve) Then rc = CType(data, LineCurve) : Return True
      If (id = GH_TypeLib.id_rc_nurbscurve) Then rc = CType(data, NurbsCurve) : Return True
      If (id = GH_TypeLib.id_rc_polylinecurve) Then rc = CType(data, PolylineCurve) : Return True
      If (id = GH_TypeLib.id_rc_polycurve) Then rc = CType(data, PolyCurve) : Return True

      If (id = GH_TypeLib.id_gh_curve) Then rc = CType(data, GH_Curve).Value : Return True

      If (TypeOf (data) Is Rhino.Geometry.Curve) Then
        rc = CType(data, Rhino.Geometry.Curve) : Return True
      End If

      Return False
    End Function
#End Region

#Region "Rhino.Geometry.Surface"
    Public Shared Function ToSurface_Primary(ByVal data As Object, ByRef rc As Rhino.Geometry.Surface) As Boolean
      If (data Is Nothing) Then Return False

      Dim id As Guid = GetTypeId(data.GetType())

      ' Native surface types are returned as the same object, not copied.
      If (id = GH_TypeLib.id_rc_surface) OrElse _
         (id = GH_TypeLib.id_rc_planesurface) OrElse _
         (id = GH_TypeLib.id_rc_revsurface) OrElse _
         (id = GH_TypeLib.id_rc_sumsurface) OrElse _
         (id = GH_TypeLib.id_rc_nurbssurface) Then
        rc = CType(data, Rhino.Geometry.Surface)
        Return True
      End If

      ' From a GH_Surface the Face is returned, whereas ToBrep_Primary takes the same wrapper's
      ' Value.
      If (id = GH_TypeLib.id_gh_surface) Then
        rc = CType(data, GH_Surface).Face
        Return True
      End If

      ' A Brep qualifies only with exactly one face. That face's surface is duplicated, so rc is a
      ' new object separate from the Brep.
      If (id = GH_TypeLib.id_rc_brep) Then 'Much went wrong here... this should be ToSurface_SECONDARY!!!
        Dim brp As Rhino.Geometry.Brep = CType(data, Rhino.Geometry.Brep)
        If (brp.Faces.Count <> 1) Then Return False
        rc = brp.Faces.Item(0).DuplicateSurface
        Return True
      End If

      If (id = GH_TypeLib.id_gh_brep) Then 'Much went wrong here... this should be ToSurface_SECONDARY!!!
        Dim brp As GH_Brep = CType(data, GH_Brep)
        ' An empty wrapper, or a Brep with zero or several faces, fails.
        If (brp.Value Is Nothing) OrElse (brp.Value.Faces.Count <> 1) Then Return False
        rc = brp.Value.Faces.Item(0).DuplicateSurface
        Return True
      End If

      ' Catches any Surface subclass not listed among the exact ids above.
      If (TypeOf (data) Is Rhino.Geometry.Surface) Then
        rc = CType(data, Rhino.Geometry.Surface) : Return True
      End If

      Return False
    End Function
#End Region

#Region "Rhino.Geometry.Brep"
    Public Shared Function ToBrep_Primary(ByVal data As Object, ByRef rc As Rhino.Geometry.Brep) As Boolean
      If (data Is Nothing) Then Return False

      Dim id As Guid = GetTypeId(data.GetType())

      If (id = GH_TypeLib.id_rc_brep) Then
        rc = CType(data, Rhino.Geometry.Brep)
        Return True
      End If

      If (id = GH_TypeLib.id_gh_brep) Then
        rc = CType(data, GH_Brep).Value
        Return True
      End If

      ' A GH_Surface is accepted because its Value is a Brep, as the assignment to rc requires.
      If (id = GH_TypeLib.id_gh_surface) Then
        rc = CType(data, GH_Surface).Value
        Return True
      End If

      Return False
    End Function
#End Region

#Region "Rhino.Geometry.Extrusion"
    ''' <summary>
    ''' Extrusion, Mesh and PointCloud delegate to the generic helper, passing the native type and
    ''' its wrapper type.
    ''' </summary>
    Public Shared Function ToExtrusion_Primary(ByVal data As Object, ByRef rc As Rhino.Geometry.Extrusion) As Boolean
      Return ToGeometryBase_Primary(Of Rhino.Geometry.Extrusion, GH_Extrusion)(data, rc)
    End Function
#End Region

#Region "Rhino.Geometry.SubD"
    Public Shared Function ToSubD_Primary(ByVal data As Object, ByRef rc As Rhino.Geometry.SubD) As Boolean
      If (data Is Nothing) Then Return False

      Dim id As Guid = GetTypeId(data.GetType())

      If (id = GH_TypeLib.id_rc_subd) Then
        rc = CType(data, Rhino.Geometry.SubD)
        Return True
      End If

      If (id = GH_TypeLib.id_gh_subd) Then
        rc = CType(data, GH_SubD).Value
        Return True
      End If

      Return False
    End Function
#End Region

#Region "Rhino.Geometry.Mesh"
    Public Shared Function ToMesh_Primary(ByVal data As Object, ByRef rc As Rhino.Geometry.Mesh) As Boolean
      Return ToGeometryBase_Primary(Of Rhino.Geometry.Mesh, GH_Mesh)(data, rc)
    End Function
#End Region

#Region "Rhino.Geometry.PointCloud"
    Public Shared Function ToPointCloud_Primary(ByVal data As Object, ByRef rc As Rhino.Geometry.PointCloud) As Boolean
      Return ToGeometryBase_Primary(Of Rhino.Geometry.PointCloud, GH_PointCloud)(data, rc)
    End Function
#End Region

#If MODEL_CONTENT Then
#Region "Rhino.Geometry.Hatch"
    ''' <summary>
    ''' These annotation and clipping-plane converters are compiled only when MODEL_CONTENT is
    ''' defined.
    ''' </summary>
    Public Shared Function ToHatch_Primary(ByVal data As Object, ByRef rc As Rhino.Geometry.Hatch) As Boolean
      Return ToGeometryBase_Primary(Of Rhino.Geometry.Hatch, GH_Hatch)(data, rc)
    End Function
#End Region

#Region "Rhino.Geometry.TextDot"
    Public Shared Function ToTextDot_Primary(ByVal data As Object, ByRef rc As Rhino.Geometry.TextDot) As Boolean
      Return ToGeometryBase_Primary(Of Rhino.Geometry.TextDot, GH_TextDot)(data, rc)
    End Function
#End Region

#Region "Rhino.Geometry.TextEntity"
    Public Shared Function ToTextEntity_Primary(ByVal data As Object, ByRef rc As Rhino.Geometry.TextEntity) As Boolean
      Return ToAnnotationBase_Primary(Of Rhino.Geometry.TextEntity, GH_TextEntity)(data, rc)
    End Function
#End Region

#Region "Rhino.Geometry.Leader"
    Public Shared Function ToLeader_Primary(ByVal data As Object, ByRef rc As Rhino.Geometry.Leader) As Boolean
      Return ToAnnotationBase_Primary(Of Rhino.Geometry.Leader, GH_Leader)(data, rc)
    End Function
#End Region

#Region "Rhino.Geometry.Dimension"
    Public Shared Function ToDimension_Primary(ByVal data As Object, ByRef rc As Rhino.Geometry.Dimension) As Boolean
      Return ToAnnotationBase_Primary(Of Rhino.Geometry.Dimension, GH_Dimension)(data, rc)
    End Function
#End Region

#Region "Rhino.Geometry.AnnotationBase"
    ''' <summary>
    ''' This non-generic overload uses the general geometry helper, with AnnotationBase and
    ''' GH_AnnotationBase as the type pair.
    ''' </summary>
    Public Shared Function ToAnnotationBase_Primary(ByVal data As Object, ByRef rc As Rhino.Geometry.AnnotationBase) As Boolean
      Return ToGeometryBase_Primary(Of Rhino.Geometry.AnnotationBase, GH_AnnotationBase)(data, rc)
    End Function
    ''' <summary>
    ''' Used for the specific annotation kinds. G only needs to be a GH_AnnotationBase, so its Value
    ''' is converted with TryCast. A wrapper holding another annotation kind gives rc = Nothing and
    ''' still returns True.
    ''' </summary>
    Private Shared Function ToAnnotationBase_Primary(Of R As Rhino.Geometry.GeometryBase, G As GH_AnnotationBase)(ByVal data As Object, ByRef rc As R) As Boolean
      If (data Is Nothing) Then Return False

      Dim t As Type = data.GetType
      ' Both type tests are exact, so classes derived from R or G are not matched.
      If (t Is GetType(R)) Then rc = CType(data, R) : Return True
      If (t Is GetType(G)) Then rc = TryCast(CType(data, G).Value, R) : Return True

      Return False
    End Function
#End Region

#Region "Rhino.Geometry.ClippingPlaneSurface"
    Public Shared Function ToClippingPlane_Primary(ByVal data As Object, ByRef rc As Rhino.Geometry.ClippingPlaneSurface) As Boolean
      Return ToGeometryBase_Primary(Of Rhino.Geometry.ClippingPlaneSurface, GH_ClippingPlane)(data, rc)
    End Function
#End Region
#End If

#Region "Rhino.Geometry.GeometryBase"
    ''' <summary>
    ''' Compares types exactly, so only R itself or the wrapper G matches; a subclass of either
    ''' returns False. Because G derives from GH_GeometricGoo(Of R), its Value is already typed R
    ''' and needs no cast.
    ''' </summary>
    Private Shared Function ToGeometryBase_Primary(Of R As Rhino.Geometry.GeometryBase, G As GH_GeometricGoo(Of R))(ByVal data As Object, ByRef rc As R) As Boolean
      If (data Is Nothing) Then Return False

      Dim t As Type = data.GetType
      If (t Is GetType(R)) Then rc = CType(data, R) : Return True
      If (t Is GetType(G)) Then rc = CType(data, G).Value : Return True

      Return False
    End Function
#End Region

  End Class
End Namespace
