' Caches a component's computed output trees in the process-wide MemoryCache, keyed by a hash of
' its document plus a hash of its current input data. CacheKeyShaBuilder is a GH_IWriter that
' builds no archive: it streams each written name, index and value as text into a memory stream,
' which is then MD5-hashed and Base64-encoded. CacheKey joins the two hashes and remembers the
' document hash for one DocumentID at a time. GetCachedOutput and SetCachedOutput prefix that key
' with a per-instance GUID and copy the stored list when it goes in and when it comes out. A
' Nothing key results whenever hashing throws, and it turns both lookup and store into no-ops.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.Caching
Imports System.Security.Cryptography

Imports GH_IO
Imports GH_IO.Serialization
Imports GH_IO.Types

Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Caching

Friend Class GH_ComponentCache
  ''' <summary>
  ''' A random prefix for each key this object puts in the shared MemoryCache.Default, so two cache
  ''' objects cannot read or overwrite each other's entries even when their document and input
  ''' hashes match.
  ''' </summary>
  Private _instanceId As String = Guid.NewGuid().ToString()
  ''' <summary>
  ''' Holds the last document ID that was hashed and its hash, which is Nothing if hashing failed;
  ''' it starts at Guid.Empty so the first call with a non-empty document ID computes a hash.
  ''' </summary>
  Private _storedDocHash As Tuple(Of Guid, String) = New Tuple(Of Guid, String)(Guid.Empty, "")

  ''' <summary>
  ''' A write-only GH_IWriter that turns serialization calls into one flat text stream for hashing;
  ''' chunks are not nested, so only item names, indices and values reach the stream, in the order
  ''' they are written.
  ''' </summary>
  Private Class CacheKeyShaBuilder
    Implements GH_IWriter

    ''' <summary>
    ''' Every chunk returned by CreateChunk shares this writer, because CreateChunk returns this
    ''' same builder.
    ''' </summary>
    Private _streamwriter As StreamWriter

    ''' <summary>
    ''' Hashes the volatile data of the given parameters in list order, so reordering the inputs
    ''' changes the key. If a parameter's VolatileData is not GH_ISerializable, the TryCast gives
    ''' Nothing and the Write call throws, which CacheKeyForInput turns into a Nothing key.
    ''' </summary>
    Public Shared Function ComputeSha(inputParams As List(Of IGH_Param)) As String
      Using stream = New MemoryStream()
        Dim streamwriter = New StreamWriter(stream)
        Dim builder = New CacheKeyShaBuilder(streamwriter)

        For Each InputParam As IGH_Param In inputParams
          TryCast(InputParam.VolatileData, GH_ISerializable).Write(builder)
        Next

        ' StreamWriter buffers text, so it must be flushed before the rewind; ComputeHash reads
        ' from the current position, so without both steps the hash would cover only part of the
        ' data or none of it.
        streamwriter.Flush()
        stream.Position = 0

        ' MD5 yields 16 bytes, and Base64 rounds these up to 6 three-byte groups of 4 characters
        ' each, giving 6 x 4 = 24 characters.
        Dim hashAlgorithm = MD5.Create()
        Dim hash = Convert.ToBase64String(hashAlgorithm.ComputeHash(stream))
        hashAlgorithm.Dispose()
        ' Disposing the writer also closes the MemoryStream underneath it; the hash string has
        ' already been taken by then.
        streamwriter.Dispose()

        Return hash
      End Using
    End Function

    ''' <summary>
    ''' Uses the same hashing as the parameter overload, but over everything the document writes, so
    ''' any item the document serializes through this builder affects the result.
    ''' </summary>
    Public Shared Function ComputeSha(doc As GH_Document) As String
      Using stream = New MemoryStream()
        Dim streamwriter = New StreamWriter(stream)
        Dim builder = New CacheKeyShaBuilder(streamwriter)

        ' doc.Write drives the builder only through the Set* and CreateChunk calls below.
        doc.Write(builder)

        streamwriter.Flush()
        stream.Position = 0
        Dim hashAlgorithm = MD5.Create()
        Dim hash = Convert.ToBase64String(hashAlgorithm.ComputeHash(stream))
        hashAlgorithm.Dispose()
        streamwriter.Dispose()

        Return hash
      End Using
    End Function

    Private Sub New(sw As StreamWriter)
      _streamwriter = sw
    End Sub

    ''' <summary>
    ''' Encodes the bitmap as PNG and then Base64 so that its pixel content feeds the hash rather
    ''' than the type-name text Object.ToString would give; a Nothing bitmap adds no characters.
    ''' </summary>
    Private Shared Function BitmapText(bmp As Bitmap) As String
      If bmp Is Nothing Then Return ""
      Using ms = New MemoryStream()
        bmp.Save(ms, ImageFormat.Png)
        Return Convert.ToBase64String(ms.ToArray())
      End Using
    End Function

    Private Shared Function DoubleArrayText(values() As Double) As String
      If values Is Nothing Then Return ""
      ' Round-trip "R" formatting with the invariant culture makes the text depend only on the
      ' values; for example, {1.5, 0.1} becomes "1.5,0.1" whatever the machine's locale.
      Return String.Join(",", Array.ConvertAll(Of Double, String)(values, Function(d) d.ToString("R", System.Globalization.CultureInfo.InvariantCulture)))
    End Function

    Public ReadOnly Property Archive As GH_Archive Implements GH_IWriter.Archive
      Get
        ' A serializer that reads this property or any of the other archive properties below gets
        ' an exception, which stops hashing and produces a Nothing key.
        Throw New NotImplementedException()
      End Get
    End Property

    Public ReadOnly Property ArchiveLocation As String Implements GH_IWriter.ArchiveLocation
      Get
        Throw New NotImplementedException()
      End Get
    End Property

    Public ReadOnly Property Name As String Implements GH_IWriter.Name
      Get
        Throw New NotImplementedException()
      End Get
    End Property

    Public ReadOnly Property Index As Integer Implements GH_IWriter.Index
      Get
        Throw New NotImplementedException()
      End Get
    End Property

    Public ReadOnly Property ItemCount As Integer Implements GH_IWriter.ItemCount
      Get
        Throw New NotImplementedException()
      End Get
    End Property

    Public ReadOnly Property Items As List(Of GH_Item) Implements GH_IWriter.Items
      Get
        Throw New NotImplementedException()
      End Get
    End Property

    Public ReadOnly Property ChunkCount As Integer Implements GH_IWriter.ChunkCount
      Get
        Throw New NotImplementedException()
      End Get
    End Property

    Public ReadOnly Property Chunks As List(Of GH_IChunk) Implements GH_IWriter.Chunks
      Get
        Throw New NotImplementedException()
      End Get
    End Property

    ''' <summary>
    ''' Comments are dropped, so they never change the hash.
    ''' </summary>
    Public Sub AddComment(comment_text As String) Implements GH_IWriter.AddComment
    End Sub

    ''' <summary>
    ''' The setters that follow share one pattern: they write the name, then the index if there is
    ''' one, then the value, with no separator; non-string values go through TextWriter's text
    ''' formatting, so a Boolean, for example, enters as True or False.
    ''' </summary>
    Public Sub SetBoolean(item_name As String, item_value As Boolean) Implements GH_IWriter.SetBoolean
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetBoolean(item_name As String, item_index As Integer, item_value As Boolean) Implements GH_IWriter.SetBoolean
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetByte(item_name As String, item_value As Byte) Implements GH_IWriter.SetByte
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetByte(item_name As String, item_index As Integer, item_value As Byte) Implements GH_IWriter.SetByte
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetInt32(item_name As String, item_value As Integer) Implements GH_IWriter.SetInt32
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetInt32(item_name As String, item_index As Integer, item_value As Integer) Implements GH_IWriter.SetInt32
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetInt64(item_name As String, item_value As Long) Implements GH_IWriter.SetInt64
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetInt64(item_name As String, item_index As Integer, item_value As Long) Implements GH_IWriter.SetInt64
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetSingle(item_name As String, item_value As Single) Implements GH_IWriter.SetSingle
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetSingle(item_name As String, item_index As Integer, item_value As Single) Implements GH_IWriter.SetSingle
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetDouble(item_name As String, item_value As Double) Implements GH_IWriter.SetDouble
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetDouble(item_name As String, item_index As Integer, item_value As Double) Implements GH_IWriter.SetDouble
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetDecimal(item_name As String, item_value As Decimal) Implements GH_IWriter.SetDecimal
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetDecimal(item_name As String, item_index As Integer, item_value As Decimal) Implements GH_IWriter.SetDecimal
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetDate(item_name As String, item_value As Date) Implements GH_IWriter.SetDate
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetDate(item_name As String, item_index As Integer, item_value As Date) Implements GH_IWriter.SetDate
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetGuid(item_name As String, item_value As Guid) Implements GH_IWriter.SetGuid
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetGuid(item_name As String, item_index As Integer, item_value As Guid) Implements GH_IWriter.SetGuid
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetString(item_name As String, item_value As String) Implements GH_IWriter.SetString
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetString(item_name As String, item_index As Integer, item_value As String) Implements GH_IWriter.SetString
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetPath(item_name As String, absolutePath As String, basePath As String) Implements GH_IWriter.SetPath
      _streamwriter.Write(item_name)
      _streamwriter.Write(absolutePath)
      _streamwriter.Write(basePath)
    End Sub

    Public Sub SetPath(item_name As String, item_index As Integer, absolutePath As String, basePath As String) Implements GH_IWriter.SetPath
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(absolutePath)
      _streamwriter.Write(basePath)
    End Sub

    ''' <summary>
    ''' Structures such as Point go through TextWriter.Write(Object), which writes their ToString
    ''' text.
    ''' </summary>
    Public Sub SetDrawingPoint(item_name As String, item_value As Point) Implements GH_IWriter.SetDrawingPoint
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetDrawingPoint(item_name As String, item_index As Integer, item_value As Point) Implements GH_IWriter.SetDrawingPoint
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetDrawingPointF(item_name As String, item_value As PointF) Implements GH_IWriter.SetDrawingPointF
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetDrawingPointF(item_name As String, item_index As Integer, item_value As PointF) Implements GH_IWriter.SetDrawingPointF
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetDrawingSize(item_name As String, item_value As Size) Implements GH_IWriter.SetDrawingSize
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetDrawingSize(item_name As String, item_index As Integer, item_value As Size) Implements GH_IWriter.SetDrawingSize
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetDrawingSizeF(item_name As String, item_value As SizeF) Implements GH_IWriter.SetDrawingSizeF
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetDrawingSizeF(item_name As String, item_index As Integer, item_value As SizeF) Implements GH_IWriter.SetDrawingSizeF
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetDrawingRectangle(item_name As String, item_value As Rectangle) Implements GH_IWriter.SetDrawingRectangle
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetDrawingRectangle(item_name As String, item_index As Integer, item_value As Rectangle) Implements GH_IWriter.SetDrawingRectangle
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetDrawingRectangleF(item_name As String, item_value As RectangleF) Implements GH_IWriter.SetDrawingRectangleF
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetDrawingRectangleF(item_name As String, item_index As Integer, item_value As RectangleF) Implements GH_IWriter.SetDrawingRectangleF
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetDrawingColor(item_name As String, item_value As Color) Implements GH_IWriter.SetDrawingColor
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetDrawingColor(item_name As String, item_index As Integer, item_value As Color) Implements GH_IWriter.SetDrawingColor
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetDrawingBitmap(item_name As String, item_value As Bitmap) Implements GH_IWriter.SetDrawingBitmap
      _streamwriter.Write(item_name)
      _streamwriter.Write(BitmapText(item_value))
    End Sub

    Public Sub SetDrawingBitmap(item_name As String, item_index As Integer, item_value As Bitmap) Implements GH_IWriter.SetDrawingBitmap
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(BitmapText(item_value))
    End Sub

    Public Sub SetByteArray(item_name As String, item_value() As Byte) Implements GH_IWriter.SetByteArray
      _streamwriter.Write(item_name)
      ' Byte arrays go in as Base64 so that their content is hashed, not the array's type name.
      _streamwriter.Write(If(item_value Is Nothing, "", Convert.ToBase64String(item_value)))
    End Sub

    Public Sub SetByteArray(item_name As String, item_index As Integer, item_value() As Byte) Implements GH_IWriter.SetByteArray
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(If(item_value Is Nothing, "", Convert.ToBase64String(item_value)))
    End Sub

    Public Sub SetDoubleArray(item_name As String, item_value() As Double) Implements GH_IWriter.SetDoubleArray
      _streamwriter.Write(item_name)
      _streamwriter.Write(DoubleArrayText(item_value))
    End Sub

    Public Sub SetDoubleArray(item_name As String, item_index As Integer, item_value() As Double) Implements GH_IWriter.SetDoubleArray
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(DoubleArrayText(item_value))
    End Sub

    Public Sub SetPoint2D(item_name As String, item_value As GH_Point2D) Implements GH_IWriter.SetPoint2D
      _streamwriter.Write(item_name)
      ' GH_Point2D and GH_Point3D are written one coordinate at a time, while GH_Point4D and the
      ' other GH_IO types below pass through Write(Object) and so enter as their ToString text.
      _streamwriter.Write(item_value.x)
      _streamwriter.Write(item_value.y)
    End Sub

    Public Sub SetPoint2D(item_name As String, item_index As Integer, item_value As GH_Point2D) Implements GH_IWriter.SetPoint2D
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(item_value.x)
      _streamwriter.Write(item_value.y)
    End Sub

    Public Sub SetPoint3D(item_name As String, item_value As GH_Point3D) Implements GH_IWriter.SetPoint3D
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_value.x)
      _streamwriter.Write(item_value.y)
      _streamwriter.Write(item_value.z)
    End Sub

    Public Sub SetPoint3D(item_name As String, item_index As Integer, item_value As GH_Point3D) Implements GH_IWriter.SetPoint3D
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(item_value.x)
      _streamwriter.Write(item_value.y)
      _streamwriter.Write(item_value.z)
    End Sub

    Public Sub SetPoint4D(item_name As String, item_value As GH_Point4D) Implements GH_IWriter.SetPoint4D
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetPoint4D(item_name As String, item_index As Integer, item_value As GH_Point4D) Implements GH_IWriter.SetPoint4D
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetInterval1D(item_name As String, item_value As GH_Interval1D) Implements GH_IWriter.SetInterval1D
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetInterval1D(item_name As String, item_index As Integer, item_value As GH_Interval1D) Implements GH_IWriter.SetInterval1D
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetInterval2D(item_name As String, item_value As GH_IO.Types.GH_Interval2D) Implements GH_IWriter.SetInterval2D
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetInterval2D(item_name As String, item_index As Integer, item_value As GH_IO.Types.GH_Interval2D) Implements GH_IWriter.SetInterval2D
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetLine(item_name As String, item_value As GH_IO.Types.GH_Line) Implements GH_IWriter.SetLine
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetLine(item_name As String, item_index As Integer, item_value As GH_IO.Types.GH_Line) Implements GH_IWriter.SetLine
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetBoundingBox(item_name As String, item_value As GH_BoundingBox) Implements GH_IWriter.SetBoundingBox
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetBoundingBox(item_name As String, item_index As Integer, item_value As GH_BoundingBox) Implements GH_IWriter.SetBoundingBox
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetPlane(item_name As String, item_value As GH_IO.Types.GH_Plane) Implements GH_IWriter.SetPlane
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetPlane(item_name As String, item_index As Integer, item_value As GH_IO.Types.GH_Plane) Implements GH_IWriter.SetPlane
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetVersion(item_name As String, item_value As GH_Version) Implements GH_IWriter.SetVersion
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_value)
    End Sub

    Public Sub SetVersion(item_name As String, item_index As Integer, item_value As GH_Version) Implements GH_IWriter.SetVersion
      _streamwriter.Write(item_name)
      _streamwriter.Write(item_index)
      _streamwriter.Write(item_value)
    End Sub

    ''' <summary>
    ''' Versions given as separate integers are not written at all, so they never affect the hash;
    ''' the same holds for the indexed overload.
    ''' </summary>
    Public Sub SetVersion(item_name As String, major As Integer, minor As Integer, revision As Integer) Implements GH_IWriter.SetVersion
    End Sub

    Public Sub SetVersion(item_name As String, item_index As Integer, major As Integer, minor As Integer, revision As Integer) Implements GH_IWriter.SetVersion
    End Sub

    ''' <summary>
    ''' Messages are ignored for hashing.
    ''' </summary>
    Public Sub AddMessage(m As String, t As GH_Message_Type) Implements GH_IWriter.AddMessage
    End Sub

    Public Sub Write(writer As BinaryWriter) Implements GH_IWriter.Write
      Throw New NotImplementedException()
    End Sub

    Public Sub Write(writer As Xml.XmlWriter) Implements GH_IWriter.Write
      Throw New NotImplementedException()
    End Sub

    Public Sub Read(reader As BinaryReader) Implements GH_IWriter.Read
      Throw New NotImplementedException()
    End Sub

    Public Sub Read(node As Xml.XmlNode) Implements GH_IWriter.Read
      Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Returning the builder itself flattens nested chunks into the one stream; the chunk name and
    ''' index are not written.
    ''' </summary>
    Public Function CreateChunk(chunk_name As String) As GH_IWriter Implements GH_IWriter.CreateChunk
      Return Me
    End Function

    Public Function CreateChunk(chunk_name As String, chunk_index As Integer) As GH_IWriter Implements GH_IWriter.CreateChunk
      Return Me
    End Function

    Public Function RemoveChunk(chunk_name As String) As Boolean Implements GH_IWriter.RemoveChunk
      Throw New NotImplementedException()
    End Function

    Public Function RemoveChunk(chunk_name As String, chunk_index As Integer) As Boolean Implements GH_IWriter.RemoveChunk
      Throw New NotImplementedException()
    End Function

    Public Function RemoveChunk(chunk As GH_IChunk) As Boolean Implements GH_IWriter.RemoveChunk
      Throw New NotImplementedException()
    End Function

    Public Function RemoveItem(itemName As String) As Boolean Implements GH_IWriter.RemoveItem
      Throw New NotImplementedException()
    End Function

    Public Function RemoveItem(itemName As String, itemIndex As Integer) As Boolean Implements GH_IWriter.RemoveItem
      Throw New NotImplementedException()
    End Function
  End Class

  ''' <summary>
  ''' Turns any exception during hashing into Nothing, which CacheKey treats as the signal not to
  ''' cache.
  ''' </summary>
  Private Shared Function CacheKeyForInput(inputParams As List(Of IGH_Param)) As String
    Try
      Return CacheKeyShaBuilder.ComputeSha(inputParams)
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Follows the same failure rule as CacheKeyForInput; CacheKey also stores a Nothing result in
  ''' _storedDocHash, so every later call with that document ID gets a Nothing key.
  ''' </summary>
  Private Shared Function CacheKeyForClusterDocument(doc As GH_Document) As String
    Try
      Return CacheKeyShaBuilder.ComputeSha(doc)
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' A default policy sets neither absolute nor sliding expiration, so an entry stays until
  ''' MemoryCache trims it or a later Set with the same key replaces it.
  ''' </summary>
  Private Shared Function CachePolicy() As CacheItemPolicy
    Return New CacheItemPolicy()
  End Function

  ''' <summary>
  ''' The key is the document hash followed by the input hash. When both succeed that is 24 + 24 =
  ''' 48 characters, and with the 36-character instance GUID prefix the stored key is 84 characters.
  ''' If either part is Nothing the key is Nothing, and nothing is read from or written to the cache.
  ''' </summary>
  Public Function CacheKey(doc As GH_Document, inputParams As List(Of IGH_Param)) As String
    ' The document hash is reused while calls pass the same DocumentID, so it reflects the
    ' document as it was when first hashed under that ID. For example, calls with documents A, A,
    ' B, A hash A, reuse A, hash B, then hash A again, because only one ID is remembered.
    Dim clusterKey As String = _storedDocHash.Item2

    If _storedDocHash.Item1 <> doc.DocumentID Then
      clusterKey = CacheKeyForClusterDocument(doc)
      _storedDocHash = New Tuple(Of Guid, String)(doc.DocumentID, clusterKey)
    End If

    ' The input data is hashed again on every call, unlike the document hash.
    Dim inputKey As String = CacheKeyForInput(inputParams)
    If clusterKey Is Nothing OrElse inputKey Is Nothing Then Return Nothing
    Return clusterKey + inputKey
  End Function

  Public Function GetCachedOutput(cacheKey As String) As List(Of GH_Structure(Of IGH_Goo))
    If cacheKey Is Nothing Then Return Nothing
    ' Looks the entry up under the instance prefix; TryCast gives Nothing both for a missing key
    ' and for a value of another type, and both count as a miss.
    Dim cachedOutput = TryCast(MemoryCache.Default.Get(_instanceId + cacheKey), List(Of GH_Structure(Of IGH_Goo)))

    If cachedOutput IsNot Nothing Then
      ' ARGG!!! NEED TO SHALLOW DUPLICATE!!!
      Dim shallowDuplicatesOfOutputData As New List(Of GH_Structure(Of IGH_Goo))(cachedOutput)
      ' The caller gets a new list whose slots hold the ShallowDuplicate results, so changes the
      ' caller makes to the returned list do not alter the cached list, and each hit hands out its
      ' own copy.
      For i As Integer = 0 To shallowDuplicatesOfOutputData.Count - 1
        shallowDuplicatesOfOutputData(i) = shallowDuplicatesOfOutputData(i).ShallowDuplicate()
      Next

      Return shallowDuplicatesOfOutputData
    End If

    Return Nothing
  End Function

  Public Sub SetCachedOutput(cacheKey As String, dataToCache As List(Of GH_Structure(Of IGH_Goo)))
    If cacheKey Is Nothing Then Return
    ' ARGG!!! NEED TO SHALLOW DUPLICATE!!!
    Dim shallowDuplicatesOfOutputData As New List(Of GH_Structure(Of IGH_Goo))(dataToCache)
    For i As Integer = 0 To shallowDuplicatesOfOutputData.Count - 1
      shallowDuplicatesOfOutputData(i) = shallowDuplicatesOfOutputData(i).ShallowDuplicate()
    Next

    ' Set adds the entry for this prefixed key, or replaces the entry already stored under it.
    MemoryCache.Default.Set(_instanceId + cacheKey, shallowDuplicatesOfOutputData, CachePolicy())
  End Sub
End Class
End Namespace
