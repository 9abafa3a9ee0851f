Imports System.Drawing
Imports System.IO
Imports System.Xml
Imports GH_IO.Types

Namespace GH_IO.Serialization

  Partial Public Class GH_Chunk

#Region "Set"
    ''' <summary>
    ''' Every un-indexed setter in this region passes -1 as the index, and every getter without an
    ''' index looks up -1 as well, so a value stored here is read back by name alone. The GH_Types
    ''' tag saved with the value records which setter produced the item; GetPath checks that tag for
    ''' its own type, while the other getters ask ValueAs for the type they want.
    ''' </summary>
    Public Sub SetBoolean(item_name As String, item_value As Boolean) Implements GH_IWriter.SetBoolean
      StoreItem(item_name, -1, GH_Types.gh_bool, item_value)
    End Sub
    ''' <summary>
    ''' The indexed setters hand item_index to StoreItem unchanged. To read such an item back, pass
    ''' the same name and index to the indexed Get or TryGet overload, because the overloads without
    ''' an index always ask for -1.
    ''' </summary>
    Public Sub SetBoolean(item_name As String, item_index As Integer, item_value As Boolean) Implements GH_IWriter.SetBoolean
      StoreItem(item_name, item_index, GH_Types.gh_bool, item_value)
    End Sub
    ''' <summary>
    ''' Byte, Int32 and Int64 values each carry their own tag, so the archive keeps the width the
    ''' writer chose. A reader asking for another width relies on ValueAs to convert, and the TryGet
    ''' forms turn a failed conversion into False.
    ''' </summary>
    Public Sub SetByte(item_name As String, item_value As Byte) Implements GH_IWriter.SetByte
      StoreItem(item_name, -1, GH_Types.gh_byte, item_value)
    End Sub
    Public Sub SetByte(item_name As String, item_index As Integer, item_value As Byte) Implements GH_IWriter.SetByte
      StoreItem(item_name, item_index, GH_Types.gh_byte, item_value)
    End Sub
    ''' <summary>
    ''' SetInt32 and SetInt64 differ only in tag and value type: an Integer 5 and a Long 5 give
    ''' items with different tags even though they hold the same number.
    ''' </summary>
    Public Sub SetInt32(item_name As String, item_value As Integer) Implements GH_IWriter.SetInt32
      StoreItem(item_name, -1, GH_Types.gh_int32, item_value)
    End Sub
    Public Sub SetInt32(item_name As String, item_index As Integer, item_value As Integer) Implements GH_IWriter.SetInt32
      StoreItem(item_name, item_index, GH_Types.gh_int32, item_value)
    End Sub
    Public Sub SetInt64(item_name As String, item_value As Long) Implements GH_IWriter.SetInt64
      StoreItem(item_name, -1, GH_Types.gh_int64, item_value)
    End Sub
    Public Sub SetInt64(item_name As String, item_index As Integer, item_value As Long) Implements GH_IWriter.SetInt64
      StoreItem(item_name, item_index, GH_Types.gh_int64, item_value)
    End Sub
    ''' <summary>
    ''' Single and Double are tagged separately as well; writing a Single and reading it with
    ''' GetDouble goes through ValueAs rather than returning the stored value as it is.
    ''' </summary>
    Public Sub SetSingle(item_name As String, item_value As Single) Implements GH_IWriter.SetSingle
      StoreItem(item_name, -1, GH_Types.gh_single, item_value)
    End Sub
    Public Sub SetSingle(item_name As String, item_index As Integer, item_value As Single) Implements GH_IWriter.SetSingle
      StoreItem(item_name, item_index, GH_Types.gh_single, item_value)
    End Sub
    ''' <summary>
    ''' These setters do no validation of the number; NaN or an infinity is passed to StoreItem like
    ''' any other Double.
    ''' </summary>
    Public Sub SetDouble(item_name As String, item_value As Double) Implements GH_IWriter.SetDouble
      StoreItem(item_name, -1, GH_Types.gh_double, item_value)
    End Sub
    Public Sub SetDouble(item_name As String, item_index As Integer, item_value As Double) Implements GH_IWriter.SetDouble
      StoreItem(item_name, item_index, GH_Types.gh_double, item_value)
    End Sub
    ''' <summary>
    ''' Decimal keeps a tag of its own, distinct from Double, so the item records that a decimal was
    ''' written.
    ''' </summary>
    Public Sub SetDecimal(item_name As String, item_value As Decimal) Implements GH_IWriter.SetDecimal
      StoreItem(item_name, -1, GH_Types.gh_decimal, item_value)
    End Sub
    Public Sub SetDecimal(item_name As String, item_index As Integer, item_value As Decimal) Implements GH_IWriter.SetDecimal
      StoreItem(item_name, item_index, GH_Types.gh_decimal, item_value)
    End Sub
    ''' <summary>
    ''' The Date is passed to StoreItem as it is; these setters do no conversion of kind or time
    ''' zone.
    ''' </summary>
    Public Sub SetDate(item_name As String, item_value As Date) Implements GH_IWriter.SetDate
      StoreItem(item_name, -1, GH_Types.gh_date, item_value)
    End Sub
    Public Sub SetDate(item_name As String, item_index As Integer, item_value As Date) Implements GH_IWriter.SetDate
      StoreItem(item_name, item_index, GH_Types.gh_date, item_value)
    End Sub
    Public Sub SetGuid(item_name As String, item_value As Guid) Implements GH_IWriter.SetGuid
      StoreItem(item_name, -1, GH_Types.gh_guid, item_value)
    End Sub
    Public Sub SetGuid(item_name As String, item_index As Integer, item_value As Guid) Implements GH_IWriter.SetGuid
      StoreItem(item_name, item_index, GH_Types.gh_guid, item_value)
    End Sub
    ''' <summary>
    ''' The string is passed on without a null check or copy. Strings cannot change after creation,
    ''' so no clone is needed, unlike the arrays below.
    ''' </summary>
    Public Sub SetString(item_name As String, item_value As String) Implements GH_IWriter.SetString
      StoreItem(item_name, -1, GH_Types.gh_string, item_value)
    End Sub
    ''' <summary>
    ''' Indexed strings suit a loop: SetString("Name", i, names(i)) for i from 0 stores one item per
    ''' index, each read back with GetString("Name", i).
    ''' </summary>
    Public Sub SetString(item_name As String, item_index As Integer, item_value As String) Implements GH_IWriter.SetString
      StoreItem(item_name, item_index, GH_Types.gh_string, item_value)
    End Sub
    ''' <summary>
    ''' The System.Drawing structures (Point, PointF, Size, SizeF, Rectangle, RectangleF, Color) are
    ''' value types received ByVal, so item_value is already a copy and later changes to the
    ''' caller's variable never reach the archive.
    ''' </summary>
    Public Sub SetDrawingPoint(item_name As String, item_value As Point) Implements GH_IWriter.SetDrawingPoint
      StoreItem(item_name, -1, GH_Types.gh_drawing_point, item_value)
    End Sub
    Public Sub SetDrawingPoint(item_name As String, item_index As Integer, item_value As Point) Implements GH_IWriter.SetDrawingPoint
      StoreItem(item_name, item_index, GH_Types.gh_drawing_point, item_value)
    End Sub
    Public Sub SetDrawingPointF(item_name As String, item_value As PointF) Implements GH_IWriter.SetDrawingPointF
      StoreItem(item_name, -1, GH_Types.gh_drawing_pointf, item_value)
    End Sub
    Public Sub SetDrawingPointF(item_name As String, item_index As Integer, item_value As PointF) Implements GH_IWriter.SetDrawingPointF
      StoreItem(item_name, item_index, GH_Types.gh_drawing_pointf, item_value)
    End Sub
    Public Sub SetDrawingSize(item_name As String, item_value As Size) Implements GH_IWriter.SetDrawingSize
      StoreItem(item_name, -1, GH_Types.gh_drawing_size, item_value)
    End Sub
    Public Sub SetDrawingSize(item_name As String, item_index As Integer, item_value As Size) Implements GH_IWriter.SetDrawingSize
      StoreItem(item_name, item_index, GH_Types.gh_drawing_size, item_value)
    End Sub
    Public Sub SetDrawingSizeF(item_name As String, item_value As SizeF) Implements GH_IWriter.SetDrawingSizeF
      StoreItem(item_name, -1, GH_Types.gh_drawing_sizef, item_value)
    End Sub
    Public Sub SetDrawingSizeF(item_name As String, item_index As Integer, item_value As SizeF) Implements GH_IWriter.SetDrawingSizeF
      StoreItem(item_name, item_index, GH_Types.gh_drawing_sizef, item_value)
    End Sub
    Public Sub SetDrawingRectangle(item_name As String, item_value As Rectangle) Implements GH_IWriter.SetDrawingRectangle
      StoreItem(item_name, -1, GH_Types.gh_drawing_rectangle, item_value)
    End Sub
    Public Sub SetDrawingRectangle(item_name As String, item_index As Integer, item_value As Rectangle) Implements GH_IWriter.SetDrawingRectangle
      StoreItem(item_name, item_index, GH_Types.gh_drawing_rectangle, item_value)
    End Sub
    Public Sub SetDrawingRectangleF(item_name As String, item_value As RectangleF) Implements GH_IWriter.SetDrawingRectangleF
      StoreItem(item_name, -1, GH_Types.gh_drawing_rectanglef, item_value)
    End Sub
    Public Sub SetDrawingRectangleF(item_name As String, item_index As Integer, item_value As RectangleF) Implements GH_IWriter.SetDrawingRectangleF
      StoreItem(item_name, item_index, GH_Types.gh_drawing_rectanglef, item_value)
    End Sub
    ''' <summary>
    ''' Color is handed over as the Drawing structure itself under gh_drawing_color; these setters
    ''' do not split it into channels.
    ''' </summary>
    Public Sub SetDrawingColor(item_name As String, item_value As Color) Implements GH_IWriter.SetDrawingColor
      StoreItem(item_name, -1, GH_Types.gh_drawing_color, item_value)
    End Sub
    Public Sub SetDrawingColor(item_name As String, item_index As Integer, item_value As Color) Implements GH_IWriter.SetDrawingColor
      StoreItem(item_name, item_index, GH_Types.gh_drawing_color, item_value)
    End Sub
    ''' <summary>
    ''' Bitmaps are not stored as objects: GH_Item.BitmapToBytes turns the image into a byte array
    ''' at the time of the call and the item is tagged gh_drawing_bitmap. The getters read that item
    ''' as Byte() and pass it to BytesToBitmap.
    ''' </summary>
    Public Sub SetDrawingBitmap(item_name As String, item_value As Bitmap) Implements GH_IWriter.SetDrawingBitmap
      StoreItem(item_name, -1, GH_Types.gh_drawing_bitmap, GH_Item.BitmapToBytes(item_value))
    End Sub
    Public Sub SetDrawingBitmap(item_name As String, item_index As Integer, item_value As Bitmap) Implements GH_IWriter.SetDrawingBitmap
      StoreItem(item_name, item_index, GH_Types.gh_drawing_bitmap, GH_Item.BitmapToBytes(item_value))
    End Sub
    ''' <summary>
    ''' Clone gives the chunk its own copy of the array, so editing the caller's array after
    ''' SetByteArray leaves the stored bytes unchanged. A Nothing array is passed on as Nothing
    ''' rather than cloned, since calling Clone on Nothing would throw.
    ''' </summary>
    Public Sub SetByteArray(item_name As String, item_value As Byte()) Implements GH_IWriter.SetByteArray
      StoreItem(item_name, -1, GH_Types.gh_bytearray, If(item_value Is Nothing, Nothing, item_value.Clone()))
    End Sub
    ''' <summary>
    ''' Each call clones separately, so storing one array under indices 0 and 1 yields two
    ''' independent copies.
    ''' </summary>
    Public Sub SetByteArray(item_name As String, item_index As Integer, item_value As Byte()) Implements GH_IWriter.SetByteArray
      StoreItem(item_name, item_index, GH_Types.gh_bytearray, If(item_value Is Nothing, Nothing, item_value.Clone()))
    End Sub
    ''' <summary>
    ''' Same copy-on-store rule as the byte arrays: with {1.0, 2.0} stored, setting element 0 of the
    ''' caller's array to 9.0 afterwards still leaves 1.0 in the archive.
    ''' </summary>
    Public Sub SetDoubleArray(item_name As String, item_value As Double()) Implements GH_IWriter.SetDoubleArray
      StoreItem(item_name, -1, GH_Types.gh_doublearray, If(item_value Is Nothing, Nothing, item_value.Clone()))
    End Sub
    Public Sub SetDoubleArray(item_name As String, item_index As Integer, item_value As Double()) Implements GH_IWriter.SetDoubleArray
      StoreItem(item_name, item_index, GH_Types.gh_doublearray, If(item_value Is Nothing, Nothing, item_value.Clone()))
    End Sub
    ''' <summary>
    ''' Points of two, three and four coordinates use three separate tags, so the stored item keeps
    ''' the dimension that was written.
    ''' </summary>
    Public Sub SetPoint2D(item_name As String, item_value As GH_Point2D) Implements GH_IWriter.SetPoint2D
      StoreItem(item_name, -1, GH_Types.gh_point2d, item_value)
    End Sub
    Public Sub SetPoint2D(item_name As String, item_index As Integer, item_value As GH_Point2D) Implements GH_IWriter.SetPoint2D
      StoreItem(item_name, item_index, GH_Types.gh_point2d, item_value)
    End Sub
    Public Sub SetPoint3D(item_name As String, item_value As GH_Point3D) Implements GH_IWriter.SetPoint3D
      StoreItem(item_name, -1, GH_Types.gh_point3d, item_value)
    End Sub
    Public Sub SetPoint3D(item_name As String, item_index As Integer, item_value As GH_Point3D) Implements GH_IWriter.SetPoint3D
      StoreItem(item_name, item_index, GH_Types.gh_point3d, item_value)
    End Sub
    Public Sub SetPoint4D(item_name As String, item_value As GH_Point4D) Implements GH_IWriter.SetPoint4D
      StoreItem(item_name, -1, GH_Types.gh_point4d, item_value)
    End Sub
    Public Sub SetPoint4D(item_name As String, item_index As Integer, item_value As GH_Point4D) Implements GH_IWriter.SetPoint4D
      StoreItem(item_name, item_index, GH_Types.gh_point4d, item_value)
    End Sub
    ''' <summary>
    ''' Intervals, lines, bounding boxes and planes follow the same pattern: one un-indexed and one
    ''' indexed setter per type, with both members of each pair using the same tag.
    ''' </summary>
    Public Sub SetInterval1D(item_name As String, item_value As GH_Interval1D) Implements GH_IWriter.SetInterval1D
      StoreItem(item_name, -1, GH_Types.gh_interval1d, item_value)
    End Sub
    Public Sub SetInterval1D(item_name As String, item_index As Integer, item_value As GH_Interval1D) Implements GH_IWriter.SetInterval1D
      StoreItem(item_name, item_index, GH_Types.gh_interval1d, item_value)
    End Sub
    Public Sub SetInterval2D(item_name As String, item_value As GH_Interval2D) Implements GH_IWriter.SetInterval2D
      StoreItem(item_name, -1, GH_Types.gh_interval2d, item_value)
    End Sub
    Public Sub SetInterval2D(item_name As String, item_index As Integer, item_value As GH_Interval2D) Implements GH_IWriter.SetInterval2D
      StoreItem(item_name, item_index, GH_Types.gh_interval2d, item_value)
    End Sub
    Public Sub SetLine(item_name As String, item_value As GH_Line) Implements GH_IWriter.SetLine
      StoreItem(item_name, -1, GH_Types.gh_line, item_value)
    End Sub
    Public Sub SetLine(item_name As String, item_index As Integer, item_value As GH_Line) Implements GH_IWriter.SetLine
      StoreItem(item_name, item_index, GH_Types.gh_line, item_value)
    End Sub
    ''' <summary>
    ''' A bounding box is one item with its own tag, not two separate point items.
    ''' </summary>
    Public Sub SetBoundingBox(item_name As String, item_value As GH_BoundingBox) Implements GH_IWriter.SetBoundingBox
      StoreItem(item_name, -1, GH_Types.gh_boundingbox, item_value)
    End Sub
    Public Sub SetBoundingBox(item_name As String, item_index As Integer, item_value As GH_BoundingBox) Implements GH_IWriter.SetBoundingBox
      StoreItem(item_name, item_index, GH_Types.gh_boundingbox, item_value)
    End Sub
    ''' <summary>
    ''' A plane is one gh_plane item; nothing here splits it into origin and axes.
    ''' </summary>
    Public Sub SetPlane(item_name As String, item_value As GH_Plane) Implements GH_IWriter.SetPlane
      StoreItem(item_name, -1, GH_Types.gh_plane, item_value)
    End Sub
    Public Sub SetPlane(item_name As String, item_index As Integer, item_value As GH_Plane) Implements GH_IWriter.SetPlane
      StoreItem(item_name, item_index, GH_Types.gh_plane, item_value)
    End Sub
    ''' <summary>
    ''' Versions given as a GH_Version are stored directly. The overloads below that take major,
    ''' minor and revision build one and call these, so both forms end up as the same gh_version
    ''' item.
    ''' </summary>
    Public Sub SetVersion(item_name As String, item_value As GH_Version) Implements GH_IWriter.SetVersion
      StoreItem(item_name, -1, GH_Types.gh_version, item_value)
    End Sub
    Public Sub SetVersion(item_name As String, item_index As Integer, item_value As GH_Version) Implements GH_IWriter.SetVersion
      StoreItem(item_name, item_index, GH_Types.gh_version, item_value)
    End Sub
    ''' <summary>
    ''' A path is stored as two strings: absolutePath first, then its form relative to basePath as
    ''' RelativePath gives it. GetPath returns element 0 unchanged and passes element 1 to
    ''' ResolvePath together with the basePath the reader supplies.
    ''' </summary>
    Public Sub SetPath(item_name As String, absolutePath As String, basePath As String) Implements GH_IWriter.SetPath
      StoreItem(item_name, -1, GH_Types.gh_path, New String() {absolutePath, RelativePath(absolutePath, basePath)})
    End Sub
    ''' <summary>
    ''' Indexed form of SetPath; the same two-string layout applies, so GetPath with the matching
    ''' index can return the absolute string and attempt the relative one.
    ''' </summary>
    Public Sub SetPath(item_name As String, item_index As Integer, absolutePath As String, basePath As String) Implements GH_IWriter.SetPath
      StoreItem(item_name, item_index, GH_Types.gh_path, New String() {absolutePath, RelativePath(absolutePath, basePath)})
    End Sub
    ''' <summary>
    ''' Wraps the three numbers in a GH_Version and delegates, so SetVersion("V", 1, 2, 3) stores
    ''' exactly what SetVersion("V", New GH_Version(1, 2, 3)) would, under the gh_version tag.
    ''' </summary>
    Public Sub SetVersion(item_name As String, major As Integer, minor As Integer, revision As Integer) Implements GH_IWriter.SetVersion
      SetVersion(item_name, New GH_Version(major, minor, revision))
    End Sub
    ''' <summary>
    ''' Indexed form of the same wrapper; the index is passed through to the indexed GH_Version
    ''' overload.
    ''' </summary>
    Public Sub SetVersion(item_name As String, item_index As Integer, major As Integer, minor As Integer, revision As Integer) Implements GH_IWriter.SetVersion
      SetVersion(item_name, item_index, New GH_Version(major, minor, revision))
    End Sub
#End Region

#Region "Get"
    ''' <summary>
    ''' Strict getters like this one leave the missing case to FindItemOrThrow and catch nothing, so
    ''' a conversion error from ValueAs reaches the caller; TryGetBoolean is the form that returns
    ''' False instead.
    ''' </summary>
    Public Function GetBoolean(item_name As String) As Boolean Implements GH_IReader.GetBoolean
      Return FindItemOrThrow(item_name, -1).ValueAs(Of Boolean)()
    End Function
    Public Function GetBoolean(item_name As String, item_index As Integer) As Boolean Implements GH_IReader.GetBoolean
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of Boolean)()
    End Function
    ''' <summary>
    ''' Forwards with -1, the index the un-indexed setters store under.
    ''' </summary>
    Public Function TryGetBoolean(item_name As String, ByRef item_value As Boolean) As Boolean Implements GH_IReader.TryGetBoolean
      Return TryGetBoolean(item_name, -1, item_value)
    End Function
    ''' <summary>
    ''' Pattern shared by every TryGet here: a missing item or a value that ValueAs cannot convert
    ''' gives False. The ByRef argument is written only after a successful conversion, so on False
    ''' it still holds whatever the caller put in it.
    ''' </summary>
    Public Function TryGetBoolean(item_name As String, item_index As Integer, ByRef item_value As Boolean) As Boolean Implements GH_IReader.TryGetBoolean
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        ' The assignment happens only if ValueAs returns, so callers can preload a default: a
        ' variable preset to True stays True when the item is missing or cannot be converted.
        item_value = item.ValueAs(Of Boolean)()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    ''' <summary>
    ''' The requested type, not the stored tag, selects the conversion ValueAs performs; an item
    ''' written with SetInt32 is still asked for as Byte here.
    ''' </summary>
    Public Function GetByte(item_name As String) As Byte Implements GH_IReader.GetByte
      Return FindItemOrThrow(item_name, -1).ValueAs(Of Byte)()
    End Function
    ''' <summary>
    ''' The index passes straight to FindItemOrThrow, so a wrong index is handled just like a wrong
    ''' name.
    ''' </summary>
    Public Function GetByte(item_name As String, item_index As Integer) As Byte Implements GH_IReader.GetByte
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of Byte)()
    End Function
    Public Function TryGetByte(item_name As String, ByRef item_value As Byte) As Boolean Implements GH_IReader.TryGetByte
      Return TryGetByte(item_name, -1, item_value)
    End Function
    ''' <summary>
    ''' Same TryGet pattern as TryGetBoolean, with Byte as the target type; an OverflowException
    ''' from the narrowing is reported as False.
    ''' </summary>
    Public Function TryGetByte(item_name As String, item_index As Integer, ByRef item_value As Byte) As Boolean Implements GH_IReader.TryGetByte
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        item_value = item.ValueAs(Of Byte)()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    Public Function GetInt32(item_name As String) As Integer Implements GH_IReader.GetInt32
      Return FindItemOrThrow(item_name, -1).ValueAs(Of Integer)()
    End Function
    Public Function GetInt32(item_name As String, item_index As Integer) As Integer Implements GH_IReader.GetInt32
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of Integer)()
    End Function
    Public Function TryGetInt32(item_name As String, ByRef item_value As Integer) As Boolean Implements GH_IReader.TryGetInt32
      Return TryGetInt32(item_name, -1, item_value)
    End Function
    ''' <summary>
    ''' A missing item leaves the argument untouched: with Dim x As Integer = 7 and no item "N",
    ''' TryGetInt32("N", x) returns False and x is still 7.
    ''' </summary>
    Public Function TryGetInt32(item_name As String, item_index As Integer, ByRef item_value As Integer) As Boolean Implements GH_IReader.TryGetInt32
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        item_value = item.ValueAs(Of Integer)()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    ''' <summary>
    ''' GetInt64 on an item stored by SetInt32 still asks ValueAs for a Long, so the result depends
    ''' on the conversion there rather than on a tag check in this method.
    ''' </summary>
    Public Function GetInt64(item_name As String) As Long Implements GH_IReader.GetInt64
      Return FindItemOrThrow(item_name, -1).ValueAs(Of Long)()
    End Function
    Public Function GetInt64(item_name As String, item_index As Integer) As Long Implements GH_IReader.GetInt64
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of Long)()
    End Function
    Public Function TryGetInt64(item_name As String, ByRef item_value As Long) As Boolean Implements GH_IReader.TryGetInt64
      Return TryGetInt64(item_name, -1, item_value)
    End Function
    Public Function TryGetInt64(item_name As String, item_index As Integer, ByRef item_value As Long) As Boolean Implements GH_IReader.TryGetInt64
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        item_value = item.ValueAs(Of Long)()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    Public Function GetSingle(item_name As String) As Single Implements GH_IReader.GetSingle
      Return FindItemOrThrow(item_name, -1).ValueAs(Of Single)()
    End Function
    Public Function GetSingle(item_name As String, item_index As Integer) As Single Implements GH_IReader.GetSingle
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of Single)()
    End Function
    Public Function TryGetSingle(item_name As String, ByRef item_value As Single) As Boolean Implements GH_IReader.TryGetSingle
      Return TryGetSingle(item_name, -1, item_value)
    End Function
    Public Function TryGetSingle(item_name As String, item_index As Integer, ByRef item_value As Single) As Boolean Implements GH_IReader.TryGetSingle
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        item_value = item.ValueAs(Of Single)()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    ''' <summary>
    ''' GetDouble never inspects the tag, so an item stored with SetSingle or SetInt32 is requested
    ''' as Double just the same.
    ''' </summary>
    Public Function GetDouble(item_name As String) As Double Implements GH_IReader.GetDouble
      Return FindItemOrThrow(item_name, -1).ValueAs(Of Double)()
    End Function
    Public Function GetDouble(item_name As String, item_index As Integer) As Double Implements GH_IReader.GetDouble
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of Double)()
    End Function
    Public Function TryGetDouble(item_name As String, ByRef item_value As Double) As Boolean Implements GH_IReader.TryGetDouble
      Return TryGetDouble(item_name, -1, item_value)
    End Function
    ''' <summary>
    ''' For optional values, preset the default, call this, and the default survives whenever False
    ''' comes back.
    ''' </summary>
    Public Function TryGetDouble(item_name As String, item_index As Integer, ByRef item_value As Double) As Boolean Implements GH_IReader.TryGetDouble
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        item_value = item.ValueAs(Of Double)()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    ''' <summary>
    ''' A Decimal result comes straight from ValueAs(Of Decimal); if that conversion raises
    ''' OverflowException, GetDecimal throws it while TryGetDecimal returns False.
    ''' </summary>
    Public Function GetDecimal(item_name As String) As Decimal Implements GH_IReader.GetDecimal
      Return FindItemOrThrow(item_name, -1).ValueAs(Of Decimal)()
    End Function
    Public Function GetDecimal(item_name As String, item_index As Integer) As Decimal Implements GH_IReader.GetDecimal
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of Decimal)()
    End Function
    Public Function TryGetDecimal(item_name As String, ByRef item_value As Decimal) As Boolean Implements GH_IReader.TryGetDecimal
      Return TryGetDecimal(item_name, -1, item_value)
    End Function
    Public Function TryGetDecimal(item_name As String, item_index As Integer, ByRef item_value As Decimal) As Boolean Implements GH_IReader.TryGetDecimal
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        item_value = item.ValueAs(Of Decimal)()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    ''' <summary>
    ''' Date reads mirror SetDate: no time-zone handling happens in this class.
    ''' </summary>
    Public Function GetDate(item_name As String) As Date Implements GH_IReader.GetDate
      Return FindItemOrThrow(item_name, -1).ValueAs(Of Date)()
    End Function
    Public Function GetDate(item_name As String, item_index As Integer) As Date Implements GH_IReader.GetDate
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of Date)()
    End Function
    Public Function TryGetDate(item_name As String, ByRef item_value As Date) As Boolean Implements GH_IReader.TryGetDate
      Return TryGetDate(item_name, -1, item_value)
    End Function
    Public Function TryGetDate(item_name As String, item_index As Integer, ByRef item_value As Date) As Boolean Implements GH_IReader.TryGetDate
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        item_value = item.ValueAs(Of Date)()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    ''' <summary>
    ''' An item that ValueAs cannot turn into a Guid makes GetGuid throw and TryGetGuid return
    ''' False.
    ''' </summary>
    Public Function GetGuid(item_name As String) As Guid Implements GH_IReader.GetGuid
      Return FindItemOrThrow(item_name, -1).ValueAs(Of Guid)()
    End Function
    Public Function GetGuid(item_name As String, item_index As Integer) As Guid Implements GH_IReader.GetGuid
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of Guid)()
    End Function
    Public Function TryGetGuid(item_name As String, ByRef item_value As Guid) As Boolean Implements GH_IReader.TryGetGuid
      Return TryGetGuid(item_name, -1, item_value)
    End Function
    Public Function TryGetGuid(item_name As String, item_index As Integer, ByRef item_value As Guid) As Boolean Implements GH_IReader.TryGetGuid
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        item_value = item.ValueAs(Of Guid)()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    ''' <summary>
    ''' GetString adds no null handling of its own; the result is whatever ValueAs(Of String)
    ''' returns.
    ''' </summary>
    Public Function GetString(item_name As String) As String Implements GH_IReader.GetString
      Return FindItemOrThrow(item_name, -1).ValueAs(Of String)()
    End Function
    Public Function GetString(item_name As String, item_index As Integer) As String Implements GH_IReader.GetString
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of String)()
    End Function
    Public Function TryGetString(item_name As String, ByRef item_value As String) As Boolean Implements GH_IReader.TryGetString
      Return TryGetString(item_name, -1, item_value)
    End Function
    ''' <summary>
    ''' True only says that ValueAs returned, so a True result does not by itself rule out a Nothing
    ''' string.
    ''' </summary>
    Public Function TryGetString(item_name As String, item_index As Integer, ByRef item_value As String) As Boolean Implements GH_IReader.TryGetString
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        item_value = item.ValueAs(Of String)()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    ''' <summary>
    ''' The Drawing getters mirror their setters type for type, each reading through ValueAs with
    ''' the matching structure.
    ''' </summary>
    Public Function GetDrawingPoint(item_name As String) As Point Implements GH_IReader.GetDrawingPoint
      Return FindItemOrThrow(item_name, -1).ValueAs(Of Point)()
    End Function
    Public Function GetDrawingPoint(item_name As String, item_index As Integer) As Point Implements GH_IReader.GetDrawingPoint
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of Point)()
    End Function
    Public Function TryGetDrawingPoint(item_name As String, ByRef item_value As Point) As Boolean Implements GH_IReader.TryGetDrawingPoint
      Return TryGetDrawingPoint(item_name, -1, item_value)
    End Function
    Public Function TryGetDrawingPoint(item_name As String, item_index As Integer, ByRef item_value As Point) As Boolean Implements GH_IReader.TryGetDrawingPoint
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        item_value = item.ValueAs(Of Point)()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    Public Function GetDrawingPointF(item_name As String) As PointF Implements GH_IReader.GetDrawingPointF
      Return FindItemOrThrow(item_name, -1).ValueAs(Of PointF)()
    End Function
    Public Function GetDrawingPointF(item_name As String, item_index As Integer) As PointF Implements GH_IReader.GetDrawingPointF
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of PointF)()
    End Function
    Public Function TryGetDrawingPointF(item_name As String, ByRef item_value As PointF) As Boolean Implements GH_IReader.TryGetDrawingPointF
      Return TryGetDrawingPointF(item_name, -1, item_value)
    End Function
    Public Function TryGetDrawingPointF(item_name As String, item_index As Integer, ByRef item_value As PointF) As Boolean Implements GH_IReader.TryGetDrawingPointF
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        item_value = item.ValueAs(Of PointF)()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    Public Function GetDrawingSize(item_name As String) As Size Implements GH_IReader.GetDrawingSize
      Return FindItemOrThrow(item_name, -1).ValueAs(Of Size)()
    End Function
    Public Function GetDrawingSize(item_name As String, item_index As Integer) As Size Implements GH_IReader.GetDrawingSize
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of Size)()
    End Function
    Public Function TryGetDrawingSize(item_name As String, ByRef item_value As Size) As Boolean Implements GH_IReader.TryGetDrawingSize
      Return TryGetDrawingSize(item_name, -1, item_value)
    End Function
    ''' <summary>
    ''' On failure the caller's Size is kept; a variable that was only declared therefore stays
    ''' Size.Empty.
    ''' </summary>
    Public Function TryGetDrawingSize(item_name As String, item_index As Integer, ByRef item_value As Size) As Boolean Implements GH_IReader.TryGetDrawingSize
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        item_value = item.ValueAs(Of Size)()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    Public Function GetDrawingSizeF(item_name As String) As SizeF Implements GH_IReader.GetDrawingSizeF
      Return FindItemOrThrow(item_name, -1).ValueAs(Of SizeF)()
    End Function
    Public Function GetDrawingSizeF(item_name As String, item_index As Integer) As SizeF Implements GH_IReader.GetDrawingSizeF
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of SizeF)()
    End Function
    Public Function TryGetDrawingSizeF(item_name As String, ByRef item_value As SizeF) As Boolean Implements GH_IReader.TryGetDrawingSizeF
      Return TryGetDrawingSizeF(item_name, -1, item_value)
    End Function
    Public Function TryGetDrawingSizeF(item_name As String, item_index As Integer, ByRef item_value As SizeF) As Boolean Implements GH_IReader.TryGetDrawingSizeF
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        item_value = item.ValueAs(Of SizeF)()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    ''' <summary>
    ''' Rectangle and RectangleF are separate types here too; asking for RectangleF on an item set
    ''' with SetDrawingRectangle relies on ValueAs accepting that pairing.
    ''' </summary>
    Public Function GetDrawingRectangle(item_name As String) As Rectangle Implements GH_IReader.GetDrawingRectangle
      Return FindItemOrThrow(item_name, -1).ValueAs(Of Rectangle)()
    End Function
    Public Function GetDrawingRectangle(item_name As String, item_index As Integer) As Rectangle Implements GH_IReader.GetDrawingRectangle
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of Rectangle)()
    End Function
    Public Function TryGetDrawingRectangle(item_name As String, ByRef item_value As Rectangle) As Boolean Implements GH_IReader.TryGetDrawingRectangle
      Return TryGetDrawingRectangle(item_name, -1, item_value)
    End Function
    Public Function TryGetDrawingRectangle(item_name As String, item_index As Integer, ByRef item_value As Rectangle) As Boolean Implements GH_IReader.TryGetDrawingRectangle
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        item_value = item.ValueAs(Of Rectangle)()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    Public Function GetDrawingRectangleF(item_name As String) As RectangleF Implements GH_IReader.GetDrawingRectangleF
      Return FindItemOrThrow(item_name, -1).ValueAs(Of RectangleF)()
    End Function
    Public Function GetDrawingRectangleF(item_name As String, item_index As Integer) As RectangleF Implements GH_IReader.GetDrawingRectangleF
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of RectangleF)()
    End Function
    Public Function TryGetDrawingRectangleF(item_name As String, ByRef item_value As RectangleF) As Boolean Implements GH_IReader.TryGetDrawingRectangleF
      Return TryGetDrawingRectangleF(item_name, -1, item_value)
    End Function
    Public Function TryGetDrawingRectangleF(item_name As String, item_index As Integer, ByRef item_value As RectangleF) As Boolean Implements GH_IReader.TryGetDrawingRectangleF
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        item_value = item.ValueAs(Of RectangleF)()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    Public Function GetDrawingColor(item_name As String) As Color Implements GH_IReader.GetDrawingColor
      Return FindItemOrThrow(item_name, -1).ValueAs(Of Color)()
    End Function
    Public Function GetDrawingColor(item_name As String, item_index As Integer) As Color Implements GH_IReader.GetDrawingColor
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of Color)()
    End Function
    Public Function TryGetDrawingColor(item_name As String, ByRef item_value As Color) As Boolean Implements GH_IReader.TryGetDrawingColor
      Return TryGetDrawingColor(item_name, -1, item_value)
    End Function
    ''' <summary>
    ''' On failure item_value keeps the caller's Color, which is Color.Empty for a variable that was
    ''' only declared.
    ''' </summary>
    Public Function TryGetDrawingColor(item_name As String, item_index As Integer, ByRef item_value As Color) As Boolean Implements GH_IReader.TryGetDrawingColor
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        item_value = item.ValueAs(Of Color)()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    ''' <summary>
    ''' Bitmaps come back in two steps: the item is read as Byte(), the form SetDrawingBitmap
    ''' stored, and BytesToBitmap turns those bytes into an image. The item lookup is done by
    ''' FindItemOrThrow before any decoding starts.
    ''' </summary>
    Public Function GetDrawingBitmap(item_name As String) As Bitmap Implements GH_IReader.GetDrawingBitmap
      Return GH_Item.BytesToBitmap(FindItemOrThrow(item_name, -1).ValueAs(Of Byte())())
    End Function
    Public Function GetDrawingBitmap(item_name As String, item_index As Integer) As Bitmap Implements GH_IReader.GetDrawingBitmap
      Return GH_Item.BytesToBitmap(FindItemOrThrow(item_name, item_index).ValueAs(Of Byte())())
    End Function
    Public Function TryGetDrawingBitmap(item_name As String, ByRef item_value As Bitmap) As Boolean Implements GH_IReader.TryGetDrawingBitmap
      Return TryGetDrawingBitmap(item_name, -1, item_value)
    End Function
    ''' <summary>
    ''' Only InvalidCastException and OverflowException are caught, so an exception thrown by
    ''' BytesToBitmap while decoding is not turned into False and reaches the caller.
    ''' </summary>
    Public Function TryGetDrawingBitmap(item_name As String, item_index As Integer, ByRef item_value As Bitmap) As Boolean Implements GH_IReader.TryGetDrawingBitmap
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        ' item_value is written only after both ValueAs and BytesToBitmap return, so a failure in
        ' either leaves the caller's bitmap reference as it was.
        item_value = GH_Item.BytesToBitmap(item.ValueAs(Of Byte())())
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    ''' <summary>
    ''' This method makes no copy of its own and returns what ValueAs gives, unlike SetByteArray,
    ''' which clones its input.
    ''' </summary>
    Public Function GetByteArray(item_name As String) As Byte() Implements GH_IReader.GetByteArray
      Return FindItemOrThrow(item_name, -1).ValueAs(Of Byte())()
    End Function
    Public Function GetByteArray(item_name As String, item_index As Integer) As Byte() Implements GH_IReader.GetByteArray
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of Byte())()
    End Function
    Public Function TryGetByteArray(item_name As String, ByRef item_value As Byte()) As Boolean Implements GH_IReader.TryGetByteArray
      Return TryGetByteArray(item_name, -1, item_value)
    End Function
    ''' <summary>
    ''' On success item_value refers to the array ValueAs returned; on failure the caller's
    ''' reference, possibly Nothing, is kept.
    ''' </summary>
    Public Function TryGetByteArray(item_name As String, item_index As Integer, ByRef item_value As Byte()) As Boolean Implements GH_IReader.TryGetByteArray
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        item_value = item.ValueAs(Of Byte())()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    ''' <summary>
    ''' Double arrays follow the byte-array reading path, with no clone and no length check in this
    ''' method.
    ''' </summary>
    Public Function GetDoubleArray(item_name As String) As Double() Implements GH_IReader.GetDoubleArray
      Return FindItemOrThrow(item_name, -1).ValueAs(Of Double())()
    End Function
    Public Function GetDoubleArray(item_name As String, item_index As Integer) As Double() Implements GH_IReader.GetDoubleArray
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of Double())()
    End Function
    Public Function TryGetDoubleArray(item_name As String, ByRef item_value As Double()) As Boolean Implements GH_IReader.TryGetDoubleArray
      Return TryGetDoubleArray(item_name, -1, item_value)
    End Function
    Public Function TryGetDoubleArray(item_name As String, item_index As Integer, ByRef item_value As Double()) As Boolean Implements GH_IReader.TryGetDoubleArray
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        item_value = item.ValueAs(Of Double())()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    ''' <summary>
    ''' The point getters request the exact GH_ type asked for; a point stored with SetPoint3D and
    ''' read with GetPoint2D is left to ValueAs to convert or reject.
    ''' </summary>
    Public Function GetPoint2D(item_name As String) As GH_Point2D Implements GH_IReader.GetPoint2D
      Return FindItemOrThrow(item_name, -1).ValueAs(Of GH_Point2D)()
    End Function
    Public Function GetPoint2D(item_name As String, item_index As Integer) As GH_Point2D Implements GH_IReader.GetPoint2D
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of GH_Point2D)()
    End Function
    Public Function TryGetPoint2D(item_name As String, ByRef item_value As GH_Point2D) As Boolean Implements GH_IReader.TryGetPoint2D
      Return TryGetPoint2D(item_name, -1, item_value)
    End Function
    Public Function TryGetPoint2D(item_name As String, item_index As Integer, ByRef item_value As GH_Point2D) As Boolean Implements GH_IReader.TryGetPoint2D
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        item_value = item.ValueAs(Of GH_Point2D)()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    Public Function GetPoint3D(item_name As String) As GH_Point3D Implements GH_IReader.GetPoint3D
      Return FindItemOrThrow(item_name, -1).ValueAs(Of GH_Point3D)()
    End Function
    Public Function GetPoint3D(item_name As String, item_index As Integer) As GH_Point3D Implements GH_IReader.GetPoint3D
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of GH_Point3D)()
    End Function
    Public Function TryGetPoint3D(item_name As String, ByRef item_value As GH_Point3D) As Boolean Implements GH_IReader.TryGetPoint3D
      Return TryGetPoint3D(item_name, -1, item_value)
    End Function
    Public Function TryGetPoint3D(item_name As String, item_index As Integer, ByRef item_value As GH_Point3D) As Boolean Implements GH_IReader.TryGetPoint3D
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        item_value = item.ValueAs(Of GH_Point3D)()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    Public Function GetPoint4D(item_name As String) As GH_Point4D Implements GH_IReader.GetPoint4D
      Return FindItemOrThrow(item_name, -1).ValueAs(Of GH_Point4D)()
    End Function
    Public Function GetPoint4D(item_name As String, item_index As Integer) As GH_Point4D Implements GH_IReader.GetPoint4D
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of GH_Point4D)()
    End Function
    Public Function TryGetPoint4D(item_name As String, ByRef item_value As GH_Point4D) As Boolean Implements GH_IReader.TryGetPoint4D
      Return TryGetPoint4D(item_name, -1, item_value)
    End Function
    Public Function TryGetPoint4D(item_name As String, item_index As Integer, ByRef item_value As GH_Point4D) As Boolean Implements GH_IReader.TryGetPoint4D
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        item_value = item.ValueAs(Of GH_Point4D)()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    ''' <summary>
    ''' Intervals are read the same way; GH_Interval1D and GH_Interval2D have separate tags on the
    ''' writing side.
    ''' </summary>
    Public Function GetInterval1D(item_name As String) As GH_Interval1D Implements GH_IReader.GetInterval1D
      Return FindItemOrThrow(item_name, -1).ValueAs(Of GH_Interval1D)()
    End Function
    Public Function GetInterval1D(item_name As String, item_index As Integer) As GH_Interval1D Implements GH_IReader.GetInterval1D
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of GH_Interval1D)()
    End Function
    Public Function TryGetInterval1D(item_name As String, ByRef item_value As GH_Interval1D) As Boolean Implements GH_IReader.TryGetInterval1D
      Return TryGetInterval1D(item_name, -1, item_value)
    End Function
    Public Function TryGetInterval1D(item_name As String, item_index As Integer, ByRef item_value As GH_Interval1D) As Boolean Implements GH_IReader.TryGetInterval1D
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        item_value = item.ValueAs(Of GH_Interval1D)()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    Public Function GetInterval2D(item_name As String) As GH_Interval2D Implements GH_IReader.GetInterval2D
      Return FindItemOrThrow(item_name, -1).ValueAs(Of GH_Interval2D)()
    End Function
    Public Function GetInterval2D(item_name As String, item_index As Integer) As GH_Interval2D Implements GH_IReader.GetInterval2D
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of GH_Interval2D)()
    End Function
    Public Function TryGetInterval2D(item_name As String, ByRef item_value As GH_Interval2D) As Boolean Implements GH_IReader.TryGetInterval2D
      Return TryGetInterval2D(item_name, -1, item_value)
    End Function
    Public Function TryGetInterval2D(item_name As String, item_index As Integer, ByRef item_value As GH_Interval2D) As Boolean Implements GH_IReader.TryGetInterval2D
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        item_value = item.ValueAs(Of GH_Interval2D)()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    ''' <summary>
    ''' The line, bounding-box and plane getters complete the geometry set, each the counterpart of
    ''' its setter above.
    ''' </summary>
    Public Function GetLine(item_name As String) As GH_Line Implements GH_IReader.GetLine
      Return FindItemOrThrow(item_name, -1).ValueAs(Of GH_Line)()
    End Function
    Public Function GetLine(item_name As String, item_index As Integer) As GH_Line Implements GH_IReader.GetLine
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of GH_Line)()
    End Function
    Public Function TryGetLine(item_name As String, ByRef item_value As GH_Line) As Boolean Implements GH_IReader.TryGetLine
      Return TryGetLine(item_name, -1, item_value)
    End Function
    Public Function TryGetLine(item_name As String, item_index As Integer, ByRef item_value As GH_Line) As Boolean Implements GH_IReader.TryGetLine
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        item_value = item.ValueAs(Of GH_Line)()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    Public Function GetBoundingBox(item_name As String) As GH_BoundingBox Implements GH_IReader.GetBoundingBox
      Return FindItemOrThrow(item_name, -1).ValueAs(Of GH_BoundingBox)()
    End Function
    Public Function GetBoundingBox(item_name As String, item_index As Integer) As GH_BoundingBox Implements GH_IReader.GetBoundingBox
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of GH_BoundingBox)()
    End Function
    Public Function TryGetBoundingBox(item_name As String, ByRef item_value As GH_BoundingBox) As Boolean Implements GH_IReader.TryGetBoundingBox
      Return TryGetBoundingBox(item_name, -1, item_value)
    End Function
    Public Function TryGetBoundingBox(item_name As String, item_index As Integer, ByRef item_value As GH_BoundingBox) As Boolean Implements GH_IReader.TryGetBoundingBox
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        item_value = item.ValueAs(Of GH_BoundingBox)()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    Public Function GetPlane(item_name As String) As GH_Plane Implements GH_IReader.GetPlane
      Return FindItemOrThrow(item_name, -1).ValueAs(Of GH_Plane)()
    End Function
    Public Function GetPlane(item_name As String, item_index As Integer) As GH_Plane Implements GH_IReader.GetPlane
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of GH_Plane)()
    End Function
    Public Function TryGetPlane(item_name As String, ByRef item_value As GH_Plane) As Boolean Implements GH_IReader.TryGetPlane
      Return TryGetPlane(item_name, -1, item_value)
    End Function
    Public Function TryGetPlane(item_name As String, item_index As Integer, ByRef item_value As GH_Plane) As Boolean Implements GH_IReader.TryGetPlane
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        item_value = item.ValueAs(Of GH_Plane)()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    ''' <summary>
    ''' Both SetVersion forms produce the same gh_version item, so this getter reads either.
    ''' </summary>
    Public Function GetVersion(item_name As String) As GH_Version Implements GH_IReader.GetVersion
      Return FindItemOrThrow(item_name, -1).ValueAs(Of GH_Version)()
    End Function
    Public Function GetVersion(item_name As String, item_index As Integer) As GH_Version Implements GH_IReader.GetVersion
      Return FindItemOrThrow(item_name, item_index).ValueAs(Of GH_Version)()
    End Function
    Public Function TryGetVersion(item_name As String, ByRef item_value As GH_Version) As Boolean Implements GH_IReader.TryGetVersion
      Return TryGetVersion(item_name, -1, item_value)
    End Function
    Public Function TryGetVersion(item_name As String, item_index As Integer, ByRef item_value As GH_Version) As Boolean Implements GH_IReader.TryGetVersion
      Dim item As GH_Item = FindItem(item_name, item_index)
      If item Is Nothing Then Return False
      Try
        item_value = item.ValueAs(Of GH_Version)()
        Return True
      Catch ex As InvalidCastException
        Return False
      Catch ex As OverflowException
        Return False
      End Try
    End Function
    ''' <summary>
    ''' Forwards with -1, so it finds paths written by the un-indexed SetPath.
    ''' </summary>
    Public Function GetPath(item_name As String, basePath As String) As String() Implements GH_IReader.GetPath
      Return GetPath(item_name, -1, basePath)
    End Function
    ''' <summary>
    ''' Returns one or two strings: element 0 is the stored absolute path, and element 1 appears
    ''' only when ResolvePath gives a result for the stored relative path. Callers must check the
    ''' length before reading index 1.
    ''' </summary>
    Public Function GetPath(item_name As String, item_index As Integer, basePath As String) As String() Implements GH_IReader.GetPath
      Dim item As GH_Item = FindItemOrThrow(item_name, item_index)
      Dim stored As String()
      ' Items written by SetPath carry gh_path and hold a two-string array. Any other item is read
      ' as a plain string and treated as the absolute path with no relative part, so a path saved
      ' with SetString can still be read here.
      If item.Type = GH_Types.gh_path Then
        stored = DirectCast(item.InternalData, String())
      Else
        ' Nothing in slot 1 marks the missing relative part; what ResolvePath returns for it
        ' decides whether a second element is returned.
        stored = New String() {item.ValueAs(Of String)(), Nothing}
      End If
      ' The relative path is resolved against the basePath given to this call; the basePath used
      ' at writing time is not stored in the item.
      Dim resolved As String = ResolvePath(stored(1), basePath)
      ' With no resolved path the caller gets a one-element array holding only the stored absolute
      ' path.
      If resolved Is Nothing Then Return New String() {stored(0)}
      ' Absolute first, resolved second, the same order SetPath stored them in.
      Return New String() {stored(0), resolved}
    End Function
#End Region

  End Class

End Namespace
