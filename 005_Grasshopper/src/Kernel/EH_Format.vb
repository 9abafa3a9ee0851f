Namespace Grasshopper.Kernel

  ''' <summary>
  ''' Provides global string format methods for Grasshopper constructs.
  ''' </summary>
  Public NotInheritable Class EH_Format

    ''' <summary>
    ''' Private so the class cannot be instantiated; all members are shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Retrieves the global Unit name used in Rhino.
    ''' </summary>
    ''' <returns>A String representing the unit name.</returns>
    Public Shared Function RhinoUnitName() As String
      ' Read from the active document on every call, so the result follows whichever model is
      ' active. This is the custom name field, whatever unit system is set.
      Return RMA.Rhino.RhUtil.RhinoApp().ActiveDoc().Properties().ModelUnits().m_custom_unit_name
    End Function

    ''' <summary>
    ''' Retrieves the internationally accepted symbol for the current unit name.
    ''' </summary>
    ''' <returns>A String representing the unit symbol.</returns>
    Public Shared Function RhinoUnitSymbol() As String
      ' Each listed unit system maps to a short symbol. Any other system falls back to the
      ' document's custom unit name, the same value RhinoUnitName returns.
      Select Case RMA.Rhino.RhUtil.RhinoApp().ActiveDoc().Properties().ModelUnits().m_unit_system
        Case RMA.OpenNURBS.IOn.unit_system.angstroms : Return "Å"
        Case RMA.OpenNURBS.IOn.unit_system.astronomical : Return "AU"
        Case RMA.OpenNURBS.IOn.unit_system.centimeters : Return "cm"
        Case RMA.OpenNURBS.IOn.unit_system.decimeters : Return "dm"
        Case RMA.OpenNURBS.IOn.unit_system.dekameters : Return "Dm"
        Case RMA.OpenNURBS.IOn.unit_system.feet : Return "ft"
        Case RMA.OpenNURBS.IOn.unit_system.gigameters : Return "Gm"
        Case RMA.OpenNURBS.IOn.unit_system.hectometers : Return "Hm"
        Case RMA.OpenNURBS.IOn.unit_system.inches : Return "in"
        Case RMA.OpenNURBS.IOn.unit_system.kilometers : Return "Km"
        Case RMA.OpenNURBS.IOn.unit_system.lightyears : Return "ly"
        Case RMA.OpenNURBS.IOn.unit_system.megameters : Return "Mm"
        Case RMA.OpenNURBS.IOn.unit_system.meters : Return "m"
        Case RMA.OpenNURBS.IOn.unit_system.microinches : Return "μ inch"
        Case RMA.OpenNURBS.IOn.unit_system.microns : Return "μ"
        Case RMA.OpenNURBS.IOn.unit_system.miles : Return "mi"
        Case RMA.OpenNURBS.IOn.unit_system.millimeters : Return "mm"
        Case RMA.OpenNURBS.IOn.unit_system.mils : Return "mils"
        Case RMA.OpenNURBS.IOn.unit_system.nanometers : Return "nm"
        Case RMA.OpenNURBS.IOn.unit_system.nautical_mile : Return "nmi"
        Case RMA.OpenNURBS.IOn.unit_system.parsecs : Return "parsec"
        Case RMA.OpenNURBS.IOn.unit_system.printer_pica : Return "pica"
        Case RMA.OpenNURBS.IOn.unit_system.printer_point : Return "pt"
        Case RMA.OpenNURBS.IOn.unit_system.yards : Return "yd"
        Case Else : Return RMA.Rhino.RhUtil.RhinoApp().ActiveDoc().Properties().ModelUnits().m_custom_unit_name
      End Select
    End Function

    ''' <summary>
    ''' Determines if the given object is of collection type.
    ''' </summary>
    ''' <param name="obj">Object to examine</param>
    ''' <returns>True if object is a collection, False otherwise.</returns>
    ''' <remarks>obj == Nothing will return False.</remarks>
    Public Shared Function TreatAsCollection(ByVal obj As Object) As Boolean
      ' Checked first because calling GetType on Nothing would throw.
      If (obj Is Nothing) Then Return False

      If (Not GetType(System.Collections.IEnumerable).IsAssignableFrom(obj.GetType())) Then Return False
      ' Strings and polylines are reported as single values even when they are enumerable.
      If (TypeOf obj Is String) Then Return False
      If (TypeOf obj Is RMA.OpenNURBS.OnPolyline) Then Return False
      If (TypeOf obj Is RMA.OpenNURBS.IOnPolyline) Then Return False

      Return True
    End Function

    ''' <summary>
    ''' Cached on first use. Output that passes DefaultCulture always uses the invariant number
    ''' format, whatever the user's locale.
    ''' </summary>
    Private Shared m_culture As System.IFormatProvider

    Public Shared Function DefaultCulture() As IFormatProvider
      If (Not m_culture Is Nothing) Then Return m_culture

      m_culture = System.Globalization.NumberFormatInfo.InvariantInfo
      Return m_culture
    End Function

    ''' <summary>
    ''' Formats a given boolean value to a suitable string format for printing.
    ''' </summary>
    ''' <param name="Data">Data to print</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatBoolean(ByVal Data As Boolean) As String
      If (Data = True) Then Return "True"
      Return "False"
    End Function

    ''' <summary>
    ''' Formats a given boolean value to a suitable string format for printing.
    ''' </summary>
    ''' <param name="Data">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatBoolean(ByVal Data As Grasshopper.Kernel.Types.EH_Boolean) As String
      If (Data Is Nothing) Then Return "Null Boolean"
      Return FormatBoolean(Data.Value)
    End Function

    ''' <summary>
    ''' Formats a given integer value to a suitable string format for printing.
    ''' </summary>
    ''' <param name="Data">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatInteger(ByVal Data As Grasshopper.Kernel.Types.EH_Integer) As String
      If (Data Is Nothing) Then Return "Null Integer"
      Return FormatInteger(Data.Value)
    End Function

    ''' <summary>
    ''' Formats a given integer value to a suitable string format for printing.
    ''' </summary>
    ''' <param name="Data">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatInteger(ByVal Data As Integer) As String
      ' Uses the current culture, unlike the formats that pass DefaultCulture.
      Return Data.ToString()
    End Function

    ''' <summary>
    ''' Formats a given numeric (double precision) value to a suitable string format for printing.
    ''' </summary>
    ''' <param name="Data">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatDouble(ByVal Data As Grasshopper.Kernel.Types.EH_Number) As String
      If (Data Is Nothing) Then Return "Null Number"
      Return FormatDouble(Data.Value)
    End Function

    ''' <summary>
    ''' Formats a given numeric (double precision) value to a suitable string format for printing.
    ''' </summary>
    ''' <param name="Data">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatDouble(ByVal Data As Double) As String
      Dim iData As Double = Data

      If (Double.IsPositiveInfinity(iData)) Then Return "+Inf"
      If (Double.IsNegativeInfinity(iData)) Then Return "-Inf"
      If (Double.IsNaN(iData)) Then Return "NaN"

      ' Rounding is to six decimals, away from zero, so 0.1234567 becomes 0.123457 before any
      ' range test.
      iData = Math.Round(iData, 6, MidpointRounding.AwayFromZero)
      ' Rounding to six decimals has already turned every magnitude below 0.0000005 into zero, so
      ' this test in effect catches zero and prints 0.0. Without it, zero would fall into the
      ' exponent branch below.
      If (Math.Abs(iData) < 4.94E-322) Then Return iData.ToString("0.0")
      ' Non-zero magnitudes under 0.00001 or above 100000 use exponent notation with six decimals
      ' in the invariant culture. For example, 123456.7 prints 1.234567E+005.
      If (Math.Abs(iData) < 0.00001) Then Return iData.ToString("E", DefaultCulture)
      If (Math.Abs(iData) > 100000.0) Then Return iData.ToString("E", DefaultCulture)
      ' At least one and at most three decimals, with no group separator. So 3 prints 3.0, 2.5
      ' prints 2.5 and 1.23456 prints 1.235.
      Return iData.ToString("#############0.0##", DefaultCulture)
    End Function

    ''' <summary>
    ''' Formats a given numeric (single precision) value to a suitable string format for printing.
    ''' </summary>
    ''' <param name="Data">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatSingle(ByVal Data As Single) As String
      Dim iData As Single = Data

      If (Single.IsPositiveInfinity(iData)) Then Return "+Inf"
      If (Single.IsNegativeInfinity(iData)) Then Return "-Inf"
      If (Single.IsNaN(iData)) Then Return "NaN"

      ' Rounding happens in Double at eight decimals, and the result is narrowed back to Single.
      iData = CSng(Math.Round(iData, 8, MidpointRounding.AwayFromZero))
      ' There is no zero case here, unlike FormatDouble, so zero passes this test and prints in
      ' exponent form as 0.000000E+000.
      If (Math.Abs(iData) < 0.00001F) Then Return iData.ToString("E", DefaultCulture)
      If (Math.Abs(iData) > 100000.0F) Then Return iData.ToString("E", DefaultCulture)
      ' R gives the shortest text that parses back to the same Single, so the number of decimals
      ' varies; 0.1 prints 0.1.
      Return iData.ToString("R", DefaultCulture)
    End Function

    ''' <summary>
    ''' Formats a given numeric (color) value to a suitable string format for printing.
    ''' </summary>
    ''' <param name="Data">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatColour(ByVal Data As Grasshopper.Kernel.Types.EH_Colour) As String
      If (Data Is Nothing) Then Return "Null Colour"
      Return FormatColour(Data.Value)
    End Function

    ''' <summary>
    ''' Formats a given numeric (color) value to a suitable string format for printing.
    ''' </summary>
    ''' <param name="Data">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatColour(ByVal Data As System.Drawing.Color) As String
      ' Only colours created from a name or known colour count as named. One built with FromArgb
      ' prints as numbers even when its values match a named colour.
      If (Data.IsNamedColor) Then Return Data.Name

      ' Alpha is shown only when the colour is not fully opaque, so red at alpha 128 prints
      ' 255,0,0 (128).
      If (Data.A < 255) Then
        Return String.Format("{0},{1},{2} ({3})", Data.R, Data.G, Data.B, Data.A)
      End If

      Return String.Format("{0},{1},{2}", Data.R, Data.G, Data.B)
    End Function

    ''' <summary>
    ''' Formats a given numeric (color) value to a suitable string format for printing.
    ''' </summary>
    ''' <param name="Data">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatColour(ByVal Data As RMA.OpenNURBS.IOnColor) As String
      If (Data Is Nothing) Then Return "Null Colour"
      ' FromArgb never yields a named colour, so openNURBS colours always print in numeric form.
      Dim iData As System.Drawing.Color = System.Drawing.Color.FromArgb(Data.Alpha, Data.Red, Data.Green, Data.Blue)
      Return FormatColour(iData)
    End Function

    ''' <summary>
    ''' Formats a given numeric (date) value to a suitable string format for printing.
    ''' </summary>
    ''' <param name="Data">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatDate(ByVal Data As Grasshopper.Kernel.Types.EH_Time) As String
      If (Data Is Nothing) Then Return "Null Date"
      Return FormatDate(Data.Value)
    End Function

    ''' <summary>
    ''' Formats a given numeric (date) value to a suitable string format for printing.
    ''' </summary>
    ''' <param name="Data">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatDate(ByVal Data As Date) As String
      ' Date.MinValue stands for an unset date. Day and month names follow the current culture,
      ' followed by the year and 24-hour time.
      If (Data = Date.MinValue) Then Return "Null Date"
      Return Data.ToString("dddd, dd MMMM yyyy (HH:mm:ss)")
    End Function

    ''' <summary>
    ''' Formats a given interval domain to a suitable string format for printing.
    ''' </summary>
    ''' <param name="Data">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatInterval(ByVal Data As RMA.OpenNURBS.IOnInterval) As String
      If (Data Is Nothing) Then Return "Null Interval"
      ' The ends print in stored order, so a decreasing interval shows its larger end first.
      Return FormatInterval(Data.m_t(0), Data.m_t(1))
    End Function

    ''' <summary>
    ''' Formats a given interval domain to a suitable string format for printing.
    ''' </summary>
    ''' <param name="t0">Lower domain.</param>
    ''' <param name="t1">Upper domain.</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatInterval(ByVal t0 As Double, ByVal t1 As Double) As String
      ' For example, 0 and 10 print 0.0 To 10.0.
      Return String.Format("{0} To {1}", FormatDouble(t0), FormatDouble(t1))
    End Function

    ''' <summary>
    ''' Formats a given uv-interval domain to a suitable string format for printing.
    ''' </summary>
    ''' <param name="Data">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatInterval(ByVal Data As Grasshopper.Kernel.Types.EH_Interval2D) As String
      If (Data Is Nothing) Then Return "Null Interval²"
      If (Not Data.IsValid) Then Return "Invalid Interval²"

      Dim iLocal1 As String = FormatInterval(Data.U0, Data.U1)
      Dim iLocal2 As String = FormatInterval(Data.V0, Data.V1)

      ' Doubled braces are literal, giving output such as u:{0.0 To 1.0} v:{0.0 To 2.0}.
      Return String.Format("u:{{{0}}} v:{{{1}}}", iLocal1, iLocal2)
    End Function

    ''' <summary>
    ''' Formats a given point data to a suitable string format for printing.
    ''' </summary>
    ''' <param name="Data">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatPoint(ByVal Data As Grasshopper.Kernel.Types.EH_Point) As String
      If (Data Is Nothing) Then Return "Null point"

      ' Referenced points report the kind of reference instead of their coordinates.
      If (Data.IsReferencedGeometry) Then
        Select Case Data.ReferenceData.m_RefType
          Case Grasshopper.Kernel.Types.EH_PointRefType.point_object : Return "Referenced point"
          Case Grasshopper.Kernel.Types.EH_PointRefType.curve_ratio, Grasshopper.Kernel.Types.EH_PointRefType.curve_dist_start, Grasshopper.Kernel.Types.EH_PointRefType.curve_dist_end
            ' A negative m_RefIndex marks a plain curve; any other index is reported as an edge.
            If (Data.ReferenceData.m_RefIndex < 0) Then Return "Point on curve"
            Return "Point on edge"
          Case Grasshopper.Kernel.Types.EH_PointRefType.srf_param : Return "Point on surface"
          Case Else : Return "Invalid Reference"
        End Select
      End If

      Return FormatPoint(Data.Point)
    End Function

    ''' <summary>
    ''' Formats a given 3-D point data to a suitable string format for printing.
    ''' </summary>
    ''' <param name="Data">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatPoint(ByVal Data As RMA.OpenNURBS.IOn3dPoint) As String
      If (Data Is Nothing) Then Return "Null Point"
      ' For example, {1.0, 2.0, 3.0}. Vectors use the same braces but no space after the commas.
      Return String.Format("{{{0}, {1}, {2}}}", FormatDouble(Data.x), FormatDouble(Data.y), FormatDouble(Data.z))
    End Function

    ''' <summary>
    ''' Formats a given 4-D point data to a suitable string format for printing.
    ''' </summary>
    ''' <param name="Data">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatPoint(ByVal Data As RMA.OpenNURBS.IOn4dPoint) As String
      If (Data Is Nothing) Then Return "Null Point"
      Return String.Format("{{{0}, {1}, {2}, {3}}}", FormatDouble(Data.x), FormatDouble(Data.y), FormatDouble(Data.z), FormatDouble(Data.w))
    End Function

    ''' <summary>
    ''' Formats a given pointcloud data to a suitable string format for printing.
    ''' </summary>
    ''' <param name="Data">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatPointCloud(ByVal Data As RMA.OpenNURBS.IOnPointCloud) As String
      If (Data Is Nothing) Then Return "Null Pointcloud"
      Return String.Format("Pointcloud (P:{0})", Data.PointCount)
    End Function

    ''' <summary>
    ''' Formats a given 3-D vector data to a suitable string format for printing.
    ''' </summary>
    ''' <param name="Data">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatVector(ByVal Data As RMA.OpenNURBS.IOn3dVector) As String
      If (Data Is Nothing) Then Return "Null Vector"
      Return String.Format("{{{0},{1},{2}}}", FormatDouble(Data.x), FormatDouble(Data.y), FormatDouble(Data.z))
    End Function

    ''' <summary>
    ''' Formats a given plane to a suitable string format for printing.
    ''' </summary>
    ''' <param name="Data">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatPlane(ByVal Data As RMA.OpenNURBS.IOnPlane) As String
      If (Data Is Nothing) Then Return "Null Plane"
      Dim iData As RMA.OpenNURBS.IOnPlaneEquation = Data.plane_equation
      ' The plane is shown as the coefficients a,b,c,d of ax+by+cz+d=0, not as origin and axes.
      ' The cast reads a, b and c from the vector part. A plane through the origin with normal +Z
      ' prints (0.0,0.0,1.0,0.0).
      Return String.Format("({0},{1},{2},{3})", FormatDouble(CType(iData, RMA.OpenNURBS.IOn3dVector).x), FormatDouble(CType(iData, RMA.OpenNURBS.IOn3dVector).y), FormatDouble(CType(iData, RMA.OpenNURBS.IOn3dVector).z), FormatDouble(iData.d))
    End Function

    ''' <summary>
    ''' Formats a line data to a suitable string format for printing.
    ''' </summary>
    ''' <param name="Data">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatLine(ByVal Data As RMA.OpenNURBS.IOnLine) As String
      If (Data Is Nothing) Then Return "Null Line"
      If (Not Data.IsValid) Then Return "Invalid Line"
      ' Uses its own two-to-six-decimal format in the current culture, not FormatDouble. A length
      ' of 5 in millimetres prints Line(L:5.00 mm).
      Return String.Format("Line(L:{0:0.00####} {1})", Data.Length, RhinoUnitSymbol())
    End Function

    ''' <summary>
    ''' Formats a circle data to a suitable string format for printing.
    ''' </summary>
    ''' <param name="Data">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatCircle(ByVal Data As RMA.OpenNURBS.IOnCircle) As String
      If (Data Is Nothing) Then Return "Null Circle"
      If (Not Data.IsValid) Then Return "Invalid Circle"
      Return String.Format("Circle(R:{0:0.00####} {1})", Data.radius, RhinoUnitSymbol())
    End Function

    ''' <summary>
    ''' Formats a arc data to a suitable string format for printing.
    ''' </summary>
    ''' <param name="Data">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatArc(ByVal Data As RMA.OpenNURBS.IOnArc) As String
      If (Data Is Nothing) Then Return "Null Arc"
      If (Not Data.IsValid) Then Return "Invalid Arc"
      ' For example, Arc(R:2.50 mm  A:90.00°), with two spaces before the angle.
      Return String.Format("Arc(R:{0:0.00####} {1}  A:{2:0.00}°)", Data.radius, RhinoUnitSymbol(), Data.AngleDegrees)
    End Function

    ''' <summary>
    ''' Formats a curve (or edge) data to a suitable string format for printing.
    ''' </summary>
    ''' <param name="iCrv">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatCurve(ByVal iCrv As Grasshopper.Kernel.Types.EH_Curve) As String
      If (iCrv Is Nothing) Then Return "Null Curve"
      Dim iTitle As String = "Curve"
      ' A non-negative EdgeIndex makes the title Edge instead of Curve.
      If (iCrv.EdgeIndex >= 0) Then iTitle = "Edge"
      Dim iPrefix As String = String.Empty
      If (iCrv.IsReferencedGeometry) Then iPrefix = "Referenced "

      Return FormatCurve(iCrv.Curve, iPrefix, iTitle)
    End Function

    ''' <summary>
    ''' Formats a curve (or edge) data to a suitable string format for printing.
    ''' </summary>
    ''' <param name="iCrv">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatCurve(ByVal iCrv As RMA.OpenNURBS.IOnCurve, Optional ByVal CrvPrefix As String = "", Optional ByVal CrvName As String = "Curve") As String
      If (iCrv Is Nothing) Then Return String.Format("Null {0}", CrvName)
      If (Not iCrv.IsValid) Then Return String.Format("Invalid {0}", CrvName)

      ' Tests run from most to least specific and the first match wins, so reordering them changes
      ' the labels. Arcs are tested before ellipses, and lines before polylines.
      If (iCrv.IsArc) Then
        If (iCrv.IsClosed) Then
          Return String.Format("{0}Circular {1}", CrvPrefix, CrvName)
        Else
          Return String.Format("{0}Arc-like {1}", CrvPrefix, CrvName)
        End If
      End If

      If (iCrv.IsEllipse) Then Return String.Format("{0}Elliptical {1}", CrvPrefix, CrvName)

      If (iCrv.IsLinear) Then
        ' IsPolyline gives the point count, or 0 when the curve is not a polyline. Exactly 2
        ' points means a single segment, which is labelled Line-like.
        If (iCrv.IsPolyline = 2) Then
          Return String.Format("{0}Line-like {1}", CrvPrefix, CrvName)
        Else
          Return String.Format("{0}Linear {1}", CrvPrefix, CrvName)
        End If
      End If

      If (iCrv.IsPolyline > 0) Then Return String.Format("{0}Polyline {1}", CrvPrefix, CrvName)

      Dim iPrefix As String = ""
      Dim iPlanarity As String = ""

      If (iCrv.IsClosed()) Then iPrefix = "Closed "
      ' Periodic is assigned after Closed and replaces it, so a periodic curve never shows both
      ' words.
      If (iCrv.IsPeriodic()) Then iPrefix = "Periodic "

      If (iCrv.IsPlanar()) Then iPlanarity = "Planar "

      ' For example, a referenced, closed, planar free-form curve prints Referenced Closed Planar
      ' Curve.
      Return String.Format("{0}{1}{2}{3}", CrvPrefix, iPrefix, iPlanarity, CrvName)
    End Function

    ''' <summary>
    ''' Formats a surface data to a suitable string format for printing.
    ''' </summary>
    ''' <param name="iSrf">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatSurface(ByVal iSrf As Grasshopper.Kernel.Types.EH_Surface) As String
      If (iSrf Is Nothing) Then Return "Null Surface"
      If (iSrf.IsReferencedGeometry) Then Return "Referenced Surface"
      Return FormatSurface(iSrf.BRep)
    End Function

    ''' <summary>
    ''' Formats a surface data to a suitable string format for printing.
    ''' </summary>
    ''' <param name="iSrf">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatSurface(ByVal iSrf As RMA.OpenNURBS.IOnBrep) As String
      If (iSrf Is Nothing) Then Return "Null Surface"
      ' Topology is checked before geometry, so a brep failing both checks reports Invalid
      ' Topology.
      If (Not iSrf.IsValidTopology) Then Return "Invalid Topology"
      If (Not iSrf.IsValidGeometry) Then Return "Invalid Geometry"

      ' Exactly one face is described as a surface. Any other face count, zero included, prints
      ' PolySurface.
      If (iSrf.m_F.Count = 1) Then
        Dim iModifier As String = ""
        Dim iPeriodic As String = ""
        Dim iClosed As String = ""

        If (iSrf.IsSurface) Then
          iModifier = "Untrimmed "
        Else
          iModifier = "Trimmed "
        End If

        ' Periodic in either direction wins over closed. Closed needs both directions closed, so a
        ' surface closed in only one direction gets no modifier.
        If (iSrf.Face(0).IsPeriodic(0) OrElse iSrf.Face(0).IsPeriodic(1)) Then
          iPeriodic = "Periodic "
        ElseIf (iSrf.Face(0).IsClosed(0) AndAlso iSrf.Face(0).IsClosed(1)) Then
          iClosed = "Closed "
        End If

        ' For example, Trimmed Periodic Surface or Untrimmed Closed Surface.
        Return String.Format("{0}{1}{2}Surface", iModifier, iPeriodic, iClosed)
      End If

      Return "PolySurface"
    End Function

    ''' <summary>
    ''' Formats a brep data to a suitable string format for printing.
    ''' </summary>
    ''' <param name="iBRep">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatBRep(ByVal iBRep As Grasshopper.Kernel.Types.EH_Brep) As String
      If (iBRep Is Nothing) Then Return "Null Brep"
      If (iBRep.IsReferencedGeometry) Then Return "Referenced Brep"
      Return FormatBRep(iBRep.BRep)
    End Function

    ''' <summary>
    ''' Formats a brep data to a suitable string format for printing.
    ''' </summary>
    ''' <param name="iBRep">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatBRep(ByVal iBRep As RMA.OpenNURBS.IOnBrep) As String
      If (iBRep Is Nothing) Then Return "Null Brep"
      If (Not iBRep.IsValidTopology) Then Return "Invalid Topology"
      If (Not iBRep.IsValidGeometry) Then Return "Invalid Geometry"

      ' A one-face brep is described by FormatSurface, so it never prints Closed Brep or Open
      ' Brep.
      If (iBRep.m_F.Count = 1) Then Return FormatSurface(iBRep)
      If (iBRep.IsSolid) Then Return "Closed Brep"

      Return "Open Brep"
    End Function

    ''' <summary>
    ''' Formats a box data to a suitable string format for printing.
    ''' </summary>
    ''' <param name="iBox">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatBox(ByVal iBox As Grasshopper.Kernel.Types.EH_Box) As String
      If (iBox Is Nothing) Then Return "Null Box"
      If (iBox.IsReferencedGeometry) Then Return "Referenced Box"

      ' The superscript repeats the value 1 to 3. Any other value, 0 included, prints plain Box.
      Select Case iBox.IsDegenerate
        Case 1 : Return "Degenerate¹ Box"
        Case 2 : Return "Degenerate² Box"
        Case 3 : Return "Degenerate³ Box"
        Case Else : Return "Box"
      End Select
    End Function

    ''' <summary>
    ''' Formats a box data to a suitable string format for printing.
    ''' </summary>
    ''' <param name="iBox">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatBox(ByVal iBox As RMA.OpenNURBS.IOnBoundingBox) As String
      If (iBox Is Nothing) Then Return "Null Box"

      ' Same labels as the EH_Box overload, but there is no referenced case here.
      Select Case iBox.IsDegenerate
        Case 1 : Return "Degenerate¹ Box"
        Case 2 : Return "Degenerate² Box"
        Case 3 : Return "Degenerate³ Box"
        Case Else : Return "Box"
      End Select
    End Function

    ''' <summary>
    ''' Formats a mesh data to a suitable string format for printing.
    ''' </summary>
    ''' <param name="iMesh">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatMesh(ByVal iMesh As Grasshopper.Kernel.Types.EH_Mesh) As String
      If (iMesh Is Nothing) Then Return "Null Mesh"
      Dim sPrefix As String = String.Empty
      If (iMesh.IsReferencedGeometry) Then sPrefix = "Referenced "

      Return FormatMesh(iMesh.Mesh, sPrefix)
    End Function

    ''' <summary>
    ''' Formats a mesh data to a suitable string format for printing.
    ''' </summary>
    ''' <param name="iMesh">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatMesh(ByVal iMesh As RMA.OpenNURBS.IOnMesh, Optional ByVal sPrefix As String = "") As String
      If (iMesh Is Nothing) Then Return "Null Mesh"
      If (Not iMesh.IsValid) Then Return "Invalid Mesh"

      ' For example, Mesh (V:8  F:6), with two spaces between the counts.
      Return String.Format("{0}Mesh (V:{1}  F:{2})", sPrefix, iMesh.VertexCount, iMesh.FaceCount)
    End Function

    ''' <summary>
    ''' Formats a mesh-face data to a suitable string format for printing.
    ''' </summary>
    ''' <param name="iFace">Data to format</param>
    ''' <returns>Formatted string from the given data.</returns>
    Public Shared Function FormatMeshFace(ByVal iFace As Grasshopper.Kernel.Types.EH_MeshFace) As String
      If (iFace Is Nothing) Then Return "Null face"

      ' Triangles print three indices and quads four. An invalid face prints all four indices
      ' regardless.
      If (iFace.IsValid) Then
        If (iFace.IsTriangle) Then
          Return String.Format("T{{{0};{1};{2}}}", iFace.A, iFace.B, iFace.C)
        Else
          Return String.Format("Q{{{0};{1};{2};{3}}}", iFace.A, iFace.B, iFace.C, iFace.D)
        End If
      Else
        Return String.Format("Invalid{{{0};{1};{2};{3}}}", iFace.A, iFace.B, iFace.C, iFace.D)
      End If
    End Function

    ''' <summary>
    ''' Prefixes a standard geometry string with a given prefix if that geometry is being referenced or embedded.
    ''' </summary>
    ''' <param name="iGeometry">Geometry to format</param>
    ''' <returns>Formatted string.</returns>
    Public Shared Function FormatGeometry(ByVal iGeometry As Grasshopper.Kernel.Types.IEH_GeometricGoo) As String
      If (iGeometry Is Nothing) Then Return "Null Geometry"
      ' Reference status is checked before validity, so referenced geometry never prints as
      ' Invalid.
      If (iGeometry.IsReferencedGeometry) Then Return "Referenced " & iGeometry.TypeName
      If (Not iGeometry.IsValid) Then Return "Invalid " & iGeometry.TypeName
      Return iGeometry.TypeName
    End Function

  End Class

End Namespace
