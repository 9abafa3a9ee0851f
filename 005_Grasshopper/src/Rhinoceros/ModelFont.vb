' Wraps a Rhino document font as Grasshopper goo, giving it value equality, conversions from
' strings, fonts and other goo, persistence and a preview in the content viewer. Each Font passed
' to the constructor goes through AlternativeFont, which may replace a face missing from the
' device by its italic or oblique counterpart. The preview runs renderPreview into ToFont, which
' binary-searches the largest size at which PreviewTextSample fits, while HasGlyph decides whether
' a character exists in the font by comparing its outline with that of U+E000. Installed fonts and
' family names are read once into shared arrays and reused afterwards.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros
  ''' <summary>
  ''' Represents a Font in the Rhinoceros document font table.
  ''' </summary>

  Public NotInheritable Class ModelFont
    Inherits GH_Goo(Of Font)
    Implements IGH_ItemDescription, IGH_Goo

    ''' <summary>
    ''' XOR over the six attributes that Equals checks keeps the hash consistent with equality; an
    ''' empty wrapper hashes to 0.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
      Return If(Value Is Nothing, 0, Value.FamilyName.GetHashCode() Xor
                                     Value.Weight.GetHashCode() Xor
                                     Value.Style.GetHashCode() Xor
                                     Value.Stretch.GetHashCode() Xor
                                     Value.Underlined.GetHashCode() Xor
                                     Value.Strikeout.GetHashCode())
    End Function

    Public Overrides Function Equals(other As Object) As Boolean
      Return Equals(TryCast(other, ModelFont))
    End Function

    ''' <summary>
    ''' Reference identity of the wrappers or of their Font values decides first, so two empty
    ''' wrappers are equal. Otherwise one empty side means not equal, and family name, weight,
    ''' style, stretch, underline and strikeout must all agree; other font properties are ignored.
    ''' </summary>
    Public Overloads Function Equals(other As ModelFont) As Boolean
      If ReferenceEquals(Me, other) Then
        Return True
      End If

      If (other Is Nothing) Then
        Return False
      End If

      If ReferenceEquals(Value, other.Value) Then
        Return True
      End If

      If (other.Value Is Nothing) Then
        Return False
      End If

      If (Value Is Nothing) Then
        Return False
      End If

      If (Value.FamilyName <> other.Value.FamilyName) Then
        Return False
      End If

      If (Value.Weight <> other.Value.Weight) Then
        Return False
      End If

      If (Value.Style <> other.Value.Style) Then
        Return False
      End If

      If (Value.Stretch <> other.Value.Stretch) Then
        Return False
      End If

      If (Value.Underlined <> other.Value.Underlined) Then
        Return False
      End If

      If (Value.Strikeout <> other.Value.Strikeout) Then
        Return False
      End If

      Return True
    End Function

    ''' <summary>
    ''' Goo-facing text such as "Font : " plus the Description, or a marker for an invalid or empty
    ''' value; the public ToString gives only the Description.
    ''' </summary>
    Private Function ToString_Identity() As String Implements IGH_Goo.ToString
      If (Not IsValid) Then
        Return $"Invalid {TypeName}"
      End If

      If (Value Is Nothing) Then
        Return $"Empty {TypeName}"
      End If

      Return $"{TypeName} : {Value.Description}"
    End Function

    Public Overrides Function ToString() As String
      If (Value Is Nothing) Then
        Return String.Empty
      End If

      Return Value.Description
    End Function

    ''' <summary>
    ''' Relies on the "[Not on device]" prefix that a missing font carries in its Description; a
    ''' Nothing font is not allowed.
    ''' </summary>
    Private Shared Function IsOnDevice(font As Font) As Boolean
      Return Not font.Description.StartsWith("[Not on device]")
    End Function

    ''' <summary>
    ''' Name used as the face when AlternativeFont builds a substitute font.
    ''' </summary>
    Private Shared Function FontFace(font As Font) As String
      Return font.FamilyName
    End Function

    ''' <summary>
    ''' Filled on first access, each installed font wrapped through the Font constructor and so
    ''' through AlternativeFont, then returned unchanged for the rest of the process.
    ''' </summary>
    Public Shared ReadOnly Property InstalledFonts As IReadOnlyList(Of ModelFont)
      Get
        If (_InstalledFonts Is Nothing) Then
          Dim localFonts = Font.InstalledFonts()
          _InstalledFonts = localFonts.Select(Function(x) New ModelFont(x)).ToArray()
        End If

        Return _InstalledFonts
      End Get
    End Property

    Private Shared _InstalledFonts As ModelFont()

    Public Shared ReadOnly Property InstalledFamilies As IReadOnlyList(Of String)
      Get
        If (_InstalledFamilies Is Nothing) Then
          _InstalledFamilies = Font.AvailableFontFaceNames()
        End If

        Return _InstalledFamilies
      End Get
    End Property

    Private Shared _InstalledFamilies As String()

    ''' <summary>
    ''' Queries the installed fonts on every call instead of the cached lists; Nothing or empty
    ''' input gives False.
    ''' </summary>
    Public Shared Function IsFamilyNameInstalled(familyName As String) As Boolean
      If String.IsNullOrEmpty(familyName) Then
        Return False
      End If

      Dim fonts = Font.InstalledFonts(familyName)
      Return (fonts.Length > 0)
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return (Value IsNot Nothing)
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Font"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Typography font"
      End Get
    End Property

    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property DisplayName As String
      Get
        Return If(Value?.FamilyPlusFaceName, String.Empty)
      End Get
    End Property

    Public ReadOnly Property FamilyName As String
      Get
        Return If(Value?.FamilyName, String.Empty)
      End Get
    End Property

    ''' <summary>
    ''' False for an empty wrapper and for any font whose Description carries the not-on-device
    ''' marker.
    ''' </summary>
    Public ReadOnly Property IsInstalled As Boolean
      Get
        Return (Value IsNot Nothing) AndAlso (IsOnDevice(Value))
      End Get
    End Property

    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' The stored value may differ from the argument when AlternativeFont finds a substitute on the
    ''' device.
    ''' </summary>
    Public Sub New(font As Font)
      MyBase.New(AlternativeFont(font))
    End Sub

    Public Sub New(familyName As String)
      MyBase.New(New Font(familyName))
    End Sub

    ''' <summary>
    ''' Only a font missing from the device with a style of exactly italic or oblique is changed.
    ''' Example: an oblique font marked "[Not on device]" is rebuilt as italic with the same face,
    ''' weight, underline and strikeout; if that one is on the device it is returned, otherwise the
    ''' original oblique font is. Nothing and other styles pass through.
    ''' </summary>
    Private Shared Function AlternativeFont(font As Font) As Font
      If (font IsNot Nothing) AndAlso (Not IsOnDevice(font)) Then
        Select Case (font.Style)
          Case Font.FontStyle.Italic
            Dim otherFont = New Font(FontFace(font), font.Weight, Font.FontStyle.Oblique, font.Underlined, font.Strikeout)
            If (IsOnDevice(otherFont)) Then
              Return otherFont
            End If

          Case Font.FontStyle.Oblique
            Dim otherFont = New Font(FontFace(font), font.Weight, Font.FontStyle.Italic, font.Underlined, font.Strikeout)
            If (IsOnDevice(otherFont)) Then
              Return otherFont
            End If
        End Select
      End If

      Return font
    End Function

    ''' <summary>
    ''' Shallow copy: the clone shares this wrapper's Font object.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return CType(MemberwiseClone(), IGH_Goo)
    End Function

    Public Shared Widening Operator CType(familyName As String) As ModelFont
      If (familyName Is Nothing) Then
        Return Nothing
      End If

      Return New ModelFont(familyName)
    End Operator

    Public Shared Widening Operator CType(font As Font) As ModelFont
      If (font Is Nothing) Then
        Return Nothing
      End If

      Return New ModelFont(font)
    End Operator

    ''' <summary>
    ''' Goo is unwrapped through ScriptVariable first. A Font or a String is turned into a ModelFont
    ''' through the widening operator from Font, so both pass AlternativeFont, the String after
    ''' being used as a family name. Any other type returns Nothing.
    ''' </summary>
    Public Shared Shadows Function Cast(data As Object) As ModelFont
      If (data Is Nothing) Then
        Return Nothing
      End If

      Dim goo As IGH_Goo = TryCast(data, IGH_Goo)
      If (goo IsNot Nothing) Then
        data = goo.ScriptVariable()
      End If

      If GetType(Font).IsAssignableFrom(data.GetType()) Then
        Return CType(CType(data, Font), ModelFont) ' or `CType(data, ModelFont)`, but don't elide the cast to Font
      End If

      If GetType(String).IsAssignableFrom(data.GetType()) Then
        Return CType(New Font(CStr(data)), ModelFont)
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' Base data goes first and its failure aborts; the font is then stored under the "Font" key
    ''' that Read looks for.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      If (Not MyBase.Write(writer)) Then
        Return False
      End If

      Return ModelData.WriteFont(writer, "Font", Value)
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      If (Not MyBase.Read(reader)) Then
        Return False
      End If

      Return ModelData.ReadFont(reader, "Font", Value)
    End Function

    Private ReadOnly Property name As String Implements IGH_ItemDescription.Name
      Get
        If (Value Is Nothing) Then
          Return String.Empty
        End If

        Return Value.Description
      End Get
    End Property

    Private ReadOnly Property identity As String Implements IGH_ItemDescription.Identity
      Get
        If (Value Is Nothing) Then
          Return String.Empty
        End If

        Return Value.PostScriptName
      End Get
    End Property

    Private ReadOnly Property description As String Implements IGH_ItemDescription.Description
      Get
        If (Value Is Nothing) Then
          Return String.Empty
        End If

        Return Value.EnglishFamilyName
      End Get
    End Property

    Private Function getIcon(size As System.Drawing.Size) As System.Drawing.Bitmap Implements IGH_ItemDescription.GetTypeIcon
      Return My.Resources.Res_ObjectIcons.Param_ModelFont_24x24
    End Function

    ''' <summary>
    ''' Sample text drawn and measured by the preview, held in application settings; an empty or
    ''' Nothing assignment deletes the setting so the four-line default returns.
    ''' </summary>
    Friend Shared Property PreviewTextSample As String
      Get
        Return Instances.Settings.GetValue("ContentViewer:ModelFontTextSample", "Abcdefghi" & ControlChars.NewLine & "jklmnopqr" & ControlChars.NewLine & "stuvwxyz" & ControlChars.NewLine & "0123456789")
      End Get
      Set(value As String)
        If String.IsNullOrEmpty(value) Then
          Instances.Settings.DeleteValue("ContentViewer:ModelFontTextSample")
        Else
          Instances.Settings.SetValue("ContentViewer:ModelFontTextSample", value)
        End If
      End Set
    End Property

    ''' <summary>
    ''' False means no font. A font that fits at no size still yields True with nothing drawn, since
    ''' ToFont then returns Nothing. The sample is black at the given alpha, centred both ways and
    ''' untrimmed.
    ''' </summary>
    Private Function renderPreview(graphics As System.Drawing.Graphics, area As System.Drawing.RectangleF, alpha As Integer) As Boolean Implements IGH_ItemDescription.Render
      If (Not IsValid) Then
        Return False
      End If

      Using brush As System.Drawing.Brush = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(alpha, System.Drawing.Color.Black))
        Using stringFormat = New System.Drawing.StringFormat() With {
                    .FormatFlags = CType(0, System.Drawing.StringFormatFlags),
                    .Alignment = System.Drawing.StringAlignment.Center,
                    .LineAlignment = System.Drawing.StringAlignment.Center,
                    .Trimming = System.Drawing.StringTrimming.None
                }

          Using font = Me.ToFont(graphics, stringFormat, area)
            If (font IsNot Nothing) Then
              graphics.DrawString(PreviewTextSample, font, brush, area, stringFormat)
            End If
          End Using
        End Using
      End Using

      Return True
    End Function

    ''' <summary>
    ''' Style bits follow the Rhino flags, e.g. italic with strikeout gives Italic Or Strikeout, and
    ''' the face comes from LogfontName; a font must be present and the caller disposes the result.
    ''' </summary>
    Friend Function ToFont(emSize As Single, Optional unit As System.Drawing.GraphicsUnit = System.Drawing.GraphicsUnit.World) As System.Drawing.Font
      Dim style = System.Drawing.FontStyle.Regular
      If (Value.Bold) Then style = style Or System.Drawing.FontStyle.Bold
      If (Value.Italic) Then style = style Or System.Drawing.FontStyle.Italic
      If (Value.Underlined) Then style = style Or System.Drawing.FontStyle.Underline
      If (Value.Strikeout) Then style = style Or System.Drawing.FontStyle.Strikeout
      Return New System.Drawing.Font(Value.LogfontName, emSize, style, unit)
    End Function

    ''' <summary>
    ''' The search covers em sizes from 1 to the bounds height in world units, measuring the sample
    ''' wrapped to the bounds width, and needs measured size to grow with em. A height below 1 skips
    ''' the loop and returns Nothing; otherwise the caller owns the returned font.
    ''' </summary>
    Friend Function ToFont(g As System.Drawing.Graphics, format As System.Drawing.StringFormat, bounds As System.Drawing.RectangleF) As System.Drawing.Font
      Dim style = System.Drawing.FontStyle.Regular
      If (Value.Bold) Then style = style Or System.Drawing.FontStyle.Bold
      If (Value.Italic) Then style = style Or System.Drawing.FontStyle.Italic
      If (Value.Underlined) Then style = style Or System.Drawing.FontStyle.Underline
      If (Value.Strikeout) Then style = style Or System.Drawing.FontStyle.Strikeout

      ' Binary search for the largest feasible font size (much faster than decrement iterations)

      Dim lb As Single = 1.0F
      Dim ub As Single = bounds.Height
      Dim result = Single.NaN
      Dim name = Value.LogfontName

      Do While (lb <= ub)
        ' Example with a height of 30: try 15.5; if it fits the range becomes 16..30 and 23 is
        ' tried; if 23 overflows the range becomes 16..22.5 and 19.25 comes next.
        Dim mid As Single = (lb + ub) / 2.0F

        Using test = New System.Drawing.Font(name, mid, style, System.Drawing.GraphicsUnit.World)
          Dim textSize = g.MeasureString(PreviewTextSample, test, CInt(bounds.Width), format)

          ' Only a size that fits both width and height is kept, and lb moves up past it, so
          ' result ends as the largest fitting size tried.
          If (textSize.Width <= bounds.Width) And (textSize.Height <= bounds.Height) Then
            result = mid
            lb = mid + 0.5F
          Else
            ub = mid - 0.5F
          End If
        End Using
      Loop

      If Single.IsNaN(result) Then
        Return Nothing ' Default widths are too large
      End If

      Return New System.Drawing.Font(name, result, style, System.Drawing.GraphicsUnit.World)
    End Function

    ''' <summary>
    ''' The full text element at index is tested, so a surrogate pair or combined sequence counts as
    ''' one character, at 64 points. It is reported missing when its outline equals that of U+E000;
    ''' Nothing or empty text gives False, and an index outside the text throws.
    ''' </summary>
    Friend Function HasGlyph(text As String, Optional index As Integer = 0) As Boolean
      If String.IsNullOrEmpty(text) Then
        Return False
      End If

      Dim ch = System.Globalization.StringInfo.GetNextTextElement(text, index)

      Using font = Me.ToFont(64, System.Drawing.GraphicsUnit.Point)
        Return Not CharGlyphEqualsReplacement(ch, font)
      End Using
    End Function

    ''' <summary>
    ''' Outline of the string at the origin in the font's family, style and size; the path is
    ''' disposed here and the caller disposes the Region.
    ''' </summary>
    Private Shared Function RegionFromChar(ch As String, f As System.Drawing.Font, format As System.Drawing.StringFormat) As System.Drawing.Region
      Using path = New System.Drawing.Drawing2D.GraphicsPath()
        path.AddString(ch.ToString(), f.FontFamily, CInt(f.Style), f.Size, System.Drawing.Point.Empty, format)
        Return New System.Drawing.Region(path)
      End Using
    End Function

    ''' <summary>
    ''' Cloning keeps r1 intact; after XOR only area covered by exactly one region remains, so an
    ''' empty result means equal coverage. IsEmpty is evaluated with a Graphics for the screen.
    ''' </summary>
    Private Shared Function RegionsAreEqual(r1 As System.Drawing.Region, r2 As System.Drawing.Region) As Boolean
      Using test As System.Drawing.Region = r1.Clone()
        test.Xor(r2)

        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromHwnd(IntPtr.Zero)
          Return test.IsEmpty(g)
        End Using
      End Using
    End Function

    ''' <summary>
    ''' NoFontFallback keeps both outlines drawn in this font alone, so ch is compared with this
    ''' font's own shape for U+E000.
    ''' </summary>
    Private Shared Function CharGlyphEqualsReplacement(ch As String, f As System.Drawing.Font) As Boolean
      Using format = New System.Drawing.StringFormat() With {.FormatFlags = System.Drawing.StringFormatFlags.NoFontFallback}
        Using r1 = RegionFromChar(ch, f, format)
          Using r2 = RegionFromChar(ChrW(&HE000), f, format)
            Return RegionsAreEqual(r1, r2)
          End Using
        End Using
      End Using
    End Function
  End Class
End Namespace
