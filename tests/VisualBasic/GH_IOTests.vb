Imports System.Drawing
Imports System.IO
Imports GH_IO
Imports GH_IO.Serialization
Imports GH_IO.Types

''' <summary>The archive library of part 005: round trips of every item kind, and missing data.</summary>
Public Class GH_IOTests

  ''' <summary>Writes one item of every kind, spread over nested and indexed chunks, and checks them back.</summary>
  Private Class EveryKind
    Implements GH_ISerializable

    ''' <summary>
    ''' A UTC time carrying ticks below the millisecond, so the read side checks full tick precision
    ''' as well as the Kind.
    ''' </summary>
    Public Shared ReadOnly Stamp As Date = New Date(2024, 2, 29, 13, 45, 7, 123, DateTimeKind.Utc).AddTicks(4567)
    Public Shared ReadOnly Id As New Guid("6f1c2a8e-3b7d-4e59-9a0c-1d2e3f405162")
    ''' <summary>
    ''' Leading and trailing spaces, XML-special characters, CR LF, a tab, non-ASCII letters and a
    ''' control character all have to survive both encodings.
    ''' </summary>
    Public Shared ReadOnly Text As String = "  a <b> & ""c""" & vbCrLf & vbTab & "é ∑ " & ChrW(1) & " "

    Public Function Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
      writer.SetBoolean("bool", True)
      writer.SetByte("byte", 200)
      ' One name under indices 0 and 1 makes two separate items, which reading by index must tell
      ' apart.
      writer.SetInt32("int32", 0, -123456)
      writer.SetInt32("int32", 1, Integer.MaxValue)
      ' This is 2^53 + 1, which a Double cannot hold exactly, so storing it through floating point
      ' would read back 2^53.
      writer.SetInt64("int64", 9007199254740993L)
      writer.SetSingle("single", 0.1F)
      ' 0.1 + 0.2 is not exactly 0.3; the read side compares with exact equality, so every bit
      ' must survive.
      writer.SetDouble("double", 0.1 + 0.2)
      ' The Decimal keeps its scale: the read side expects it back as "1.50", not "1.5".
      writer.SetDecimal("decimal", 1.50D)
      writer.SetDate("date", Stamp)
      writer.SetGuid("guid", Id)
      writer.SetString("string", Text)
      ' A Nothing string is still stored as an item; the read side expects ItemExists to be True
      ' and GetString to return Nothing.
      writer.SetString("nothing", Nothing)
      writer.SetByteArray("bytes", New Byte() {0, 1, 255})
      ' Negative zero, the largest double and the smallest positive double test the edges of the
      ' array encoding.
      writer.SetDoubleArray("doubles", New Double() {1.5, -0.0, Double.MaxValue, Double.Epsilon})

      Dim drawing As GH_IWriter = writer.CreateChunk("drawing")
      drawing.SetDrawingPoint("point", New Point(-3, 4))
      drawing.SetDrawingPointF("pointf", New PointF(0.1F, -2.5F))
      drawing.SetDrawingSize("size", New Size(640, 480))
      drawing.SetDrawingSizeF("sizef", New SizeF(1.25F, 0.3F))
      drawing.SetDrawingRectangle("rect", New Rectangle(1, 2, 3, 4))
      drawing.SetDrawingRectangleF("rectf", New RectangleF(0.5F, 1.5F, 2.5F, 3.7F))
      drawing.SetDrawingColor("color", Color.FromArgb(128, 10, 20, 30))
      ' The second pixel is partly transparent, so the bitmap encoding must keep alpha.
      Dim bmp As New Bitmap(2, 1)
      bmp.SetPixel(0, 0, Color.FromArgb(255, 255, 0, 0))
      bmp.SetPixel(1, 0, Color.FromArgb(100, 0, 0, 255))
      drawing.SetDrawingBitmap("bitmap", bmp)

      For i As Integer = 0 To 1
        ' Two chunks named "geometry" with indices 0 and 1 sit beside "drawing", giving the root
        ' the three chunks counted when reading.
        Dim geometry As GH_IWriter = writer.CreateChunk("geometry", i)
        geometry.SetPoint2D("p2", New GH_Point2D(i, 0.7))
        geometry.SetPoint3D("p3", New GH_Point3D(1, 2, 1 / 3))
        geometry.SetPoint4D("p4", New GH_Point4D(2, 4, 6, 2))
        geometry.SetInterval1D("i1", New GH_Interval1D(-1, 1.1))
        geometry.SetInterval2D("i2", New GH_Interval2D(0, 1, 2, 3))
        geometry.SetLine("line", New GH_Line(0, 0, 0, 1, 2, 3))
        geometry.SetBoundingBox("box", New GH_BoundingBox(-1, -2, -3, 1, 2, 3))
        geometry.SetPlane("plane", New GH_Plane(1, 2, 3, 1, 0, 0, 0, 1, 0))
        geometry.SetVersion("version", 1, 0, 7)
        ' An empty chunk with no items; reading checks only that it exists.
        geometry.CreateChunk("empty")
      Next
      Return True
    End Function

    Public Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
      Assert.True(reader.GetBoolean("bool"))
      Assert.Equal(CByte(200), reader.GetByte("byte"))
      Assert.Equal(-123456, reader.GetInt32("int32", 0))
      Assert.Equal(Integer.MaxValue, reader.GetInt32("int32", 1))
      Assert.Equal(9007199254740993L, reader.GetInt64("int64"))
      Assert.Equal(0.1F, reader.GetSingle("single"))
      Assert.Equal(0.1 + 0.2, reader.GetDouble("double"))
      Assert.Equal("1.50", reader.GetDecimal("decimal").ToString(Globalization.CultureInfo.InvariantCulture))
      Assert.Equal(Stamp, reader.GetDate("date"))
      Assert.Equal(DateTimeKind.Utc, reader.GetDate("date").Kind)
      Assert.Equal(Id, reader.GetGuid("guid"))
      Assert.Equal(Text, reader.GetString("string"))
      Assert.True(reader.ItemExists("nothing"))
      Assert.Null(reader.GetString("nothing"))
      Assert.Equal(New Byte() {0, 1, 255}, reader.GetByteArray("bytes"))
      Assert.Equal(New Double() {1.5, -0.0, Double.MaxValue, Double.Epsilon}, reader.GetDoubleArray("doubles"))
      ' Negative zero is compared by its bits, since Equal on doubles counts -0.0 and 0.0 as
      ' equal.
      Assert.Equal(BitConverter.DoubleToInt64Bits(-0.0), BitConverter.DoubleToInt64Bits(reader.GetDoubleArray("doubles")(1)))

      Dim drawing As GH_IReader = reader.FindChunk("drawing")
      Assert.Equal(New Point(-3, 4), drawing.GetDrawingPoint("point"))
      Assert.Equal(New PointF(0.1F, -2.5F), drawing.GetDrawingPointF("pointf"))
      Assert.Equal(New Size(640, 480), drawing.GetDrawingSize("size"))
      Assert.Equal(New SizeF(1.25F, 0.3F), drawing.GetDrawingSizeF("sizef"))
      Assert.Equal(New Rectangle(1, 2, 3, 4), drawing.GetDrawingRectangle("rect"))
      Assert.Equal(New RectangleF(0.5F, 1.5F, 2.5F, 3.7F), drawing.GetDrawingRectangleF("rectf"))
      Assert.Equal(Color.FromArgb(128, 10, 20, 30).ToArgb(), drawing.GetDrawingColor("color").ToArgb())
      Dim bmp As Bitmap = drawing.GetDrawingBitmap("bitmap")
      Assert.Equal(New Size(2, 1), bmp.Size)
      Assert.Equal(Color.FromArgb(255, 255, 0, 0).ToArgb(), bmp.GetPixel(0, 0).ToArgb())
      Assert.Equal(Color.FromArgb(100, 0, 0, 255).ToArgb(), bmp.GetPixel(1, 0).ToArgb())

      Assert.Equal(3, reader.ChunkCount)
      For i As Integer = 0 To 1
        Dim geometry As GH_IReader = reader.FindChunk("geometry", i)
        Assert.Equal(i, geometry.Index)
        Assert.Equal(New GH_Point2D(i, 0.7), geometry.GetPoint2D("p2"))
        Assert.Equal(New GH_Point3D(1, 2, 1 / 3), geometry.GetPoint3D("p3"))
        Assert.Equal(New GH_Point4D(2, 4, 6, 2), geometry.GetPoint4D("p4"))
        Assert.Equal(New GH_Interval1D(-1, 1.1), geometry.GetInterval1D("i1"))
        Assert.Equal(New GH_Interval2D(0, 1, 2, 3), geometry.GetInterval2D("i2"))
        Assert.Equal(New GH_Line(0, 0, 0, 1, 2, 3), geometry.GetLine("line"))
        Assert.Equal(New GH_BoundingBox(-1, -2, -3, 1, 2, 3), geometry.GetBoundingBox("box"))
        Assert.Equal(New GH_Plane(1, 2, 3, 1, 0, 0, 0, 1, 0), geometry.GetPlane("plane"))
        ' The version written as 1, 0, 7 prints as "1.0.7".
        Assert.Equal("1.0.7", geometry.GetVersion("version").ToString())
        Assert.True(geometry.ChunkExists("empty"))
      Next
      Return True
    End Function
  End Class

  <Theory>
  <InlineData("xml")>
  <InlineData("binary")>
  <InlineData(".ghx")>
  <InlineData(".gh")>
  Public Sub EveryItemKindRoundTrips(form As String)
    Dim source As New GH_Archive()
    ' AppendObject calls EveryKind.Write into a chunk named "Definition".
    Assert.True(source.AppendObject(New EveryKind(), "Definition"))

    Dim target As New GH_Archive()
    Select Case form
      Case "xml"
        Assert.True(target.Deserialize_Xml(source.Serialize_Xml()))
      Case "binary"
        Assert.True(target.Deserialize_Binary(source.Serialize_Binary()))
      Case Else
        ' The extension comes from the form, and the next check shows that .ghx is written as XML
        ' and .gh is not.
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & form)
        Try
          Assert.True(source.WriteToFile(file, False, False))
          Assert.Equal(form = ".ghx", IO.File.ReadAllText(file).StartsWith("<?xml"))
          Assert.True(target.ReadFromFile(file))
          ' After reading from disk, the chunk reports the file it came from.
          Assert.Equal(file, target.GetRootNode.FindChunk("Definition").ArchiveLocation)
        Finally
          IO.File.Delete(file)
        End Try
    End Select

    ' Read directly, so that a failed check inside shows rather than turning into an archive message.
    Assert.True(New EveryKind().Read(target.GetRootNode.FindChunk("Definition")))
    ' An error raised while reading would be recorded as a message, and none is allowed.
    Assert.Equal(0, target.MessageCount())
  End Sub

  <Fact>
  Public Sub MissingItemsAndChunksAreReportedTheWayCallersCheckThem()
    ' A chunk holding only the item "Exposure", set without an index.
    Dim chunk As New GH_LooseChunk("UserObject")
    chunk.SetInt32("Exposure", 2)
    Dim reader As GH_IReader = chunk

    Assert.False(reader.ItemExists("Icon"))
    ' An item set without an index is not found under index 0.
    Assert.False(reader.ItemExists("Exposure", 0))
    Assert.Null(reader.FindItem("Icon"))
    Dim kept As Double = 1.0
    ' A failed TryGet leaves the variable as it was, here 1.0.
    Assert.False(reader.TryGetDouble("Umax", kept))
    Assert.Equal(1.0, kept)
    Dim wrongKind As Guid = Guid.Empty
    ' An existing item of another type also makes TryGetGuid fail.
    Assert.False(reader.TryGetGuid("Exposure", wrongKind))
    ' Get methods throw on a missing item, unlike FindItem, FindChunk and TryGet, which return
    ' Nothing or False.
    Assert.Throws(Of KeyNotFoundException)(Function() reader.GetGuid("BaseID"))
    Assert.Null(reader.FindChunk("Attributes"))
    Assert.False(reader.ChunkExists("Attributes"))

    Dim archive As New GH_Archive()
    ' Extracting from an empty archive fails and records one message of the kinds counted here.
    Assert.False(archive.ExtractObject(New EveryKind(), "Definition"))
    Assert.Equal(1, archive.MessageCount(False, True, True))
    ' Malformed XML, short bytes, a missing file and bad compressed data are each reported by a
    ' False or Nothing result rather than an exception, as these asserts require.
    Assert.False(archive.Deserialize_Xml("not xml"))
    Assert.False(archive.Deserialize_Binary(New Byte() {1, 2, 3}))
    Assert.False(archive.ReadFromFile(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".gh")))
    Assert.Null(GH_Compression.Decompress(New Byte() {255, 255, 255, 255}))
  End Sub

  <Fact>
  Public Sub PathsAreFoundAgainNextToAMovedArchive()
    Dim root As String = Path.GetTempPath()
    Dim chunk As New GH_LooseChunk("ImageSampler")
    ' The path is stored together with the archive's own location, so it can later be resolved
    ' relative to it.
    chunk.SetPath("ImagePath", Path.Combine(root, "a", "img", "x.png"), Path.Combine(root, "a", "doc.gh"))

    ' With the archive moved from a to b, GetPath returns the stored path first and then the same
    ' relative path next to the new location: a/img/x.png, then b/img/x.png.
    Dim paths As String() = chunk.GetPath("ImagePath", Path.Combine(root, "b", "doc.gh"))
    Assert.Equal({Path.Combine(root, "a", "img", "x.png"), Path.Combine(root, "b", "img", "x.png")}, paths)
    ' With no archive location, only the stored path comes back.
    Assert.Single(chunk.GetPath("ImagePath", Nothing))
  End Sub

End Class
