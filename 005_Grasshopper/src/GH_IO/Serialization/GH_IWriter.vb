Imports System.Drawing
Imports GH_IO.Types

Namespace GH_IO.Serialization

  ''' <summary>
  ''' Writing side of a chunk. Every SetX stores one item under a name, or under a name and an
  ''' index; an item of the same name and index is replaced. CreateChunk adds a named child chunk.
  ''' </summary>
  Public Interface GH_IWriter
    Inherits GH_IChunk

    ''' <summary>Adds a comment that is kept in the XML form only.</summary>
    Sub AddComment(comment_text As String)
    ''' <summary>
    ''' Each setter has a plain and an indexed overload; the indexed one lets several items share
    ''' one name, as in a list stored item by item under indices 0, 1, 2.
    ''' </summary>
    Sub SetBoolean(item_name As String, item_value As Boolean)
    Sub SetBoolean(item_name As String, item_index As Integer, item_value As Boolean)
    Sub SetByte(item_name As String, item_value As Byte)
    Sub SetByte(item_name As String, item_index As Integer, item_value As Byte)
    ''' <summary>
    ''' GH_Item converts between number kinds on reading: a double 2.5 read back as Int32 goes
    ''' through Convert.ChangeType and gives 2, since that rounds half to even, and 3.5 gives 4.
    ''' </summary>
    Sub SetInt32(item_name As String, item_value As Integer)
    Sub SetInt32(item_name As String, item_index As Integer, item_value As Integer)
    Sub SetInt64(item_name As String, item_value As Long)
    Sub SetInt64(item_name As String, item_index As Integer, item_value As Long)
    ''' <summary>
    ''' GH_Item writes single and double items in XML as the shortest text that reads back to the
    ''' same value, and writes negative zero as "-0".
    ''' </summary>
    Sub SetSingle(item_name As String, item_value As Single)
    Sub SetSingle(item_name As String, item_index As Integer, item_value As Single)
    Sub SetDouble(item_name As String, item_value As Double)
    Sub SetDouble(item_name As String, item_index As Integer, item_value As Double)
    ''' <summary>
    ''' A decimal item keeps its scale: 1.50 is written as "1.50" and is read back with two
    ''' decimals.
    ''' </summary>
    Sub SetDecimal(item_name As String, item_value As Decimal)
    Sub SetDecimal(item_name As String, item_index As Integer, item_value As Decimal)
    ''' <summary>
    ''' GH_Item keeps a date's Ticks and DateTimeKind in the binary form and its round-trip "o" text
    ''' in XML, so Local, Utc or Unspecified comes back, but no time-zone offset is stored.
    ''' </summary>
    Sub SetDate(item_name As String, item_value As Date)
    Sub SetDate(item_name As String, item_index As Integer, item_value As Date)
    ''' <summary>
    ''' GH_Item writes a Guid as its 16 raw bytes in the binary form and as hyphenated "D" text in
    ''' XML.
    ''' </summary>
    Sub SetGuid(item_name As String, item_value As Guid)
    Sub SetGuid(item_name As String, item_index As Integer, item_value As Guid)
    ''' <summary>
    ''' GH_Item keeps a Nothing string apart from an empty one: the binary form writes a presence
    ''' flag and XML a null="true" attribute. In XML, text with characters XML cannot carry is
    ''' written as base64.
    ''' </summary>
    Sub SetString(item_name As String, item_value As String)
    Sub SetString(item_name As String, item_index As Integer, item_value As String)

    ''' <summary>
    ''' Stores a file path. Next to the absolute path, the path relative to basePath (a file or a
    ''' folder) is kept, so a reader can find the file again after both were moved together.
    ''' </summary>
    Sub SetPath(item_name As String, absolutePath As String, basePath As String)
    Sub SetPath(item_name As String, item_index As Integer, absolutePath As String, basePath As String)

    Sub SetDrawingPoint(item_name As String, item_value As Point)
    Sub SetDrawingPoint(item_name As String, item_index As Integer, item_value As Point)
    Sub SetDrawingPointF(item_name As String, item_value As PointF)
    Sub SetDrawingPointF(item_name As String, item_index As Integer, item_value As PointF)
    Sub SetDrawingSize(item_name As String, item_value As Size)
    Sub SetDrawingSize(item_name As String, item_index As Integer, item_value As Size)
    Sub SetDrawingSizeF(item_name As String, item_value As SizeF)
    Sub SetDrawingSizeF(item_name As String, item_index As Integer, item_value As SizeF)
    Sub SetDrawingRectangle(item_name As String, item_value As Rectangle)
    Sub SetDrawingRectangle(item_name As String, item_index As Integer, item_value As Rectangle)
    Sub SetDrawingRectangleF(item_name As String, item_value As RectangleF)
    Sub SetDrawingRectangleF(item_name As String, item_index As Integer, item_value As RectangleF)
    ''' <summary>
    ''' Only the ARGB integer is stored, so a named or system colour comes back as an unnamed colour
    ''' with the same ARGB value.
    ''' </summary>
    Sub SetDrawingColor(item_name As String, item_value As Color)
    Sub SetDrawingColor(item_name As String, item_index As Integer, item_value As Color)
    ''' <summary>
    ''' GH_Item holds bitmaps as PNG bytes, which keep every pixel and the alpha channel; a Nothing
    ''' bitmap stays Nothing.
    ''' </summary>
    Sub SetDrawingBitmap(item_name As String, item_value As Bitmap)
    Sub SetDrawingBitmap(item_name As String, item_index As Integer, item_value As Bitmap)
    ''' <summary>
    ''' GH_Item writes a Nothing array with length -1 and an empty array with length 0, so the two
    ''' stay distinct after reading.
    ''' </summary>
    Sub SetByteArray(item_name As String, item_value As Byte())
    Sub SetByteArray(item_name As String, item_index As Integer, item_value As Byte())
    Sub SetDoubleArray(item_name As String, item_value As Double())
    Sub SetDoubleArray(item_name As String, item_index As Integer, item_value As Double())
    ''' <summary>
    ''' Geometric values are stored as their doubles in a fixed order, for example a line as Ax, Ay,
    ''' Az, Bx, By, Bz.
    ''' </summary>
    Sub SetPoint2D(item_name As String, item_value As GH_Point2D)
    Sub SetPoint2D(item_name As String, item_index As Integer, item_value As GH_Point2D)
    Sub SetPoint3D(item_name As String, item_value As GH_Point3D)
    Sub SetPoint3D(item_name As String, item_index As Integer, item_value As GH_Point3D)
    Sub SetPoint4D(item_name As String, item_value As GH_Point4D)
    Sub SetPoint4D(item_name As String, item_index As Integer, item_value As GH_Point4D)
    Sub SetInterval1D(item_name As String, item_value As GH_Interval1D)
    Sub SetInterval1D(item_name As String, item_index As Integer, item_value As GH_Interval1D)
    Sub SetInterval2D(item_name As String, item_value As GH_Interval2D)
    Sub SetInterval2D(item_name As String, item_index As Integer, item_value As GH_Interval2D)
    Sub SetLine(item_name As String, item_value As GH_Line)
    Sub SetLine(item_name As String, item_index As Integer, item_value As GH_Line)
    Sub SetBoundingBox(item_name As String, item_value As GH_BoundingBox)
    Sub SetBoundingBox(item_name As String, item_index As Integer, item_value As GH_BoundingBox)
    ''' <summary>
    ''' A plane keeps its origin, X axis and Y axis, nine doubles in all.
    ''' </summary>
    Sub SetPlane(item_name As String, item_value As GH_Plane)
    Sub SetPlane(item_name As String, item_index As Integer, item_value As GH_Plane)
    ''' <summary>
    ''' A version is three Int32 values, major, minor and revision, which appear in XML as Major,
    ''' Minor and Revision elements.
    ''' </summary>
    Sub SetVersion(item_name As String, item_value As GH_Version)
    Sub SetVersion(item_name As String, item_index As Integer, item_value As GH_Version)
    Sub SetVersion(item_name As String, major As Integer, minor As Integer, revision As Integer)
    Sub SetVersion(item_name As String, item_index As Integer, major As Integer, minor As Integer, revision As Integer)

    ''' <summary>Adds a child chunk and returns it. An existing chunk of the same name and index is replaced.</summary>
    Function CreateChunk(chunk_name As String) As GH_IWriter
    Function CreateChunk(chunk_name As String, chunk_index As Integer) As GH_IWriter

    Function RemoveChunk(chunk_name As String) As Boolean
    Function RemoveChunk(chunk_name As String, chunk_index As Integer) As Boolean
    Function RemoveChunk(chunk As GH_IChunk) As Boolean
    Function RemoveItem(itemName As String) As Boolean
    Function RemoveItem(itemName As String, itemIndex As Integer) As Boolean
  End Interface

End Namespace
