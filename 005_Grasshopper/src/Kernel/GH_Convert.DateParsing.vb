' Parses loosely formatted date and clock-time text into DateTime values, folds a file's SHA-256
' hash into a Guid, and pulls up to four numbers out of points, vectors, matrices, planes,
' colours, strings and other values. TryParseDate breaks the text into tokens with
' ExtractDateStrings, then sorts each token into year, day or month; month names go through
' NameToMonth, which also checks the shared culture name fields. StringToTime first looks for a
' stand-alone PM tag with ContainsIsolatedTag, then removes both meridiem tags and reads up to
' three colon-separated numbers. ToCoordinates picks a case by the type id of its input and writes
' its results into four ByRef outputs.
Imports System.Drawing
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Geometry

Namespace Grasshopper.Kernel
  Partial Public NotInheritable Class GH_Convert

#Region "bad_string_to_Date"
    ''' <summary>
    ''' Extra weekday names that NameToDay accepts. The input is uppercased before it is compared,
    ''' so these fields only match if they hold uppercase text. A field left as Nothing acts as an
    ''' empty string in a VB string comparison, and empty names are rejected earlier, so such a
    ''' field never matches.
    ''' </summary>
    Private Shared m_mon_full As String
    Private Shared m_mon_ab As String
    Private Shared m_tue_full As String
    Private Shared m_tue_ab As String
    Private Shared m_wed_full As String
    Private Shared m_wed_ab As String
    Private Shared m_thu_full As String
    Private Shared m_thu_ab As String
    Private Shared m_fri_full As String
    Private Shared m_fri_ab As String
    Private Shared m_sat_full As String
    Private Shared m_sat_ab As String
    Private Shared m_sun_full As String
    Private Shared m_sun_ab As String

    ''' <summary>
    ''' Extra month names that NameToMonth checks next to the built-in English ones. The same rules
    ''' apply: they only match when they hold uppercase text, and a field that is Nothing never
    ''' matches.
    ''' </summary>
    Private Shared m_jan_full As String
    Private Shared m_jan_ab As String
    Private Shared m_feb_full As String
    Private Shared m_feb_ab As String
    Private Shared m_mar_full As String
    Private Shared m_mar_ab As String
    Private Shared m_apr_full As String
    Private Shared m_apr_ab As String
    Private Shared m_may_full As String
    Private Shared m_may_ab As String
    Private Shared m_jun_full As String
    Private Shared m_jun_ab As String
    Private Shared m_jul_full As String
    Private Shared m_jul_ab As String
    Private Shared m_aug_full As String
    Private Shared m_aug_ab As String
    Private Shared m_sep_full As String
    Private Shared m_sep_ab As String
    Private Shared m_oct_full As String
    Private Shared m_oct_ab As String
    Private Shared m_nov_full As String
    Private Shared m_nov_ab As String
    Private Shared m_dec_full As String
    Private Shared m_dec_ab As String


    ''' <summary>
    ''' Splits the text before each of space, colon, semicolon, parentheses, comma and period. The
    ''' delimiter character starts the next token, and Trim removes only whitespace. "12 May 2020"
    ''' gives "12", "May" and "2020", and blank tokens are dropped.
    ''' </summary>
    Private Shared Function ExtractDateStrings(text As String) As String()
      Dim builders As New List(Of System.Text.StringBuilder)

      Dim builder As New System.Text.StringBuilder
      builders.Add(builder)

      For i As Integer = 0 To text.Length - 1
        Dim chr As Char = text.Chars(i)
        If " :;(),.".Contains(chr) Then
          builder = New System.Text.StringBuilder
          builders.Add(builder)
        End If

        builder.Append(chr)
      Next

      Dim output As New List(Of String)(builders.Count)
      For Each sb As System.Text.StringBuilder In builders
        Dim s As String = sb.ToString.Trim
        If Not String.IsNullOrWhiteSpace(s) Then output.Add(s)
      Next
      Return output.ToArray
    End Function

    ''' <summary>
    ''' Tokens are tested in a fixed order. Exactly four digits make a year. A token that starts
    ''' with a digit has its leading digit run read as a day if it falls in 1 to 31, so "3rd" gives
    ''' 3. Any other token is tried as a month name. A later token of the same kind overwrites an
    ''' earlier one. Bare numbers never become months, so the month must be written as a name. For
    ''' "3 March 2020" this gives day 3, month 3, year 2020.
    ''' </summary>
    Private Shared Function TryParseDate(text As String, <Out> ByRef [date] As DateTime) As Boolean
      Dim components As String() = ExtractDateStrings(text)

      Dim year As Integer = -1
      Dim month As Integer = -1
      Dim day As Integer = -1
      For Each s As String In components
        If Microsoft.VisualBasic.CompilerServices.LikeOperator.LikeString(s, "####", CompareMethod.Binary) Then
          Dim t As Integer
          If Integer.TryParse(s, t) = True Then
            year = t
            Continue For
          End If
        End If
        If Microsoft.VisualBasic.CompilerServices.LikeOperator.LikeString(s, "'##", CompareMethod.Binary) Then
          Dim t As Integer
          If Integer.TryParse(s, t) = True Then
            year = 2000 + t
            Continue For
          End If
        End If

        ' Checked after the four-digit test, so "2020" has already become a year and never reaches
        ' this branch. A longer run such as "12345" is out of the 1 to 31 range and falls through
        ' to the month lookup, which rejects it.
        If Microsoft.VisualBasic.CompilerServices.LikeOperator.LikeString(s, "#*", CompareMethod.Binary) Then
          Dim digits As String = String.Empty
          For Each c As Char In s
            If Char.IsDigit(c) Then
              digits &= c
              Continue For
            End If
            Exit For
          Next
          Dim t As Integer
          If Integer.TryParse(digits, t) Then
            If t >= 1 AndAlso t <= 31 Then
              day = t
              Continue For
            End If
          End If
        End If

        ' Tokens that match no month, including weekday names, leave the month unchanged.
        Dim m As GH_Month = NameToMonth(s)
        If m <> GH_Month.Invalid Then
          month = CInt(m)
        End If
      Next

      ' Month and day must both have been found, or the parse fails. Their ranges are checked here
      ' before DateTime is built.
      If year > 9999 Then Return False
      If month < 1 Then Return False
      If month > 12 Then Return False
      If day < 1 Then Return False
      If day > 31 Then Return False
      ' With no year token, the current year is used, so "29 Feb" only succeeds when the current
      ' year is a leap year.
      If year < 0 Then
        year = Date.Now.Year
      End If
      ' A year of 0 from "0000" is rejected here. Impossible dates such as "31 April 2021" are
      ' also rejected, so the DateTime constructor below cannot throw.
      If year < 1 OrElse day > DateTime.DaysInMonth(year, month) Then Return False

      [date] = CreatePureDate(New DateTime(year, month, day))
      Return True
    End Function


    ''' <summary>
    ''' Numbered Monday = 1 through Sunday = 7, with 0 meaning no match. This differs from
    ''' System.DayOfWeek, where Sunday is 0.
    ''' </summary>
    Private Enum GH_Day
      Invalid = 0
      Monday = 1
      Tuesday = 2
      Wednesday = 3
      Thursday = 4
      Friday = 5
      Saturday = 6
      Sunday = 7
    End Enum
    ''' <summary>
    ''' Uppercases the name invariantly and compares it with the full English name, the three-letter
    ''' abbreviation and the two shared fields for each day. Null, empty or unknown input returns
    ''' Invalid.
    ''' </summary>
    Private Shared Function NameToDay(name As String) As GH_Day

      If String.IsNullOrEmpty(name) Then Return GH_Day.Invalid
      name = name.ToUpperInvariant

      Select Case name
        Case "MONDAY", "MON", m_mon_full, m_mon_ab
          Return GH_Day.Monday
        Case "TUESDAY", "TUE", m_tue_full, m_tue_ab
          Return GH_Day.Tuesday
        Case "WEDNESDAY", "WED", m_wed_full, m_wed_ab
          Return GH_Day.Wednesday
        Case "THURSDAY", "THU", m_thu_full, m_thu_ab
          Return GH_Day.Thursday
        Case "FRIDAY", "FRI", m_fri_full, m_fri_ab
          Return GH_Day.Friday
        Case "SATURDAY", "SAT", m_sat_full, m_sat_ab
          Return GH_Day.Saturday
        Case "SUNDAY", "SUN", m_sun_full, m_sun_ab
          Return GH_Day.Sunday
      End Select

      Return GH_Day.Invalid

    End Function

    Private Enum GH_Month
      Invalid = 0
      January = 1
      February = 2
      March = 3
      April = 4
      May = 5
      June = 6
      July = 7
      August = 8
      September = 9
      October = 10
      November = 11
      December = 12
    End Enum
    ''' <summary>
    ''' Works the same way as NameToDay. The enum values equal calendar month numbers, so
    ''' TryParseDate can cast the result straight to an Integer. "MAY" serves as both full name and
    ''' abbreviation, and September also accepts "SEPT".
    ''' </summary>
    Private Shared Function NameToMonth(name As String) As GH_Month

      If String.IsNullOrEmpty(name) Then Return GH_Month.Invalid
      name = name.ToUpperInvariant

      Select Case name
        Case "JANUARY", "JAN", m_jan_full, m_jan_ab
          Return GH_Month.January
        Case "FEBRUARY", "FEB", m_feb_full, m_feb_ab
          Return GH_Month.February
        Case "MARCH", "MAR", m_mar_full, m_mar_ab
          Return GH_Month.March
        Case "APRIL", "APR", m_apr_full, m_apr_ab
          Return GH_Month.April
        Case "MAY", m_may_full, m_may_ab
          Return GH_Month.May
        Case "JUNE", "JUN", m_jun_full, m_jun_ab
          Return GH_Month.June
        Case "JULY", "JUL", m_jul_full, m_jul_ab
          Return GH_Month.July
        Case "AUGUST", "AUG", m_aug_full, m_aug_ab
          Return GH_Month.August
        Case "SEPTEMBER", "SEP", "SEPT", m_sep_full, m_sep_ab
          Return GH_Month.September
        Case "OCTOBER", "OCT", m_oct_full, m_oct_ab
          Return GH_Month.October
        Case "NOVEMBER", "NOV", m_nov_full, m_nov_ab
          Return GH_Month.November
        Case "DECEMBER", "DEC", m_dec_full, m_dec_ab
          Return GH_Month.December
      End Select

      Return GH_Month.Invalid
    End Function


    ''' <summary>
    ''' Example: "3:15:20 pm" is found to have PM, becomes "3:15:20 " once the tag is removed, and
    ''' splits into 3, 15 and 20. Hours shift to 15, and the result is 15:15:20 on the first day of
    ''' year 1. Any exception, such as Trim on Nothing, is caught and returns False.
    ''' </summary>
    Public Shared Function StringToTime(text As String, ByRef time As DateTime) As Boolean
      Try
        text = text.Trim()
        ' Semicolons, periods and commas all become colons, so "3.15" and "3,15" are read the same
        ' as "3:15".
        text = text.Replace(";", ":")
        text = text.Replace(".", ":")
        text = text.Replace(",", ":")
        ' PM must be detected before the tags are removed, because the removal below strips every
        ' PM and AM substring from the text.
        Dim hasPM As Boolean = ContainsPostMeridiemTag(text)
        text = text.ToUpperInvariant().Replace("PM", String.Empty)
        text = text.ToUpperInvariant().Replace("AM", String.Empty)

        Dim d As Integer = 0
        ' Only a DAY found after the first character is used, and the text before it is read as a
        ' day count. A number that fails to parse leaves the count at zero.
        Dim daySeparator As Integer = text.IndexOf("DAY", StringComparison.OrdinalIgnoreCase)
        If daySeparator > 0 Then
          If Not ToInt32(text.Substring(0, daySeparator).Trim(), d, GH_Conversion.Secondary) Then
            d = 0 ' start of string shouldn't have numbers we can't parse
          End If
        End If

        ' Empty entries are dropped, so "3::15" gives two parts. More than three parts (hours,
        ' minutes, seconds) fails.
        Dim clocks() As String = text.Split({":"c}, StringSplitOptions.RemoveEmptyEntries)
        If clocks Is Nothing Then Return False
        If clocks.Length = 0 Then Return False
        If clocks.Length > 3 Then Return False

        Dim hours As Integer = 0
        Dim minutes As Integer = 0
        Dim seconds As Integer = 0
        If clocks.Length > 0 AndAlso Not Integer.TryParse(clocks(0).Trim(), hours) Then Return False
        If clocks.Length > 1 AndAlso Not Integer.TryParse(clocks(1).Trim(), minutes) Then Return False
        If clocks.Length > 2 AndAlso Not Integer.TryParse(clocks(2).Trim(), seconds) Then Return False

        ' Only hours below 12 are shifted, so "12 pm" stays 12 and "3 pm" becomes 15.
        If hasPM AndAlso hours < 12 Then hours += 12 ' add 12 hours in PM

        ' The limits are inclusive, so 24 hours and 60 minutes or seconds are allowed. The ticks
        ' simply carry over into the next unit.
        If hours < 0 Then Return False
        If hours > 24 Then Return False
        If minutes < 0 Then Return False
        If minutes > 60 Then Return False
        If seconds < 0 Then Return False
        If seconds > 60 Then Return False

        'this is a Pure Time, with no Date, only offset Ticks 
        ' set Date as days since year 0001
        time = CreatePureTime(New DateTime(TimeSpan.TicksPerDay * d + TimeSpan.TicksPerHour * hours + TimeSpan.TicksPerMinute * minutes + TimeSpan.TicksPerSecond * seconds))
        Return True
      Catch ex As Exception

        Return False
      End Try
    End Function

    ''' <summary>
    ''' Reports whether PM appears as a separate tag, matched on the uppercased text.
    ''' </summary>
    Private Shared Function ContainsPostMeridiemTag(text As String) As Boolean
      Return ContainsIsolatedTag(text.ToUpperInvariant(), "PM")
    End Function
    ''' <summary>
    ''' The same stand-alone test for AM.
    ''' </summary>
    Private Shared Function ContainsAnteMeridiemTag(text As String) As Boolean
      Return ContainsIsolatedTag(text.ToUpperInvariant(), "AM")
    End Function
    ''' <summary>
    ''' A match counts only if the character before it and the character after it are not letters.
    ''' The search then moves past any rejected hit. With "SPM 4PM" the hit at 1 follows S and is
    ''' skipped, and the hit at 5 follows a digit and ends the string, so the result is True. "PMT"
    ''' is rejected because T follows the tag.
    ''' </summary>
    Private Shared Function ContainsIsolatedTag(str As String, tag As String) As Boolean
      Try
        Dim start As Integer = 0
        ' finish is the last index where the tag can start. A hit below it still has a character
        ' after the tag that must be checked.
        Dim finish As Integer = str.Length - tag.Length

        While True
          Dim hit As Integer = str.IndexOf(tag, start)
          If hit >= 0 Then
            If hit > 0 AndAlso Char.IsLetter(str(hit - 1)) Then
              start = hit + tag.Length
            ElseIf hit < finish AndAlso Char.IsLetter(str(hit + tag.Length)) Then
              start = hit + tag.Length
            Else
              Return True
            End If
          Else
            Exit While
          End If
        End While
      Catch ex As Exception

      End Try

      Return False
    End Function

#End Region

    ''' <summary>
    ''' Returns Guid.Empty if the hash is empty or any step throws, such as a missing or locked
    ''' file. A failure is also reported through Tracing.Assert.
    ''' </summary>
    Public Shared Function FileToHash(path As String) As Guid

      Try
        Dim fs As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read)
        Dim bytes() As Byte = Security.Cryptography.SHA256.Create().ComputeHash(fs)
        fs.Close()
        fs.Dispose()

        If bytes Is Nothing Then Return Guid.Empty
        If bytes.Length = 0 Then Return Guid.Empty

        ' A VB upper bound of 15 gives the 16 bytes a Guid needs.
        Dim result(15) As Byte
        Dim index As Integer = 0
        ' Folds the 32-byte SHA-256 digest into 16 bytes by XOR. Digest byte i goes to position i
        ' mod 16, so result(k) = bytes(k) Xor bytes(k + 16).
        For i As Integer = 0 To bytes.Length - 1
          result(index) = (result(index) Xor bytes(i))
          If index >= 15 Then
            index = 0
          Else
            index = index + 1
          End If
        Next

        Return New Guid(result)
      Catch ex As Exception
        Tracing.Assert(New Guid("{3008B096-EC28-4a1f-B75F-A69DD6A1C712}"), "File hash computation failed", ex)
      End Try
      Return Guid.Empty
    End Function

    ''' <summary>
    ''' Every output is reset to zero first, so parts a type does not supply stay zero. For example,
    ''' a Point2d sets only x and y, and w is set only by matrices, colours and Point4d. Values with
    ''' no case in the Select are caught by the TypeOf checks that follow it.
    ''' </summary>
    Public Shared Function ToCoordinates(data As Object, ByRef x As Double, ByRef y As Double, ByRef z As Double, ByRef w As Double) As Boolean

      x = 0
      y = 0
      z = 0
      w = 0

      If data Is Nothing Then Return False

      'Compare on GUID
      Select Case GetTypeId(data.GetType())
        Case GH_TypeLib.id_rc_point3f
          Dim p As Point3f = CType(data, Point3f)
          x = p.X
          y = p.Y
          z = p.Z
          Return True
        Case GH_TypeLib.id_rc_point3d
          Dim p As Point3d = CType(data, Point3d)
          x = p.X
          y = p.Y
          z = p.Z
          Return True

        Case GH_TypeLib.id_gh_point
          Dim pt As Point3d = CType(data, GH_Point).Value
          If Not pt.IsValid Then Return False

          x = pt.X
          y = pt.Y
          z = pt.Z
          Return True


        Case GH_TypeLib.id_rc_vector3f
          Dim v As Vector3f = CType(data, Vector3f)
          x = v.X
          y = v.Y
          z = v.Z
          Return True
        Case GH_TypeLib.id_rc_vector3d
          Dim v As Vector3d = CType(data, Vector3d)
          x = v.X
          y = v.Y
          z = v.Z
          Return True

        Case GH_TypeLib.id_gh_vector
          Dim vc As Vector3d = CType(data, GH_Vector).Value
          If Not vc.IsValid Then Return False

          x = vc.X
          y = vc.Y
          z = vc.Z
          Return True

        ' Only a single-row or single-column matrix is read, taking up to its first four entries
        ' in order. A 1x1 matrix takes the row branch. Any other shape leaves this case without
        ' returning and ends up returning False.
        Case GH_TypeLib.id_rc_matrix

          Dim matrix As Matrix = CType(data, Matrix)
          Dim i As Integer = matrix.RowCount
          Dim j As Integer = matrix.ColumnCount

          If i = 1 Then
            If j > 0 Then x = matrix(0, 0)
            If j > 1 Then y = matrix(0, 1)
            If j > 2 Then z = matrix(0, 2)
            If j > 3 Then w = matrix(0, 3)
            Return True
          ElseIf j = 1 Then
            If i > 0 Then x = matrix(0, 0)
            If i > 1 Then y = matrix(1, 0)
            If i > 2 Then z = matrix(2, 0)
            If i > 3 Then w = matrix(3, 0)
            Return True
          End If

        Case GH_TypeLib.id_gh_matrix
          Return ToCoordinates(CType(data, GH_Matrix).Value, x, y, z, w)

        Case GH_TypeLib.id_rc_plane
          Dim p As Plane = CType(data, Plane)
          x = p.OriginX
          y = p.OriginY
          z = p.OriginZ
          Return True

        Case GH_TypeLib.id_gh_plane
          Dim pl As GH_Plane = CType(data, GH_Plane)
          x = pl.Value.OriginX
          y = pl.Value.OriginY
          z = pl.Value.OriginZ
          Return True

        Case GH_TypeLib.id_rc_transform
          ' Transforming the world origin yields the transform's translation part, which becomes
          ' the coordinates.
          Dim p As Point3d = CType(data, Transform) * Point3d.Origin
          x = p.X
          y = p.Y
          z = p.Z
          Return True

        Case GH_TypeLib.id_gh_transform
          Dim p As Point3d = CType(data, GH_Transform).Value * Point3d.Origin
          x = p.X
          y = p.Y
          z = p.Z
          Return True

        ' Two or three comma-separated numbers are read directly, with z left at 0 for two.
        ' Otherwise the text goes to the expression parser, and is tried again wrapped in braces
        ' if the first attempt gives nothing or null. Only a point or plane result returns True.
        Case GH_TypeLib.id_string, GH_TypeLib.id_gh_string
          'Parse comma delimited three-double vector.
          Dim text As String = data.ToString
          If text.Contains(",") Then
            Dim pieces() As String = text.Split({","c}, StringSplitOptions.RemoveEmptyEntries)

            If pieces.Length = 2 OrElse pieces.Length = 3 Then
              If ToDouble(pieces(0), x, GH_Conversion.Secondary) Then
                If ToDouble(pieces(1), y, GH_Conversion.Secondary) Then
                  If pieces.Length = 3 Then
                    If ToDouble(pieces(2), z, GH_Conversion.Secondary) Then
                      Return True
                    End If
                  Else
                    Return True
                  End If
                End If
              End If
            End If
          End If

          Dim gv As GH_Variant = ParseExpression(text, True)
          If gv Is Nothing OrElse gv.Type = GH_VariantType.null Then
            gv = ParseExpression("{" & text & "}", True)
          End If
          If gv Is Nothing Then Exit Select

          Select Case gv.Type
            Case GH_VariantType.point
              Dim pt As Point3d = gv._Point
              x = pt.X
              y = pt.Y
              z = pt.Z
              Return True
            Case GH_VariantType.plane
              Dim pl As Plane = gv._Plane
              x = pl.Origin.X
              y = pl.Origin.Y
              z = pl.Origin.Z
              Return True
          End Select

        Case GH_TypeLib.id_color
          Dim c As Color = CType(data, Color)
          ' Maps each 0 to 255 channel into -1 to 1. 0 gives -1, 255 gives 1, and 128 gives 128 ×
          ' 2/255 − 1 ≈ 0.0039. Alpha goes into w.
          Dim conv As Double = 2 / 255
          x = c.R * conv - 1
          y = c.G * conv - 1
          z = c.B * conv - 1
          w = c.A * conv - 1
          Return True

        Case GH_TypeLib.id_gh_colour
          Dim c As Color = CType(data, GH_Colour).Value
          Dim conv As Double = 2 / 255
          x = c.R * conv - 1
          y = c.G * conv - 1
          z = c.B * conv - 1
          w = c.A * conv - 1
          Return True

        Case GH_TypeLib.id_gh_complex
          ' The real part becomes x and the imaginary part becomes y, and z stays 0.
          Dim c As Complex = CType(data, Complex)
          x = c.Real
          y = c.Imaginary
          Return True
        Case GH_TypeLib.id_gh_complexnumber
          Dim c As Complex = CType(data, GH_ComplexNumber).Value
          x = c.Real
          y = c.Imaginary
          Return True

        Case GH_TypeLib.id_rc_circle
          Dim c As Circle = CType(data, Circle)
          x = c.Center.X
          y = c.Center.Y
          z = c.Center.Z
          Return True
        Case GH_TypeLib.id_gh_circle
          Dim c As Circle = CType(data, GH_Circle).Value
          x = c.Center.X
          y = c.Center.Y
          z = c.Center.Z
          Return True

        Case GH_TypeLib.id_rc_arc
          Dim c As Arc = CType(data, Arc)
          x = c.Center.X
          y = c.Center.Y
          z = c.Center.Z
          Return True
        Case GH_TypeLib.id_gh_arc
          Dim a As Arc = CType(data, GH_Arc).Value
          x = a.Center.X
          y = a.Center.Y
          z = a.Center.Z
          Return True

        Case GH_TypeLib.id_rc_rectangle
          Dim r As Rectangle3d = CType(data, Rectangle3d)
          x = r.Center.X
          y = r.Center.Y
          z = r.Center.Z
          Return True
        Case GH_TypeLib.id_gh_rectangle
          Dim r As Rectangle3d = CType(data, GH_Rectangle).Value
          x = r.Center.X
          y = r.Center.Y
          z = r.Center.Z
          Return True

        ' Treats the Guid as an object id in the active Rhino document. If no point is found
        ' there, control leaves the Select and the checks below find no match, so the result is
        ' False.
        Case GH_TypeLib.id_guid
          Dim id As Guid = CType(data, Guid)
          Dim pt As Point3d = Nothing
          If Not GetPointFromDocument(Instances.ActiveRhinoDoc, id, pt) Then Exit Select
          x = pt.X
          y = pt.Y
          z = pt.Z
          Return True

        Case GH_TypeLib.id_gh_guid
          Dim id As Guid = CType(data, GH_Guid).Value
          Dim pt As Point3d = Nothing
          If Not GetPointFromDocument(Instances.ActiveRhinoDoc, id, pt) Then Exit Select
          x = pt.X
          y = pt.Y
          z = pt.Z
          Return True

      End Select

      ' Handled here rather than in the Select. Only point and plane variants give coordinates,
      ' and a plane gives its origin.
      If TypeOf data Is GH_Variant Then
        Dim gv As GH_Variant = CType(data, GH_Variant)
        If gv.Type = GH_VariantType.point Then
          Dim pt As Point3d = gv._Point
          x = pt.X
          y = pt.Y
          z = pt.Z
          Return True
        ElseIf gv.Type = GH_VariantType.plane Then
          Dim pl As Plane = gv._Plane
          x = pl.OriginX
          y = pl.OriginY
          z = pl.OriginZ
          Return True
        End If
      End If

      ' Fallback TypeOf checks for point and vector kinds that have no type-id case above.
      ' Two-dimensional kinds leave z at 0.
      If TypeOf data Is Rhino.Geometry.Point Then
        Dim pt As Rhino.Geometry.Point = CType(data, Rhino.Geometry.Point)
        x = pt.Location.X
        y = pt.Location.Y
        z = pt.Location.Z
        Return True
      ElseIf TypeOf data Is Point2d Then
        Dim pt As Point2d = CType(data, Point2d)
        x = pt.X
        y = pt.Y
        Return True
      ElseIf TypeOf data Is Point4d Then
        Dim p As Point4d = CType(data, Point4d)
        x = p.X
        y = p.Y
        z = p.Z
        w = p.W
        Return True
      ElseIf TypeOf data Is Point2f Then
        Dim p As Point2f = CType(data, Point2f)
        x = p.X
        y = p.Y
        Return True
      ElseIf TypeOf data Is Vector2d Then
        Dim p As Vector2d = CType(data, Vector2d)
        x = p.X
        y = p.Y
        Return True
      End If

      Return False
    End Function

    ''' <summary>
    ''' Orders cultures by numeric LCID, and breaks a tie by culture name. Two different cultures
    ''' that share an LCID therefore still get a fixed relative order.
    ''' </summary>
    Private Class CultureComparer
      Implements IComparer(Of CultureInfo)

      Public Function Compare(x As CultureInfo, y As CultureInfo) As Integer Implements IComparer(Of CultureInfo).Compare
        Dim result As Integer = x.LCID.CompareTo(y.LCID)
        If result = 0 Then
          result = x.Name.CompareTo(y.Name)
        End If
        Return result
      End Function
    End Class

  End Class
End Namespace
