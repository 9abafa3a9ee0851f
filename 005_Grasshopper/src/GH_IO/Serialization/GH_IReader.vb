Imports System.Drawing
Imports GH_IO.Types

Namespace GH_IO.Serialization

  ''' <summary>
  ''' Reading side of a chunk. GetX returns the item of that name (and index) and throws when it is
  ''' missing or of another kind; TryGetX returns False instead and leaves the value as it was.
  ''' ItemExists, ChunkExists, FindItem and FindChunk (Nothing when missing) test first.
  ''' </summary>
  Public Interface GH_IReader
    Inherits GH_IChunk

    ''' <summary>
    ''' GH_Chunk answers both overloads with a case-insensitive lookup on name plus index, where the
    ''' one-argument form means index -1. So "width" finds an item set as "Width", but not one set
    ''' as ("Width", 0). A Nothing name gives False.
    ''' </summary>
    Function ItemExists(item_name As String) As Boolean
    Function ItemExists(item_name As String, item_index As Integer) As Boolean
    ''' <summary>
    ''' In GH_Chunk this returns the stored GH_Item object itself, not a copy, or Nothing when
    ''' absent, without throwing.
    ''' </summary>
    Function FindItem(item_name As String) As GH_Item
    Function FindItem(item_name As String, item_index As Integer) As GH_Item

    ''' <summary>
    ''' Children are keyed the same way as items. ("Param", 0) and ("Param", 1) are separate chunks,
    ''' and the one-argument form only finds a child created without an index.
    ''' </summary>
    Function ChunkExists(chunk_name As String) As Boolean
    Function ChunkExists(chunk_name As String, chunk_index As Integer) As Boolean
    ''' <summary>
    ''' The result is typed as GH_IReader. In GH_Chunk it is the child chunk object itself, so
    ''' reading it reads that child's current content. A Nothing or missing name gives Nothing.
    ''' </summary>
    Function FindChunk(chunk_name As String) As GH_IReader
    Function FindChunk(chunk_name As String, chunk_index As Integer) As GH_IReader

    ''' <summary>
    ''' Use Get for values the format requires, and TryGet for optional ones. Because the value is
    ''' ByRef and left alone on False, a caller can preset a default: with Dim b As Boolean = True,
    ''' TryGetBoolean("Locked", b) keeps True when the item is missing.
    ''' </summary>
    Function GetBoolean(item_name As String) As Boolean
    Function GetBoolean(item_name As String, item_index As Integer) As Boolean
    Function TryGetBoolean(item_name As String, ByRef item_value As Boolean) As Boolean
    Function TryGetBoolean(item_name As String, item_index As Integer, ByRef item_value As Boolean) As Boolean
    ''' <summary>
    ''' Byte holds 0 to 255. Since a value of another kind makes GetX throw, an item must be read
    ''' with the same type it was written with.
    ''' </summary>
    Function GetByte(item_name As String) As Byte
    Function GetByte(item_name As String, item_index As Integer) As Byte
    Function TryGetByte(item_name As String, ByRef item_value As Byte) As Boolean
    Function TryGetByte(item_name As String, item_index As Integer, ByRef item_value As Byte) As Boolean
    ''' <summary>
    ''' Int32 and Int64 are separate kinds here. An item written as one is of another kind for the
    ''' other, so GetInt64 on an Int32 item throws and TryGetInt64 returns False.
    ''' </summary>
    Function GetInt32(item_name As String) As Integer
    Function GetInt32(item_name As String, item_index As Integer) As Integer
    Function TryGetInt32(item_name As String, ByRef item_value As Integer) As Boolean
    Function TryGetInt32(item_name As String, item_index As Integer, ByRef item_value As Integer) As Boolean
    Function GetInt64(item_name As String) As Long
    Function GetInt64(item_name As String, item_index As Integer) As Long
    Function TryGetInt64(item_name As String, ByRef item_value As Long) As Boolean
    Function TryGetInt64(item_name As String, item_index As Integer, ByRef item_value As Long) As Boolean
    ''' <summary>
    ''' Single keeps about 7 significant digits and Double about 15 to 16. A value written as Single
    ''' and read back is not widened to the exact Double the caller may have started from.
    ''' </summary>
    Function GetSingle(item_name As String) As Single
    Function GetSingle(item_name As String, item_index As Integer) As Single
    Function TryGetSingle(item_name As String, ByRef item_value As Single) As Boolean
    Function TryGetSingle(item_name As String, item_index As Integer, ByRef item_value As Single) As Boolean
    Function GetDouble(item_name As String) As Double
    Function GetDouble(item_name As String, item_index As Integer) As Double
    Function TryGetDouble(item_name As String, ByRef item_value As Double) As Boolean
    Function TryGetDouble(item_name As String, item_index As Integer, ByRef item_value As Double) As Boolean
    ''' <summary>
    ''' Decimal keeps 28 to 29 significant decimal digits exactly, which suits values that must
    ''' round-trip in base ten without binary rounding.
    ''' </summary>
    Function GetDecimal(item_name As String) As Decimal
    Function GetDecimal(item_name As String, item_index As Integer) As Decimal
    Function TryGetDecimal(item_name As String, ByRef item_value As Decimal) As Boolean
    Function TryGetDecimal(item_name As String, item_index As Integer, ByRef item_value As Decimal) As Boolean
    ''' <summary>
    ''' The Date value comes back as stored. Whether it carries local or universal time depends on
    ''' what the writer put in.
    ''' </summary>
    Function GetDate(item_name As String) As Date
    Function GetDate(item_name As String, item_index As Integer) As Date
    Function TryGetDate(item_name As String, ByRef item_value As Date) As Boolean
    Function TryGetDate(item_name As String, item_index As Integer, ByRef item_value As Date) As Boolean
    ''' <summary>
    ''' A Guid is a 128-bit value. On a missing item, TryGetGuid leaves a preset Guid.Empty as it
    ''' is, so the caller can test for that.
    ''' </summary>
    Function GetGuid(item_name As String) As Guid
    Function GetGuid(item_name As String, item_index As Integer) As Guid
    Function TryGetGuid(item_name As String, ByRef item_value As Guid) As Boolean
    Function TryGetGuid(item_name As String, item_index As Integer, ByRef item_value As Guid) As Boolean
    ''' <summary>
    ''' Strings follow the same lookup rules. Using TryGetString with a preset default avoids an
    ''' exception for optional text.
    ''' </summary>
    Function GetString(item_name As String) As String
    Function GetString(item_name As String, item_index As Integer) As String
    Function TryGetString(item_name As String, ByRef item_value As String) As Boolean
    Function TryGetString(item_name As String, item_index As Integer, ByRef item_value As String) As Boolean

    ''' <summary>
    ''' Returns the stored absolute path, followed by the stored relative path resolved against
    ''' basePath when both are known: one or two candidates.
    ''' </summary>
    Function GetPath(item_name As String, basePath As String) As String()
    ''' <summary>
    ''' The array always has the absolute path first, so a caller should test each entry in order,
    ''' for example with File.Exists, and take the first that exists. The chunk's ResolvePath helper
    ''' shows how a relative path meets a base: base C:\work\defs\x.gh with "..\images\a.png" gives
    ''' C:\work\images\a.png.
    ''' </summary>
    Function GetPath(item_name As String, item_index As Integer, basePath As String) As String()

    ''' <summary>
    ''' Point holds integer coordinates and PointF holds Single ones. They are different kinds, so
    ''' each must be read with the getter matching how it was written.
    ''' </summary>
    Function GetDrawingPoint(item_name As String) As Point
    Function GetDrawingPoint(item_name As String, item_index As Integer) As Point
    Function TryGetDrawingPoint(item_name As String, ByRef item_value As Point) As Boolean
    Function TryGetDrawingPoint(item_name As String, item_index As Integer, ByRef item_value As Point) As Boolean
    Function GetDrawingPointF(item_name As String) As PointF
    Function GetDrawingPointF(item_name As String, item_index As Integer) As PointF
    Function TryGetDrawingPointF(item_name As String, ByRef item_value As PointF) As Boolean
    Function TryGetDrawingPointF(item_name As String, item_index As Integer, ByRef item_value As PointF) As Boolean
    ''' <summary>
    ''' Size holds integer width and height, and SizeF holds Single ones. As with points, each has
    ''' its own getter pair.
    ''' </summary>
    Function GetDrawingSize(item_name As String) As Size
    Function GetDrawingSize(item_name As String, item_index As Integer) As Size
    Function TryGetDrawingSize(item_name As String, ByRef item_value As Size) As Boolean
    Function TryGetDrawingSize(item_name As String, item_index As Integer, ByRef item_value As Size) As Boolean
    Function GetDrawingSizeF(item_name As String) As SizeF
    Function GetDrawingSizeF(item_name As String, item_index As Integer) As SizeF
    Function TryGetDrawingSizeF(item_name As String, ByRef item_value As SizeF) As Boolean
    Function TryGetDrawingSizeF(item_name As String, item_index As Integer, ByRef item_value As SizeF) As Boolean
    ''' <summary>
    ''' Rectangle is X, Y, Width and Height as integers, and RectangleF uses Single. Reading one as
    ''' the other fails like any mismatched kind.
    ''' </summary>
    Function GetDrawingRectangle(item_name As String) As Rectangle
    Function GetDrawingRectangle(item_name As String, item_index As Integer) As Rectangle
    Function TryGetDrawingRectangle(item_name As String, ByRef item_value As Rectangle) As Boolean
    Function TryGetDrawingRectangle(item_name As String, item_index As Integer, ByRef item_value As Rectangle) As Boolean
    Function GetDrawingRectangleF(item_name As String) As RectangleF
    Function GetDrawingRectangleF(item_name As String, item_index As Integer) As RectangleF
    Function TryGetDrawingRectangleF(item_name As String, ByRef item_value As RectangleF) As Boolean
    Function TryGetDrawingRectangleF(item_name As String, item_index As Integer, ByRef item_value As RectangleF) As Boolean
    ''' <summary>
    ''' Color carries alpha, red, green and blue, so transparency is part of the stored value.
    ''' </summary>
    Function GetDrawingColor(item_name As String) As Color
    Function GetDrawingColor(item_name As String, item_index As Integer) As Color
    Function TryGetDrawingColor(item_name As String, ByRef item_value As Color) As Boolean
    Function TryGetDrawingColor(item_name As String, item_index As Integer, ByRef item_value As Color) As Boolean
    ''' <summary>
    ''' Bitmap is a reference type, so a TryGetDrawingBitmap caller can preset Nothing and test for
    ''' it when the call returns False.
    ''' </summary>
    Function GetDrawingBitmap(item_name As String) As Bitmap
    Function GetDrawingBitmap(item_name As String, item_index As Integer) As Bitmap
    Function TryGetDrawingBitmap(item_name As String, ByRef item_value As Bitmap) As Boolean
    Function TryGetDrawingBitmap(item_name As String, item_index As Integer, ByRef item_value As Bitmap) As Boolean
    ''' <summary>
    ''' Byte arrays can carry any block. GH_Compression.Compress deflates one, and its Decompress
    ''' returns Nothing for data that is not deflated, so a reader of such a block must check for
    ''' Nothing.
    ''' </summary>
    Function GetByteArray(item_name As String) As Byte()
    Function GetByteArray(item_name As String, item_index As Integer) As Byte()
    Function TryGetByteArray(item_name As String, ByRef item_value As Byte()) As Boolean
    Function TryGetByteArray(item_name As String, item_index As Integer, ByRef item_value As Byte()) As Boolean
    ''' <summary>
    ''' The array comes back as a whole, with the length it was written with.
    ''' </summary>
    Function GetDoubleArray(item_name As String) As Double()
    Function GetDoubleArray(item_name As String, item_index As Integer) As Double()
    Function TryGetDoubleArray(item_name As String, ByRef item_value As Double()) As Boolean
    Function TryGetDoubleArray(item_name As String, item_index As Integer, ByRef item_value As Double()) As Boolean
    ''' <summary>
    ''' The getters from here on follow the same Get and TryGet pattern, with and without an index,
    ''' for the geometry and version types of GH_IO.Types.
    ''' </summary>
    Function GetPoint2D(item_name As String) As GH_Point2D
    Function GetPoint2D(item_name As String, item_index As Integer) As GH_Point2D
    Function TryGetPoint2D(item_name As String, ByRef item_value As GH_Point2D) As Boolean
    Function TryGetPoint2D(item_name As String, item_index As Integer, ByRef item_value As GH_Point2D) As Boolean
    Function GetPoint3D(item_name As String) As GH_Point3D
    Function GetPoint3D(item_name As String, item_index As Integer) As GH_Point3D
    Function TryGetPoint3D(item_name As String, ByRef item_value As GH_Point3D) As Boolean
    Function TryGetPoint3D(item_name As String, item_index As Integer, ByRef item_value As GH_Point3D) As Boolean
    Function GetPoint4D(item_name As String) As GH_Point4D
    Function GetPoint4D(item_name As String, item_index As Integer) As GH_Point4D
    Function TryGetPoint4D(item_name As String, ByRef item_value As GH_Point4D) As Boolean
    Function TryGetPoint4D(item_name As String, item_index As Integer, ByRef item_value As GH_Point4D) As Boolean
    Function GetInterval1D(item_name As String) As GH_Interval1D
    Function GetInterval1D(item_name As String, item_index As Integer) As GH_Interval1D
    Function TryGetInterval1D(item_name As String, ByRef item_value As GH_Interval1D) As Boolean
    Function TryGetInterval1D(item_name As String, item_index As Integer, ByRef item_value As GH_Interval1D) As Boolean
    Function GetInterval2D(item_name As String) As GH_Interval2D
    Function GetInterval2D(item_name As String, item_index As Integer) As GH_Interval2D
    Function TryGetInterval2D(item_name As String, ByRef item_value As GH_Interval2D) As Boolean
    Function TryGetInterval2D(item_name As String, item_index As Integer, ByRef item_value As GH_Interval2D) As Boolean
    Function GetLine(item_name As String) As GH_Line
    Function GetLine(item_name As String, item_index As Integer) As GH_Line
    Function TryGetLine(item_name As String, ByRef item_value As GH_Line) As Boolean
    Function TryGetLine(item_name As String, item_index As Integer, ByRef item_value As GH_Line) As Boolean
    Function GetBoundingBox(item_name As String) As GH_BoundingBox
    Function GetBoundingBox(item_name As String, item_index As Integer) As GH_BoundingBox
    Function TryGetBoundingBox(item_name As String, ByRef item_value As GH_BoundingBox) As Boolean
    Function TryGetBoundingBox(item_name As String, item_index As Integer, ByRef item_value As GH_BoundingBox) As Boolean
    ''' <summary>
    ''' Each of these types has its own item kind, so a value written as one type is of another kind
    ''' for every other getter.
    ''' </summary>
    Function GetPlane(item_name As String) As GH_Plane
    Function GetPlane(item_name As String, item_index As Integer) As GH_Plane
    Function TryGetPlane(item_name As String, ByRef item_value As GH_Plane) As Boolean
    Function TryGetPlane(item_name As String, item_index As Integer, ByRef item_value As GH_Plane) As Boolean
    ''' <summary>
    ''' GetVersion and TryGetVersion close the interface under the same lookup and failure rules as
    ''' the getters above.
    ''' </summary>
    Function GetVersion(item_name As String) As GH_Version
    Function GetVersion(item_name As String, item_index As Integer) As GH_Version
    Function TryGetVersion(item_name As String, ByRef item_value As GH_Version) As Boolean
    Function TryGetVersion(item_name As String, item_index As Integer, ByRef item_value As GH_Version) As Boolean
  End Interface

End Namespace
