' Wraps a Rhino document font as Grasshopper goo so it can be compared, serialized, cast from
' other data and previewed. Building from a Font goes through AlternativeFont, which may swap
' italic and oblique for a face not on the device; building from a family name creates the Font
' directly. Equals and GetHashCode use the same six attributes. Previewing runs Render into
' ToFont, which searches for the largest size at which PreviewTextSample fits, and HasGlyph
' compares a character's outline with that of U+E000 through RegionFromChar and RegionsAreEqual.
' Installed fonts and families are cached in shared fields on first access.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Types
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros
  Public NotInheritable Class ModelFont
    Inherits GH_Goo(Of Font)
    Implements IGH_ItemDescription

#Region "Members"

    ''' <summary>
    ''' XORs the hashes of exactly the attributes Equals compares, so wrappers that Equals calls
    ''' equal always hash alike; an empty wrapper hashes to 0.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
      If Value Is Nothing Then Return 0
      Return Value.FamilyName.GetHashCode() Xor
        Value.Weight.GetHashCode() Xor
        Value.Style.GetHashCode() Xor
        Value.Stretch.GetHashCode() Xor
        Value.Underlined.GetHashCode() Xor
        Value.Strikeout.GetHashCode()
    End Function

    Public Overrides Function Equals(other As Object) As Boolean
      Return Equals(TryCast(other, ModelFont))
    End Function

    ''' <summary>
    ''' Cheap cases come first: the same wrapper, a Nothing argument, then the same Font reference,
    ''' which also makes two empty wrappers equal. Past that an empty side means not equal, and the
    ''' six attributes must all match, so fonts that differ only in other properties compare equal.
    ''' </summary>
    Public Overloads Function Equals(other As ModelFont) As Boolean
      If ReferenceEquals(Me, other) Then Return True
      If other Is Nothing Then Return False
      If ReferenceEquals(Value, other.Value) Then Return True
      If other.Value Is Nothing Then Return False
      If Value Is Nothing Then Return False

      If Value.FamilyName <> other.Value.FamilyName Then Return False
      If Value.Weight <> other.Value.Weight Then Return False
      If Value.Style <> other.Value.Style Then Return False
      If Value.Stretch <> other.Value.Stretch Then Return False
      If Value.Underlined <> other.Value.Underlined Then Return False
      If Value.Strikeout <> other.Value.Strikeout Then Return False

      Return True
    End Function

    Private Function ToString_GhGoo() As String Implements IGH_Goo.ToString
      If Not IsValid Then Return $"Invalid {TypeName}"
      If Value Is Nothing Then Return $"Empty {TypeName}"
      Return $"{TypeName} : {Value.Description}"
    End Function

    Public Overrides Function ToString() As String
      If Value Is Nothing Then Return String.Empty
      Return Value.Description
    End Function

    ''' <summary>
    ''' A font counts as present unless its Description starts with the "[Not on device]" marker;
    ''' the argument must not be Nothing.
    ''' </summary>
    Private Shared Function IsOnDevice(font As Font) As Boolean
      Return Not font.Description.StartsWith("[Not on device]")
    End Function
    Private Shared Function FontFace(font As Font) As String
      Return font.LogfontName
    End Function

#End Region

#Region "Properties"

    Public Shared ReadOnly Property InstalledFonts As IReadOnlyList(Of ModelFont)
      Get
        ' Built on first access by wrapping each installed font through the Font constructor and
        ' kept for the rest of the process, so fonts installed later never appear.
        If _InstalledFonts Is Nothing Then _InstalledFonts = Array.ConvertAll(Font.InstalledFonts(), Function(x) New ModelFont(x))
        Return _InstalledFonts
      End Get
    End Property
    Public Shared ReadOnly Property InstalledFamilies As IReadOnlyList(Of String)
      Get
        If _InstalledFamilies Is Nothing Then _InstalledFamilies = Font.AvailableFontFaceNames()
        Return _InstalledFamilies
      End Get
    End Property

    Private Shared _InstalledFonts As IReadOnlyList(Of ModelFont) = Nothing
    Private Shared _InstalledFamilies As IReadOnlyList(Of String) = Nothing

    ''' <summary>
    ''' Not cached: the installed fonts are queried on every call; Nothing or an empty name returns
    ''' False.
    ''' </summary>
    Public Shared Function IsFamilyNameInstalled(familyName As String) As Boolean
      If String.IsNullOrEmpty(familyName) Then Return False
      Return Font.InstalledFonts(familyName).Length > 0
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return Value IsNot Nothing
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
    <Browsable(False)>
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

    Public ReadOnly Property IsInstalled As Boolean
      Get
        Return Value IsNot Nothing AndAlso IsOnDevice(Value)
      End Get
    End Property

#End Region

#Region "Constructors"

    Public Sub New()
    End Sub
    Public Sub New(font As Font)
      MyBase.New(AlternativeFont(font))
    End Sub
    ''' <summary>
    ''' Unlike the Font constructor, no AlternativeFont substitution happens here.
    ''' </summary>
    Public Sub New(familyName As String)
      MyBase.New(New Font(familyName))
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns the font unchanged unless it is missing from the device and its style is italic or
    ''' oblique. Example: an italic font marked "[Not on device]" is rebuilt as oblique with the
    ''' same face, weight, underline and strikeout; that font is returned if it is on the device,
    ''' otherwise the original italic one is kept.
    ''' </summary>
    Private Shared Function AlternativeFont(font As Font) As Font

      If font Is Nothing Then Return font
      If IsOnDevice(font) Then Return font

      Dim style As Font.FontStyle = font.Style
      Select Case style
        Case Font.FontStyle.Italic
          Dim alt As New Font(FontFace(font), font.Weight, Font.FontStyle.Oblique, font.Underlined, font.Strikeout)
          If IsOnDevice(alt) Then Return alt
        Case Font.FontStyle.Oblique
          Dim alt As New Font(FontFace(font), font.Weight, Font.FontStyle.Italic, font.Underlined, font.Strikeout)
          If IsOnDevice(alt) Then Return alt
      End Select

      Return font
    End Function

    ''' <summary>
    ''' MemberwiseClone copies shallowly, so the duplicate wraps the same Font object.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return CType(MemberwiseClone(), ModelFont)
    End Function

    Public Shared Widening Operator CType(familyName As String) As ModelFont
      If familyName Is Nothing Then Return Nothing
      Return New ModelFont(familyName)
    End Operator
    Public Shared Widening Operator CType(font As Font) As ModelFont
      If font Is Nothing Then Return Nothing
      Return New ModelFont(font)
    End Operator

    ''' <summary>
    ''' Goo is first unwrapped through ScriptVariable. A Font is returned through the widening
    ''' operator and so passes AlternativeFont; a String becomes a Font by family name and takes the
    ''' same route. Any other type gives Nothing.
    ''' </summary>
    Public Shared Shadows Function Cast(data As Object) As ModelFont
      If data Is Nothing Then Return Nothing
      Dim goo As IGH_Goo = TryCast(data, IGH_Goo)
      If goo IsNot Nothing Then data = goo.ScriptVariable()
      If GetType(Font).IsAssignableFrom(data.GetType) Then Return DirectCast(data, Font)
      If GetType(String).IsAssignableFrom(data.GetType) Then Return New Font(CType(data, String))
      Return Nothing
    End Function

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      If Not MyBase.Write(writer) Then Return False
      Return ModelData.WriteFont(writer, "Font", Value)
    End Function
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      If Not MyBase.Read(reader) Then Return False
      Return ModelData.ReadFont(reader, "Font", Value)
    End Function

    Private ReadOnly Property Name As String Implements IGH_ItemDescription.Name
      Get
        If Value Is Nothing Then Return String.Empty
        Return Value.Description
      End Get
    End Property
    Private ReadOnly Property Identity As String Implements IGH_ItemDescription.Identity
      Get
        If Value Is Nothing Then Return String.Empty
        Return Value.PostScriptName
      End Get
    End Property
    Private ReadOnly Property Description As String Implements IGH_ItemDescription.Description
      Get
        If Value Is Nothing Then Return String.Empty
        Return Value.EnglishFamilyName
      End Get
    End Property
    Private Function GetTypeIcon(size As Size) As Drawing.Bitmap Implements IGH_ItemDescription.GetTypeIcon
      Return My.Resources.Res_ObjectIcons.Param_ModelFont_24x24
    End Function

    Friend Shared Property PreviewTextSample As String
      Get
        Return Instances.Settings.GetValue("ContentViewer:ModelFontTextSample", "Abcdefghi" & vbNewLine & "jklmnopqr" & vbNewLine & "stuvwxyz" & vbNewLine & "0123456789")
      End Get
      Set
        ' Clearing the value deletes the stored setting, so the getter falls back to its four-line
        ' default.
        If String.IsNullOrEmpty(Value) Then
          Instances.Settings.DeleteValue("ContentViewer:ModelFontTextSample")
        Else
          Instances.Settings.SetValue("ContentViewer:ModelFontTextSample", Value)
        End If
      End Set
    End Property
    ''' <summary>
    ''' Returns False only when there is no font; if no size fits, ToFont gives Nothing, nothing is
    ''' drawn and True is still returned.
    ''' </summary>
    Private Function Render(graphics As Drawing.Graphics, area As Drawing.RectangleF, alpha As Integer) As Boolean Implements IGH_ItemDescription.Render
      If Not IsValid Then Return False

      Using brush As Brush = New SolidBrush(Color.FromArgb(alpha, Color.Black))
        Using format As New StringFormat With {
          .FormatFlags = CType(0, StringFormatFlags),
          .Alignment = StringAlignment.Center,
          .LineAlignment = StringAlignment.Center,
          .Trimming = StringTrimming.None
        }
          Using f = ToFont(graphics, format, area)
            If f IsNot Nothing Then
              graphics.DrawString(
                PreviewTextSample,
                f,
                brush,
                area,
                format
              )
            End If
          End Using
        End Using
      End Using
      Return True
    End Function

    ''' <summary>
    ''' Bold, italic, underline and strikeout flags become System.Drawing style bits, e.g. bold and
    ''' underlined gives Bold Or Underline; the caller disposes the result.
    ''' </summary>
    Friend Function ToFont(ByVal emSize As Single, Optional unit As GraphicsUnit = GraphicsUnit.World) As Drawing.Font
      Dim style As FontStyle = FontStyle.Regular
      If Value.Bold Then style = style Or FontStyle.Bold
      If Value.Italic Then style = style Or FontStyle.Italic
      If Value.Underlined Then style = style Or FontStyle.Underline
      If Value.Strikeout Then style = style Or FontStyle.Strikeout
      Return New Drawing.Font(Value.LogfontName, emSize, style, unit)
    End Function
    ''' <summary>
    ''' Binary search in world units between 1 and the bounds height for the largest em at which the
    ''' sample, wrapped to the bounds width, fits. It relies on measured size growing with em. If
    ''' even 1 fails or the height is below 1, Nothing is returned.
    ''' </summary>
    Friend Function ToFont(g As Drawing.Graphics, format As Drawing.StringFormat, bounds As Drawing.RectangleF) As Drawing.Font
      Dim style As FontStyle = FontStyle.Regular
      If Value.Bold Then style = style Or FontStyle.Bold
      If Value.Italic Then style = style Or FontStyle.Italic
      If Value.Underlined Then style = style Or FontStyle.Underline
      If Value.Strikeout Then style = style Or FontStyle.Strikeout

      Dim min As Single = 1.0F
      Dim max As Single = bounds.Height
      Dim hit As Single = Single.NaN
      Dim face As String = Value.LogfontName

      While min <= max
        ' Example for height 40: try 20.5; if it fits the range becomes 21..40 and the next try is
        ' 30.5; if that fails the range becomes 21..30 and 25.5 is tried next.
        Dim em As Single = (min + max) / 2.0F

        Using f As New Drawing.Font(face, em, style, GraphicsUnit.World)
          Dim size As SizeF = g.MeasureString(
            PreviewTextSample,
            f,
            CInt(bounds.Width),
            format
          )

          If size.Width <= bounds.Width AndAlso size.Height <= bounds.Height Then
            hit = em
            min = em + 0.5F
          Else
            max = em - 0.5F
          End If
        End Using
      End While

      If Not Single.IsNaN(hit) Then Return New Drawing.Font(face, hit, style, GraphicsUnit.World)
      Return Nothing
    End Function

    ''' <summary>
    ''' Tests the whole text element at index, so a surrogate pair or a letter with combining marks
    ''' counts as one, at 64 points. False when its outline equals that of U+E000, or when text is
    ''' Nothing or empty.
    ''' </summary>
    Friend Function HasGlyph(text As String, Optional index As Integer = 0) As Boolean
      If String.IsNullOrEmpty(text) Then Return False
      Dim ch As String = StringInfo.GetNextTextElement(text, index)
      Using f = Me.ToFont(64, GraphicsUnit.Point)
        Return Not CharGlyphEqualsReplacement(ch, f)
      End Using
    End Function

    Private Shared Function RegionFromChar(ch As String, f As Drawing.Font, format As StringFormat) As Drawing.Region
      Dim path As New GraphicsPath()
      path.AddString(ch.ToString(), f.FontFamily, f.Style, f.Size, Point.Empty, format)
      Return New Drawing.Region(path)
    End Function
    ''' <summary>
    ''' XOR on a clone leaves only area covered by exactly one region, so empty means the same
    ''' coverage; cloning leaves r1 untouched. IsEmpty needs a Graphics, taken for the screen.
    ''' </summary>
    Private Shared Function RegionsAreEqual(r1 As Drawing.Region, r2 As Drawing.Region) As Boolean
      Using r As Drawing.Region = r1.Clone()
        r.Xor(r2)
        Using g As Drawing.Graphics = Drawing.Graphics.FromHwnd(IntPtr.Zero)
          Return r.IsEmpty(g)
        End Using
      End Using
    End Function
    ''' <summary>
    ''' NoFontFallback keeps both outlines in this font alone, so its own shape for ch is compared
    ''' with its shape for U+E000.
    ''' </summary>
    Private Shared Function CharGlyphEqualsReplacement(ch As String, f As Drawing.Font) As Boolean
      Using format As New StringFormat() With {.FormatFlags = StringFormatFlags.NoFontFallback}
        Using r1 As Drawing.Region = RegionFromChar(ch, f, format)
          Using r2 As Drawing.Region = RegionFromChar(ChrW(&HE000), f, format)
            Return RegionsAreEqual(r1, r2)
          End Using
        End Using
      End Using
    End Function

#End Region

  End Class
End Namespace
