Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Threading
Imports System.Drawing

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Imports Rhino.FileIO
Imports Rhino.FileIO.Nrbf
Imports Rhino.DocObjects
Imports Rhino.Geometry

Imports GH_IO
Imports GH_IO.Serialization
Imports GH_IO.Types

Namespace Grasshopper.Rhinoceros
    ''' <summary>
    ''' Base class for all model classes and goos such as
    ''' layer, material, linetype.
    ''' </summary>
    <TypeName("Model Data")>
    <TypeDescription("A Rhino model chunk of data")>
    Public MustInherit Class ModelData
        Implements Params.IGH_ModelData, ICloneable, IComparable, IEquatable(Of ModelData), IStructuralEquatable

#Region "Serialization helpers"
#Region "Classes"
        ''' <summary>
        ''' Wraps a single ModelData in a sub-chunk named by name. A null instance writes nothing
        ''' and still reports success, so the matching Read later returns False with a null result
        ''' for that name.
        ''' </summary>
        Friend Shared Function Write(Of T As ModelData)(writer As GH_IWriter, name As String, <[In]> ByRef serializable As T) As Boolean
            If serializable Is Nothing Then Return True
            Return Write(writer, name, -1, serializable)
        End Function
        ''' <summary>
        ''' Reads the chunk written by Write above. It returns False and Nothing when no chunk with
        ''' this name exists; otherwise it creates the concrete type (recorded beside the chunk when
        ''' T is not sealed) and lets it read itself.
        ''' </summary>
        Friend Shared Function Read(Of T As ModelData)(reader As GH_IReader, name As String, <Out> ByRef serializable As T) As Boolean
            Return Read(reader, name, -1, serializable)
        End Function

        ''' <summary>
        ''' A null string is skipped rather than written, so Read restores it as Nothing because the
        ''' item is absent; an empty string is stored and comes back empty.
        ''' </summary>
        Friend Shared Sub Write(writer As GH_IWriter, name As String, ByRef serializable As String)
            If Not Object.ReferenceEquals(serializable, Nothing) Then
                writer.SetString(name, serializable)
            End If
        End Sub
        ''' <summary>
        ''' When no string item is found, the target is reset to Nothing instead of keeping whatever
        ''' TryGetString left in it.
        ''' </summary>
        Friend Shared Sub Read(reader As GH_IReader, name As String, <Out> ByRef serializable As String)
            If Not reader.TryGetString(name, serializable) Then
                serializable = Nothing
            End If
        End Sub
#End Region

#Region "Default types"
        ''' <summary>
        ''' Characters are stored as strings: the null character ChrW(0) becomes an empty string,
        ''' and any other character becomes a one-character string.
        ''' </summary>
        Friend Shared Sub Write(writer As GH_IWriter, name As String, ByRef serializable As Char?)
            If serializable IsNot Nothing Then
                writer.SetString(name, If(serializable.Value = Nothing, String.Empty, serializable.ToString))
            End If
        End Sub
        Friend Shared Sub Read(reader As GH_IReader, name As String, <Out> ByRef serializable As Char?)
            Dim val As String = Nothing
            ' An empty string restores ChrW(0), a one-character string restores that character,
            ' and a longer string or a missing item gives Nothing; val(Nothing) indexes position
            ' 0.
            serializable = If(reader.TryGetString(name, val) AndAlso val.Count <= 1,
                              If(val.Count = 0, Nothing, val(Nothing)),
                              CType(Nothing, Char?))
        End Sub

        ''' <summary>
        ''' Each nullable helper in this region follows one rule: a null value writes no item, and
        ''' reading a missing item yields Nothing, so null round-trips as the absence of the item.
        ''' </summary>
        Friend Shared Sub Write(writer As GH_IWriter, name As String, ByRef serializable As Boolean?)
            If serializable IsNot Nothing Then
                writer.SetBoolean(name, serializable.Value)
            End If
        End Sub
        Friend Shared Sub Read(reader As GH_IReader, name As String, <Out> ByRef serializable As Boolean?)
            Dim value As Boolean = Nothing
            serializable = If(reader.TryGetBoolean(name, value), value, CType(Nothing, Boolean?))
        End Sub

        Friend Shared Sub Write(writer As GH_IWriter, name As String, ByRef serializable As Byte?)
            If serializable IsNot Nothing Then
                writer.SetByte(name, serializable.Value)
            End If
        End Sub
        Friend Shared Sub Read(reader As GH_IReader, name As String, <Out> ByRef serializable As Byte?)
            Dim value As Byte = Nothing
            serializable = If(reader.TryGetByte(name, value), value, CType(Nothing, Byte?))
        End Sub

        Friend Shared Sub Write(writer As GH_IWriter, name As String, ByRef serializable As Integer?)
            If serializable IsNot Nothing Then
                writer.SetInt32(name, serializable.Value)
            End If
        End Sub
        Friend Shared Sub Read(reader As GH_IReader, name As String, <Out> ByRef serializable As Integer?)
            Dim value As Integer = Nothing
            serializable = If(reader.TryGetInt32(name, value), value, CType(Nothing, Integer?))
        End Sub

        Friend Shared Sub Write(writer As GH_IWriter, name As String, ByRef serializable As Long?)
            If serializable IsNot Nothing Then
                writer.SetInt64(name, serializable.Value)
            End If
        End Sub
        Friend Shared Sub Read(reader As GH_IReader, name As String, <Out> ByRef serializable As Long?)
            Dim value As Long = Nothing
            serializable = If(reader.TryGetInt64(name, value), value, CType(Nothing, Long?))
        End Sub

        Friend Shared Sub Write(writer As GH_IWriter, name As String, ByRef serializable As Single?)
            If serializable IsNot Nothing Then
                writer.SetSingle(name, serializable.Value)
            End If
        End Sub
        Friend Shared Sub Read(reader As GH_IReader, name As String, <Out> ByRef serializable As Single?)
            Dim value As Single = Nothing
            serializable = If(reader.TryGetSingle(name, value), value, CType(Nothing, Single?))
        End Sub

        Friend Shared Sub Write(writer As GH_IWriter, name As String, ByRef serializable As Double?)
            If serializable IsNot Nothing Then
                writer.SetDouble(name, serializable.Value)
            End If
        End Sub
        Friend Shared Sub Read(reader As GH_IReader, name As String, <Out> ByRef serializable As Double?)
            Dim value As Double = Nothing
            serializable = If(reader.TryGetDouble(name, value), value, CType(Nothing, Double?))
        End Sub

        Friend Shared Sub Write(writer As GH_IWriter, name As String, ByRef serializable As Date?)
            If serializable IsNot Nothing Then
                writer.SetDate(name, serializable.Value)
            End If
        End Sub
        Friend Shared Sub Read(reader As GH_IReader, name As String, <Out> ByRef serializable As Date?)
            Dim value As Date = Nothing
            serializable = If(reader.TryGetDate(name, value), value, CType(Nothing, Date?))
        End Sub

        Friend Shared Sub Write(writer As GH_IWriter, name As String, ByRef serializable As Guid?)
            If serializable IsNot Nothing Then
                writer.SetGuid(name, serializable.Value)
            End If
        End Sub
        Friend Shared Sub Read(reader As GH_IReader, name As String, <Out> ByRef serializable As Guid?)
            Dim value As Guid = Nothing
            serializable = If(reader.TryGetGuid(name, value), value, CType(Nothing, Guid?))
        End Sub

        ''' <summary>
        ''' Enums are stored by the size of their underlying integer type: 1 byte as Byte, 2 or 4
        ''' bytes as Int32, 8 bytes as Int64. For example, an enum backed by Short has size 2 and is
        ''' written with SetInt32. Any other size writes nothing.
        ''' </summary>
        Friend Shared Sub Write(Of TEnum As {IComparable, IConvertible, IFormattable, Structure})(writer As GH_IWriter, name As String, <[In]> ByRef serializable As TEnum?)
            If serializable IsNot Nothing Then
                Select Case Marshal.SizeOf([Enum].GetUnderlyingType(GetType(TEnum)))
                    Case 1 : writer.SetByte(name, CByte(CObj(serializable.Value)))
                    Case 2 : writer.SetInt32(name, CInt(CObj(serializable.Value)))
                    Case 4 : writer.SetInt32(name, CInt(CObj(serializable.Value)))
                    Case 8 : writer.SetInt64(name, CLng(CObj(serializable.Value)))
                End Select
            End If
        End Sub
        ''' <summary>
        ''' Reads back with the same size rule as the enum Write; the result stays Nothing when the
        ''' matching TryGet call fails.
        ''' </summary>
        Friend Shared Sub Read(Of TEnum As {IComparable, IConvertible, IFormattable, Structure})(reader As GH_IReader, name As String, <Out> ByRef serializable As TEnum?)
            serializable = Nothing
            Select Case Marshal.SizeOf([Enum].GetUnderlyingType(GetType(TEnum)))
                Case 1
                    Dim value As Byte = Nothing
                    If reader.TryGetByte(name, value) Then
                        serializable = CType(CObj(value), TEnum)
                    End If
                Case 2
                    Dim value As Integer = Nothing
                    If reader.TryGetInt32(name, value) Then
                        ' The 2-byte case builds the value with Enum.ToObject, which creates a
                        ' TEnum from the stored Int32.
                        serializable = CType([Enum].ToObject(GetType(TEnum), value), TEnum)
                    End If
                Case 4
                    Dim value As Integer = Nothing
                    If reader.TryGetInt32(name, value) Then
                        serializable = CType(CObj(value), TEnum)
                    End If
                Case 8
                    Dim value As Long = Nothing
                    If reader.TryGetInt64(name, value) Then
                        serializable = CType(CObj(value), TEnum)
                    End If
            End Select
        End Sub

        Friend Shared Sub Write(writer As GH_IWriter, name As String, ByRef serializable As Color?)
            If serializable IsNot Nothing Then
                writer.SetDrawingColor(name, serializable.Value)
            End If
        End Sub
        Friend Shared Sub Read(reader As GH_IReader, name As String, <Out> ByRef serializable As Color?)
            Dim color As Color = Nothing
            serializable = If(reader.TryGetDrawingColor(name, color), color, CType(Nothing, Color?))
        End Sub

        ''' <summary>
        ''' A colour with alpha exactly 1 is stored as a 3D point of R, G, B; any other alpha is
        ''' stored as a 4D point with alpha in W.
        ''' </summary>
        Friend Shared Sub Write(writer As GH_IWriter, name As String, ByRef serializable As Rhino.Display.Color4f?)
            If serializable IsNot Nothing Then
                If serializable.Value.A = 1 Then
                    writer.SetPoint3D(name, New GH_Point3D(serializable.Value.R, serializable.Value.G, serializable.Value.B))
                Else
                    writer.SetPoint4D(name, New GH_Point4D(serializable.Value.R, serializable.Value.G, serializable.Value.B, serializable.Value.A))
                End If
            End If
        End Sub
        ''' <summary>
        ''' Tries the 3D form first and restores alpha 1 for it, then tries the 4D form; coordinates
        ''' are narrowed from Double to Single.
        ''' </summary>
        Friend Shared Sub Read(reader As GH_IReader, name As String, <Out> ByRef serializable As Rhino.Display.Color4f?)
            Dim color3d As GH_Point3D = Nothing
            Dim color4d As GH_Point4D = Nothing
            If reader.TryGetPoint3D(name, color3d) Then
                serializable = New Rhino.Display.Color4f(CSng(color3d.x), CSng(color3d.y), CSng(color3d.z), 1)
            ElseIf reader.TryGetPoint4D(name, color4d) Then
                serializable = New Rhino.Display.Color4f(CSng(color4d.x), CSng(color4d.y), CSng(color4d.z), CSng(color4d.w))
            Else
                serializable = Nothing
            End If
        End Sub
#End Region

#Region "Geometry"
        ''' <summary>
        ''' Point2d and Vector2d share the 2D point storage, and Point3d and Vector3d share the 3D
        ''' point storage, so the item does not record which of the two was written.
        ''' </summary>
        Friend Shared Sub Write(writer As GH_IWriter, name As String, ByRef serializable As Point2d?)
            If serializable IsNot Nothing Then
                writer.SetPoint2D(name, New GH_Point2D(serializable.Value.X, serializable.Value.Y))
            End If
        End Sub
        Friend Shared Sub Read(reader As GH_IReader, name As String, <Out> ByRef serializable As Point2d?)
            Dim point2d As GH_Point2D = Nothing
            serializable = If(reader.TryGetPoint2D(name, point2d), New Point2d(point2d.x, point2d.y), CType(Nothing, Point2d?))
        End Sub

        Friend Shared Sub Write(writer As GH_IWriter, name As String, ByRef serializable As Point3d?)
            If serializable IsNot Nothing Then
                writer.SetPoint3D(name, New GH_Point3D(serializable.Value.X, serializable.Value.Y, serializable.Value.Z))
            End If
        End Sub
        Friend Shared Sub Read(reader As GH_IReader, name As String, <Out> ByRef serializable As Point3d?)
            Dim point3d As GH_Point3D = Nothing
            serializable = If(reader.TryGetPoint3D(name, point3d), New Point3d(point3d.x, point3d.y, point3d.z), CType(Nothing, Point3d?))
        End Sub

        Friend Shared Sub Write(writer As GH_IWriter, name As String, ByRef serializable As Vector2d?)
            If serializable IsNot Nothing Then
                writer.SetPoint2D(name, New GH_Point2D(serializable.Value.X, serializable.Value.Y))
            End If
        End Sub
        Friend Shared Sub Read(reader As GH_IReader, name As String, <Out> ByRef serializable As Vector2d?)
            Dim point2d As GH_Point2D = Nothing
            serializable = If(reader.TryGetPoint2D(name, point2d), New Vector2d(point2d.x, point2d.y), CType(Nothing, Vector2d?))
        End Sub

        Friend Shared Sub Write(writer As GH_IWriter, name As String, ByRef serializable As Vector3d?)
            If serializable IsNot Nothing Then
                writer.SetPoint3D(name, New GH_Point3D(serializable.Value.X, serializable.Value.Y, serializable.Value.Z))
            End If
        End Sub
        Friend Shared Sub Read(reader As GH_IReader, name As String, <Out> ByRef serializable As Vector3d?)
            Dim point3d As GH_Point3D = Nothing
            serializable = If(reader.TryGetPoint3D(name, point3d), New Vector3d(point3d.x, point3d.y, point3d.z), CType(Nothing, Vector3d?))
        End Sub

        ''' <summary>
        ''' Only the origin, X axis and Y axis are stored; on read, the Plane constructor derives
        ''' the Z axis from the two stored axes.
        ''' </summary>
        Friend Shared Sub Write(writer As GH_IWriter, name As String, ByRef serializable As Plane?)
            If serializable IsNot Nothing Then
                writer.SetPlane(name, New GH_IO.Types.GH_Plane(serializable.Value.OriginX, serializable.Value.OriginY, serializable.Value.OriginZ,
                                                    serializable.Value.XAxis.X, serializable.Value.XAxis.Y, serializable.Value.XAxis.Z,
                                                    serializable.Value.YAxis.X, serializable.Value.YAxis.Y, serializable.Value.YAxis.Z))
            End If
        End Sub
        Friend Shared Sub Read(reader As GH_IReader, name As String, <Out> ByRef serializable As Plane?)
            Dim plane As GH_IO.Types.GH_Plane = Nothing
            serializable = If(reader.TryGetPlane(name, plane),
                              New Plane(New Point3d(plane.Origin.x, plane.Origin.y, plane.Origin.z),
                                        New Vector3d(plane.XAxis.x, plane.XAxis.y, plane.XAxis.z),
                                        New Vector3d(plane.YAxis.x, plane.YAxis.y, plane.YAxis.z)), CType(Nothing, Plane?))
        End Sub

        Friend Shared Sub Write(writer As GH_IWriter, name As String, ByRef serializable As Transform?)
            If serializable IsNot Nothing Then
                writer.SetDoubleArray(name, serializable.Value.ToDoubleArray(True))
            End If
        End Sub
        Friend Shared Sub Read(reader As GH_IReader, name As String, <Out> ByRef serializable As Transform?)
            ' Takes the raw double array straight from the item; anything other than exactly 16
            ' values yields Nothing.
            Dim xformArray As Double() = reader.FindItem(name)?._doublearray
            Dim xform As Transform = Nothing
            If xformArray IsNot Nothing AndAlso xformArray.Length = 16 Then
                For row = 0 To 3
                    For col = 0 To 3
                        ' Row-major index: element (row 1, col 2) comes from position 1 * 4 + 2 =
                        ' 6.
                        xform(row, col) = xformArray(row * 4 + col)
                    Next
                Next
                serializable = xform
            Else
                serializable = Nothing
            End If
        End Sub
#End Region

#Region "Common Objects"
        ''' <summary>
        ''' Serializes a RhinoCommon object with the Nrbf BinaryFormatter into a Deflate-compressed
        ''' byte array item. Abstract types are refused with an ArgumentException, except
        ''' GeometryBase.
        ''' </summary>
        Friend Shared Function WriteCommonObject(Of T As {Class, ISerializable})(writer As GH_IWriter, name As String, ByRef serializable As T) As Boolean
            If GetType(T).IsAbstract AndAlso GetType(T) IsNot GetType(GeometryBase) Then Throw New ArgumentException("Abstract type serialization is not supported.", NameOf(serializable))
            ' Null writes nothing and reports success; ReadCommonObject then returns Nothing for
            ' the missing item.
            If serializable Is Nothing Then Return True

            Try
                Using memoryStream As New MemoryStream()
                    Dim byteArray As Byte()
                    Using deflateStream As New DeflateStream(memoryStream, CompressionMode.Compress)
                        ' Render and analysis meshes are excluded from the serialized data.
                        Dim bfmtrSettings As New SerializationOptions With {
                            .WriteRenderMeshes = False,
                            .WriteAnalysisMeshes = False
                        }
                        Dim bfmtr As New BinaryFormatter(bfmtrSettings)
                        bfmtr.Serialize(deflateStream, serializable)
                    End Using
                    ' ToArray runs only after the Deflate stream has been disposed, because
                    ' disposal is what flushes the final compressed block into the memory stream;
                    ' MemoryStream.ToArray still works on a closed stream.
                    byteArray = memoryStream.ToArray()
                    If byteArray IsNot Nothing Then
                        writer.SetByteArray(name, byteArray)
                        Return True
                    End If
                End Using
            Catch
            End Try
            ' Any exception during serialization is swallowed and reported instead as an error
            ' message on the writer, together with a False result.
            writer.AddMessage($"Failed to write {writer.Name}.{name} as {GetType(T)}.", GH_Message_Type.error)
            Return False
        End Function
        ''' <summary>
        ''' Reverses WriteCommonObject by inflating the byte array and deserializing it. Besides the
        ''' abstract check, T must come from the assembly that defines Rhino.Runtime.CommonObject;
        ''' otherwise an ArgumentException is thrown before any data is read.
        ''' </summary>
        Friend Shared Function ReadCommonObject(Of T As {Class, ISerializable})(reader As GH_IReader, name As String, <Out> ByRef serializable As T) As Boolean
            If GetType(T).IsAbstract AndAlso GetType(T) IsNot GetType(GeometryBase) Then Throw New ArgumentException("Abstract type serialization is not supported.", NameOf(serializable))
            If GetType(T).Assembly IsNot GetType(Rhino.Runtime.CommonObject).Assembly Then Throw New ArgumentException("Abstract type serialization is not supported.", NameOf(serializable))
            serializable = Nothing

            Dim byteArray As Byte() = reader.FindItem(name)?._bytearray
            ' A missing item is not an error: the result is Nothing and the call returns True,
            ' matching a null written by WriteCommonObject.
            If byteArray Is Nothing Then Return True

            Try
                Using memoryStream As New MemoryStream(byteArray, False)
                    Using deflateStream As New DeflateStream(memoryStream, CompressionMode.Decompress)
                        Dim bfmtr As New BinaryFormatter(CType(Nothing, SerializationOptions))
                        ' TryCast turns a deserialized object of another type into Nothing, which
                        ' falls through to the error message below rather than throwing.
                        serializable = TryCast(bfmtr.Deserialize(deflateStream), T)
                        If serializable IsNot Nothing Then
                            Return True
                        End If
                    End Using
                End Using
            Catch
            End Try
            reader.AddMessage($"Failed to read {reader.Name}.{name} as {GetType(T)}.", GH_Message_Type.error)
            Return False
        End Function

        ''' <summary>
        ''' GeometryBase is abstract but is let through by the check in WriteCommonObject, so any
        ''' geometry subtype can be stored through this entry point.
        ''' </summary>
        Friend Shared Function WriteGeometry(writer As GH_IWriter, name As String, serializable As GeometryBase) As Boolean
            Return WriteCommonObject(writer, name, serializable)
        End Function
        Friend Shared Function ReadGeometry(reader As GH_IReader, name As String, <Out> ByRef serializable As GeometryBase) As Boolean
            Return ReadCommonObject(reader, name, serializable)
        End Function

        Friend Shared Function WriteFont(writer As GH_IWriter, name As String, serializable As Rhino.DocObjects.Font) As Boolean
            Return WriteCommonObject(writer, name, serializable)
        End Function
        Friend Shared Function ReadFont(reader As GH_IReader, name As String, <Out> ByRef serializable As Rhino.DocObjects.Font) As Boolean
            Return ReadCommonObject(reader, name, serializable)
        End Function
#End Region

#Region "Generic collections"
        ''' <summary>
        ''' An array is written as is; any other read-only list is first copied to an array.
        ''' </summary>
        Friend Shared Sub Write(writer As GH_IWriter, name As String, ByRef serializable As IReadOnlyList(Of Byte))
            If serializable IsNot Nothing Then
                writer.SetByteArray(name, If(TryCast(serializable, Byte()), serializable.ToArray()))
            End If
        End Sub
        Friend Shared Sub Read(reader As GH_IReader, name As String, <Out> ByRef serializable As IReadOnlyList(Of Byte))
            Dim byteArray As Byte() = reader.FindItem(name)?._bytearray
            ' The restored list is the byte array held by the reader item; no copy is made here.
            If byteArray IsNot Nothing Then serializable = byteArray : Return
            serializable = Nothing
        End Sub

        ''' <summary>
        ''' Uses two layouts. A list with exactly one non-null string is stored as a plain string
        ''' item under name. Every other list stores its length under name &amp; ".Count" plus one
        ''' indexed string per non-null entry; for example, {"a", Nothing, "c"} writes name.Count =
        ''' 3 and items 0 and 2 only.
        ''' </summary>
        Friend Shared Sub Write(writer As GH_IWriter, name As String, <[In]> ByRef serializable As IReadOnlyList(Of String))
            If serializable IsNot Nothing Then
                ' A single null entry does not take this branch, so {Nothing} is written as a
                ' count of 1 with no items and reads back as {Nothing}.
                If serializable.Count = 1 AndAlso Not Object.ReferenceEquals(serializable(Nothing), Nothing) Then
                    writer.SetString(name, serializable(Nothing))
                    Return
                End If
                writer.SetInt32(name & ".Count", serializable.Count)
                For i = 0 To serializable.Count - 1
                    Dim value As String = serializable(i)
                    If value IsNot Nothing Then writer.SetString(name, i, value)
                Next
            End If
        End Sub
        ''' <summary>
        ''' Tries the plain-string layout first, then the counted one. Null entries are never
        ''' written, so their slots stay Nothing in the new array. A stored count of 0 gives an
        ''' empty array, because values(-1) declares zero elements.
        ''' </summary>
        Friend Shared Sub Read(reader As GH_IReader, name As String, <Out> ByRef serializable As IReadOnlyList(Of String))
            Dim count As Integer = -1
            Dim value As String = Nothing
            If reader.TryGetString(name, value) Then
                serializable = {value}
                Return
            ElseIf reader.TryGetInt32(name & ".Count", count) Then
                Dim values(count - 1) As String
                For i = 0 To count - 1
                    If reader.TryGetString(name, i, value) Then
                        values(i) = value
                    End If
                Next
                serializable = values
                Return
            End If
            serializable = Nothing
        End Sub

        ''' <summary>
        ''' An array is written as is; any other list is copied first. Read hands back the stored
        ''' array itself.
        ''' </summary>
        Friend Shared Sub Write(writer As GH_IWriter, name As String, <[In]> ByRef serializable As IReadOnlyList(Of Double))
            If serializable IsNot Nothing Then
                writer.SetDoubleArray(name, If(TryCast(serializable, Double()), serializable.ToArray()))
            End If
        End Sub
        Friend Shared Sub Read(reader As GH_IReader, name As String, <Out> ByRef serializable As IReadOnlyList(Of Double))
            Dim valArray As Double() = reader.FindItem(name)?._doublearray
            If valArray IsNot Nothing Then serializable = valArray : Return
            serializable = Nothing
        End Sub

        ''' <summary>
        ''' Points are stored as one double array per coordinate under the same name, indexed 0 for
        ''' X and 1 for Y, rather than as a list of point items.
        ''' </summary>
        Friend Shared Sub Write(writer As GH_IWriter, name As String, <[In]> ByRef serializable As IReadOnlyList(Of Point2d))
            If serializable IsNot Nothing Then
                Dim count = serializable.Count
                Dim x(count - 1) As Double
                For i = 0 To count - 1 : x(i) = serializable(i).X : Next
                writer.SetDoubleArray(name, 0, x)
                Dim y(count - 1) As Double
                For i = 0 To count - 1 : y(i) = serializable(i).Y : Next
                writer.SetDoubleArray(name, 1, y)
            End If
        End Sub
        ''' <summary>
        ''' Both coordinate arrays must be present. If their lengths differ, only the shorter length
        ''' is used; for example, 5 X values and 4 Y values give 4 points.
        ''' </summary>
        Friend Shared Sub Read(reader As GH_IReader, name As String, <Out> ByRef serializable As IReadOnlyList(Of Point2d))
            Dim x() As Double = TryCast(reader.FindItem(name, 0)?.InternalData, Double())
            Dim y() As Double = TryCast(reader.FindItem(name, 1)?.InternalData, Double())
            If x Is Nothing OrElse y Is Nothing Then serializable = Nothing : Return
            Dim count As Integer = Math.Min(x.Length, y.Length)
            Dim values(count - 1) As Point2d
            For i = 0 To count - 1 : values(i) = New Point2d(x(i), y(i)) : Next
            serializable = values
        End Sub

        ''' <summary>
        ''' Same column layout as the 2D case, with a third array at index 2 holding Z.
        ''' </summary>
        Friend Shared Sub Write(writer As GH_IWriter, name As String, <[In]> ByRef serializable As IReadOnlyList(Of Point3d))
            If serializable IsNot Nothing Then
                Dim count = serializable.Count
                Dim x(count - 1) As Double
                For i = 0 To count - 1 : x(i) = serializable(i).X : Next
                writer.SetDoubleArray(name, 0, x)
                Dim y(count - 1) As Double
                For i = 0 To count - 1 : y(i) = serializable(i).Y : Next
                writer.SetDoubleArray(name, 1, y)
                Dim z(count - 1) As Double
                For i = 0 To count - 1 : z(i) = serializable(i).Z : Next
                writer.SetDoubleArray(name, 2, z)
            End If
        End Sub
        ''' <summary>
        ''' Needs all three arrays; the point count is the shortest of the three lengths.
        ''' </summary>
        Friend Shared Sub Read(reader As GH_IReader, name As String, <Out> ByRef serializable As IReadOnlyList(Of Point3d))
            Dim x() As Double = TryCast(reader.FindItem(name, 0)?.InternalData, Double())
            Dim y() As Double = TryCast(reader.FindItem(name, 1)?.InternalData, Double())
            Dim z() As Double = TryCast(reader.FindItem(name, 2)?.InternalData, Double())
            If x Is Nothing OrElse y Is Nothing OrElse z Is Nothing Then serializable = Nothing : Return
            Dim count As Integer = Math.Min(Math.Min(x.Length, y.Length), z.Length)
            Dim values(count - 1) As Point3d
            For i = 0 To count - 1 : values(i) = New Point3d(x(i), y(i), z(i)) : Next
            serializable = values
        End Sub
#End Region

#Region "ModelData"
        ''' <summary>
        ''' Writes a nullable structure through the chunk writer with index -1, which means a plain
        ''' named chunk; a null value writes nothing.
        ''' </summary>
        Friend Shared Sub WriteChunk(Of T As {Structure, GH_ISerializable})(writer As GH_IWriter, name As String, <[In]> ByRef serializable As T?)
            If serializable IsNot Nothing Then
                Write(writer, name, -1, CType(serializable, T))
            End If
        End Sub
        ''' <summary>
        ''' A missing or unreadable chunk gives Nothing rather than a default structure.
        ''' </summary>
        Friend Shared Sub ReadChunk(Of T As {Structure, GH_ISerializable})(reader As GH_IReader, name As String, <Out> ByRef serializable As T?)
            Dim value As T = Nothing
            serializable = If(Read(reader, name, -1, value),
                                  value, CType(Nothing, T?))
        End Sub

        ''' <summary>
        ''' The default of T (Nothing for reference types) is skipped, so no chunk exists and
        ''' ReadChunk will report Nothing.
        ''' </summary>
        Friend Shared Sub WriteChunk(Of T As GH_ISerializable)(writer As GH_IWriter, name As String, <[In]> ByRef serializable As T)
            If Not Object.Equals(serializable, CType(Nothing, T)) Then
                Write(writer, name, -1, serializable)
            End If
        End Sub
        ''' <summary>
        ''' Both the result and any failure are left to the shared Read; a missing chunk yields
        ''' Nothing.
        ''' </summary>
        Friend Shared Sub ReadChunk(Of T As GH_ISerializable)(reader As GH_IReader, name As String, <Out> ByRef serializable As T)
            Read(reader, name, -1, serializable)
        End Sub

        ''' <summary>
        ''' Central chunk writer: a negative index creates a named chunk, and any other index
        ''' creates an indexed chunk under the same name. When T is an interface or not sealed, T
        ''' alone cannot tell the reader what to create. In that case T must implement IGH_Goo, and
        ''' the runtime type's full name is stored as a string beside the chunk on the parent
        ''' writer.
        ''' </summary>
        Private Shared Function Write(Of T As {GH_ISerializable})(writer As GH_IWriter, name As String, index As Integer, <[In]> ByRef serializable As T) As Boolean
            Try
                Dim chunk As GH_IWriter = If(index < 0, writer.CreateChunk(name), writer.CreateChunk(name, index))
                If GetType(T).IsInterface OrElse Not GetType(T).IsSealed Then
                    If Not GetType(IGH_Goo).IsAssignableFrom(GetType(T)) Then Throw New ArgumentException($"{GetType(T)} is not a sealed type and does not implement {NameOf(IGH_Goo)} interface", NameOf(serializable))
                    If index < 0 Then
                        writer.SetString(name, serializable.GetType.FullName)
                    Else
                        writer.SetString(name, index, serializable.GetType.FullName)
                    End If
                End If
                ' The chunk counts as written only when the object's own Write returns True.
                If serializable.Write(chunk) Then Return True
            Catch ex As Exception
                writer.AddMessage(ex.Message, GH_Message_Type.error)
            End Try
            ' Reached on an exception or on a False result from the object's Write; the chunk
            ' created above is removed so no partial chunk stays behind.
            If index < 0 Then writer.RemoveChunk(name) Else writer.RemoveChunk(name, index)
            Return False
        End Function
        ''' <summary>
        ''' Central chunk reader mirroring Write: the same index rule picks the chunk. When T is an
        ''' interface or not sealed, the stored type name is resolved through
        ''' GH_TypeCache.FindGooType; when no name was stored, T itself is used.
        ''' </summary>
        Private Shared Function Read(Of T As {GH_ISerializable})(reader As GH_IReader, name As String, index As Integer, <Out> ByRef serializable As T) As Boolean
            Dim chunk As GH_IReader = If(index < 0, reader.FindChunk(name), reader.FindChunk(name, index))
            If chunk IsNot Nothing Then
                Try
                    Dim typeofT = GetType(T)
                    If GetType(T).IsInterface OrElse Not GetType(T).IsSealed Then
                        If Not GetType(IGH_Goo).IsAssignableFrom(GetType(T)) Then Throw New ArgumentException($"{GetType(T)} is not a sealed type and does not implement {NameOf(IGH_Goo)} interface", NameOf(serializable))
                        Dim typeName As String = String.Empty
                        typeofT = If(If(index < 0, reader.TryGetString(name, typeName), reader.TryGetString(name, index, typeName)), GH_TypeCache.FindGooType(typeName), typeofT)
                        ' A stored name that FindGooType cannot resolve raises this exception,
                        ' which the Catch below turns into an error message and a Nothing result.
                        If typeofT Is Nothing Then Throw New ApplicationException($"Type '{typeName}' not found.")
                    End If
                    ' The True argument lets Activator use a non-public parameterless constructor.
                    ' Any failure here, including an abstract T with no stored name, is reported
                    ' as a message and leaves the result Nothing.
                    serializable = CType(Activator.CreateInstance(typeofT, True), T)
                Catch ex As Exception
                    reader.AddMessage(ex.Message, GH_Message_Type.error)
                    serializable = Nothing
                End Try
                ' Deserialization is the object's own Read on the chunk, and its result becomes
                ' the return value; a failed creation returns False without reading.
                Return If(serializable Is Nothing, False, serializable.Read(chunk))
            Else
                serializable = Nothing
                Return False
            End If
        End Function

        ''' <summary>
        ''' Lists store their length as an Int32 under name and each non-null element as indexed
        ''' chunk i. Null elements leave gaps, so the index keeps every element at its original
        ''' position.
        ''' </summary>
        Friend Shared Sub Write(Of T As {GH_ISerializable})(writer As GH_IWriter, name As String, <[In]> ByRef serializables As IReadOnlyList(Of T))
            If serializables IsNot Nothing Then
                writer.SetInt32(name, serializables.Count)
                For i = 0 To serializables.Count - 1
                    Dim serializable As T = serializables(i)
                    If Not Object.Equals(serializable, CType(Nothing, T)) Then
                        Write(writer, name, i, serializable)
                    End If
                Next
            End If
        End Sub
        ''' <summary>
        ''' Allocates an array of the stored length and fills only the slots whose chunk reads
        ''' successfully; missing or failed elements stay at the default of T, for example Nothing
        ''' for reference types. Without a count item, the result is Nothing.
        ''' </summary>
        Friend Shared Sub Read(Of T As {GH_ISerializable})(reader As GH_IReader, name As String, <Out> ByRef serializables As IReadOnlyList(Of T))
            serializables = Nothing
            Dim count As Integer = Nothing
            If reader.TryGetInt32(name, count) Then
                Dim values As T() = CType(Array.CreateInstance(GetType(T), count), T())
                For i = 0 To values.Count - 1
                    Dim value As T
                    If Read(Of T)(reader, name, i, value) Then
                        values(i) = value
                    End If
                Next
                serializables = values
            End If
        End Sub
#End Region
#End Region

#Region "Attributes"
        ''' <summary>
        ''' Holds the per-type payload of a ModelData. Subclasses carry the actual fields, serialize
        ''' them through Read and Write, and convert back to model data with ToModelData.
        ''' </summary>
        Public MustInherit Class Attributes
            Implements ICloneable

            ''' <summary>
            ''' Stays null until UniqueId is first read.
            ''' </summary>
            <DebuggerBrowsable(DebuggerBrowsableState.Never)>
            Private _UniqueId As Guid?

            ''' <summary>
            ''' Generated lazily on first access and then fixed for the lifetime of this instance;
            ''' Clone clears it so that a copy receives its own identifier.
            ''' </summary>
            Friend ReadOnly Property UniqueId As Guid
                Get
                    If Not _UniqueId.HasValue Then
                        _UniqueId = Guid.NewGuid()
                    End If
                    Return _UniqueId.Value
                End Get
            End Property

            ''' <summary>
            ''' Returning an empty string makes ModelData.DisplayName fall back to its generated
            ''' "(Unnamed ...)" text.
            ''' </summary>
            Public Overrides Function ToString() As String
                Return String.Empty
            End Function

            Public Overridable Function ToDetails() As String
                Return String.Empty
            End Function

            Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
                Return Clone()
            End Function

            ''' <summary>
            ''' Copies through SubClone and then drops the identifier, so a copy never shares
            ''' UniqueId with its source.
            ''' </summary>
            Public Function Clone() As Attributes
                Dim copy = SubClone()
                copy._UniqueId = Nothing
                Return copy
            End Function

            ''' <summary>
            ''' The default copy is shallow, so reference-typed fields are shared with the source;
            ''' subclasses can override this to copy deeper.
            ''' </summary>
            Protected Overridable Function SubClone() As Attributes
                Return CType(MemberwiseClone(), Attributes)
            End Function

            Public MustOverride Function ToModelData() As ModelData
#Region "Serialization"
            ''' <summary>
            ''' The base has no fields of its own, so both directions succeed without touching the
            ''' stream.
            ''' </summary>
            Protected Friend Overridable Function Read(reader As GH_IReader) As Boolean
                Return True
            End Function
            Protected Friend Overridable Function Write(writer As GH_IWriter) As Boolean
                Return True
            End Function
#End Region
        End Class

        ''' <summary>
        ''' Returns a copy, so changes to the result do not reach this instance's attributes.
        ''' </summary>
        Public Function ToAttributes() As Attributes
            Return Attribs.Clone
        End Function
#End Region

#Region "Properties"
        ''' <summary>
        ''' Set by the constructor and replaced by Read; equality, hashing, display name and
        ''' serialization all come from it.
        ''' </summary>
        Protected Property Attribs As Attributes
        ''' <summary>
        ''' True only when this instance holds the very object returned by DefaultAttributes, not
        ''' merely an equal one.
        ''' </summary>
        Friend ReadOnly Property IsDefault As Boolean
            Get
                Return Object.ReferenceEquals(Attribs, DefaultAttributes)
            End Get
        End Property
        ''' <summary>
        ''' Object.Equals calls the attributes' own Equals, so whether an equal but distinct copy
        ''' counts as empty depends on the subclass's override.
        ''' </summary>
        Friend ReadOnly Property IsEmpty As Boolean
            Get
                Return Object.Equals(Attribs, DefaultAttributes)
            End Get
        End Property
#End Region

#Region "ModelData"
        ''' <summary>
        ''' A per-instance number from a shared counter, used as the final tie-breaker in CompareTo.
        ''' </summary>
        Protected Friend Serial As Integer
        Private Shared NextSerial As Integer = 0
        Friend Sub New(ByVal attributes As Attributes)
            ' Interlocked keeps the counter unique across threads; the first instance gets 1.
            Serial = Interlocked.Increment(NextSerial)
            Attribs = attributes
        End Sub
        Private Function Clone() As Object Implements ICloneable.Clone
            ' The memberwise copy shares the same Attribs object with the original; only Serial
            ' differs.
            Dim copy As ModelData = CType(Me.MemberwiseClone(), ModelData)
            copy.Serial = Interlocked.Increment(NextSerial) ' this must be changed to differentiate it from its original ...
            Return copy
        End Function
#End Region

#Region "IGH_Goo methods"
#Region "TypeName"
        ''' <summary>
        ''' The name comes from the TypeName attribute on the runtime type, and DisplayName builds
        ''' its fallback text from it.
        ''' </summary>
        Public Overridable ReadOnly Property TypeName As String Implements IGH_Goo.TypeName
            Get
                Return Me.GetType.GetCustomAttribute(Of TypeNameAttribute).TypeName
            End Get
        End Property
        Protected ReadOnly Property TypeDescription As String Implements IGH_Goo.TypeDescription
            Get
                Return Me.GetType.GetCustomAttribute(Of TypeDescriptionAttribute).TypeDescription
            End Get
        End Property
#End Region

#Region "Boundaries"
        ''' <summary>
        ''' The base reports every instance as valid and gives no reason text.
        ''' </summary>
        Public Overridable ReadOnly Property IsValid As Boolean Implements IGH_Goo.IsValid
            Get
                Return True
            End Get
        End Property
        Protected Overridable ReadOnly Property IsValidWhyNot As String Implements IGH_Goo.IsValidWhyNot
            Get
                Return Nothing
            End Get
        End Property
#End Region

#Region "String representation"
        ''' <summary>
        ''' Combines type and instance name; for example, TypeName "Model Layer" with DisplayName
        ''' "Default" gives "Model Layer : Default". Since DisplayName falls back to a non-empty
        ''' text, the suffix is added in every case.
        ''' </summary>
        Public Overridable Function TooltipString() As String Implements IGH_Goo.ToString
            Dim tooltip As String = TypeName
            If Not String.IsNullOrWhiteSpace(DisplayName) Then tooltip += $" : {DisplayName}"
            Return tooltip
        End Function
        ''' <summary>
        ''' Returns the plain display name, whereas IGH_Goo.ToString is mapped to TooltipString.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return DisplayName
        End Function
        Public Function ToDetails() As String
            Return Attribs.ToDetails
        End Function
#End Region
        ''' <summary>
        ''' The duplicate shares the Attribs object with the source, as Clone does; only the serial
        ''' is new.
        ''' </summary>
        Private Function IGH_Goo_Duplicate() As IGH_Goo Implements IGH_Goo.Duplicate
            Return CType(Clone(), ModelData)
        End Function
        Private Function IGH_Goo_EmitProxy() As IGH_GooProxy Implements IGH_Goo.EmitProxy
            Return Nothing
        End Function
        ''' <summary>
        ''' Scripts receive this instance itself rather than a converted value.
        ''' </summary>
        Private Function IGH_Goo_ScriptVariable() As Object Implements IGH_Goo.ScriptVariable
            Return Me
        End Function
#End Region

#Region "Interfaces"
        ''' <summary>
        ''' Equality through IGH_ModelData compares display names ordinally. Two instances with
        ''' different attributes but the same name are therefore equal here, while Equals(ModelData)
        ''' compares the attributes instead.
        ''' </summary>
        Private Overloads Function IEquatable_Equals(other As Params.IGH_ModelData) As Boolean Implements IEquatable(Of Params.IGH_ModelData).Equals
            If other Is Nothing Then Return False

            Return String.Equals(DisplayName, other.DisplayName, StringComparison.Ordinal)
        End Function

        ''' <summary>
        ''' Uses ordinal name order; a null other sorts before this instance.
        ''' </summary>
        Private Overloads Function IComparable_CompareTo(other As Params.IGH_ModelData) As Integer Implements IComparable(Of Params.IGH_ModelData).CompareTo
            If other Is Nothing Then Return 1
            Return String.Compare(DisplayName, other.DisplayName, StringComparison.Ordinal)
        End Function
#End Region

#Region "Implementation Specifics"
        ''' <summary>
        ''' Each subclass supplies its baseline attributes; Read starts from a clone of them, and
        ''' IsDefault and IsEmpty compare against them.
        ''' </summary>
        Protected MustOverride ReadOnly Property DefaultAttributes As Attributes

        ''' <summary>
        ''' Serialization is delegated entirely to the attributes.
        ''' </summary>
        Protected Overridable Function Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
            Return Attribs.Write(writer)
        End Function
        Protected Overridable Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
            ' Starting from a clone of the defaults means items absent from the stream keep their
            ' default values and nothing from the previous Attribs remains. Attribs.Read then
            ' works on the copy rather than on the defaults object.
            Me.Attribs = Me.DefaultAttributes.Clone()
            Return Attribs.Read(reader)
        End Function


        ''' <summary>
        ''' Succeeds only for target types that the runtime attributes type can be assigned to, such
        ''' as Attributes itself or the concrete subclass. It hands out a clone so the caller cannot
        ''' change this instance. The double CType goes through Object because T is unconstrained.
        ''' </summary>
        Public Overridable Function CastTo(Of T)(<Out> ByRef target As T) As Boolean Implements IGH_Goo.CastTo
            If GetType(T).IsAssignableFrom(Attribs.GetType()) Then
                target = CType(CType(Attribs.Clone(), Object), T)
                Return True
            End If
            target = Nothing
            Return False
        End Function
        <Obsolete("Please use PreferredCast method.")> Private Function IGH_Goo_CastFrom(source As Object) As Boolean Implements IGH_Goo.CastFrom
            Return False
        End Function

        ''' <summary>
        ''' Cast source object to specific modeldata type.
        ''' </summary>
        ''' <typeparam name="A">Type required in an input configuration.</typeparam>
        ''' <typeparam name="T">Type expected in an output configuration.</typeparam>
        ''' <param name="source">Source.</param>
        ''' <returns>Casted output type.</returns>
        Protected Shared Function Cast(Of A As Attributes, T As ModelData)(source As Object) As T
            ' The checks run in order: an instance of T is returned as is, an instance of A is
            ' converted by its ToModelData, and a GH_ObjectWrapper is unwrapped and converted only
            ' when its value is an A. Anything else, including Nothing, gives Nothing.
            If TypeOf (source) Is T Then
                Return CType(source, T)
            ElseIf TypeOf (source) Is A Then
                Return CType(CType(source, A).ToModelData, T)
            ElseIf GetType(GH_ObjectWrapper).IsAssignableFrom(source?.GetType) Then
                ' If the wrapped value is not an A, TryCast and the ?. operator yield Nothing
                ' instead of throwing.
                Return CType(TryCast(CType(source, GH_ObjectWrapper).Value, A)?.ToModelData, T)
            Else
                Return Nothing
            End If
        End Function
#End Region

#Region "IComparable interface"
        ''' <summary>
        ''' Uses the attributes' own name when it is not empty; otherwise builds one from TypeName,
        ''' for example "Model Layer" → "model layer" → "(Unnamed layer)". The replacement runs
        ''' after lowercasing, so it matches "model" in any original case.
        ''' </summary>
        Public ReadOnly Property DisplayName As String Implements Params.IGH_ModelData.DisplayName
            Get
                Dim dn As String = Attribs.ToString
                If Not String.IsNullOrEmpty(dn) Then Return dn
                Return $"({TypeName.ToLowerInvariant.Replace("model", "Unnamed")})"
            End Get
        End Property

        ''' <summary>
        ''' Any argument that is not a ModelData becomes Nothing and compares unequal.
        ''' </summary>
        Public Overloads Overrides Function Equals(other As Object) As Boolean
            Return Equals(TryCast(other, ModelData))
        End Function
        ''' <summary>
        ''' Equality and GetHashCode both rest on Attribs, so equal instances hash alike as long as
        ''' the attributes type keeps its Equals and GetHashCode consistent. The reference check is
        ''' a shortcut that also covers clones, which share Attribs.
        ''' </summary>
        Public Overloads Function Equals(other As ModelData) As Boolean Implements IEquatable(Of ModelData).Equals
            If other Is Nothing Then Return False
            If Object.ReferenceEquals(Attribs, other.Attribs) Then Return True
            Return Attribs.Equals(other.Attribs)
        End Function
        ''' <summary>
        ''' Unlike Equals(ModelData), this also requires the same runtime type; a null other fails
        ''' that check, and the attributes are then compared by the supplied comparer.
        ''' </summary>
        Private Function IStructuralEquatable_Equals(other As Object, comparer As IEqualityComparer) As Boolean Implements IStructuralEquatable.Equals
            If Me.GetType() IsNot other?.GetType() Then Return False
            Return comparer.Equals(Me.Attribs, CType(other, ModelData).Attribs)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Attribs.GetHashCode()
        End Function
        Private Function IStructuralEquatable_GetHashCode(comparer As IEqualityComparer) As Integer Implements IStructuralEquatable.GetHashCode
            Return comparer.GetHashCode(Attribs)
        End Function

        ''' <summary>
        ''' Orders by display name first, returns 0 for equal attributes, and then falls back to
        ''' Serial. For example, two unequal instances both named "A" with serials 3 and 7 compare
        ''' as -1, so distinct instances compare as 0 only when Equals holds. An argument that is
        ''' not a ModelData throws ArgumentException.
        ''' </summary>
        Private Overloads Function IComparable_CompareTo(other As Object) As Integer Implements IComparable.CompareTo
            Dim comparison As Integer
            If other Is Nothing Then Return 1
            Dim otherModel = TryCast(other, ModelData)
            If otherModel Is Nothing Then Throw New ArgumentException()
            ' Display names are most possibly unique. Yet, sometimes, they can differ
            ' only by a white space character or text case. This is the fastest way to compare them.
            comparison = String.Compare(DisplayName, otherModel.DisplayName, StringComparison.Ordinal)
            If comparison <> 0 Then Return comparison
            ' This comparison is slower but much more robust than the one above.
            If Equals(otherModel) Then Return 0
            ' Not equal, same names - so compare serial numbers
            Return Serial.CompareTo(otherModel.Serial)
        End Function
#End Region
    End Class
End Namespace
