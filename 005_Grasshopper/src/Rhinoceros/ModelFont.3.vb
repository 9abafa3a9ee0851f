' Wraps a Rhino font as a Grasshopper data item whose equality looks only at family, weight,
' style, stretch, underline and strikeout. Building an item from a Rhino font that is not on the
' device tries the italic or oblique counterpart first. Saving stores the font as compressed Rhino
' binary-formatter bytes in a "Font" chunk, and reading restores it through the Value property.
' The item-description members supply names, an icon and a preview that searches for the largest
' GDI+ font size at which the sample text fits. Installed fonts and family names are cached in
' shared fields on first access.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.IO
Imports Grasshopper.Rhinoceros.Model
Imports System.Runtime.InteropServices
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros
#Region "IModelContent"

  ''' <summary>
  ''' Holds at most one Rhino font in m_value; a null value makes the item invalid, and most members
  ''' then return empty strings, False or Nothing.
  ''' </summary>
  Public NotInheritable Class ModelFont
    Inherits GH_Goo(Of Rhino.DocObjects.Font)
    Implements IGH_ItemDescription

#Region "Goo Overloads"
    ''' <summary>
    ''' XORs the hashes of the same six properties that Equals compares, so equal items always hash
    ''' alike; a null value hashes to 0.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
      If m_value Is Nothing Then Return 0
      Return m_value.FamilyName.GetHashCode() Xor m_value.Weight.GetHashCode() Xor m_value.Style.GetHashCode() Xor m_value.Stretch.GetHashCode() Xor m_value.Underlined.GetHashCode() Xor m_value.Strikeout.GetHashCode()
    End Function
    ''' <summary>
    ''' Any argument that is not a ModelFont becomes Nothing through TryCast and so compares
    ''' unequal.
    ''' </summary>
    Public Overrides Function Equals(other As Object) As Boolean
      Return Equals(TryCast(other, ModelFont))
    End Function
    ''' <summary>
    ''' Checks run from cheapest to most specific: same item, null other, shared font object, then
    ''' null values. Two items that both hold Nothing are equal, because ReferenceEquals(Nothing,
    ''' Nothing) is True. Properties outside the six compared here, such as PostScriptName or
    ''' Description, never affect equality.
    ''' </summary>
    Public Overloads Function Equals(other As ModelFont) As Boolean
      If ReferenceEquals(Me, other) Then Return True
      If other Is Nothing Then Return False
      If ReferenceEquals(m_value, other.m_value) Then Return True
      If other.m_value Is Nothing Then Return False
      If m_value Is Nothing Then Return False
      If m_value.FamilyName <> other.m_value.FamilyName Then Return False
      If m_value.Weight <> other.m_value.Weight Then Return False
      If m_value.Style <> other.m_value.Style Then Return False
      If m_value.Stretch <> other.m_value.Stretch Then Return False
      If m_value.Underlined <> other.m_value.Underlined Then Return False
      If m_value.Strikeout <> other.m_value.Strikeout Then Return False
      Return True
    End Function
    ''' <summary>
    ''' Prefixes the type name, giving "Font : " followed by the Rhino description; because IsValid
    ''' is only a null test, a null value yields the "Invalid Font" text.
    ''' </summary>
    Private Function IGH_Goo_ToString() As String Implements IGH_Goo.ToString
      If Not Me.IsValid Then Return String.Format("Invalid {0}", Me.TypeName) '// Should never happen!
      If m_value Is Nothing Then Return String.Format("Empty {0}", Me.TypeName) '// Should not happen either.
      Return String.Format("{0} : {1}", Me.TypeName, m_value.Description)
    End Function
    ''' <summary>
    ''' Unlike the interface version, this returns the bare description, or an empty string for a
    ''' null value.
    ''' </summary>
    Public Overrides Function ToString() As String
      If m_value Is Nothing Then Return String.Empty
      Return m_value.Description
    End Function
#End Region

#Region "Static"
    ''' <summary>
    ''' Treats a font as installed unless Rhino's description begins with the "[Not on device]"
    ''' marker.
    ''' </summary>
    Private Shared Function IsOnDevice(font As Rhino.DocObjects.Font) As Boolean
      If font.Description.StartsWith("[Not on device]") Then Return False
      Return True
    End Function
    Private Shared Function FontFace(font As Rhino.DocObjects.Font) As String
      Return font.LogfontName
    End Function
    ''' <summary>
    ''' Built on the first read and then reused; each entry passes through the ModelFont
    ''' constructor, so the italic/oblique substitution applies here as well.
    ''' </summary>
    Public Shared ReadOnly Property InstalledFonts As IReadOnlyList(Of ModelFont)
      Get
        If _InstalledFonts Is Nothing Then
          Dim f As Rhino.DocObjects.Font() = Rhino.DocObjects.Font.InstalledFonts()
          _InstalledFonts = f.Select(Of ModelFont)(Function(x) New ModelFont(x)).ToArray()
        End If
        Return _InstalledFonts
      End Get
    End Property
    ''' <summary>
    ''' Cached the same way as InstalledFonts, from Rhino's list of available face names.
    ''' </summary>
    Public Shared ReadOnly Property InstalledFamilies As IReadOnlyList(Of String)
      Get
        If _InstalledFamilies Is Nothing Then _InstalledFamilies = Rhino.DocObjects.Font.AvailableFontFaceNames()
        Return _InstalledFamilies
      End Get
    End Property
    ''' <summary>
    ''' Null or empty input returns False without asking Rhino; otherwise the family counts as
    ''' installed when Rhino returns at least one font for it.
    ''' </summary>
    Public Shared Function IsFamilyNameInstalled(familyName As String) As Boolean
      If String.IsNullOrEmpty(familyName) Then Return False
      Return Rhino.DocObjects.Font.InstalledFonts(familyName).Length > 0
    End Function

    ''' <summary>
    ''' Filled only by the two properties above and never reset, so fonts installed later in the
    ''' session do not appear.
    ''' </summary>
    Private Shared _InstalledFonts As ModelFont() = Nothing
    Private Shared _InstalledFamilies As String() = Nothing

#End Region

#Region "Properties"
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return m_value IsNot Nothing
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
    <Browsable(False)> Public ReadOnly Property DisplayName As String
      Get
        ' The null-conditional falls back to an empty string when there is no font.
        Return If(m_value?.FamilyPlusFaceName, String.Empty)
      End Get
    End Property
    Public ReadOnly Property FamilyName As String
      Get
        Return If(m_value?.FamilyName, String.Empty)
      End Get
    End Property
    ''' <summary>
    ''' Needs both a font and a passing on-device check; an empty item reports False.
    ''' </summary>
    Public ReadOnly Property IsInstalled As Boolean
      Get
        Return m_value IsNot Nothing AndAlso IsOnDevice(m_value)
      End Get
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Leaves the value Nothing, so the item stays invalid until Value is set or Read succeeds.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Routes the font through AlternativeFont, so the stored font may differ in style from the
    ''' argument.
    ''' </summary>
    Public Sub New(font As Rhino.DocObjects.Font)
      MyBase.New(AlternativeFont(font))
    End Sub
    Public Sub New(familyName As String)
      ' Builds the Rhino font straight from the family name, with no on-device substitution.
      MyBase.New(New Rhino.DocObjects.Font(familyName))
    End Sub
    ''' <summary>
    ''' A null font passes through. An Italic font that is not on the device is rebuilt with the
    ''' same face, weight, underline and strikeout but Oblique style, and that copy is kept only if
    ''' it is on the device; Oblique is swapped to Italic the same way. Any other style, or a failed
    ''' swap, returns the original font.
    ''' </summary>
    Private Shared Function AlternativeFont(font As Rhino.DocObjects.Font) As Rhino.DocObjects.Font
      If font Is Nothing Then Return Nothing
      If Not IsOnDevice(font) Then
        Select Case font.Style
          Case Rhino.DocObjects.Font.FontStyle.Italic
            Dim bestItalic As New Rhino.DocObjects.Font(FontFace(font), font.Weight, Rhino.DocObjects.Font.FontStyle.Oblique, font.Underlined, font.Strikeout)
            If IsOnDevice(bestItalic) Then Return bestItalic
          Case Rhino.DocObjects.Font.FontStyle.Oblique
            Dim bestOblique As New Rhino.DocObjects.Font(FontFace(font), font.Weight, Rhino.DocObjects.Font.FontStyle.Italic, font.Underlined, font.Strikeout)
            If IsOnDevice(bestOblique) Then Return bestOblique
        End Select
      End If
      '// Can't make a better (alternative) decision. 
      Return font
    End Function

#End Region

    ''' <summary>
    ''' MemberwiseClone is shallow, so the copy shares the same Rhino font object and Equals returns
    ''' True at the shared-object check.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return CType(Me.MemberwiseClone(), IGH_Goo)
    End Function
    Public Shared Widening Operator CType(familyName As String) As ModelFont
      ' A null name gives a null item rather than an empty ModelFont.
      If familyName Is Nothing Then Return Nothing
      Return New ModelFont(familyName)
    End Operator
    Public Shared Widening Operator CType(font As Rhino.DocObjects.Font) As ModelFont
      If font Is Nothing Then Return Nothing
      Return New ModelFont(font)
    End Operator
    ''' <summary>
    ''' Text from a GH_String becomes the family name of a new Rhino font, skipping AlternativeFont;
    ''' every other source goes to the base conversion.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
      If GetType(GH_String).IsAssignableFrom(source.GetType()) Then
        Me.Value = New Rhino.DocObjects.Font(CType(source, GH_String).Value)
        Return True
      End If
      Return MyBase.CastFrom(source)
    End Function

#Region "I/O"
    ''' <summary>
    ''' Chunk name shared by Write and Read, so changing it breaks loading of saved files.
    ''' </summary>
    Private Const ModelFontXmlTag As String = "Font"
    ''' <summary>
    ''' Base data is written first; a failure there stops before the font chunk is created.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      If Not MyBase.Write(writer) Then Return False
      Return WriteFont(writer, ModelFontXmlTag, Me.Value)
    End Function
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      If Not MyBase.Read(reader) Then Return False
      ' Value is passed ByRef, so Visual Basic copies the result back through the property setter;
      ' if no chunk exists, the current value is written back unchanged.
      Return ReadFont(reader, ModelFontXmlTag, Me.Value)
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Private Shared Function WriteFont(writer As GH_IO.Serialization.GH_IWriter, name As String, serializable As Rhino.DocObjects.Font) As Boolean
      '// Do not serialize null instances.
      If serializable Is Nothing Then Return True
      ' A null font writes no chunk and reports success; ReadFont then finds no chunk and also
      ' succeeds.
      Try
        ' Serializes with Rhino 6 options and user data into memory, then compresses the stream
        ' buffer before storing it.
        Dim options As New Rhino.FileIO.SerializationOptions() With {.RhinoVersion = 6, .WriteUserData = True}
        Dim serialization As New IO.MemoryStream()
        Dim nrbf As Rhino.FileIO.Nrbf.BinaryFormatter = New Rhino.FileIO.Nrbf.BinaryFormatter(options)
        nrbf.Serialize(serialization, serializable)
        serialization.Close()
        Dim data As Byte() = GH_IO.Serialization.GH_Compression.Compress(serialization.GetBuffer())
        ' A Nothing result from compression skips the chunk and falls through to the generic error
        ' below.
        If data IsNot Nothing Then
          Dim chnk As GH_IO.Serialization.GH_IChunk = writer.CreateChunk(name)
          chnk.SetByteArray("Data", data)
          Return True
        End If
      Catch ex As Exception
        ' Any exception is reported to the writer as an error and returns False instead of
        ' propagating.
        writer.AddMessage(String.Format("Failed to write a typographic font. {0}.", ex.Message), GH_IO.Serialization.GH_Message_Type.error)
        Return False
      End Try
      writer.AddMessage("Failed to write a typographic font.", GH_IO.Serialization.GH_Message_Type.error)
      Return False
    End Function
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)>
    Private Shared Function ReadFont(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As Rhino.DocObjects.Font) As Boolean
      ' Outcomes: no chunk returns True and leaves the font untouched; a missing or non-byte-array
      ' "Data" item logs an error; empty or undecompressible bytes log an unknown-format warning;
      ' exceptions log an error. All but the first return False.
      Dim chnk As GH_IO.Serialization.GH_IReader = reader.FindChunk(name)
      If chnk Is Nothing Then Return True
      Dim itm As GH_IO.Types.GH_Item = chnk.FindItem("Data")
      If itm IsNot Nothing AndAlso itm.Type = GH_IO.Types.GH_Types.gh_bytearray Then
        Try
          Dim data As Byte() = itm._bytearray
          If data IsNot Nothing AndAlso data.Length > 0 Then
            data = GH_IO.Serialization.GH_Compression.Decompress(data)
            If data IsNot Nothing AndAlso data.Length > 0 Then
              Dim serialization As New IO.MemoryStream(data, False)
              Dim nrbf As New Rhino.FileIO.Nrbf.BinaryFormatter(Nothing)
              ' An object that is not a Rhino font becomes Nothing through TryCast, yet the method
              ' still returns True.
              serializable = TryCast(nrbf.Deserialize(serialization), Rhino.DocObjects.Font)
              serialization.Close()
              Return True
            End If
          End If
        Catch ex As Exception
          reader.AddMessage(String.Format("Failed to read a typographic font. {0}.", ex.Message), GH_IO.Serialization.GH_Message_Type.error)
          Return False
        End Try
        reader.AddMessage("Unable to read a typographic font. It was saved using an unknown format.", GH_IO.Serialization.GH_Message_Type.warning)
        Return False
      End If
      reader.AddMessage("Failed to read a typographic font.", GH_IO.Serialization.GH_Message_Type.error)
      Return False
    End Function
#End Region

#Region "IGH_ItemDescription"
    ''' <summary>
    ''' Name uses Description, Identity uses PostScriptName and Description uses EnglishFamilyName;
    ''' each is empty for a null value.
    ''' </summary>
    Private ReadOnly Property NameGood As String Implements IGH_ItemDescription.Name
      Get
        If m_value Is Nothing Then Return String.Empty
        Return m_value.Description
      End Get
    End Property
    Private ReadOnly Property IdentityGood As String Implements IGH_ItemDescription.Identity
      Get
        If m_value Is Nothing Then Return String.Empty
        Return m_value.PostScriptName
      End Get
    End Property
    Private ReadOnly Property DescriptionGood As String Implements IGH_ItemDescription.Description
      Get
        If m_value Is Nothing Then Return String.Empty
        Return m_value.EnglishFamilyName
      End Get
    End Property
    Private Function GetTypeIcon(size As Size) As Bitmap Implements IGH_ItemDescription.GetTypeIcon
      ' The same icon is returned whatever size is requested.
      Return My.Resources.Res_ObjectIcons.Param_ModelFont_24x24
    End Function
    ''' <summary>
    ''' Kept in the application settings; a null or empty value deletes the key, so the getter falls
    ''' back to the four-line alphabet-and-digits default.
    ''' </summary>
    Friend Shared Property PreviewTextSample As String
      Get
        Return Instances.Settings.GetValue("ContentViewer:ModelFontTextSample", "Abcdefghi" & vbCrLf & "jklmnopqr" & vbCrLf & "stuvwxyz" & vbCrLf & "0123456789")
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
    ''' Returns False only for an invalid item; when no font size fits the area, nothing is drawn
    ''' but True is still returned.
    ''' </summary>
    Private Function Render(graphics As Graphics, area As RectangleF, alpha As Integer) As Boolean Implements IGH_ItemDescription.Render
      If Not IsValid Then
        Return False
      End If
      Using brush As Brush = New SolidBrush(Color.FromArgb(alpha, Color.Black))
        Using format As StringFormat = New StringFormat() With {.FormatFlags = CType(0, StringFormatFlags), .Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center, .Trimming = StringTrimming.None}
          Using font As Font = Me.ToFont(graphics, format, area)
            If font IsNot Nothing Then
              graphics.DrawString(PreviewTextSample, font, brush, area, format)
            End If
          End Using
        End Using
      End Using
      Return True
    End Function
    ''' <summary>
    ''' Maps Rhino's bold, italic, underline and strikeout flags onto GDI+ FontStyle bits and uses
    ''' the Windows face name; the value must not be null.
    ''' </summary>
    Friend Function ToFont(emSize As Single, Optional unit As GraphicsUnit = GraphicsUnit.World) As Font
      Dim style As FontStyle = FontStyle.Regular
      If Value.Bold Then style = style Or FontStyle.Bold
      If Value.Italic Then style = style Or FontStyle.Italic
      If Value.Underlined Then style = style Or FontStyle.Underline
      If Value.Strikeout Then style = style Or FontStyle.Strikeout
      Return New Font(Value.LogfontName, emSize, style, unit)
    End Function
    ''' <summary>
    ''' Binary search over em sizes in world units from 1 up to the area height. For height 20 the
    ''' first try is 10.5; if it fits, the low bound becomes 11 and the next try is 15.5, and so on
    ''' until the bounds cross. The 0.5 steps make the result fit to within about half a unit, and
    ''' Nothing is returned when even size 1 fails or the height is below 1.
    ''' </summary>
    Friend Function ToFont(g As Graphics, format As StringFormat, bounds As RectangleF) As Font
      Dim style As FontStyle = FontStyle.Regular
      If Value.Bold Then style = style Or FontStyle.Bold
      If Value.Italic Then style = style Or FontStyle.Italic
      If Value.Underlined Then style = style Or FontStyle.Underline
      If Value.Strikeout Then style = style Or FontStyle.Strikeout
      Dim n1 = 1.0F
      Dim n2 = bounds.Height
      Dim best = Single.NaN
      Dim faceName As String = Value.LogfontName
      Do While n1 <= n2
        Dim middle As Single = (n1 + n2) / 2.0F
        Using f As New Font(faceName, middle, style, GraphicsUnit.World)
          ' The width limit makes MeasureString wrap lines, so the measured height is what usually
          ' rules out a size.
          Dim measuredSize As SizeF = g.MeasureString(PreviewTextSample, f, CInt(bounds.Width), format)
          If measuredSize.Width <= bounds.Width AndAlso measuredSize.Height <= bounds.Height Then
            best = middle
            n1 = middle + 0.5F
          Else
            n2 = middle - 0.5F
          End If
        End Using
      Loop
      If Not Single.IsNaN(best) Then Return New Font(faceName, best, style, GraphicsUnit.World)
      Return Nothing
    End Function
    Friend Function HasGlyph(text As String, Optional index As Integer = 0) As Boolean
      If String.IsNullOrEmpty(text) Then Return False ' // We need something to look for!
      ' Takes the whole text element starting at index, so a surrogate pair or a base letter with
      ' combining marks is tested as one unit.
      Dim ch = StringInfo.GetNextTextElement(text, index)
      ' A fixed 64-point size gives outlines large enough for the region comparison to tell shapes
      ' apart.
      Using f As Font = Me.ToFont(64.0F, GraphicsUnit.Point)
        Return Not CharGlyphEqualsReplacement(ch, f)
      End Using
    End Function

    ''' <summary>
    ''' Builds the string's outline at the origin with the given format; the Region keeps its own
    ''' geometry, so disposing the path afterwards is allowed.
    ''' </summary>
    Private Shared Function RegionFromChar(ch As String, f As Font, format As StringFormat) As Region
      Using path As New GraphicsPath()
        path.AddString(ch.ToString(), f.FontFamily, CInt(f.Style), f.Size, Point.Empty, format)
        Return New Region(path)
      End Using
    End Function

    ''' <summary>
    ''' The XOR of two regions is empty exactly when they cover the same area; a screen Graphics is
    ''' created only to evaluate IsEmpty.
    ''' </summary>
    Private Shared Function RegionsAreEqual(r1 As Region, r2 As Region) As Boolean
      Using r = r1.Clone()
        r.Xor(r2)
        Using g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
          Return r.IsEmpty(g)
        End Using
      End Using
    End Function
    Private Shared Function CharGlyphEqualsReplacement(ch As String, f As Font) As Boolean
      '// Check if two characters at the same index have the exact same glyph shape,
      '// without any fallback font involved (one way of telling if we have a glyph).
      Using format As New StringFormat() With {.FormatFlags = StringFormatFlags.NoFontFallback}
        ' U+E000 is the first Unicode Private Use Area code point, drawn here as the comparison
        ' shape; a character whose outline matches it is reported as having no glyph of its own.
        Using r1 = RegionFromChar(ch, f, format), r2 = RegionFromChar(ChrW(&HE000), f, format)
          Return RegionsAreEqual(r1, r2)
        End Using
      End Using
    End Function


#End Region

  End Class

#End Region

End Namespace
