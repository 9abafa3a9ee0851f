Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Xml

Namespace GH_IO.Types

  ''' <summary>
  ''' One named value of a chunk, with an optional index (-1 when it has none). The _x properties
  ''' give the value as that kind; numbers convert between their kinds, other kinds must match.
  ''' </summary>
  Public NotInheritable Class GH_Item
    ''' <summary>
    ''' All four fields are read-only and are set only in the constructor, so an item never changes
    ''' after it is built.
    ''' </summary>
    Private ReadOnly m_name As String
    Private ReadOnly m_index As Integer
    Private ReadOnly m_type As GH_Types
    Private ReadOnly m_value As Object

    ''' <summary>
    ''' Only the name is checked. The caller must pass a value whose runtime type fits the type
    ''' code, or the DirectCast for that kind in Write fails.
    ''' </summary>
    Friend Sub New(name As String, index As Integer, type As GH_Types, value As Object)
      If name Is Nothing Then Throw New ArgumentNullException("name")
      m_name = name
      m_index = index
      m_type = type
      m_value = value
    End Sub

    Public ReadOnly Property Name As String
      Get
        Return m_name
      End Get
    End Property

    Public ReadOnly Property Index As Integer
      Get
        Return m_index
      End Get
    End Property

    Public ReadOnly Property Type As GH_Types
      Get
        Return m_type
      End Get
    End Property

    ''' <summary>
    ''' The stored value as it was set. A path is a String() of absolute and relative path, a
    ''' bitmap is its PNG bytes.
    ''' </summary>
    Public ReadOnly Property InternalData As Object
      Get
        Return m_value
      End Get
    End Property

    Public Overrides Function ToString() As String
      ' Unindexed items show only their name, as in "Count [gh_int32] = 5"; indexed items show the
      ' index too, as in "Count(3) [gh_int32] = 5".
      Dim key As String = If(m_index < 0, m_name, String.Format("{0}({1})", m_name, m_index))
      Return String.Format("{0} [{1}] = {2}", key, m_type, m_value)
    End Function

#Region "Typed access"
    ''' <summary>
    ''' An exact type match is just unboxed. Otherwise only number kinds convert, through
    ''' Convert.ChangeType: a double 2.5 read as Integer gives 2 and 3.5 gives 4 (half to even), and
    ''' an Int32 of 300 read as Byte throws OverflowException.
    ''' </summary>
    Private Function Number(Of T)() As T
      If TypeOf m_value Is T Then Return DirectCast(m_value, T)
      Select Case m_type
        Case GH_Types.gh_byte, GH_Types.gh_int32, GH_Types.gh_int64, GH_Types.gh_single, GH_Types.gh_double, GH_Types.gh_decimal
          Return DirectCast(System.Convert.ChangeType(m_value, GetType(T), CultureInfo.InvariantCulture), T)
      End Select
      ' Non-number items never convert; a string item "5" read as Integer throws here.
      Throw New InvalidCastException(String.Format("Item '{0}' holds a {1}, not a {2}.", m_name, m_type, GetType(T).Name))
    End Function

    ''' <summary>
    ''' Strict access: the stored object must already be a T. Nothing is converted, not even one
    ''' number kind to another.
    ''' </summary>
    Friend Function [As](Of T)() As T
      If TypeOf m_value Is T Then Return DirectCast(m_value, T)
      ' TypeOf Nothing Is T is always False. This line lets a Nothing value through only when T is
      ' the reference kind of the stored type, so a Nothing string item reads as Nothing through
      ' String but throws through Byte().
      If m_value Is Nothing AndAlso GetType(T) Is ReferenceKindType(m_type) Then Return Nothing
      Throw New InvalidCastException(String.Format("Item '{0}' holds a {1}, not a {2}.", m_name, m_type, GetType(T).Name))
    End Function

    ''' <summary>The stored type of the kinds that may hold Nothing, else Nothing.</summary>
    Private Shared Function ReferenceKindType(t As GH_Types) As System.Type
      Select Case t
        Case GH_Types.gh_string : Return GetType(String)
        Case GH_Types.gh_path : Return GetType(String())
        ' Bitmap items hold PNG bytes, so their reference kind is Byte(), not Bitmap.
        Case GH_Types.gh_bytearray, GH_Types.gh_drawing_bitmap : Return GetType(Byte())
        Case GH_Types.gh_doublearray : Return GetType(Double())
      End Select
      ' Value kinds such as gh_int32 get Nothing here, so the Nothing check in As never passes for
      ' them.
      Return Nothing
    End Function

    ''' <summary>The value as the given kind, converting between number kinds.</summary>
    Friend Function ValueAs(Of T)() As T
      ' Number kinds go through Number so that they convert; every other kind goes through As and
      ' must match exactly.
      Select Case GetType(T)
        Case GetType(Byte), GetType(Integer), GetType(Long), GetType(Single), GetType(Double), GetType(Decimal)
          Return Number(Of T)()
      End Select
      Return [As](Of T)()
    End Function

    Public ReadOnly Property _bool As Boolean
      Get
        ' Because this goes through As, an Int32 item of 1 read as Boolean throws instead of
        ' giving True.
        Return [As](Of Boolean)()
      End Get
    End Property
    Public ReadOnly Property _byte As Byte
      Get
        Return Number(Of Byte)()
      End Get
    End Property
    Public ReadOnly Property _int32 As Integer
      Get
        Return Number(Of Integer)()
      End Get
    End Property
    Public ReadOnly Property _int64 As Long
      Get
        Return Number(Of Long)()
      End Get
    End Property
    Public ReadOnly Property _single As Single
      Get
        Return Number(Of Single)()
      End Get
    End Property
    Public ReadOnly Property _double As Double
      Get
        Return Number(Of Double)()
      End Get
    End Property
    Public ReadOnly Property _decimal As Decimal
      Get
        Return Number(Of Decimal)()
      End Get
    End Property
    Public ReadOnly Property _date As Date
      Get
        Return [As](Of Date)()
      End Get
    End Property
    Public ReadOnly Property _guid As Guid
      Get
        Return [As](Of Guid)()
      End Get
    End Property
    Public ReadOnly Property _string As String
      Get
        Return [As](Of String)()
      End Get
    End Property
    Public ReadOnly Property _bytearray As Byte()
      Get
        Return [As](Of Byte())()
      End Get
    End Property
    Public ReadOnly Property _doublearray As Double()
      Get
        Return [As](Of Double())()
      End Get
    End Property
    Public ReadOnly Property _drawing_point As Point
      Get
        Return [As](Of Point)()
      End Get
    End Property
    Public ReadOnly Property _drawing_pointf As PointF
      Get
        Return [As](Of PointF)()
      End Get
    End Property
    Public ReadOnly Property _drawing_size As Size
      Get
        Return [As](Of Size)()
      End Get
    End Property
    Public ReadOnly Property _drawing_sizef As SizeF
      Get
        Return [As](Of SizeF)()
      End Get
    End Property
    Public ReadOnly Property _drawing_color As Color
      Get
        Return [As](Of Color)()
      End Get
    End Property
    Public ReadOnly Property _point2d As GH_Point2D
      Get
        Return [As](Of GH_Point2D)()
      End Get
    End Property
    Public ReadOnly Property _point3d As GH_Point3D
      Get
        Return [As](Of GH_Point3D)()
      End Get
    End Property
    Public ReadOnly Property _point4d As GH_Point4D
      Get
        Return [As](Of GH_Point4D)()
      End Get
    End Property
    Public ReadOnly Property _interval1d As GH_Interval1D
      Get
        Return [As](Of GH_Interval1D)()
      End Get
    End Property
    Public ReadOnly Property _interval2d As GH_Interval2D
      Get
        Return [As](Of GH_Interval2D)()
      End Get
    End Property
    Public ReadOnly Property _line As GH_Line
      Get
        Return [As](Of GH_Line)()
      End Get
    End Property
    Public ReadOnly Property _plane As GH_Plane
      Get
        Return [As](Of GH_Plane)()
      End Get
    End Property
    Public ReadOnly Property _version As GH_Version
      Get
        Return [As](Of GH_Version)()
      End Get
    End Property
#End Region

#Region "Binary form"
    ''' <summary>Writes type code, name, index and value.</summary>
    Friend Sub Write(writer As BinaryWriter)
      ' Binary layout: an Int32 type code, the length-prefixed name, an Int32 index, then the
      ' value. Read consumes the same fields in the same order, so the two must change together.
      writer.Write(CInt(m_type))
      writer.Write(m_name)
      writer.Write(m_index)
      Select Case m_type
        Case GH_Types.gh_bool : writer.Write(CBool(m_value))
        Case GH_Types.gh_byte : writer.Write(CByte(m_value))
        Case GH_Types.gh_int32 : writer.Write(CInt(m_value))
        Case GH_Types.gh_int64 : writer.Write(CLng(m_value))
        Case GH_Types.gh_single : writer.Write(CSng(m_value))
        Case GH_Types.gh_double : writer.Write(CDbl(m_value))
        Case GH_Types.gh_decimal : writer.Write(CDec(m_value))
        Case GH_Types.gh_date
          ' Ticks alone would lose DateTimeKind; the extra byte lets Read rebuild a Local, Utc or
          ' Unspecified date.
          Dim d As Date = CDate(m_value)
          writer.Write(d.Ticks)
          writer.Write(CByte(d.Kind))
        Case GH_Types.gh_guid : writer.Write(DirectCast(m_value, Guid).ToByteArray())
        ' BinaryWriter.Write(String) throws on Nothing, which is why WriteString writes a presence
        ' flag first.
        Case GH_Types.gh_string : WriteString(writer, DirectCast(m_value, String))
        Case GH_Types.gh_path
          ' The array needs at least two elements: the absolute path at 0 and the relative path at
          ' 1.
          Dim p As String() = DirectCast(m_value, String())
          WriteString(writer, p(0))
          WriteString(writer, p(1))
        Case GH_Types.gh_bytearray, GH_Types.gh_drawing_bitmap
          Dim b As Byte() = DirectCast(m_value, Byte())
          ' -1 marks Nothing and 0 an empty array, so the two read back differently.
          If b Is Nothing Then
            writer.Write(-1)
          Else
            writer.Write(b.Length)
            writer.Write(b)
          End If
        Case GH_Types.gh_doublearray
          Dim a As Double() = DirectCast(m_value, Double())
          If a Is Nothing Then
            writer.Write(-1)
          Else
            writer.Write(a.Length)
            For Each d As Double In a
              writer.Write(d)
            Next
          End If
        Case GH_Types.gh_drawing_point
          Dim p As Point = DirectCast(m_value, Point)
          writer.Write(p.X) : writer.Write(p.Y)
        Case GH_Types.gh_drawing_pointf
          Dim p As PointF = DirectCast(m_value, PointF)
          writer.Write(p.X) : writer.Write(p.Y)
        Case GH_Types.gh_drawing_size
          Dim s As Size = DirectCast(m_value, Size)
          writer.Write(s.Width) : writer.Write(s.Height)
        Case GH_Types.gh_drawing_sizef
          Dim s As SizeF = DirectCast(m_value, SizeF)
          writer.Write(s.Width) : writer.Write(s.Height)
        Case GH_Types.gh_drawing_rectangle
          Dim r As Rectangle = DirectCast(m_value, Rectangle)
          writer.Write(r.X) : writer.Write(r.Y) : writer.Write(r.Width) : writer.Write(r.Height)
        Case GH_Types.gh_drawing_rectanglef
          Dim r As RectangleF = DirectCast(m_value, RectangleF)
          writer.Write(r.X) : writer.Write(r.Y) : writer.Write(r.Width) : writer.Write(r.Height)
        Case GH_Types.gh_drawing_color
          ' Only the ARGB value is kept. A named colour such as Color.Red comes back from
          ' Color.FromArgb with equal ARGB but is not Equal to the original, because Color
          ' equality also compares the name.
          writer.Write(DirectCast(m_value, Color).ToArgb())
        Case GH_Types.gh_version
          Dim v As GH_Version = DirectCast(m_value, GH_Version)
          writer.Write(v.major) : writer.Write(v.minor) : writer.Write(v.revision)
        Case Else
          ' The remaining kinds are geometric. Components gives their doubles in FieldNames order,
          ' for example 3 for a point3d and 9 for a plane, and throws for any kind it does not
          ' know.
          For Each d As Double In Components(m_type, m_value)
            writer.Write(d)
          Next
      End Select
    End Sub

    Friend Shared Function Read(reader As BinaryReader) As GH_Item
      ' The code is cast without a range check. An unknown code falls to Case Else, where
      ' ComponentCount rejects it.
      Dim type As GH_Types = CType(reader.ReadInt32(), GH_Types)
      Dim name As String = reader.ReadString()
      Dim index As Integer = reader.ReadInt32()
      Dim value As Object
      Select Case type
        Case GH_Types.gh_bool : value = reader.ReadBoolean()
        Case GH_Types.gh_byte : value = reader.ReadByte()
        Case GH_Types.gh_int32 : value = reader.ReadInt32()
        Case GH_Types.gh_int64 : value = reader.ReadInt64()
        Case GH_Types.gh_single : value = reader.ReadSingle()
        Case GH_Types.gh_double : value = reader.ReadDouble()
        Case GH_Types.gh_decimal : value = reader.ReadDecimal()
        Case GH_Types.gh_date
          Dim ticks As Long = reader.ReadInt64()
          value = New Date(ticks, CType(reader.ReadByte(), DateTimeKind))
        ' Takes exactly 16 bytes, the length that Guid.ToByteArray gave on writing.
        Case GH_Types.gh_guid : value = New Guid(reader.ReadBytes(16))
        Case GH_Types.gh_string : value = ReadString(reader)
        Case GH_Types.gh_path : value = New String() {ReadString(reader), ReadString(reader)}
        Case GH_Types.gh_bytearray, GH_Types.gh_drawing_bitmap
          Dim n As Integer = reader.ReadInt32()
          ' A negative length means the array was Nothing.
          value = If(n < 0, Nothing, reader.ReadBytes(n))
        Case GH_Types.gh_doublearray
          Dim n As Integer = reader.ReadInt32()
          If n < 0 Then
            value = Nothing
          Else
            ' VB sizes an array by its upper bound: n = 0 gives a(-1), an empty array, so an empty
            ' array reads back empty and not as Nothing.
            Dim a(n - 1) As Double
            For i As Integer = 0 To n - 1
              a(i) = reader.ReadDouble()
            Next
            value = a
          End If
        Case GH_Types.gh_drawing_point : value = New Point(reader.ReadInt32(), reader.ReadInt32())
        Case GH_Types.gh_drawing_pointf : value = New PointF(reader.ReadSingle(), reader.ReadSingle())
        Case GH_Types.gh_drawing_size : value = New Size(reader.ReadInt32(), reader.ReadInt32())
        Case GH_Types.gh_drawing_sizef : value = New SizeF(reader.ReadSingle(), reader.ReadSingle())
        Case GH_Types.gh_drawing_rectangle
          value = New Rectangle(reader.ReadInt32(), reader.ReadInt32(), reader.ReadInt32(), reader.ReadInt32())
        Case GH_Types.gh_drawing_rectanglef
          value = New RectangleF(reader.ReadSingle(), reader.ReadSingle(), reader.ReadSingle(), reader.ReadSingle())
        Case GH_Types.gh_drawing_color : value = Color.FromArgb(reader.ReadInt32())
        Case GH_Types.gh_version
          value = New GH_Version(reader.ReadInt32(), reader.ReadInt32(), reader.ReadInt32())
        Case Else
          ' Drawing kinds and versions are handled above, so only geometric codes get a count
          ' here. Unset and unknown codes have no FieldNames and give -1.
          Dim count As Integer = ComponentCount(type)
          If count < 0 Then Throw New InvalidDataException(String.Format("Item '{0}' has an unknown type code {1}.", name, CInt(type)))
          ' count doubles, for example 6 for a line, read in the order Components wrote them.
          Dim c(count - 1) As Double
          For i As Integer = 0 To count - 1
            c(i) = reader.ReadDouble()
          Next
          value = FromComponents(type, c)
      End Select
      Return New GH_Item(name, index, type, value)
    End Function

    Private Shared Sub WriteString(writer As BinaryWriter, s As String)
      ' One Boolean comes before the text and tells Read whether a string follows, so Nothing
      ' comes back as Nothing and "" as "".
      writer.Write(s IsNot Nothing)
      If s IsNot Nothing Then writer.Write(s)
    End Sub

    Private Shared Function ReadString(reader As BinaryReader) As String
      ' When the flag is False no string follows, and nothing more is consumed.
      If Not reader.ReadBoolean() Then Return Nothing
      Return reader.ReadString()
    End Function
#End Region

#Region "XML form"
    ''' <summary>
    ''' Writes &lt;item name="" index="" type_name="" type_code=""&gt;. Simple values are the element
    ''' text; geometric values are child elements, one number each.
    ''' </summary>
    Friend Sub Write(writer As XmlWriter)
      ' Every number in the XML form is written with the invariant culture, so the text does not
      ' depend on the machine's locale.
      writer.WriteStartElement("item")
      writer.WriteAttributeString("name", m_name)
      ' The index is written only when it is zero or more. Read uses -1 when the attribute is
      ' absent, so any negative index reads back as -1.
      If m_index >= 0 Then writer.WriteAttributeString("index", m_index.ToString(CultureInfo.InvariantCulture))
      ' Read ignores type_name and uses only type_code.
      writer.WriteAttributeString("type_name", TypeName(m_type))
      writer.WriteAttributeString("type_code", CInt(m_type).ToString(CultureInfo.InvariantCulture))
      Select Case m_type
        Case GH_Types.gh_string
          WriteText(writer, DirectCast(m_value, String))
        Case GH_Types.gh_path
          Dim p As String() = DirectCast(m_value, String())
          writer.WriteStartElement("absolute") : WriteText(writer, p(0)) : writer.WriteEndElement()
          writer.WriteStartElement("relative") : WriteText(writer, p(1)) : writer.WriteEndElement()
        Case GH_Types.gh_bytearray, GH_Types.gh_drawing_bitmap
          ' Bytes become base64 text. WriteText turns Nothing into null="true".
          WriteText(writer, If(m_value Is Nothing, Nothing, Convert.ToBase64String(DirectCast(m_value, Byte()))))
        Case GH_Types.gh_doublearray
          Dim a As Double() = DirectCast(m_value, Double())
          If a Is Nothing Then
            ' Attributes must come before any child element, so null or count is written first.
            ' Count lets Read size the array before it fills it.
            writer.WriteAttributeString("null", "true")
          Else
            writer.WriteAttributeString("count", a.Length.ToString(CultureInfo.InvariantCulture))
            For i As Integer = 0 To a.Length - 1
              writer.WriteStartElement("v")
              ' Each v carries its position, so Read places values by index and does not depend on
              ' element order.
              writer.WriteAttributeString("index", i.ToString(CultureInfo.InvariantCulture))
              writer.WriteString(FormatDouble(a(i)))
              writer.WriteEndElement()
            Next
          End If
        Case GH_Types.gh_drawing_point, GH_Types.gh_drawing_pointf, GH_Types.gh_drawing_size, GH_Types.gh_drawing_sizef,
             GH_Types.gh_drawing_rectangle, GH_Types.gh_drawing_rectanglef, GH_Types.gh_version
          ' These kinds hold integers or singles, not doubles, so FieldTexts formats them instead
          ' of Components.
          Dim names As String() = FieldNames(m_type)
          Dim values As String() = FieldTexts(m_type, m_value)
          For i As Integer = 0 To names.Length - 1
            writer.WriteElementString(names(i), values(i))
          Next
        Case Else
          Dim names As String() = FieldNames(m_type)
          ' A type with no field names is a simple value, written as element text; an Int32 of 5
          ' becomes <item ...>5</item>.
          If names Is Nothing Then
            writer.WriteString(FormatScalar(m_type, m_value))
          Else
            ' A geometric value gets one child element per double, named by FieldNames, for
            ' example <X>, <Y> and <Z> for a point3d.
            Dim c As Double() = Components(m_type, m_value)
            For i As Integer = 0 To names.Length - 1
              writer.WriteElementString(names(i), FormatDouble(c(i)))
            Next
          End If
      End Select
      writer.WriteEndElement()
    End Sub

    Friend Shared Function Read(node As XmlElement) As GH_Item
      ' GetAttribute returns "" for a missing attribute, so an item without a name gets "" rather
      ' than Nothing, which the constructor would reject.
      Dim name As String = node.GetAttribute("name")
      Dim index As Integer = -1
      If node.HasAttribute("index") Then index = Integer.Parse(node.GetAttribute("index"), CultureInfo.InvariantCulture)
      Dim type As GH_Types = CType(Integer.Parse(node.GetAttribute("type_code"), CultureInfo.InvariantCulture), GH_Types)
      Dim value As Object
      Select Case type
        Case GH_Types.gh_string
          value = ReadText(node)
        Case GH_Types.gh_path
          value = New String() {ReadText(Child(node, "absolute")), ReadText(Child(node, "relative"))}
        Case GH_Types.gh_bytearray, GH_Types.gh_drawing_bitmap
          Dim t As String = ReadText(node)
          value = If(t Is Nothing, Nothing, Convert.FromBase64String(t))
        Case GH_Types.gh_doublearray
          ' Only the exact text "true" marks a Nothing array. A missing attribute reads as "" and
          ' falls through.
          If node.GetAttribute("null") = "true" Then
            value = Nothing
          Else
            ' The size is count - 1 as the upper bound, so count 0 gives an empty array. Any slot
            ' with no v element keeps 0.0.
            Dim a(Integer.Parse(node.GetAttribute("count"), CultureInfo.InvariantCulture) - 1) As Double
            For Each e As XmlElement In node.GetElementsByTagName("v")
              a(Integer.Parse(e.GetAttribute("index"), CultureInfo.InvariantCulture)) = ParseDouble(e.InnerText)
            Next
            value = a
          End If
        Case GH_Types.gh_drawing_point, GH_Types.gh_drawing_pointf, GH_Types.gh_drawing_size, GH_Types.gh_drawing_sizef,
             GH_Types.gh_drawing_rectangle, GH_Types.gh_drawing_rectanglef, GH_Types.gh_version
          Dim names As String() = FieldNames(type)
          Dim texts(names.Length - 1) As String
          For i As Integer = 0 To names.Length - 1
            ' Child throws InvalidDataException when a part is missing, so an incomplete item
            ' fails with its name in the message.
            texts(i) = Child(node, names(i)).InnerText
          Next
          value = FromFieldTexts(type, texts)
        Case Else
          Dim names As String() = FieldNames(type)
          If names Is Nothing Then
            ' A simple value parses its element text. ParseScalar throws for any code it does not
            ' handle.
            value = ParseScalar(type, node.InnerText, name)
          Else
            Dim c(names.Length - 1) As Double
            For i As Integer = 0 To names.Length - 1
              ' Parts are looked up by name, so their order inside the item does not matter.
              c(i) = ParseDouble(Child(node, names(i)).InnerText)
            Next
            value = FromComponents(type, c)
          End If
      End Select
      Return New GH_Item(name, index, type, value)
    End Function

    ''' <summary>The name of a type code, never one of the older alias names.</summary>
    Private Shared Function TypeName(type As GH_Types) As String
      ' Enum.ToString on a value shared by several names may return any of those names. Spelling
      ' these codes out keeps the written type_name fixed.
      Select Case type
        Case GH_Types.unset : Return "unset"
        Case GH_Types.gh_date : Return "gh_date"
        Case GH_Types.gh_drawing_point : Return "gh_drawing_point"
        Case GH_Types.gh_drawing_pointf : Return "gh_drawing_pointf"
        Case GH_Types.gh_drawing_size : Return "gh_drawing_size"
        Case GH_Types.gh_drawing_sizef : Return "gh_drawing_sizef"
        Case GH_Types.gh_drawing_rectangle : Return "gh_drawing_rectangle"
        Case GH_Types.gh_drawing_rectanglef : Return "gh_drawing_rectanglef"
        Case GH_Types.gh_drawing_color : Return "gh_drawing_color"
      End Select
      Return type.ToString()
    End Function

    Private Shared Function Child(node As XmlElement, name As String) As XmlElement
      ' The default indexer of an XmlElement returns the first child element with that name, or
      ' Nothing when there is none.
      Dim e As XmlElement = node(name)
      If e Is Nothing Then Throw New InvalidDataException(String.Format("Item '{0}' lacks its '{1}' part.", node.GetAttribute("name"), name))
      Return e
    End Function

    ''' <summary>
    ''' Text content. Nothing is marked with null="true"; text holding characters XML cannot carry
    ''' is written as base64 of its UTF-8 bytes, marked with encoding="base64".
    ''' </summary>
    Private Shared Sub WriteText(writer As XmlWriter, s As String)
      ' Order matters here: the null or encoding attribute must be written before any text reaches
      ' the element.
      If s Is Nothing Then
        writer.WriteAttributeString("null", "true")
      ElseIf IsXmlText(s) Then
        writer.WriteString(s)
      Else
        writer.WriteAttributeString("encoding", "base64")
        ' For example, text that contains U+0001 fails VerifyXmlChars, so it is written as base64
        ' of its UTF-8 bytes.
        writer.WriteString(Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(s)))
      End If
    End Sub

    Private Shared Function IsXmlText(s As String) As Boolean
      Try
        ' VerifyXmlChars throws XmlException at the first character XML does not allow, such as
        ' U+0000 or U+0001.
        XmlConvert.VerifyXmlChars(s)
        Return True
      Catch ex As XmlException
        Return False
      End Try
    End Function

    Private Shared Function ReadText(node As XmlElement) As String
      ' The checks mirror WriteText: null first, then base64. Plain text is taken as it is, so an
      ' empty element reads back as "" and not as Nothing.
      If node.GetAttribute("null") = "true" Then Return Nothing
      If node.GetAttribute("encoding") = "base64" Then Return System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(node.InnerText))
      Return node.InnerText
    End Function

    ''' <summary>
    ''' The shortest text that reads back as the same number; G17 where "R" falls short. Negative
    ''' zero is written as "-0", which not every runtime formats or parses by itself.
    ''' </summary>
    Private Shared Function FormatDouble(d As Double) As String
      ' -0.0 = 0.0 is True, so the bit pattern tells them apart: +0.0 has all bits zero, while
      ' -0.0 has the sign bit set.
      If d = 0.0 AndAlso BitConverter.DoubleToInt64Bits(d) <> 0L Then Return "-0"
      Dim s As String = d.ToString("R", CultureInfo.InvariantCulture)
      ' The "R" text is parsed back and compared, and G17 is used when it differs, since 17
      ' significant digits always pin down a double. NaN never equals itself, so NaN skips this
      ' check.
      If Not Double.IsNaN(d) AndAlso ParseDouble(s) <> d Then s = d.ToString("G17", CultureInfo.InvariantCulture)
      Return s
    End Function

    Private Shared Function FormatSingle(f As Single) As String
      ' The Single widens to a Double and keeps its sign, so the same bit test finds -0.0F.
      If f = 0.0F AndAlso BitConverter.DoubleToInt64Bits(f) <> 0L Then Return "-0"
      Dim s As String = f.ToString("R", CultureInfo.InvariantCulture)
      ' G9 is always enough for a Single, as G17 is for a Double.
      If Not Single.IsNaN(f) AndAlso ParseSingle(s) <> f Then s = f.ToString("G9", CultureInfo.InvariantCulture)
      Return s
    End Function

    Private Shared Function ParseDouble(s As String) As Double
      Dim d As Double = Double.Parse(s, NumberStyles.Float, CultureInfo.InvariantCulture)
      ' Parsing may drop the sign of a zero. A zero result from text that starts with "-" is
      ' turned into -0.0, which also keeps the sign of an underflow such as "-1e-400".
      If d = 0.0 AndAlso s.TrimStart().StartsWith("-") Then Return -Math.Abs(d)
      Return d
    End Function

    Private Shared Function ParseSingle(s As String) As Single
      Dim f As Single = Single.Parse(s, NumberStyles.Float, CultureInfo.InvariantCulture)
      If f = 0.0F AndAlso s.TrimStart().StartsWith("-") Then Return -Math.Abs(f)
      Return f
    End Function

    Private Shared Function FormatScalar(type As GH_Types, value As Object) As String
      Select Case type
        ' Written in lower case; Boolean.Parse on reading accepts any case.
        Case GH_Types.gh_bool : Return If(CBool(value), "true", "false")
        Case GH_Types.gh_double : Return FormatDouble(CDbl(value))
        Case GH_Types.gh_single : Return FormatSingle(CSng(value))
        ' "o" keeps full tick precision and marks the Kind: Z for Utc, an offset for Local,
        ' nothing for Unspecified. ParseScalar reads it back with RoundtripKind.
        Case GH_Types.gh_date : Return CDate(value).ToString("o", CultureInfo.InvariantCulture)
        ' "D" gives 32 hex digits in hyphenated groups, a form that New Guid(String) reads back.
        Case GH_Types.gh_guid : Return DirectCast(value, Guid).ToString("D")
        ' Written as a signed decimal integer, so opaque white, ARGB FFFFFFFF, becomes "-1".
        Case GH_Types.gh_drawing_color : Return DirectCast(value, Color).ToArgb().ToString(CultureInfo.InvariantCulture)
      End Select
      ' Byte, Int32, Int64 and Decimal items use their general format here. A decimal keeps its
      ' scale, so 1.50 is written as "1.50".
      Return DirectCast(value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function ParseScalar(type As GH_Types, s As String, name As String) As Object
      Dim inv As CultureInfo = CultureInfo.InvariantCulture
      Select Case type
        Case GH_Types.gh_bool : Return Boolean.Parse(s)
        Case GH_Types.gh_byte : Return Byte.Parse(s, inv)
        Case GH_Types.gh_int32 : Return Integer.Parse(s, inv)
        Case GH_Types.gh_int64 : Return Long.Parse(s, inv)
        Case GH_Types.gh_single : Return ParseSingle(s)
        Case GH_Types.gh_double : Return ParseDouble(s)
        ' NumberStyles.Number allows a sign, a decimal point and thousands separators, but no
        ' exponent.
        Case GH_Types.gh_decimal : Return Decimal.Parse(s, NumberStyles.Number, inv)
        ' RoundtripKind restores the Kind that the "o" text marks, instead of converting the date
        ' to local time.
        Case GH_Types.gh_date : Return Date.Parse(s, inv, DateTimeStyles.RoundtripKind)
        Case GH_Types.gh_guid : Return New Guid(s)
        Case GH_Types.gh_drawing_color : Return Color.FromArgb(Integer.Parse(s, inv))
      End Select
      ' Reached for codes that have no text form, such as an unset item.
      Throw New InvalidDataException(String.Format("Item '{0}' has an unknown type code {1}.", name, CInt(type)))
    End Function
#End Region

#Region "Parts of composite values"
    ''' <summary>Element names of the parts of a composite value, or Nothing for a simple value.</summary>
    Private Shared Function FieldNames(type As GH_Types) As String()
      ' This order is also the order of Components, FromComponents and the doubles in the binary
      ' form; a change to one must be made to all of them.
      Select Case type
        ' Drawing kinds and versions share these names, but FieldTexts formats them, since their
        ' parts are not doubles.
        Case GH_Types.gh_drawing_point, GH_Types.gh_drawing_pointf : Return {"X", "Y"}
        Case GH_Types.gh_drawing_size, GH_Types.gh_drawing_sizef : Return {"W", "H"}
        Case GH_Types.gh_drawing_rectangle, GH_Types.gh_drawing_rectanglef : Return {"X", "Y", "W", "H"}
        Case GH_Types.gh_version : Return {"Major", "Minor", "Revision"}
        Case GH_Types.gh_point2d : Return {"X", "Y"}
        Case GH_Types.gh_point3d : Return {"X", "Y", "Z"}
        Case GH_Types.gh_point4d : Return {"X", "Y", "Z", "W"}
        Case GH_Types.gh_interval1d : Return {"A", "B"}
        Case GH_Types.gh_interval2d : Return {"U0", "U1", "V0", "V1"}
        Case GH_Types.gh_line : Return {"Ax", "Ay", "Az", "Bx", "By", "Bz"}
        Case GH_Types.gh_boundingbox : Return {"Minx", "Miny", "Minz", "Maxx", "Maxy", "Maxz"}
        ' A plane stores origin, X axis and Y axis; no third axis is stored.
        Case GH_Types.gh_plane : Return {"Ox", "Oy", "Oz", "Xx", "Xy", "Xz", "Yx", "Yy", "Yz"}
      End Select
      Return Nothing
    End Function

    Private Shared Function FieldTexts(type As GH_Types, value As Object) As String()
      Dim inv As CultureInfo = CultureInfo.InvariantCulture
      Select Case type
        Case GH_Types.gh_drawing_point
          Dim p As Point = DirectCast(value, Point) : Return {p.X.ToString(inv), p.Y.ToString(inv)}
        Case GH_Types.gh_drawing_pointf
          Dim p As PointF = DirectCast(value, PointF) : Return {FormatSingle(p.X), FormatSingle(p.Y)}
        Case GH_Types.gh_drawing_size
          Dim s As Size = DirectCast(value, Size) : Return {s.Width.ToString(inv), s.Height.ToString(inv)}
        Case GH_Types.gh_drawing_sizef
          Dim s As SizeF = DirectCast(value, SizeF) : Return {FormatSingle(s.Width), FormatSingle(s.Height)}
        Case GH_Types.gh_drawing_rectangle
          Dim r As Rectangle = DirectCast(value, Rectangle)
          Return {r.X.ToString(inv), r.Y.ToString(inv), r.Width.ToString(inv), r.Height.ToString(inv)}
        Case GH_Types.gh_drawing_rectanglef
          Dim r As RectangleF = DirectCast(value, RectangleF)
          Return {FormatSingle(r.X), FormatSingle(r.Y), FormatSingle(r.Width), FormatSingle(r.Height)}
        Case Else
          ' Case Else stands for gh_version. Only the six drawing kinds and gh_version are passed
          ' here, so no other kind reaches this cast.
          Dim v As GH_Version = DirectCast(value, GH_Version)
          Return {v.major.ToString(inv), v.minor.ToString(inv), v.revision.ToString(inv)}
      End Select
    End Function

    Private Shared Function FromFieldTexts(type As GH_Types, t As String()) As Object
      Dim inv As CultureInfo = CultureInfo.InvariantCulture
      Select Case type
        Case GH_Types.gh_drawing_point : Return New Point(Integer.Parse(t(0), inv), Integer.Parse(t(1), inv))
        Case GH_Types.gh_drawing_pointf : Return New PointF(ParseSingle(t(0)), ParseSingle(t(1)))
        Case GH_Types.gh_drawing_size : Return New Size(Integer.Parse(t(0), inv), Integer.Parse(t(1), inv))
        Case GH_Types.gh_drawing_sizef : Return New SizeF(ParseSingle(t(0)), ParseSingle(t(1)))
        Case GH_Types.gh_drawing_rectangle
          Return New Rectangle(Integer.Parse(t(0), inv), Integer.Parse(t(1), inv), Integer.Parse(t(2), inv), Integer.Parse(t(3), inv))
        Case GH_Types.gh_drawing_rectanglef
          Return New RectangleF(ParseSingle(t(0)), ParseSingle(t(1)), ParseSingle(t(2)), ParseSingle(t(3)))
        Case Else
          Return New GH_Version(Integer.Parse(t(0), inv), Integer.Parse(t(1), inv), Integer.Parse(t(2), inv))
      End Select
    End Function

    ''' <summary>Number of doubles of a geometric value, -1 for an unknown type.</summary>
    Private Shared Function ComponentCount(type As GH_Types) As Integer
      ' Drawing kinds and versions also get a count here, but binary Read handles them before it
      ' calls this, so only geometric kinds use the count there.
      Dim names As String() = FieldNames(type)
      If names Is Nothing Then Return -1
      Return names.Length
    End Function

    Private Shared Function Components(type As GH_Types, value As Object) As Double()
      Select Case type
        Case GH_Types.gh_point2d
          Dim p As GH_Point2D = DirectCast(value, GH_Point2D) : Return {p.x, p.y}
        Case GH_Types.gh_point3d
          Dim p As GH_Point3D = DirectCast(value, GH_Point3D) : Return {p.x, p.y, p.z}
        Case GH_Types.gh_point4d
          Dim p As GH_Point4D = DirectCast(value, GH_Point4D) : Return {p.x, p.y, p.z, p.w}
        Case GH_Types.gh_interval1d
          Dim i As GH_Interval1D = DirectCast(value, GH_Interval1D) : Return {i.a, i.b}
        Case GH_Types.gh_interval2d
          Dim i As GH_Interval2D = DirectCast(value, GH_Interval2D) : Return {i.u.a, i.u.b, i.v.a, i.v.b}
        Case GH_Types.gh_line
          Dim l As GH_Line = DirectCast(value, GH_Line) : Return {l.A.x, l.A.y, l.A.z, l.B.x, l.B.y, l.B.z}
        Case GH_Types.gh_boundingbox
          Dim b As GH_BoundingBox = DirectCast(value, GH_BoundingBox)
          Return {b.Min.x, b.Min.y, b.Min.z, b.Max.x, b.Max.y, b.Max.z}
        Case GH_Types.gh_plane
          Dim p As GH_Plane = DirectCast(value, GH_Plane)
          Return {p.Origin.x, p.Origin.y, p.Origin.z, p.XAxis.x, p.XAxis.y, p.XAxis.z, p.YAxis.x, p.YAxis.y, p.YAxis.z}
      End Select
      ' Reached only for unset or unknown codes, which have no double parts.
      Throw New InvalidDataException(String.Format("Items of type {0} cannot be stored.", type))
    End Function

    ''' <summary>
    ''' The inverse of Components: c must hold at least ComponentCount(type) doubles, in the same
    ''' order.
    ''' </summary>
    Private Shared Function FromComponents(type As GH_Types, c As Double()) As Object
      Select Case type
        Case GH_Types.gh_point2d : Return New GH_Point2D(c(0), c(1))
        Case GH_Types.gh_point3d : Return New GH_Point3D(c(0), c(1), c(2))
        Case GH_Types.gh_point4d : Return New GH_Point4D(c(0), c(1), c(2), c(3))
        Case GH_Types.gh_interval1d : Return New GH_Interval1D(c(0), c(1))
        Case GH_Types.gh_interval2d : Return New GH_Interval2D(c(0), c(1), c(2), c(3))
        Case GH_Types.gh_line : Return New GH_Line(c(0), c(1), c(2), c(3), c(4), c(5))
        Case GH_Types.gh_boundingbox : Return New GH_BoundingBox(c(0), c(1), c(2), c(3), c(4), c(5))
        Case GH_Types.gh_plane : Return New GH_Plane(c(0), c(1), c(2), c(3), c(4), c(5), c(6), c(7), c(8))
      End Select
      Throw New InvalidDataException(String.Format("Items of type {0} cannot be read.", type))
    End Function
#End Region

#Region "Bitmaps"
    ''' <summary>Bitmaps are stored as PNG, which keeps every pixel.</summary>
    Friend Shared Function BitmapToBytes(bitmap As Bitmap) As Byte()
      ' Nothing stays Nothing, which matches the -1 length and null="true" forms of a byte item.
      If bitmap Is Nothing Then Return Nothing
      Using stream As New MemoryStream()
        ' PNG is lossless and keeps the alpha channel, so no pixel changes on the way through.
        bitmap.Save(stream, Imaging.ImageFormat.Png)
        Return stream.ToArray()
      End Using
    End Function

    Friend Shared Function BytesToBitmap(bytes As Byte()) As Bitmap
      ' Nothing in gives Nothing out, matching BitmapToBytes.
      If bytes Is Nothing Then Return Nothing
      ' An image made from a stream needs the stream for its whole life, so it is left open; a
      ' memory stream holds nothing but the bytes. Copying into a new Bitmap instead would redraw
      ' the pixels and round semi-transparent colours.
      Return New Bitmap(New MemoryStream(bytes, False))
    End Function
#End Region

  End Class

End Namespace
