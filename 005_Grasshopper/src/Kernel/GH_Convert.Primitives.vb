' Implements the fallback ("secondary") conversions that turn loosely typed data into numbers,
' complex values, dates, GUIDs, colours and cultures, plus dispatchers that choose primary rules,
' secondary rules or both. Each secondary converter tries its cases in a fixed order: typically
' other types' primary converters first, then the text parsed as an expression, then a measure
' derived from geometry. Text helpers parse colours from hex or delimited lists and hash strings
' into GUIDs. Culture lookup relies on an alias table built once from an embedded resource. The
' culture table and the hash algorithm are shared fields created on first use and reused
' afterwards.
Imports System.Security.Cryptography
Imports System.Text
Imports Rhino
Imports Rhino.DocObjects
Imports System.Globalization
Imports Grasshopper.Kernel.Types
Imports System.Drawing
Imports System.IO
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports Grasshopper.Kernel.Expressions
Imports Rhino.Geometry
Imports Rhino.Display
Imports System.Linq

Namespace Grasshopper.Kernel
  Partial Public NotInheritable Class GH_Convert

#Region "conversion helpers"
    ''' <summary>
    ''' Converts data (plain or goo) to an expression variant: booleans, integers, numbers, text,
    ''' complex numbers, points, vectors and planes, then anything that converts to a number.
    ''' Nothing when the data has no variant form.
    ''' </summary>
    Public Shared Function ToVariant(data As Object) As GH_Variant
      ' Goo is unwrapped first, so the type tests below apply to the wrapped value, not to the
      ' wrapper.
      If TypeOf data Is IGH_Goo Then data = DirectCast(data, IGH_Goo).ScriptVariable()
      If data Is Nothing Then Return Nothing
      If TypeOf data Is GH_Variant Then Return DirectCast(data, GH_Variant)
      If TypeOf data Is Boolean Then Return New GH_Variant(DirectCast(data, Boolean))
      If TypeOf data Is Integer Then Return New GH_Variant(DirectCast(data, Integer))
      If TypeOf data Is Double Then Return New GH_Variant(DirectCast(data, Double))
      If TypeOf data Is String Then Return New GH_Variant(DirectCast(data, String))
      If TypeOf data Is Complex Then Return New GH_Variant(DirectCast(data, Complex))
      If TypeOf data Is Point3d Then Return New GH_Variant(DirectCast(data, Point3d))
      If TypeOf data Is Vector3d Then Return New GH_Variant(DirectCast(data, Vector3d))
      If TypeOf data Is Plane Then Return New GH_Variant(DirectCast(data, Plane))
      Dim d As Double
      ' Last resort: anything the primary double converter accepts becomes a numeric variant;
      ' everything else yields Nothing.
      If ToDouble_Primary(data, d) Then Return New GH_Variant(d)
      Return Nothing
    End Function

    ''' <summary>
    ''' Tries the cases in order and stops at the first that succeeds, so the order decides the
    ''' result for data that fits several. For example, an integer is caught by the first test and
    ''' never reaches the IConvertible fallback. Destination is only written on success.
    ''' </summary>
    Public Shared Function ToDouble_Secondary(data As Object, ByRef destination As Double) As Boolean
      Dim d0 As Integer
      Dim d1 As Boolean
      Dim i0 As Interval
      Dim uvi As UVInterval
      Dim c0 As Complex
      Dim t0 As Date
      Dim v0 As Vector3d
      Dim p0 As Point3d
      Dim pln As Plane
      Dim b0 As Box

      If (data Is Nothing) Then Return False
      If (ToInt32_Primary(data, d0)) Then destination = d0 : Return True
      ' True maps to 1.0 and False maps to 0.0.
      If (ToBoolean_Primary(data, d1)) Then destination = If(d1, 1.0, 0.0) : Return True

      Dim s0 As String = Nothing
      If ToString_Primary(data, s0) Then

        ' The text is evaluated as an expression, so input like "2*3" yields 6. A result that is
        ' itself text is converted again by recursion. Any other result type falls through to the
        ' geometric cases below.
        Dim expressionValue = ParseExpression(s0, True)
        If (expressionValue.Type = GH_VariantType.double) Then
          destination = expressionValue._Double
          Return True
        ElseIf (expressionValue.Type = GH_VariantType.int) Then
          destination = expressionValue._Int
          Return True
        ElseIf (expressionValue.Type = GH_VariantType.bool) Then
          destination = If(expressionValue._Bool, 1.0, 0.0)
          Return True
        ElseIf (expressionValue.Type = GH_VariantType.complex) Then
          ' Complex values keep only their real part, so 3+4i gives 3.
          destination = expressionValue._Complex.Real
          Return True
        ElseIf (expressionValue.Type = GH_VariantType.string) Then
          Return ToDouble_Secondary(expressionValue._String, destination)
        End If
      End If

      ' An interval gives its length. A UV interval gives the absolute product of its two lengths;
      ' for example, U 0 to 2 and V 0 to 5 gives 10.
      If (ToInterval_Primary(data, i0)) Then destination = i0.Length : Return True
      If (ToUVInterval_Primary(data, uvi)) Then destination = Math.Abs(uvi.U.Length * uvi.V.Length) : Return True
      If (ToComplex_Primary(data, c0)) Then destination = c0.Real : Return True
      ' A date becomes the number of 100-nanosecond ticks since 1 January 1900. For example, 2
      ' January 1900 gives 864,000,000,000.
      If (ToDate_Primary(data, t0)) Then
        Dim offset As New Date(1900, 1, 1)
        Dim dt As Long = t0.Ticks - offset.Ticks
        If dt < Double.MinValue Then Return False
        If dt > Double.MaxValue Then Return False
        destination = System.Convert.ToDouble(dt)
        Return True
      End If
      ' Vectors give their length. Points and planes give their (or their origin's) distance from
      ' the world origin, so point (3,4,0) gives 5.
      If (ToVector3d_Primary(data, v0)) Then destination = v0.Length : Return True
      If (ToPoint3d_Primary(data, p0)) Then destination = p0.DistanceTo(Point3d.Origin) : Return True
      If (ToPlane_Primary(data, pln)) Then destination = pln.Origin.DistanceTo(Point3d.Origin) : Return True

      Dim crv As Curve = Nothing
      ' Curves give their length. Breps, meshes and boxes give their surface area, made positive
      ' with Math.Abs.
      If (ToCurve_Primary(data, crv)) Then destination = crv.GetLength() : Return True

      Dim brep As Brep = Nothing
      If (ToBrep_Primary(data, brep)) Then destination = Math.Abs(brep.GetArea()) : Return True

      Dim mesh As Mesh = Nothing
      If (ToMesh_Primary(data, mesh)) Then
        Dim amp As AreaMassProperties = AreaMassProperties.Compute(mesh)
        ' If the mesh area cannot be computed, the conversion fails instead of moving on to later
        ' cases.
        If amp Is Nothing Then Return False
        destination = Math.Abs(amp.Area)
        Return True
      End If

      If (ToBox_Primary(data, b0)) Then destination = Math.Abs(b0.Area) : Return True

#If MODEL_CONTENT Then
      ' Only in MODEL_CONTENT builds: a wrapped annotation is unwrapped so the annotation case
      ' below can see it.
      If (TypeOf (data) Is GH_AnnotationBase) Then data = DirectCast(data, GH_AnnotationBase).Value
#End If


      'Legacy Annoations
      If (TypeOf (data) Is AnnotationBase) Then
        Dim anno As AnnotationBase = DirectCast(data, AnnotationBase)

        ' Centermarks report their radius. Every other dimension reports its measured numeric
        ' value.
        If (TypeOf (anno) Is Dimension) Then

          If (TypeOf (anno) Is Centermark) Then
            destination = DirectCast(anno, Centermark).Radius
            Return True
          Else
            destination = DirectCast(anno, Dimension).NumericValue
            Return True
          End If

        End If

        ' Non-dimension annotations fall back to converting their plain text, so a text annotation
        ' reading "12.5" yields 12.5.
        Return (ToDouble_Secondary(anno.PlainText, destination))
      End If


      If (ToCurve_Secondary(data, crv)) Then destination = crv.GetLength() : Return True
      If ToVector3d(data, v0, GH_Conversion.Both) Then destination = v0.Length : Return True

      ' Final attempt: any IConvertible is converted with invariant culture. A conversion
      ' exception is swallowed, and the method returns False.
      If TypeOf (data) Is System.IConvertible Then
        Try
          destination = System.Convert.ToDouble(data, CultureInfo.InvariantCulture)
          Return True
        Catch e0 As Exception
        End Try
      End If

      Return False
    End Function
    ''' <summary>
    ''' Resolves data to a complex number. Plain numbers, integers and booleans become real values,
    ''' expression text may produce a true complex, and a vector becomes X + Yi. Anything left over
    ''' goes through the secondary double conversion as a real number.
    ''' </summary>
    Public Shared Function ToComplex_Secondary(
    data As Object,
    ByRef destination As Complex
  ) As Boolean
      If (data Is Nothing) Then Return False

      Dim num As Double
      If (ToDouble_Primary(data, num)) Then destination = New Complex(num) : Return True
      Dim d0 As Integer
      If (ToInt32_Primary(data, d0)) Then destination = New Complex(CType(d0, Double)) : Return True
      Dim d1 As Boolean
      If (ToBoolean_Primary(data, d1)) Then destination = (If(d1, New Complex(1.0), Complex.Zero)) : Return True

      Dim s0 As String = Nothing
      If ToString_Primary(data, s0) Then

        ' Expression results map onto the complex plane: numbers and booleans become real values,
        ' a complex result is kept whole, and text results are converted again by recursion.
        Dim expressionValue = ParseExpression(s0, True)
        If (expressionValue.Type = GH_VariantType.double) Then
          destination = New Complex(expressionValue._Double)
          Return True
        ElseIf (expressionValue.Type = GH_VariantType.int) Then
          destination = New Complex(CType(expressionValue._Int, Double))
          Return True
        ElseIf (expressionValue.Type = GH_VariantType.bool) Then
          destination = If(expressionValue._Bool, New Complex(1.0), Complex.Zero)
          Return True
        ElseIf (expressionValue.Type = GH_VariantType.complex) Then
          destination = expressionValue._Complex
          Return True
        ElseIf (expressionValue.Type = GH_VariantType.string) Then
          Return ToComplex_Secondary(expressionValue._String, destination)
        End If
      End If

      Dim v As Vector3d
      ' The vector's X and Y become the real and imaginary parts, and Z is dropped: (3,4,5) gives
      ' 3+4i.
      If ToVector3d(data, v, GH_Conversion.Both) Then destination = New Complex(v.X, v.Y) : Return True

      If ToDouble_Secondary(data, num) Then destination = New Complex(num) : Return True

      Return False
    End Function
    ''' <summary>
    ''' A Long is taken as a tick count for the Date constructor. Text is tried as a time first and
    ''' then as a date, so text that parses as a time never reaches the date parser.
    ''' </summary>
    Public Shared Function ToDate_Secondary(
    data As Object,
    ByRef destination As Date
  ) As Boolean
      If (data Is Nothing) Then Return False
      If (TypeOf data Is Long) Then destination = New Date(CLng(data)) : Return True
      Dim s As String = Nothing
      If ToString_Primary(data, s) Then
        If StringToTime(s, destination) Then Return True
        If StringToDate(s, destination) Then Return True
      End If
      Return False
    End Function
    ''' <summary>
    ''' Geometric goo yields its reference ID only when it refers to document geometry.
    ''' Non-referenced geometry fails at once and is never tried as text.
    ''' </summary>
    Public Shared Function ToGUID_Secondary(data As Object, ByRef destination As Guid) As Boolean
      If (data Is Nothing) Then Return False

      If (TypeOf data Is IGH_GeometricGoo) Then
        Dim goo As IGH_GeometricGoo = DirectCast(data, IGH_GeometricGoo)
        If goo.IsReferencedGeometry Then
          destination = goo.ReferenceID
          Return True
        End If

        Return False
      End If

      Dim s As String = Nothing
      If ToString_Primary(data, s) Then
        Try
          ' Text that is not a valid GUID is not rejected outright. It is matched, ignoring case,
          ' against object names in the active Rhino document, and the first match's Id is
          ' returned.
          destination = New Guid(s)
          Return True
        Catch ex0 As Exception
          Dim doc As RhinoDoc = Instances.ActiveRhinoDoc
          For Each rhino_obj As RhinoObject In doc.Objects
            If rhino_obj.Attributes.Name IsNot Nothing Then
              If rhino_obj.Attributes.Name.Equals(s, System.StringComparison.OrdinalIgnoreCase) Then
                destination = rhino_obj.Id
                Return True
              End If
            End If
          Next
          Return False
        End Try

      End If

      Return False
    End Function
    ''' <summary>
    ''' Convert a primary data type object to a Color.
    ''' </summary>
    ''' <param name="data">Data to cast.</param>
    ''' <param name="destination">Result of cast if successful.</param>
    ''' <returns>True if the cast was successful, or False if it was not.</returns>
    Public Shared Function ToColor_Secondary(
    data As Object,
    ByRef destination As Color
  ) As Boolean
      If (data Is Nothing) Then Return False

      Dim i As Integer
      If (ToInt32_Primary(data, i)) Then
        ' An integer is read as a packed 32-bit ARGB value, so alpha comes from its top byte.
        destination = Color.FromArgb(i)
        Return True
      End If

      Dim s As String = Nothing
      ' Text is parsed by StringToColor, which accepts hex, delimited channel lists or known
      ' colour names. Text that fails there still goes on to the light and vector cases.
      If ToString_Primary(data, s) Then If StringToColor(s, destination) Then Return True

      ' Lights, plain or wrapped in goo, give their diffuse colour.
      If (TypeOf (data) Is Light) Then Dim l1 As Light = DirectCast(data, Rhino.Geometry.Light) : destination = l1.Diffuse : Return True
      If (TypeOf (data) Is GH_Light) Then Dim l2 As Light = DirectCast(data, GH_Light).Value : destination = l2.Diffuse : Return True

      Dim n As Vector3d
      If ToVector3d(data, n, GH_Conversion.Both) Then
        ' Each vector component is clamped to -1..1 and mapped linearly onto 0..255. Component 0
        ' gives 127.5, which Convert.ToInt32 rounds to the even value 128, so a normal-map style
        ' vector (0,0,1) becomes RGB (128,128,255).
        Dim n0 As Double = Math.Max(Math.Min(n.X, 1), -1)
        Dim n1 As Double = Math.Max(Math.Min(n.Y, 1), -1)
        Dim n2 As Double = Math.Max(Math.Min(n.Z, 1), -1)
        Dim c0 As Integer = Convert.ToInt32((n0 + 1) * 0.5 * 255)
        Dim c1 As Integer = Convert.ToInt32((n1 + 1) * 0.5 * 255)
        Dim c2 As Integer = Convert.ToInt32((n2 + 1) * 0.5 * 255)
        destination = Color.FromArgb(c0, c1, c2)
        Return True
      End If

      Return False
    End Function
    ''' <summary>
    ''' Resolves data to a CultureInfo. Numbers are read as locale identifiers. Text goes through
    ''' three stages: the invariant keyword, an exact culture name, then CultureTable aliases with a
    ''' nearest-spelling fallback.
    ''' </summary>
    Public Shared Function ToCulture_Secondary(
    data As Object,
    ByRef destination As CultureInfo
  ) As Boolean
      If (data Is Nothing) Then Return False

      Dim i As Integer
      If (ToInt32_Primary(data, i)) Then
        Try
          ' An integer that is not a valid locale identifier fails outright; no other case is
          ' tried.
          destination = New CultureInfo(i)
          Return True
        Catch ex As Exception
          Return False
        End Try
      End If

      Dim d As Double
      If (ToDouble_Primary(data, d)) Then
        ' Fractional numbers are rounded half away from zero before use as a locale identifier, so
        ' 1033.5 becomes 1034.
        Dim j As Integer = System.Convert.ToInt32(Math.Round(d, System.MidpointRounding.AwayFromZero))
        Try
          destination = New CultureInfo(j)
          Return True
        Catch ex As Exception
          Return False
        End Try
      End If

      Dim s As String = Nothing
      Dim c As CultureInfo = Nothing
      ' This holds the smallest edit distance found so far. It starts at Integer.MaxValue so that
      ' the first alias compared always becomes the best candidate.
      Dim he As Integer = Integer.MaxValue
      If ToString_Primary(data, s) Then
        ' Upper-casing here matches the alias table, whose entries are stored in upper case, so
        ' the later ordinal Equals calls are effectively case-insensitive.
        s = s.ToUpperInvariant()
        If s.Equals("Invariant", StringComparison.OrdinalIgnoreCase) Then
          destination = CultureInfo.InvariantCulture
          Return True
        End If

        '  Look for exact culture name.
        Try
          destination = CultureInfo.GetCultureInfo(s)
          ' A culture is accepted here only if it has a non-blank three-letter ISO language name.
          ' Otherwise it is cleared, and the alias search below decides.
          If Not String.IsNullOrWhiteSpace(destination.ThreeLetterISOLanguageName) Then
            Return True
          Else
            destination = Nothing
          End If
        Catch
        End Try

        ' Truncate bracket
        Dim b As Integer = s.IndexOf("("c)
        ' Text from the first opening bracket onward is dropped, so "ENGLISH (US)" is searched as
        ' "ENGLISH". A bracket in the first position is kept, because the test needs an index
        ' above zero.
        If b > 0 Then s = s.Substring(0, b)

        s = s.Trim()

        For Each entry As KeyValuePair(Of CultureInfo, List(Of String)) In GH_Convert.CultureTable
          ' A match on the culture name returns a clone, while an exact alias match returns the
          ' table's own instance.
          If entry.Key.Name.Equals(s, StringComparison.OrdinalIgnoreCase) Then
            destination = DirectCast(entry.Key.Clone(), CultureInfo)
            Return True
          End If

          Try
            For Each str As String In entry.Value
              If str.Equals(s) Then
                destination = entry.Key
                Return True
              End If
              ' Each alias that is not an exact match is scored by edit distance. Ties keep the
              ' earlier entry, because only a strictly smaller distance replaces the candidate.
              Dim h As Integer = GH_StringMatcher.LevenshteinDistance(s, str)
              If h < he Then
                he = h
                c = entry.Key
              End If
            Next
          Catch ex As Exception
            RhinoApp.WriteLine(ex.Message)
          End Try
        Next


        'If Single char input or partial input
        If c IsNot Nothing Then
          ' The closest alias is accepted only if fewer than ten edits separate it from the input;
          ' otherwise the conversion fails.
          If he < 10 Then
            destination = c
            Return True
          End If
        End If


      End If

      Return False
    End Function
#End Region

    ''' <summary>
    ''' This is built lazily on first access and never rebuilt afterwards.
    ''' </summary>
    Private Shared m_cultureTable As SortedDictionary(Of CultureInfo, List(Of String))
    Public Shared ReadOnly Property CultureTable As SortedDictionary(Of CultureInfo, List(Of String))
      Get
        If m_cultureTable Is Nothing Then
          ' The table is assigned before loading. If the resource cannot be read or is empty, the
          ' empty table is returned now and on every later access.
          m_cultureTable = New SortedDictionary(Of CultureInfo, List(Of String))(New CultureComparer)

          'Load  as strings only to avoid encoding issues
          Dim tbl() As String = Nothing
          Try
            ' Resource text is split on CR and LF characters. Empty lines are removed, and rows
            ' starting with '#' are skipped below.
            tbl = My.Resources.Res_TextData.CultureLocales.
            Split({Chr(13), Chr(10)}, System.StringSplitOptions.RemoveEmptyEntries)
            If tbl Is Nothing Then Return m_cultureTable
            If tbl.Length = 0 Then Return m_cultureTable
          Catch ex As Exception
            Return m_cultureTable
          End Try

          For Each row As String In tbl
            If row.Length = 0 Then Continue For
            If row(0) = "#"c Then Continue For

            ' Each row has the form culture;alias;alias... A row with fewer than two fields, or
            ' with an unknown culture name, is skipped.
            Dim items = row.Split({";"c}, System.StringSplitOptions.RemoveEmptyEntries)
            If items.Length < 2 Then Continue For

            Dim culture As CultureInfo = Nothing
            Try
              culture = New CultureInfo(items(0))
            Catch ex As Exception
              Continue For
            End Try

            Dim aliases As New List(Of String)
            For i As Integer = 1 To (items.Length - 1)
              ' Aliases are trimmed and upper-cased, matching the upper-cased input in
              ' ToCulture_Secondary.
              Dim al As String = items(i).Trim().ToUpperInvariant()
              aliases.Add(al)
            Next

            ' SortedDictionary.Add throws if the comparer treats the culture as already present,
            ' so each culture should appear on only one row.
            m_cultureTable.Add(culture, aliases)
          Next
        End If

        Return m_cultureTable
      End Get
    End Property

    ''' <summary>
    ''' Parses a colour from text: a '#' prefix means hex. Text containing a separator is read as
    ''' channel numbers, and anything else is tried as a known colour name.
    ''' </summary>
    Private Shared Function StringToColor(S As String, ByRef col As Color) As Boolean
      If String.IsNullOrEmpty(S) Then Return False

      If S.StartsWith("#") Then
        Return TryParseHex(S, CultureInfo.InvariantCulture, col)
      End If

      ' Semicolons, colons, periods and opening brackets all become comma separators, and closing
      ' brackets are removed. So "rgb(10;20;30)" yields the items "rgb", "10", "20", "30", and the
      ' non-numeric "rgb" makes the parse fail.
      S = S.Replace(";", ",")
      S = S.Replace(":", ",")
      S = S.Replace(".", ",")
      S = S.Replace(")", String.Empty)
      S = S.Replace("(", ",")
      If S.Contains(",") Then
        Dim items = S.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
        Dim col_ints As New List(Of Integer)(4)
        For i As Integer = 0 To items.Length - 1
          Dim col_int As Integer
          If Integer.TryParse(items(i), col_int) Then
            ' Each channel is clamped to 0..255, so "300,-5,0" gives (255,0,0).
            col_int = Math.Max(col_int, Byte.MinValue)
            col_int = Math.Min(col_int, Byte.MaxValue)
            col_ints.Add(col_int)
          Else
            Return False
          End If
        Next

        If col_ints.Count = 3 Then
          col = Color.FromArgb(col_ints(0), col_ints(1), col_ints(2))
          Return True
        ElseIf col_ints.Count = 4 Then
          ' With four values the last is alpha: "10,20,30,40" gives alpha 40 with RGB (10,20,30).
          col = Color.FromArgb(col_ints(3), col_ints(0), col_ints(1), col_ints(2))
          Return True
        Else
          Return False
        End If
      Else
        ' Color.FromName accepts any string, so IsKnownColor is what rejects names that are not
        ' defined colours.
        Dim c As Color = Color.FromName(S)
        If (c.IsKnownColor) Then
          col = c
          Return True
        Else
          Return False
        End If
      End If
    End Function
    ''' <summary>
    ''' Parses #RGB, #RGBA, #RRGGBB and #RRGGBBAA. Alpha always comes last, and a short digit is
    ''' doubled, so "#F80" gives (255,136,0). The first character is read before the Try, so the
    ''' caller must pass a non-empty string.
    ''' </summary>
    Friend Shared Function TryParseHex(value As String, formatProvider As IFormatProvider, <Out> ByRef result As Color) As Boolean
      result = Color.Empty

      If value(0) <> "#"c Then Return False

      Try
        Select Case value.Length
          Case 4
            result = Color.FromArgb(
              red:=Byte.Parse((value(1).ToString + value(1)), NumberStyles.AllowHexSpecifier, formatProvider),
              green:=Byte.Parse((value(2).ToString + value(2)), NumberStyles.AllowHexSpecifier, formatProvider),
              blue:=Byte.Parse((value(3).ToString + value(3)), NumberStyles.AllowHexSpecifier, formatProvider))
            Return True
          Case 5
            result = Color.FromArgb(
              alpha:=Byte.Parse((value(4).ToString + value(4)), NumberStyles.AllowHexSpecifier, formatProvider),
              red:=Byte.Parse((value(1).ToString + value(1)), NumberStyles.AllowHexSpecifier, formatProvider),
              green:=Byte.Parse((value(2).ToString + value(2)), NumberStyles.AllowHexSpecifier, formatProvider),
              blue:=Byte.Parse((value(3).ToString + value(3)), NumberStyles.AllowHexSpecifier, formatProvider))
            Return True
          Case 7
            result = Color.FromArgb(
              red:=Byte.Parse(value.Substring(1, 2), NumberStyles.AllowHexSpecifier, formatProvider),
              green:=Byte.Parse(value.Substring(3, 2), NumberStyles.AllowHexSpecifier, formatProvider),
              blue:=Byte.Parse(value.Substring(5, 2), NumberStyles.AllowHexSpecifier, formatProvider))
            Return True
          Case 9
            result = Color.FromArgb(
              alpha:=Byte.Parse(value.Substring(7, 2), NumberStyles.AllowHexSpecifier, formatProvider),
              red:=Byte.Parse(value.Substring(1, 2), NumberStyles.AllowHexSpecifier, formatProvider),
              green:=Byte.Parse(value.Substring(3, 2), NumberStyles.AllowHexSpecifier, formatProvider),
              blue:=Byte.Parse(value.Substring(5, 2), NumberStyles.AllowHexSpecifier, formatProvider))
            Return True
        End Select
      Catch
      End Try
      ' This is reached both for unsupported lengths and for digits that fail to parse; result
      ' stays Color.Empty in either case.
      Return False
    End Function

    ''' <summary>
    ''' This is created on first use and reused by every later StringToGuid call.
    ''' </summary>
    Private Shared _hasher As HashAlgorithm
    ''' <summary>
    ''' Maps text to a deterministic GUID: the same text always gives the same GUID. Empty text maps
    ''' to Guid.Empty, and Nothing throws.
    ''' </summary>
    Public Shared Function StringToGuid(text As String) As Guid
      If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))

      If text.Length = 0 Then Return Guid.Empty

      Dim textBytes As Byte() = Encoding.UTF8.GetBytes(text)

      If _hasher Is Nothing Then _hasher = SHA256.Create()

      Dim hash As Byte() = _hasher.ComputeHash(textBytes)
      If hash Is Nothing Then Throw New NullReferenceException("Hash was a null-reference")
      ' SHA-256 produces 32 bytes. Only the first 16 are kept, since a Guid is built from exactly
      ' 16 bytes.
      If hash.Length <> &H10 Then Array.Resize(hash, &H10)
      Return New Guid(hash)
    End Function

    ''' <summary>
    ''' Succeeds for any non-null object, using its ToString result.
    ''' </summary>
    Public Shared Function ToString_Secondary(data As Object, ByRef destination As String) As Boolean
      If (data Is Nothing) Then Return False
      destination = data.ToString()
      Return True
    End Function

    ''' <summary>
    ''' Convert an object to a Boolean.
    ''' </summary>
    ''' <param name="data">The data to cast.</param>
    ''' <param name="destination">The instance of the destination of the casted data..</param>
    ''' <param name="conversion_level">Describes the conversion rules to apply.</param>
    ''' <returns>True if the cast was successful, False ifotherwise.</returns>
    Public Shared Function ToBoolean(data As Object, <Out> ByRef destination As Boolean, conversion_level As GH_Conversion) As Boolean
      ' Primary applies only primary rules and Secondary only secondary rules. Both tries primary
      ' rules first, then secondary, and any other level returns False. The same pattern holds for
      ' the Int32, Double and Complex dispatchers below.
      Select Case (conversion_level)
        Case GH_Conversion.Primary
          If (ToBoolean_Primary(data, destination)) Then Return True
        Case GH_Conversion.Secondary
          If (ToBoolean_Secondary(data, destination)) Then Return True
        Case GH_Conversion.Both
          If (ToBoolean_Primary(data, destination)) Then Return True
          If (ToBoolean_Secondary(data, destination)) Then Return True
      End Select

      Return False
    End Function
    ''' <summary>
    ''' Convert an object to a Int32.
    ''' </summary>
    ''' <param name="data">The data to cast.</param>
    ''' <param name="destination">The instance of the destination of the casted data.</param>
    ''' <param name="conversion_level">Describes the conversion rules to apply.</param>
    ''' <returns>True if the cast was successful, False if otherwise.</returns>
    Public Shared Function ToInt32(data As Object, <Out> ByRef destination As Int32, conversion_level As GH_Conversion) As Boolean
      ' If both levels fail, the method returns False, and destination holds whatever the last
      ' converter left in it.
      Select Case (conversion_level)
        Case GH_Conversion.Primary
          If (ToInt32_Primary(data, destination)) Then Return True
        Case GH_Conversion.Secondary
          If (ToInt32_Secondary(data, destination)) Then Return True
        Case GH_Conversion.Both
          If (ToInt32_Primary(data, destination)) Then Return True
          If (ToInt32_Secondary(data, destination)) Then Return True
      End Select

      Return False
    End Function
    ''' <summary>
    ''' Convert an object to a Double.
    ''' </summary>
    ''' <param name="data">The data to cast.</param>
    ''' <param name="destination">The instance of the destination of the casted data.</param>
    ''' <param name="conversion_level">Describes the conversion rules to apply.</param>
    ''' <returns>True if the cast was successful, False otherwise.</returns>
    Public Shared Function ToDouble(data As Object, <Out> ByRef destination As Double, conversion_level As GH_Conversion) As Boolean
      Select Case (conversion_level)
        Case GH_Conversion.Primary
          If (ToDouble_Primary(data, destination)) Then Return True
        Case GH_Conversion.Secondary
          If (ToDouble_Secondary(data, destination)) Then Return True
        Case GH_Conversion.Both
          If (ToDouble_Primary(data, destination)) Then Return True
          If (ToDouble_Secondary(data, destination)) Then Return True
      End Select
      Return False
    End Function

    ''' <summary>
    ''' Convert an object to a Complex.
    ''' </summary>
    ''' <param name="data">Data to convert.</param>
    ''' <param name="destination">Destination container instance.</param>
    ''' <param name="conversion_level">Conversion rules.</param>
    ''' <returns>True on success, False on failure.</returns>
    Public Shared Function ToComplex(data As Object, <Out> ByRef destination As Complex, conversion_level As GH_Conversion) As Boolean
      ' Under Both, a secondary attempt can still succeed by going through the double fallbacks,
      ' via ToComplex_Secondary.
      Select Case (conversion_level)
        Case GH_Conversion.Primary
          If (ToComplex_Primary(data, destination)) Then Return True
        Case GH_Conversion.Secondary
          If (ToComplex_Secondary(data, destination)) Then Return True
        Case GH_Conversion.Both
          If (ToComplex_Primary(data, destination)) Then Return True
          If (ToComplex_Secondary(data, destination)) Then Return True
      End Select

      Return False
    End Function


  End Class
End Namespace
