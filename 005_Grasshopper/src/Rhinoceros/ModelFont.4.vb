Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.InteropServices
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Special
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI
Imports GH_IO.Serialization
Imports System.ComponentModel
Imports System.Reflection
Imports Rhino
Imports Rhino.NodeInCode
Imports Rhino.Geometry
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros

  ''' <summary>
  ''' Wraps a Rhino font as a Grasshopper data item. Equality and hashing compare the font's family,
  ''' weight, style, stretch, underline and strikeout rather than object identity, so two separately
  ''' created fonts with matching settings count as equal.
  ''' </summary>
  Public NotInheritable Class ModelFont
    Inherits GH_Goo(Of Font)
    Implements IEquatable(Of ModelFont), IGH_Goo

#Region "methods"

    ''' <summary>
    ''' Combines the same six properties that Equals compares, so equal items give equal hash codes;
    ''' an item with no font hashes to zero.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
      If Me.Value Is Nothing Then Return 0
      Return Me.Value.FamilyName.GetHashCode() Xor Me.Value.Weight.GetHashCode() Xor Me.Value.Style.GetHashCode() Xor Me.Value.Stretch.GetHashCode() Xor Me.Value.Underlined.GetHashCode() Xor Me.Value.Strikeout.GetHashCode()
    End Function
    Public Overrides Function Equals(other As Object) As Boolean
      Return Equals(TryCast(other, ModelFont))
    End Function
    ''' <summary>
    ''' The order of checks matters. Identical references, including two items that share the same
    ''' empty value, are equal before any null check. After that, one empty side makes the pair
    ''' unequal, and only then are the six properties compared one by one.
    ''' </summary>
    Public Overloads Function Equals(other As ModelFont) As Boolean Implements IEquatable(Of ModelFont).Equals
      If (Object.ReferenceEquals(Me, other)) Then Return True
      If (other Is Nothing) Then Return False
      If (Object.ReferenceEquals(Me.Value, other.Value)) Then Return True
      If (other.Value Is Nothing) Then Return False
      If (Me.Value Is Nothing) Then Return False
      If (Me.Value.FamilyName <> other.Value.FamilyName) Then Return False
      If (Me.Value.Weight <> other.Value.Weight) Then Return False
      If (Me.Value.Style <> other.Value.Style) Then Return False
      If (Me.Value.Stretch <> other.Value.Stretch) Then Return False
      If (Me.Value.Underlined <> other.Value.Underlined) Then Return False
      If (Me.Value.Strikeout <> other.Value.Strikeout) Then Return False
      Return True
    End Function
    ''' <summary>
    ''' Supplies the IGH_Goo text, prefixed with the type name, while the public ToString returns
    ''' only the font description or an empty string.
    ''' </summary>
    Private Function ToString_() As String Implements IGH_Goo.ToString
      If Not IsValid Then Return $"Invalid {TypeName}"
      If Me.Value Is Nothing Then Return $"Empty {TypeName}"
      Return $"{TypeName} : {Me.Value.Description}"
    End Function
    Public Overrides Function ToString() As String
      If Me.Value Is Nothing Then Return String.Empty
      Return Me.Value.Description
    End Function

    ''' <summary>
    ''' Rhino marks fonts missing from this machine by starting their description with "[Not on
    ''' device]"; any other description counts as present.
    ''' </summary>
    Private Shared Function IsOnDevice(font As Font) As Boolean
      Return Not font.Description.StartsWith("[Not on device]")
    End Function
    Private Shared Function FontFace(font As Font) As String
      Return font.FamilyName
    End Function

#End Region

#Region "static members"

    ''' <summary>
    ''' Both caches are filled on first access and then kept for the rest of the process, so fonts
    ''' installed afterwards do not show up here.
    ''' </summary>
    Private Shared _InstalledFonts As IReadOnlyList(Of ModelFont) = Nothing
    Private Shared _InstalledFamilies As IReadOnlyList(Of String) = Nothing

    ''' <summary>
    ''' Each installed Rhino font goes through the font constructor, so each entry also passes
    ''' through the italic/oblique substitution.
    ''' </summary>
    Public Shared ReadOnly Property InstalledFonts As IReadOnlyList(Of ModelFont)
      Get
        If _InstalledFonts Is Nothing Then
          Dim input = Rhino.DocObjects.Font.InstalledFonts()
          _InstalledFonts = (From x In input Select New ModelFont(x)).ToArray()
        End If
        Return _InstalledFonts
      End Get
    End Property
    Public Shared ReadOnly Property InstalledFamilies As IReadOnlyList(Of String)
      Get
        If (_InstalledFamilies Is Nothing) Then
          _InstalledFamilies = Rhino.DocObjects.Font.AvailableFontFaceNames()
        End If
        Return _InstalledFamilies
      End Get
    End Property

    ''' <summary>
    ''' Asks Rhino on every call instead of using the cached list, so the answer reflects the
    ''' machine as it is now. A null or empty name returns False without asking.
    ''' </summary>
    Public Shared Function IsFamilyNameInstalled(familyName As String) As Boolean
      If (String.IsNullOrEmpty(familyName)) Then Return False
      Return Rhino.DocObjects.Font.InstalledFonts(familyName).Length > 0
    End Function

#End Region

#Region "properties"

    ''' <summary>
    ''' Only the presence of a font matters here; a font that is not on this device is still valid,
    ''' which IsInstalled reports separately.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        Return (Not Me.Value Is Nothing)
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
        Return If(Me.Value?.FamilyPlusFaceName, String.Empty)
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

#Region "constructors"

    ''' <summary>
    ''' Leaves Value empty, so IsValid stays False until a font is assigned, cast or read.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Passes the font through AlternativeFont first, so a missing italic may be stored as its
    ''' oblique twin, or the reverse.
    ''' </summary>
    Public Sub New(font As Font)
      MyBase.New(AlternativeFont(font))
    End Sub
    Public Sub New(familyName As String)
      MyBase.New(New Font(familyName))
    End Sub
    ''' <summary>
    ''' Example: take a bold italic font whose description starts with "[Not on device]". It is
    ''' rebuilt as Oblique with the same family, weight, underline and strikeout. If the rebuilt
    ''' font is on the device it replaces the original; otherwise the original is returned
    ''' unchanged. Other styles, Nothing, and fonts already on the device are returned as given.
    ''' </summary>
    Private Shared Function AlternativeFont(font As Font) As Font
      If (Not font Is Nothing) Then
        If (Not IsOnDevice(font)) Then
          Select Case font.Style
            Case Font.FontStyle.Italic
              Dim alternative = New Font(FontFace(font), font.Weight, Font.FontStyle.Oblique, font.Underlined, font.Strikeout)
              If (IsOnDevice(alternative)) Then Return alternative
            Case Font.FontStyle.Oblique
              Dim alternative = New Font(FontFace(font), font.Weight, Font.FontStyle.Italic, font.Underlined, font.Strikeout)
              If (IsOnDevice(alternative)) Then Return alternative
          End Select
        End If
      End If
      Return font
    End Function

#End Region

#Region "duplication"

    ''' <summary>
    ''' MemberwiseClone copies the wrapper, and the copy's Value refers to the same Font object as
    ''' the source.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return CType(MemberwiseClone(), IGH_Goo)
    End Function

    ''' <summary>
    ''' Null text and a null font both convert to Nothing rather than to an empty item.
    ''' </summary>
    Public Shared Widening Operator CType(familyName As String) As ModelFont
      If (familyName Is Nothing) Then Return Nothing
      Return New ModelFont(familyName)
    End Operator
    Public Shared Widening Operator CType(font As Font) As ModelFont
      If (font Is Nothing) Then Return Nothing
      Return New ModelFont(font)
    End Operator

#End Region

#Region "casting"

    ''' <summary>
    ''' Text from a GH_String becomes a new font with that family name. It is assigned straight to
    ''' Value, so it skips the italic/oblique substitution the font constructor applies. Any other
    ''' source is left to the base cast.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
      ' From Text
      If GetType(GH_String).IsAssignableFrom(source.GetType) Then
        Value = New Font(CType(source, GH_String).Value)
        Return True
      End If

      Return MyBase.CastFrom(source)
    End Function

#End Region

#Region "en/decoding"

    ''' <summary>
    ''' The base data is written first, then the font in a chunk named "Font". An empty item writes
    ''' no chunk and still succeeds.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      If Not MyBase.Write(writer) Then Return False
      Return WriteFont(writer, "Font", Value)
    End Function
    ''' <summary>
    ''' Mirrors Write. When no "Font" chunk exists, Value is left as it is and the read succeeds.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IReader) As Boolean
      If Not MyBase.Read(reader) Then Return False
      Return ReadFont(reader, "Font", Value)
    End Function

    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Private Shared Function WriteFont(writer As GH_IWriter, name As String, serializable As Font) As Boolean
      If (serializable Is Nothing) Then Return True
      Try
        ' The Rhino version chosen here is also stored beside the data, so ReadFont can reject
        ' formats outside the supported range.
        Dim options = New Rhino.FileIO.SerializationOptions() With {.RhinoVersion = 6, .WriteUserData = True}
        Dim context = New StreamingContext(StreamingContextStates.All, options)
        Dim memstream = New MemoryStream()
        Dim formatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter(Nothing, context)
        formatter.Serialize(memstream, serializable)
        memstream.Close()
        ' The serialized bytes are compressed before storing. Only a non-null compression result
        ' creates the chunk; otherwise the generic failure message below is added.
        Dim bytes = GH_Compression.Compress(memstream.GetBuffer())
        If (Not bytes Is Nothing) Then
          Dim subchunk = writer.CreateChunk(name)
          subchunk.SetInt32("Version", options.RhinoVersion)
          subchunk.SetByteArray("Data", bytes)
          Return True
        End If
      Catch ex As Exception
        writer.AddMessage(String.Format("Failed to write a typographic font. {0}.", ex.Message), GH_Message_Type.error)
        Return False
      End Try
      'Unsuccessful
      writer.AddMessage("Failed to write a typographic font.", GH_Message_Type.error)
      Return False
    End Function
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Private Shared Function ReadFont(reader As GH_IReader, name As String, <Out> ByRef serializable As Font) As Boolean
      Dim subchunk = reader.FindChunk(name)
      If (subchunk Is Nothing) Then Return True
      ' If the Version item is missing, the range check is skipped and the data is read anyway.
      Dim rhinoVersion As Integer = Nothing
      If (subchunk.TryGetInt32("Version", rhinoVersion)) Then
        If (rhinoVersion < Rhino.FileIO.SerializationOptions.MinRhinoVersion) Then
          reader.AddMessage(String.Format("Unable to read a typographic font. It was saved using Rhino v{0} format.", rhinoVersion), GH_Message_Type.warning)
          Return False
        End If
        If (rhinoVersion > Rhino.FileIO.SerializationOptions.MaxRhinoVersion) Then
          reader.AddMessage(String.Format("Unable to read a typographic font. It was saved using Rhino v{0} format.", rhinoVersion), GH_Message_Type.warning)
          Return False
        End If
      End If
      Dim item = subchunk.FindItem("Data")
      ' A missing Data item, or one of a different type, falls through to the final error message.
      If (Not item Is Nothing AndAlso item.Type = GH_IO.Types.GH_Types.gh_bytearray) Then
        Try
          Dim buffer As Byte() = item._bytearray
          ' An empty stored buffer, or one that decompresses to nothing, is reported as an unknown
          ' format.
          If buffer IsNot Nothing AndAlso buffer.Length > 0 Then
            buffer = GH_Compression.Decompress(buffer)
            If buffer IsNot Nothing AndAlso buffer.Length > 0 Then
              Dim context = New StreamingContext(StreamingContextStates.All, Nothing)
              Dim memstream = New MemoryStream(buffer, False)
              ' The binder limits which types the stream may name. A stream describing anything
              ' else throws, and the catch below reports it.
              Dim formatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter(Nothing, context) With {.Binder = New FontBinder()}
              ' If the stream yields an object that is not a font, Value becomes Nothing but the
              ' read still returns True.
              serializable = TryCast(formatter.Deserialize(memstream), Font)
              memstream.Close()
              Return True
            End If
          End If
        Catch ex As Exception
          reader.AddMessage(String.Format("Failed to read a typographic font. {0}.", ex.Message), GH_Message_Type.error)
          Return False
        End Try
        reader.AddMessage("Unable to read a typographic font. It was saved using an unknown format.", GH_Message_Type.warning)
        Return False
      End If
      'Unsuccessful
      reader.AddMessage("Failed to read a typographic font.", GH_Message_Type.error)
      Return False
    End Function

    ''' <summary>Admits only the font and the plain values it is written as.</summary>
    Private NotInheritable Class FontBinder
      Inherits SerializationBinder
      ''' <summary>
      ''' Font is matched by full type name whatever assembly is named. Any other type is resolved
      ''' together with its assembly and accepted only if it, or its array element type, is a
      ''' primitive, an enum or a string.
      ''' </summary>
      Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
        If typeName = GetType(Font).FullName Then Return GetType(Font)
        Dim t As Type = Type.GetType(typeName & ", " & assemblyName, False)
        Dim e As Type = If(t IsNot Nothing AndAlso t.IsArray, t.GetElementType(), t)
        If e IsNot Nothing AndAlso (e.IsPrimitive OrElse e.IsEnum OrElse e Is GetType(String)) Then Return t
        Throw New SerializationException(String.Format("Type {0} is not permitted.", typeName))
      End Function
    End Class

#End Region

  End Class
End Namespace
