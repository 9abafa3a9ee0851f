Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization

Namespace Grasshopper.Rhinoceros

Public NotInheritable Class GH_ModelFont
  Inherits GH_Goo(Of Rhino.DocObjects.Font)
  Implements IEquatable(Of GH_ModelFont)

  ''' <summary>
  ''' Lazily filled caches shared by all instances. Each stays Nothing until InstalledFonts or
  ''' InstalledFamilies is first read, and the built array is then reused on later reads.
  ''' </summary>
  Public Shared _InstalledFonts As GH_ModelFont() = Nothing
  Public Shared _InstalledFamilies As GH_ModelFont() = Nothing

#Region " Helper Methods "

  ''' <summary>
  ''' Combines the same six font properties that Equals compares, so fonts that are equal also hash
  ''' alike. An empty goo hashes to 0.
  ''' </summary>
  Public Overrides Function GetHashCode() As Integer
    If Value Is Nothing Then Return 0
    Return Value.FamilyName.GetHashCode() Xor Value.Weight.GetHashCode() Xor Value.Style.GetHashCode() Xor Value.Stretch.GetHashCode() Xor
           Value.Underlined.GetHashCode() Xor Value.Strikeout.GetHashCode()
  End Function
  Public Overrides Function Equals(ByVal other As Object) As Boolean
    Return Me.Equals(TryCast(other, GH_ModelFont))
  End Function
  ''' <summary>
  ''' Compares by font properties rather than by Font reference. Two goos holding distinct Font
  ''' objects with the same family, weight, style, stretch, underline and strikeout are equal.
  ''' </summary>
  Public Overloads Function Equals(ByVal other As GH_ModelFont) As Boolean Implements IEquatable(Of GH_ModelFont).Equals
    If Object.ReferenceEquals(Me, other) Then Return True
    If other Is Nothing Then Return False
    ' When either value is Nothing, the two are equal only if both are Nothing.
    If Value Is Nothing OrElse other.Value Is Nothing Then Return Value Is other.Value
    If Value.FamilyName <> other.Value.FamilyName Then Return False
    If Value.Weight <> other.Value.Weight Then Return False
    If Value.Style <> other.Value.Style Then Return False
    If Value.Stretch <> other.Value.Stretch Then Return False
    If Value.Underlined <> other.Value.Underlined Then Return False
    If Value.Strikeout <> other.Value.Strikeout Then Return False
    Return True
  End Function

  ''' <summary>
  ''' Returns a human-friendly text representation of this object.
  ''' </summary>
  Public Overrides Function ToString() As String
    If Value Is Nothing Then
      Return String.Format("Null {0}", TypeName)
    Else
      Return Value.Description
    End If
  End Function


  ''' <summary>
  ''' On first access, wraps every font reported as installed in a new goo. Later calls return that
  ''' same array without querying again.
  ''' </summary>
  Public Shared ReadOnly Property InstalledFonts As GH_ModelFont()
    Get
      If _InstalledFonts Is Nothing Then
        Dim fonts As Rhino.DocObjects.Font() = Rhino.DocObjects.Font.InstalledFonts()
        Dim modelFonts As GH_ModelFont() = fonts.Select(Function(x) New GH_ModelFont(x)).ToArray()
        _InstalledFonts = modelFonts
      End If

      Return _InstalledFonts
    End Get
  End Property
  ''' <summary>
  ''' Reduces InstalledFonts to one entry per distinct family name, in first-seen order. Each entry
  ''' is built from the family name alone, so its weight, style and other face settings come from
  ''' the Font(String) constructor rather than from the listed face.
  ''' </summary>
  Public Shared ReadOnly Property InstalledFamilies As GH_ModelFont()
    Get
      If _InstalledFamilies Is Nothing Then
        Dim fonts As GH_ModelFont() = InstalledFonts
        Dim families As IEnumerable(Of String) = fonts.Select(Function(x) x.FamilyName).Distinct()
        Dim modelFonts As GH_ModelFont() = families.Select(Function(x) New GH_ModelFont(x)).ToArray()
        _InstalledFamilies = modelFonts
      End If

      Return _InstalledFamilies
    End Get
  End Property

  ''' <summary>
  ''' Scans the full cached font list, so the first call also pays for building that list.
  ''' </summary>
  Public Shared Function IsFontInstalled(ByVal familyName As String) As Boolean
    Return InstalledFonts.Any(Function(x) x.Value.FamilyName = familyName)
  End Function

#End Region

#Region " RhinoCode Properties "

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

  ''' <summary>
  ''' An empty goo gives an empty string rather than Nothing; FamilyName below does the same.
  ''' </summary>
  Public ReadOnly Property DisplayName As String
    Get
      If Value Is Nothing Then Return String.Empty
      Return Value.LogfontName
    End Get
  End Property
  Public ReadOnly Property FamilyName As String
    Get
      If Value Is Nothing Then Return String.Empty
      Return Value.FamilyName
    End Get
  End Property

#End Region

#Region " Constructors/Duplicators "

  Public Sub New()
  End Sub
  Public Sub New(ByVal font As Rhino.DocObjects.Font)
    MyBase.New(font)
  End Sub
  Public Sub New(ByVal familyName As String)
    MyBase.New(New Rhino.DocObjects.Font(familyName))
  End Sub


  ''' <summary>
  ''' MemberwiseClone copies field references, so the duplicate shares the same Font instance as
  ''' this goo.
  ''' </summary>
  Public Overrides Function Duplicate() As IGH_Goo
    Return DirectCast(MemberwiseClone(), IGH_Goo)
  End Function

  ''' <summary>
  ''' Null input gives a null goo rather than an empty one; the Font overload below behaves the same
  ''' way.
  ''' </summary>
  Public Shared Widening Operator CType(ByVal familyName As String) As GH_ModelFont
    If familyName Is Nothing Then Return Nothing
    Return New GH_ModelFont(familyName)
  End Operator
  Public Shared Widening Operator CType(ByVal font As Rhino.DocObjects.Font) As GH_ModelFont
    If font Is Nothing Then Return Nothing
    Return New GH_ModelFont(font)
  End Operator

  ''' <summary>
  ''' A GH_String is turned into a font by treating its text as a family name. Every other source is
  ''' passed to the base cast.
  ''' </summary>
  Public Overrides Function CastFrom(ByVal source As Object) As Boolean
    If GetType(GH_String).IsAssignableFrom(source.GetType()) Then
      Value = New Rhino.DocObjects.Font(DirectCast(source, GH_String).Value)
      Return True
    End If

    Return MyBase.CastFrom(source)
  End Function

#End Region

#Region " Serialization methods "

  ''' <summary>
  ''' Base data is written first. A missing font writes no chunk and still counts as success.
  ''' </summary>
  Public Overrides Function Write(writer As GH_IWriter) As Boolean
    If Not MyBase.Write(writer) Then Return False
    Return WriteFont(writer, "Font", Value)
  End Function
  Public Overrides Function Read(reader As GH_IReader) As Boolean
    If Not MyBase.Read(reader) Then Return False
    ' Value is passed ByRef, so a font that is read replaces it. When no "Font" chunk exists,
    ' ReadFont returns True and Value keeps what it had.
    Return ReadFont(reader, "Font", Value)
  End Function

  ''' <summary>
  ''' Stores the font as a named chunk holding the target Rhino version and the compressed
  ''' binary-formatted bytes. It returns True for Nothing without creating a chunk, and False if
  ''' compression yields Nothing or if any step throws.
  ''' </summary>
  Public Shared Function WriteFont(ByVal writer As GH_IO.Serialization.GH_IWriter, ByVal name As String, ByVal serializable As Rhino.DocObjects.Font) As Boolean
    If serializable Is Nothing Then Return True

    Try
      'Create an options structure to define version of Rhino to serialize for
      Dim options As New Rhino.FileIO.SerializationOptions() With {.RhinoVersion = 6, .WriteUserData = True}

      'Create the streaming context
      Dim context As New StreamingContext(StreamingContextStates.All, options)

      'Write the file out
      Dim mem As New MemoryStream()
      ' The options travel as the streaming context's Additional object, where the type being
      ' serialized can read them.
      Dim bin As New BinaryFormatter(Nothing, context)
      bin.Serialize(mem, serializable)
      mem.Close()

      ' GetBuffer still returns the stream's internal array after Close.
      Dim compressed As Byte() = GH_IO.Serialization.GH_Compression.Compress(mem.GetBuffer())
      If compressed IsNot Nothing Then
        Dim chunk As GH_IWriter = writer.CreateChunk(name)
        ' The version is stored so that ReadFont can rebuild matching serialization options.
        chunk.SetInt32("Version", options.RhinoVersion)
        chunk.SetByteArray("Data", compressed)

        Return True
      End If
    Catch ex As Exception
    End Try

    Return False
  End Function
  ''' <summary>
  ''' Reverses WriteFont. A missing chunk counts as success and leaves serializable untouched. A
  ''' missing version, empty data or an empty decompression result counts as failure.
  ''' </summary>
  Public Shared Function ReadFont(ByVal reader As GH_IO.Serialization.GH_IReader, ByVal name As String, <System.Runtime.InteropServices.Out> ByRef serializable As Rhino.DocObjects.Font) As Boolean

    Dim chunk As GH_IReader = reader.FindChunk(name)
    If chunk Is Nothing Then Return True

    Dim version As Integer, options As Boolean
    If Not chunk.TryGetInt32("Version", version) Then Return False

    Dim data As Byte() = chunk.GetByteArray("Data")
    If data Is Nothing OrElse data.Length = 0 Then Return False

    data = GH_IO.Serialization.GH_Compression.Decompress(data)
    If data Is Nothing OrElse data.Length = 0 Then Return False

    'Create an options structure to define version of Rhino to serialize for
    Dim so As New Rhino.FileIO.SerializationOptions() With {.RhinoVersion = version, .WriteUserData = options}


    'Create the streaming context
    Dim context As New StreamingContext(StreamingContextStates.All, so)

    Dim mem As New MemoryStream(data)
    ' The binder limits which types the formatter may create. A rejected type makes Deserialize
    ' throw SerializationException, which is not caught here and reaches the caller.
    Dim bin As New BinaryFormatter(Nothing, context) With {.Binder = New FontBinder()}
    ' A payload that deserializes to something other than a Font leaves serializable as Nothing,
    ' yet the call still returns True.
    serializable = TryCast(bin.Deserialize(mem), Rhino.DocObjects.Font)
    mem.Close()

    Return True
  End Function

  ''' <summary>Admits only the font and the plain values it is written as.</summary>
  Private NotInheritable Class FontBinder
    Inherits SerializationBinder
    ''' <summary>
    ''' The Font type's own full name is matched before any lookup. Other names are resolved
    ''' together with their assembly, and arrays are judged by their element type, so Int32() passes
    ''' while Object() throws. Names that cannot be resolved also throw.
    ''' </summary>
    Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
      If typeName = GetType(Rhino.DocObjects.Font).FullName Then Return GetType(Rhino.DocObjects.Font)
      Dim t As Type = Type.GetType(typeName & ", " & assemblyName, False)
      Dim e As Type = If(t IsNot Nothing AndAlso t.IsArray, t.GetElementType(), t)
      If e IsNot Nothing AndAlso (e.IsPrimitive OrElse e.IsEnum OrElse e Is GetType(String)) Then Return t
      Throw New SerializationException(String.Format("Type {0} is not permitted.", typeName))
    End Function
  End Class

#End Region

End Class

End Namespace
