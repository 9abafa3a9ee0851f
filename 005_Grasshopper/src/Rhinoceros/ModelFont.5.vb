Imports System.IO
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Parameters.Hints

Imports Rhino
Imports Rhino.DocObjects

Imports GH_IO.Serialization

Namespace Grasshopper.Rhinoceros
  ''' <summary>
  ''' Wraps a Rhino font as a Grasshopper value, so fonts can flow between components, be compared,
  ''' shown, cast from text and saved in a document. Equality and hashing both use the family name,
  ''' weight, style, stretch, underline and strikeout, so two wrappers around separate but matching
  ''' font objects are treated as the same value. Building from a font object may swap an italic
  ''' face for an oblique one, or the reverse, when only the other is on the device. The
  ''' installed-font and family lists are filled on first access and then reused. Saving and loading
  ''' go through WriteFont and ReadFont, which binary-serialize the font, compress it and keep it in
  ''' a named chunk together with a version number.
  ''' </summary>
  Public NotInheritable Class ModelFont
    Inherits GH_Goo(Of Rhino.DocObjects.Font)
    Implements IGH_Goo

    ''' <summary>
    ''' Filled once by InstalledFonts and never refreshed, so fonts installed after the first call
    ''' do not appear in it.
    ''' </summary>
    Shared _InstalledFonts As ModelFont()
    ''' <summary>
    ''' Filled once by InstalledFamilies, with the same lifetime as the font cache above.
    ''' </summary>
    Shared _InstalledFamilies As String()

#Region "Equality Test"
    ''' <summary>
    ''' Hashes the same six properties that Equals compares, so wrappers that are equal always
    ''' produce the same hash.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
      If Value Is Nothing Then Return 0
      Return Value.FamilyName.GetHashCode Xor Value.Weight.GetHashCode Xor Value.Style.GetHashCode Xor Value.Stretch.GetHashCode Xor Value.Underlined.GetHashCode Xor Value.Strikeout.GetHashCode
    End Function
    Public Overrides Function Equals(other As Object) As Boolean
      Return Equals(TryCast(other, ModelFont))
    End Function
    Public Overloads Function Equals(other As ModelFont) As Boolean
      If Object.ReferenceEquals(Me, other) Then Return True
      If other Is Nothing Then Return False

      ' When both values are Nothing this returns True, so two empty wrappers are equal, while a
      ' single empty one fails on the next two checks.
      If Object.ReferenceEquals(Value, other.Value) Then Return True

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
#End Region

#Region "Display"
    ''' <summary>
    ''' Example: a wrapped font gives "Font : " followed by its description. The public ToString
    ''' below gives only the description, or an empty string for an empty wrapper.
    ''' </summary>
    Private Function IGH_Goo_ToString() As String Implements IGH_Goo.ToString
      If Not IsValid Then Return String.Format("Invalid {0}", TypeName)
      If Value Is Nothing Then Return String.Format("Empty {0}", TypeName)
      Return String.Format("{0} : {1}", TypeName, Value.Description)
    End Function
    Public Overrides Function ToString() As String
      If Value Is Nothing Then Return String.Empty
      Return Value.Description
    End Function
#End Region


#Region "Installed Fonts"
    ''' <summary>
    ''' A font counts as installed only when its description lacks this prefix; no other test is
    ''' made.
    ''' </summary>
    Private Shared Function IsOnDevice(ByVal font As Rhino.DocObjects.Font) As Boolean
      Return Not font.Description.StartsWith("[Not on device]")
    End Function
    Private Shared Function FontFace(ByVal font As Rhino.DocObjects.Font) As String
      Return font.FamilyName
    End Function
    ''' <summary>
    ''' Each installed Rhino font is wrapped through the font constructor, so these entries also go
    ''' through AlternativeFont.
    ''' </summary>
    Public Shared ReadOnly Property InstalledFonts As IReadOnlyList(Of ModelFont)
      Get
        If _InstalledFonts Is Nothing Then
          Dim fonts As Rhino.DocObjects.Font() = Rhino.DocObjects.Font.InstalledFonts
          _InstalledFonts = fonts.Select(Function(x) New ModelFont(x)).ToArray
        End If
        Return _InstalledFonts
      End Get
    End Property
    Public Shared ReadOnly Property InstalledFamilies As IReadOnlyList(Of String)
      Get
        If _InstalledFamilies Is Nothing Then
          _InstalledFamilies = Rhino.DocObjects.Font.AvailableFontFaceNames()
        End If
        Return _InstalledFamilies
      End Get
    End Property
    ''' <summary>
    ''' Unlike InstalledFamilies, this asks Rhino again on every call and uses no cache. Nothing or
    ''' an empty name returns False.
    ''' </summary>
    Public Shared Function IsFamilyNameInstalled(familyName As String) As Boolean
      If String.IsNullOrEmpty(familyName) Then Return False
      Dim fonts As Rhino.DocObjects.Font() = Rhino.DocObjects.Font.InstalledFonts(familyName)
      Return fonts.Length > 0
    End Function
#End Region

#Region "Properties"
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
    <Browsable(False)> _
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
    ''' An empty wrapper reports False rather than throwing.
    ''' </summary>
    Public ReadOnly Property IsInstalled As Boolean
      Get
        If Value Is Nothing Then Return False
        Return IsOnDevice(Value)
      End Get
    End Property
#End Region

#Region "Constructor"
    Public Sub New()
      MyBase.New()
    End Sub
    ''' <summary>
    ''' The stored font can differ in style from the argument, because of AlternativeFont. The
    ''' string constructor below does no such substitution.
    ''' </summary>
    Sub New(font As Rhino.DocObjects.Font)
      MyBase.New(AlternativeFont(font))
    End Sub
    Public Sub New(familyName As String)
      MyBase.New(New Rhino.DocObjects.Font(familyName))
    End Sub

    ''' <summary>
    ''' Example: an italic font that is not on the device, whose oblique twin is, returns the
    ''' oblique twin. When neither face is found, or the style is neither italic nor oblique, the
    ''' argument is returned unchanged.
    ''' </summary>
    Private Shared Function AlternativeFont(font As Rhino.DocObjects.Font) As Rhino.DocObjects.Font
      If font IsNot Nothing AndAlso Not IsOnDevice(font) Then
        Select Case font.Style
          Case DocObjects.Font.FontStyle.Italic
            Dim f As New Rhino.DocObjects.Font(FontFace(font), font.Weight, DocObjects.Font.FontStyle.Oblique, font.Underlined, font.Strikeout)
            If IsOnDevice(f) Then Return f
          Case DocObjects.Font.FontStyle.Oblique
            Dim f As New Rhino.DocObjects.Font(FontFace(font), font.Weight, DocObjects.Font.FontStyle.Italic, font.Underlined, font.Strikeout)
            If IsOnDevice(f) Then Return f
        End Select
      End If
      Return font
    End Function
#End Region

#Region "Duplication"
    ''' <summary>
    ''' MemberwiseClone makes a shallow copy, so the duplicate points to the same font object as
    ''' this one.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return DirectCast(MemberwiseClone(), IGH_Goo)
    End Function
#End Region

#Region "Conversions"
    ''' <summary>
    ''' A Nothing name gives Nothing rather than an empty wrapper.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(familyName As String) As ModelFont
      If familyName Is Nothing Then Return Nothing
      Return New ModelFont(familyName)
    End Operator
    Public Overloads Shared Widening Operator CType(font As Rhino.DocObjects.Font) As ModelFont
      If font Is Nothing Then Return Nothing
      Return New ModelFont(font)
    End Operator
    ''' <summary>
    ''' The text of a GH_String is used as a family name through the string-based font constructor,
    ''' with no italic/oblique substitution. All other sources are passed to the base class.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
      If GetType(GH_String).IsAssignableFrom(source.GetType) Then
        Value = New Rhino.DocObjects.Font(DirectCast(source, GH_String).Value)
        Return True
      End If
      Return MyBase.CastFrom(source)
    End Function
#End Region

#Region "IO"
    ''' <summary>
    ''' The base data is written first. An empty Value writes no chunk and still counts as success.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      If Not MyBase.Write(writer) Then
        Return False
      End If
      Return WriteFont(writer, CStr("Font"), Value)
    End Function
    ''' <summary>
    ''' When the file has no "Font" chunk, Value is left as it was and True is returned.
    ''' </summary>
    Public Overrides Function Read(
          ByVal reader As GH_IReader) As Boolean
      If Not MyBase.Read(reader) Then
        Return False
      End If
      Return ReadFont(reader, CStr("Font"), Value)
    End Function

    <BrowsableAttribute(False), EditorBrowsableAttribute(EditorBrowsableState.Never)>
    Public Shared Function WriteFont(ByVal writer As GH_IWriter, ByVal name As String, ByVal serializable As Rhino.DocObjects.Font) As Boolean
      If serializable Is Nothing Then : Return True
      Else
        Try
          Dim opt As New Rhino.FileIO.SerializationOptions()
          opt.RhinoVersion = 6
          opt.WriteUserData = True
          Dim ctx As New StreamingContext(StreamingContextStates.All, opt)
          Dim ms As New System.IO.MemoryStream
          Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter(Nothing, ctx)
          bf.Serialize(ms, serializable)
          ms.Close()
          Dim compressedBytes As Byte() = GH_IO.Serialization.GH_Compression.Compress(ms.GetBuffer)
          If compressedBytes IsNot Nothing Then
            Dim chunk As GH_IWriter = writer.CreateChunk(name)
            chunk.SetInt32("Version", opt.RhinoVersion)
            chunk.SetByteArray("Data", compressedBytes)
            Return True
          End If
        Catch ex As Exception
        End Try
      End If
      Return False
    End Function
    <BrowsableAttribute(False), EditorBrowsableAttribute(EditorBrowsableState.Never)>
    Public Shared Function ReadFont(ByVal reader As GH_IReader, ByVal name As String, ByRef serializable As Rhino.DocObjects.Font) As Boolean
      Dim chunk As GH_IReader = reader.FindChunk(name)
      If chunk Is Nothing Then : Return True
      Else
        Dim rhinoSerializedVersion As Integer
        Dim userDataIsWritten As Boolean
        If Not chunk.TryGetInt32("Version", rhinoSerializedVersion) Then
          Return False
        Else
          Dim compressedBytes As Byte() = chunk.GetByteArray("Data")
          If (compressedBytes Is Nothing) OrElse (compressedBytes.Length = 0) Then
            Return False
          Else
            compressedBytes = GH_IO.Serialization.GH_Compression.Decompress(compressedBytes)
            If (compressedBytes Is Nothing) OrElse (compressedBytes.Length = 0) Then Return False
            Dim opt As New Rhino.FileIO.SerializationOptions()
            opt.RhinoVersion = rhinoSerializedVersion
            opt.WriteUserData = userDataIsWritten
            Dim ctx As New StreamingContext(StreamingContextStates.All, opt)
            Dim ms As New System.IO.MemoryStream(compressedBytes)
            Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter(Nothing, ctx)
            ' Limits the types the formatter may create to those FontBinder allows.
            bf.Binder = New FontBinder()
            serializable = TryCast(bf.Deserialize(ms), Rhino.DocObjects.Font)
            ms.Close()
            Return True
          End If
        End If
      End If
    End Function

    ''' <summary>
    ''' Accepts the font type by its full name from any assembly, plus primitive, enum and String
    ''' types or arrays of them. Any other type throws a SerializationException, which ReadFont does
    ''' not catch, so it reaches the caller of Read.
    ''' </summary>
    Private NotInheritable Class FontBinder
      Inherits SerializationBinder
      Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
        If typeName = GetType(Rhino.DocObjects.Font).FullName Then Return GetType(Rhino.DocObjects.Font)
        Dim t As Type = Type.GetType(typeName & ", " & assemblyName, False)
        ' An array is judged by its element type; for example Int32() passes because Int32 is
        ' primitive. A type name that does not resolve leaves e as Nothing, so it falls through to
        ' the throw.
        Dim e As Type = If(t IsNot Nothing AndAlso t.IsArray, t.GetElementType(), t)
        If e IsNot Nothing AndAlso (e.IsPrimitive OrElse e.IsEnum OrElse e Is GetType(String)) Then Return t
        Throw New SerializationException(String.Format("Type {0} is not permitted.", typeName))
      End Function
    End Class
#End Region

  End Class
End Namespace
