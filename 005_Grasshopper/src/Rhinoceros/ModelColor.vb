' Packs a color into one 32-bit ARGB integer and converts it to and from RhinoCommon's ColorRGBA
' and System.Drawing.Color by passing that integer through. Equality and hashing use the raw
' integer. Ordering is perceptual: alpha first, then a twelve-way hue bucket with near-greys ahead
' of every bucket, then CIE lightness computed through the sRGB-to-linear helpers. The
' IFormattable overload writes #RRGGBB(AA) or decimal "r,g,b (a)" text, and the private parsers
' read those forms back, which is what lets Equals and the non-generic CompareTo accept strings.
' The IGH_Goo members let the value travel as Grasshopper data and cast into GH_Colour.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Display
Imports System.Drawing
Imports System.Globalization
Imports System.Reflection
Imports System.Text.RegularExpressions

Namespace Grasshopper.Rhinoceros
  ''' <summary>
  ''' A light-weight ARGB color value with conversion operators to and from
  ''' <see cref="Rhino.Display.ColorRGBA" /> and <see cref="System.Drawing.Color" />.
  ''' </summary>
  Public Structure ModelColor
    Implements IGH_Goo, IFormattable, IEquatable(Of ModelColor), IComparable, IComparable(Of ModelColor)

    ''' <summary>
    ''' The layout matches Color.ToArgb: alpha in bits 24-31, then red, green and blue. The default
    ''' value 0 is therefore fully transparent black.
    ''' </summary>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)>
    Private _sARGB As Integer ' 4 bytes: Alpha, Red, Green, Blue

    Public Function ToArgb() As Integer
      Return _sARGB
    End Function

    ''' <summary>
    ''' Unpacks the channels with an arithmetic right shift followed by a mask with &amp;HFF, so the
    ''' sign bit that a high alpha leaves in the integer never leaks into a channel; e.g.
    ''' &amp;H80FF0000 gives a=128, r=255, g=0, b=0.
    ''' </summary>
    Private Sub ToArgb(ByRef a As Byte, ByRef r As Byte, ByRef g As Byte, ByRef b As Byte)
      a = CByte((_sARGB >> 24) And &HFF) : r = CByte((_sARGB >> 16) And &HFF) : g = CByte((_sARGB >> 8) And &HFF) : b = CByte((_sARGB >> 0) And &HFF)
    End Sub

    Public Shared Function FromArgb(argb As Integer) As ModelColor
      Return New ModelColor With {._sARGB = argb}
    End Function

    Public Shared Function FromArgb(r As Byte, g As Byte, b As Byte) As ModelColor
      ' ORs in &HFF000000 to force alpha to 255; e.g. r=16, g=32, b=48 packs to &HFF102030.
      Dim _sARGB As Integer = b Or (CInt(g) << 8) Or (CInt(r) << 16) Or &HFF000000
      Return New ModelColor With {._sARGB = _sARGB}
    End Function

    Public Shared Function FromArgb(a As Byte, r As Byte, g As Byte, b As Byte) As ModelColor
      ' Shifts bind tighter than Or in VB, so each channel lands in its own byte. An alpha of 128
      ' or more sets the sign bit and makes the result negative, the same way Color.ToArgb reports
      ' it.
      Dim _sARGB As Integer = b Or (CInt(g) << 8) Or (CInt(r) << 16) Or CInt(a) << 24
      Return New ModelColor With {._sARGB = _sARGB}
    End Function

    Public Shared Widening Operator CType(color As ColorRGBA) As ModelColor
      ' Goes through ColorRGBA.ToArgb, so the color is reduced to the same packed integer this
      ' structure stores.
      Return FromArgb(color.ToArgb())
    End Operator

    Public Shared Narrowing Operator CType(color As ModelColor) As ColorRGBA
      Return New ColorRGBA(color.ToArgb())
    End Operator

    Public Shared Widening Operator CType(color As Color) As ModelColor
      Return FromArgb(color.ToArgb())
    End Operator

    Public Shared Widening Operator CType(color As ModelColor) As Color
      ' Returns an unnamed Color, and Color's own equality also compares known-color and name
      ' state, so it may not match a named Color with the same ARGB. The mixed = operators below
      ' compare ToArgb values and so avoid this.
      Return System.Drawing.Color.FromArgb(color.ToArgb())
    End Operator

    Public Overrides Function GetHashCode() As Integer
      ' The packed value itself is the hash, consistent with Equals(ModelColor) and the =
      ' operators, which all compare that integer.
      Return _sARGB
    End Function

    Public Overrides Function Equals(other As Object) As Boolean
      If TypeOf other Is ModelColor Then Return Equals(CType(other, ModelColor))
      ' A wrapped goo is unwrapped through ScriptVariable, and only a string result is then
      ' considered. A string equals this color when it parses to the same ARGB, e.g. "#FF0000"
      ' equals opaque red.
      If TypeOf other Is IGH_Goo Then other = DirectCast(other, IGH_Goo).ScriptVariable()
      If TypeOf other Is String Then
        Dim parsed As ModelColor
        Return TryParse(CType(other, String), parsed) AndAlso Equals(parsed)
      End If
      Return False
    End Function

    ' Implements System.IEquatable(Of T)
    Public Overloads Function Equals(other As ModelColor) As Boolean Implements IEquatable(Of ModelColor).Equals
      Return _sARGB = other._sARGB
    End Function

    ' Implements System.IComparable (non-generic)
    Private Overloads Function CompareTo(other As Object) As Integer Implements IComparable.CompareTo
      ' Accepts a ModelColor, a goo unwrapped through ScriptVariable, or a parsable color string.
      ' Any other argument, including an unparsable string, throws ArgumentException.
      If TypeOf other Is ModelColor Then Return CompareTo(CType(other, ModelColor))
      If TypeOf other Is IGH_Goo Then other = DirectCast(other, IGH_Goo).ScriptVariable()
      Dim parsed As ModelColor
      If TypeOf other Is String AndAlso TryParse(CType(other, String), parsed) Then
        Return CompareTo(parsed)
      End If
      Throw New ArgumentException()
    End Function

    ' Implements System.IComparable(Of T)
    Public Overloads Function CompareTo(other As ModelColor) As Integer Implements IComparable(Of ModelColor).CompareTo
      Const tolerance As Double = 0.049019607843137254 ' 12.5 / 255
      ' ColorRGBA exposes its channels as fractions of 1, so the differences below are compared in
      ' that range, where 12.5/255 is the matching fraction.
      Dim rgb As New ColorRGBA(Me.ToArgb()) : Dim bg As New ColorRGBA(other.ToArgb())

      ' Alpha is the main key of the comparison
      Dim rgbA = rgb.A : Dim bgA = bg.A
      ' Alpha decides first, so a more transparent color sorts before a more opaque one whatever
      ' its hue.
      Dim cta = rgbA.CompareTo(bgA) : If cta <> 0 Then Return cta

      ' §1 Sort by chromatic hue in 12 buckets: the family of grey-scales goes separately
      Dim hue = ChromaticHue(rgb) * 12 ' 0..12
      ' ChromaticHue returns a fraction in [0,1), so after scaling and truncation the buckets run
      ' 0 to 11; e.g. pure red maps to 0, pure green (120°) to 4 and pure blue (240°) to 8.
      Dim bgHue = ChromaticHue(bg) * 12
      ' §2 Grey-scales go before all hue buckets
      Dim cHueL = (Math.Truncate(hue))
      Dim cHueLBg = (Math.Truncate(bgHue))
      ' A color whose three channel pairs all differ by less than the tolerance counts as grey and
      ' gets bucket -1, which sorts before every hue bucket whatever its computed hue; e.g.
      ' (100,105,110)/255 differs by at most 10/255 and is grey.
      Dim cHueG = If(Math.Abs(rgb.R - rgb.G) < tolerance AndAlso Math.Abs(rgb.G - rgb.B) < tolerance AndAlso Math.Abs(rgb.B - rgb.R) < tolerance, -1, cHueL)
      Dim cHueGBg = If(Math.Abs(bg.R - bg.G) < tolerance AndAlso Math.Abs(bg.G - bg.B) < tolerance AndAlso Math.Abs(bg.B - bg.R) < tolerance, -1, cHueLBg)
      ' Only colors in the same bucket, or two greys, go on to the lightness test.
      Dim cHue = cHueG.CompareTo(cHueGBg) : If cHue <> 0 Then Return cHue

      ' Lightness comparison
      Dim l = PerceivedLightness(rgb) : Dim bgl = PerceivedLightness(bg)
      ' Within a bucket, darker colors come first. Colors equal in alpha, bucket and lightness
      ' compare as 0 even when their ARGB differs, so this ordering is coarser than Equals.
      Dim cl = l.CompareTo(bgl) : If cl <> 0 Then Return cl

      Return 0
    End Function

    ' Converts an sRGB component to linear
    Friend Shared Function ToLinear(ByVal value As Double) As Double
      ' Input at or below 0 gives 0 and input at or above 1 gives 1. The linear segment applies up
      ' to the cutoff and the 2.4 power curve above it; e.g. 0.5 gives ((0.5+0.055)/1.055)^2.4 ≈
      ' 0.214.
      Return If(Not value > 0, 0, If(value <= sRgbToLinearCutOff, value / sRgbToLinearDivisor, If(value >= 1, 1, Math.Pow((value + sRgbToLinearOffset) / (1 + sRgbToLinearOffset), sRgbToLinearGamma))))
    End Function

    ' Converts a linear component to sRGB
    Friend Shared Function TosRGB(ByVal value As Double) As Double
      ' Inverse of ToLinear with the same clamping: it multiplies by 12.92 up to its cutoff and
      ' uses the 1/2.4 power curve above it, so 0.214 comes back to about 0.5.
      Return If(Not value > 0, 0, If(value <= linearToSrgbCutOff, value * linearToSrgbDivisor, If(value >= 1, 1, (1 + sRgbToLinearOffset) * Math.Pow(value, 1 / sRgbToLinearGamma) - sRgbToLinearOffset)))
    End Function

    ' Perceived lightness (CIE L*) of a color, 0..1
    Private Shared Function PerceivedLightness(rgb As ColorRGBA) As Double
      Dim r = ToLinear(rgb.R) : Dim g = ToLinear(rgb.G) : Dim b = ToLinear(rgb.B)
      ' Weights the linear channels into relative luminance Y and maps it through the L* curve;
      ' e.g. white has Y = 0.2125+0.7154+0.0721 = 1, so L* = 116-16 = 100.
      Dim z = LStar(r * 0.2125 + g * 0.7154 + b * 0.0721)

      ' L* runs from 0 to 100, so dividing by 100 gives the 0..1 range the comparison uses.
      Return z / 100
    End Function

    ' CIELAB function
    Private Shared Function LStar(ByVal Y As Double) As Double
      ' Very dark luminance takes the linear branch and everything above the threshold takes the
      ' cube-root branch; at Y=1 the cube-root branch gives exactly 100.
      Return If(Y <= 0.008856451679035631, Y * 903.2962962962963,
              Math.Pow(Y, 1 / 3) * 116 - 16)
    End Function

    ' Hue of an RGB color
    Private Shared Function ChromaticHue(rgb As ColorRGBA) As Double
      Dim lightnessMax As Double = Math.Max(Math.Max(rgb.R, rgb.G), rgb.B) ' Max color value
      Dim lightnessMin As Double = Math.Min(Math.Min(rgb.R, rgb.G), rgb.B) ' Min color value

      Dim lightnessRange = lightnessMax - lightnessMin
      Dim hue As Double = 0

      ' The three tests run in order and a later match overwrites an earlier one, so when channels
      ' tie for maximum the blue formula wins over green and green over red; e.g. yellow (1,1,0)
      ' ends in the green branch with (0-1)/1+2 = 1, i.e. 60°.
      If lightnessMax = rgb.R Then : hue = (rgb.G - rgb.B) / lightnessRange : End If
      If lightnessMax = rgb.G Then : hue = (rgb.B - rgb.R) / lightnessRange + 2 : End If
      If lightnessMax = rgb.B Then : hue = (rgb.R - rgb.G) / lightnessRange + 4 : End If

      hue *= 60
      If hue >= 360 Then : hue -= 360 : End If
      ' Wraps the angle into [0,360). The red branch can go negative: (1,0,0.5) gives (0-0.5)/1 =
      ' -0.5, i.e. -30°, which becomes 330°.
      If hue < 0 Then : hue += 360 : End If

      ' 0..1 representation of the angle on the color wheel
      Return hue / 360
    End Function

    ' sRGB transfer function constants: https://en.wikipedia.org/wiki/SRGB
    Private Const sRgbToLinearDivisor As Double = 12.92
    Private Const sRgbToLinearOffset As Double = 0.055
    Private Const sRgbToLinearGamma As Double = 2.4

    Private Const sRgbToLinearCutOff As Double = 0.0404482362771082

    Private Const linearToSrgbGamma As Double = 1 / 2.4
    Private Const linearToSrgbDivisor As Double = 12.92
    ''' <summary>
    ''' Equals sRgbToLinearCutOff divided by 12.92, so ToLinear and TosRGB switch segments at
    ''' matching points.
    ''' </summary>
    Private Const linearToSrgbCutOff As Double = 0.00313066844250063

    Public Shared Operator =(left As ModelColor, right As ModelColor) As Boolean
      Return left._sARGB = right._sARGB
    End Operator

    Public Shared Operator <>(left As ModelColor, right As ModelColor) As Boolean
      Return left._sARGB <> right._sARGB
    End Operator

    ''' <summary>
    ''' Compares against Color.ToArgb only, so a named Color and an unnamed one with the same ARGB
    ''' both match.
    ''' </summary>
    Public Shared Operator =(left As ModelColor, right As Color) As Boolean
      Return left._sARGB = right.ToArgb()
    End Operator

    Public Shared Operator <>(left As ModelColor, right As Color) As Boolean
      Return left._sARGB <> right.ToArgb()
    End Operator

    Public Shared Operator =(left As Color, right As ModelColor) As Boolean
      Return left.ToArgb() = right._sARGB
    End Operator

    Public Shared Operator <>(left As Color, right As ModelColor) As Boolean
      Return left.ToArgb() <> right._sARGB
    End Operator

    ' Implements GH_ISerializable
    Private Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      ' A zero value is left unwritten. Read treats a missing entry as 0, so transparent black
      ' still round-trips.
      If Not _sARGB = 0 Then writer.SetInt32("sARGB", _sARGB)
      Return True
    End Function

    ' Implements GH_ISerializable
    Private Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      ' Resets to 0 before the lookup, so an archive without the entry leaves 0 rather than the
      ' previous value.
      _sARGB = 0 : reader.TryGetInt32("sARGB", _sARGB)
      Return True
    End Function

    ' IGH_Goo
    <DebuggerBrowsable(DebuggerBrowsableState.Never)>
    Private ReadOnly Property IsValid As Boolean Implements IGH_Goo.IsValid
      Get
        Return True
      End Get
    End Property

    <DebuggerBrowsable(DebuggerBrowsableState.Never)>
    Private ReadOnly Property IsValidWhyNot As String Implements IGH_Goo.IsValidWhyNot
      Get
        Return Nothing
      End Get
    End Property

    <DebuggerBrowsable(DebuggerBrowsableState.Never)>
    Private ReadOnly Property TypeName As String Implements IGH_Goo.TypeName
      Get
        Return "Model Colour"
      End Get
    End Property

    <DebuggerBrowsable(DebuggerBrowsableState.Never)>
    Private ReadOnly Property TypeDescription As String Implements IGH_Goo.TypeDescription
      Get
        Return "An ARGB colour"
      End Get
    End Property

    Private Function Duplicate() As IGH_Goo Implements IGH_Goo.Duplicate
      ' Returns a boxed copy of this structure; as a value type it has no shared state to clone.
      Return Me
    End Function

    Private Function GooToString() As String Implements IGH_Goo.ToString
      Return GH_Format.FormatColour(Color.FromArgb(_sARGB))
    End Function

    Private Function EmitProxy() As IGH_GooProxy Implements IGH_Goo.EmitProxy
      Return Nothing
    End Function

    Private Function CastFrom(ByVal source As Object) As Boolean Implements IGH_Goo.CastFrom
      ' Always declines, so other data cannot be cast into this type through the goo mechanism.
      Return False
    End Function

    Public Function CastTo(Of T)(ByRef target As T) As Boolean Implements IGH_Goo.CastTo
      ' Succeeds when T is GH_Colour or any type a GH_Colour can be assigned to, such as Object.
      ' The colour is built from the packed ARGB.
      If GetType(T).IsAssignableFrom(GetType(Kernel.Types.GH_Colour)) Then
        target = DirectCast(CObj(New Kernel.Types.GH_Colour(Color.FromArgb(_sARGB))), T) : Return True
      Else
        Return False
      End If
    End Function

    Private Function ScriptVariable() As Object Implements IGH_Goo.ScriptVariable
      ' Scripts receive the ModelColor value itself rather than a wrapper.
      Return Me
    End Function

    ' IFormattable
    Public Overrides Function ToString() As String
      ' Defaults to the hex form with the invariant culture; e.g. opaque red gives "#FF0000".
      Return ToString(Nothing, CultureInfo.InvariantCulture)
    End Function

    Private Overloads Function ToString(ByVal format As String, formatProvider As IFormatProvider) As String Implements IFormattable.ToString
      Dim a As Byte, r As Byte, g As Byte, b As Byte : ToArgb(a, r, g, b)
      ' Format "D", in any case, selects decimal output; anything else, including Nothing, selects
      ' hex. Alpha is written only when it is not 255, and in hex it goes last, so 255,0,0 at
      ' alpha 128 gives "#FF000080" or "255,0,0 (128)", and TryParse reads both back.
      If format IsNot Nothing AndAlso format.Equals("D", StringComparison.OrdinalIgnoreCase) Then
        If a = 255 Then
          Return String.Format("{0},{1},{2}", r, g, b).ToString(formatProvider)
        Else
          Return String.Format("{0},{1},{2} ({3})", r, g, b, a).ToString(formatProvider)
        End If
      Else
        If a = 255 Then
          Return String.Format("#{0:X2}{1:X2}{2:X2}", r, g, b).ToString(formatProvider)
        Else
          Return String.Format("#{0:X2}{1:X2}{2:X2}{3:X2}", r, g, b, a).ToString(formatProvider)
        End If
      End If
    End Function

    Private Function TryParse(ByVal s As String, ByRef result As ModelColor) As Boolean
      ' Nothing and empty strings fail at once, which also keeps TryParseHex from indexing an
      ' empty string. Hex is tried first because that form must begin with '#', and both parsers
      ' use the invariant culture whatever the caller's culture.
      result = Nothing : If String.IsNullOrEmpty(s) Then Return False
      If TryParseHex(s, Globalization.CultureInfo.InvariantCulture, result) Then Return True
      If TryParseDec(s, Globalization.CultureInfo.InvariantCulture, result) Then Return True
      Return False
    End Function

    Private Shared Function TryParseHex(value As String, formatProvider As IFormatProvider, ByRef result As ModelColor) As Boolean
      ' The length including '#' selects the layout, and any other length returns False. A non-hex
      ' digit makes Byte.Parse throw, and the Catch turns that into False.
      result = Nothing : If value(0) <> "#"c Then Return False
      Try
        Select Case value.Length
          Case 3 + 1 : ' #RGB
            ' Short forms double each digit, so "#F80" reads as FF, 88, 00 with alpha 255.
            result = FromArgb(255, Byte.Parse(value(1) & value(1), NumberStyles.AllowHexSpecifier, formatProvider),
              Byte.Parse(value(2) & value(2), NumberStyles.AllowHexSpecifier, formatProvider),
              Byte.Parse(value(3) & value(3), NumberStyles.AllowHexSpecifier, formatProvider))
            Return True
          Case 4 + 1 : ' #RGBA
            ' #RGBA takes alpha from the last digit, matching the alpha-last order that ToString
            ' writes.
            result = FromArgb(Byte.Parse(value(4) & value(4), NumberStyles.AllowHexSpecifier, formatProvider),
              Byte.Parse(value(1) & value(1), NumberStyles.AllowHexSpecifier, formatProvider),
              Byte.Parse(value(2) & value(2), NumberStyles.AllowHexSpecifier, formatProvider),
              Byte.Parse(value(3) & value(3), NumberStyles.AllowHexSpecifier, formatProvider))
            Return True
          Case 6 + 1 : ' #RRGGBB
            result = FromArgb(255, Byte.Parse(value.Substring(1, 2), NumberStyles.AllowHexSpecifier, formatProvider),
              Byte.Parse(value.Substring(3, 2), NumberStyles.AllowHexSpecifier, formatProvider),
              Byte.Parse(value.Substring(5, 2), NumberStyles.AllowHexSpecifier, formatProvider))
            Return True
          Case 8 + 1 : ' #RRGGBBAA
            ' Alpha comes from characters 7-8; e.g. "#FF000080" yields a=128, r=255, g=0, b=0.
            result = FromArgb(Byte.Parse(value.Substring(7, 2), NumberStyles.AllowHexSpecifier, formatProvider),
              Byte.Parse(value.Substring(1, 2), NumberStyles.AllowHexSpecifier, formatProvider),
              Byte.Parse(value.Substring(3, 2), NumberStyles.AllowHexSpecifier, formatProvider),
              Byte.Parse(value.Substring(5, 2), NumberStyles.AllowHexSpecifier, formatProvider))
            Return True
        End Select
      Catch ' Parse error
      End Try

      Return False
    End Function

    Private Shared Function TryParseDec(value As String, formatProvider As IFormatProvider, ByRef result As ModelColor) As Boolean
      result = Nothing ' Red,Green,Blue ({Alpha})
      Try
        ' The form with a parenthesised alpha is tried first. NumberStyles.None rejects signs and
        ' spaces, and a component above 255 makes Byte.Parse throw OverflowException, caught
        ' below; e.g. "300,0,0" fails.
        Dim m As Match = Regex.Match(value, "^(\d+),\s*(\d+),\s*(\d+)\s*\((\d+)\)$", RegexOptions.CultureInvariant)
        If m.Success Then
          Dim r As Byte = Byte.Parse(m.Groups(1).Value, NumberStyles.None, formatProvider)
          Dim g As Byte = Byte.Parse(m.Groups(2).Value, NumberStyles.None, formatProvider)
          Dim b As Byte = Byte.Parse(m.Groups(3).Value, NumberStyles.None, formatProvider)
          Dim a As Byte = Byte.Parse(m.Groups(4).Value, NumberStyles.None, formatProvider)
          result = FromArgb(a, r, g, b)
          Return True
        End If

        ' Without an alpha group the color is opaque. Spaces are allowed only after each comma.
        m = Regex.Match(value, "^(\d+),\s*(\d+),\s*(\d+)$", RegexOptions.CultureInvariant)
        If m.Success Then
          Dim r As Byte = Byte.Parse(m.Groups(1).Value, NumberStyles.None, formatProvider)
          Dim g As Byte = Byte.Parse(m.Groups(2).Value, NumberStyles.None, formatProvider)
          Dim b As Byte = Byte.Parse(m.Groups(3).Value, NumberStyles.None, formatProvider)
          result = FromArgb(r, g, b)
          Return True
        End If
      Catch ' Parse error
      End Try
      Return False
    End Function
  End Structure

  ' Common model colors
  Friend Module ModelColors
    ''' <summary>
    ''' These initializers go through the widening conversion from ColorRGBA, whose channels are
    ''' fractions of 1. Void packs to ARGB 0, the same value as a default ModelColor.
    ''' </summary>
    Friend Void As ModelColor = New ColorRGBA(0, 0, 0, 0)
    Friend Black As ModelColor = New ColorRGBA(0, 0, 0)
    Friend White As ModelColor = New ColorRGBA(1, 1, 1)
    Friend Red As ModelColor = New ColorRGBA(1, 0, 0)
    Friend Green As ModelColor = New ColorRGBA(0, 1, 0)
    Friend Blue As ModelColor = New ColorRGBA(0, 0, 1)
    Friend Cyan As ModelColor = New ColorRGBA(0, 1, 1)
    Friend Magenta As ModelColor = New ColorRGBA(1, 0, 1)
    Friend Yellow As ModelColor = New ColorRGBA(1, 1, 0)
    ''' <summary>
    ''' Transparent white, kept as a System.Drawing.Color rather than a ModelColor.
    ''' </summary>
    Friend ColorNone As Color = Color.FromArgb(0, 255, 255, 255)

    Friend Function IsNoneColor(color As Color) As Boolean
      ' Uses Color's own equality, which compares known-color and name state as well as ARGB. Only
      ' an unnamed color built from the same ARGB matches, not the named Transparent color.
      Return color = ColorNone
    End Function
  End Module
End Namespace
