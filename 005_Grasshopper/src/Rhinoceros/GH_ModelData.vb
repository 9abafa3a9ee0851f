Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Params
Imports Rhino

Namespace Grasshopper.Rhinoceros

    '''<summary>Abstract base class for chunks of Rhino model data.</summary>
    <TypeName("Model Data"), TypeDescription("A Rhino model chunk of data")>
    Public MustInherit Class GH_ModelData
        Implements IGH_ModelData
        Implements ICloneable
        Implements IComparable
        Implements IEquatable(Of GH_ModelData)


#Region "Attributes"
        '''<summary>Attributes hold all the data of the model object.</summary>
        Public MustInherit Class Attributes
            Implements ICloneable

            Protected Sub New()
            End Sub

            ''' <summary>
            ''' Subclasses turn their attribute set back into the model-data type that wraps it.
            ''' PreferredCast relies on this to build a value from a bare attribute instance.
            ''' </summary>
            Public MustOverride Function ToModelData() As GH_ModelData

            ''' <summary>
            ''' The empty string here is what makes GH_ModelData.DisplayName fall back to TypeName.
            ''' Subclasses return a non-empty name to take over the display.
            ''' </summary>
            Public Overrides Function ToString() As String
                Return String.Empty
            End Function

            ''' <summary>
            ''' Returns the text that GH_ModelData.ToDetails passes through unchanged.
            ''' </summary>
            Public Overridable Function ToDetails() As String
                Return String.Empty
            End Function

            Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
                Return Clone()
            End Function

            ''' <summary>
            ''' MemberwiseClone copies fields one level deep, so reference-typed fields in a
            ''' subclass are shared between copies unless the subclass overrides this.
            ''' GH_ModelData.Read clones DefaultAttributes through this method, so a shallow copy
            ''' there leaves those shared fields exposed to the read.
            ''' </summary>
            Public Overridable Function Clone() As Attributes
                Return DirectCast(MemberwiseClone(), Attributes)
            End Function

            ''' <summary>
            ''' The base reads nothing and reports success. Subclasses read their own fields,
            ''' usually through the shared Read helpers of GH_ModelData, into the fresh clone that
            ''' GH_ModelData.Read prepares.
            ''' </summary>
            Protected Friend Overridable Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
                Return True
            End Function

            ''' <summary>
            ''' Mirror of Read. The base writes nothing and reports success, so an attribute type
            ''' that adds no fields still serializes as an empty chunk.
            ''' </summary>
            Protected Friend Overridable Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
                Return True
            End Function
        End Class

        ''' <summary>
        ''' Hands out a copy so that callers can edit the result without changing this instance's
        ''' attributes, hash code or equality.
        ''' </summary>
        Public Function ToAttributes() As Attributes
            Return Attribs.Clone()
        End Function

        ''' <summary>
        ''' Template used by Read. Each load starts from a clone of it, so items missing from the
        ''' chunk keep the default values and the template itself is never modified.
        ''' </summary>
        Protected MustOverride ReadOnly Property DefaultAttributes As GH_ModelData.Attributes

#End Region
#Region "Members"

        '''<summary>Holds an internal serial number counter.</summary>

        Private Shared NextSerial As Integer = 0

        '''<summary>Holds this instance's serial number.</summary>
        Private Serial As Integer

        ''' <summary>
        ''' Every display, equality, hashing, casting and IO member reads this, so it has to be set
        ''' before any of them run. The constructor and Read are where it is assigned.
        ''' </summary>
        Protected Property Attribs As Attributes

#End Region
#Region "Constructors"

        '''<summary>Initializes a new instance of the <see cref="GH_ModelData"/> class.</summary>
        Protected Friend Sub New(attributes As Attributes)
            ' Interlocked.Increment gives each instance a distinct, increasing number even when
            ' instances are built on several threads. The first instance gets 1. CompareTo uses
            ' the serial as its last tie-breaker.
            Serial = Threading.Interlocked.Increment(NextSerial)
            Attribs = attributes
        End Sub
#End Region

        Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
            ' The memberwise copy shares the same Attribs reference. The duplicate is therefore
            ' Equal to the original (the ReferenceEquals shortcut) and compares as 0 with it, even
            ' though it gets a new serial below.
            Dim dup As GH_ModelData = DirectCast(MemberwiseClone(), GH_ModelData)
            dup.Serial = Threading.Interlocked.Increment(NextSerial)
            Return dup
        End Function

        ''' <summary>
        ''' DisplayName already falls back to TypeName, so with empty attribute text the result
        ''' repeats the type name, for example "Model Data : Model Data". If the attribute text is
        ''' only whitespace, it is just "Model Data".
        ''' </summary>
        Public Overridable Function TooltipString() As String
            Dim typName As String = TypeName

            If Not String.IsNullOrWhiteSpace(DisplayName) Then typName += String.Format(" : {0}", DisplayName)

            Return typName
        End Function

        Private Function IGH_Goo_ToString() As String Implements IGH_Goo.ToString
            Return TooltipString()
        End Function

        ''' <summary>
        ''' Unlike IGH_Goo.ToString, which adds the type name, this gives only the display name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return DisplayName
        End Function
        Public Function ToDetails() As String
            Return Attribs.ToDetails()
        End Function
        ''' <summary>
        ''' Duplicates through the shallow clone above, so the copy and the original share one
        ''' attribute object.
        ''' </summary>
        Private Function IGH_Goo_Duplicate() As IGH_Goo Implements IGH_Goo.Duplicate
            Return DirectCast(ICloneable_Clone(), Grasshopper.Rhinoceros.GH_ModelData)
        End Function
        Private Function IGH_Goo_EmitProxy() As IGH_GooProxy Implements IGH_Goo.EmitProxy
            Return Nothing
        End Function
        ''' <summary>
        ''' Scripts receive a copy of the attributes, not this wrapper, so edits made in a script do
        ''' not reach this instance.
        ''' </summary>
        Private Function IGH_Goo_ScriptVariable() As Object Implements IGH_Goo.ScriptVariable
            Return Attribs.Clone
        End Function

        ''' <summary>
        ''' This interface equality compares only display names (ordinal, case-sensitive). It can
        ''' disagree with Equals(GH_ModelData), which compares the attribute objects.
        ''' </summary>
        Private Function IEquatable_Equals1(other As IGH_ModelData) As Boolean Implements IEquatable(Of IGH_ModelData).Equals
            If other Is Nothing Then Return False
            Return String.Equals(DisplayName, other.DisplayName, StringComparison.Ordinal)

        End Function

        ''' <summary>
        ''' A Nothing argument returns 1, so Nothing sorts before any instance. Otherwise this is an
        ''' ordinal comparison of display names, with no serial tie-break.
        ''' </summary>
        Private Function IComparable1_CompareTo(other As IGH_ModelData) As Integer Implements IComparable(Of IGH_ModelData).CompareTo
            If other Is Nothing Then Return 1
            Return String.Compare(DisplayName, other.DisplayName, StringComparison.Ordinal)
        End Function

        Public ReadOnly Property DisplayName As String Implements IGH_ModelData.DisplayName
            Get
                ' Takes the attributes' own text when it is non-empty. The base
                ' Attributes.ToString returns String.Empty, which leads to the TypeName fallback.
                Dim attr = Attribs.ToString()
                If Not String.IsNullOrEmpty(attr) Then Return attr
                Return TypeName
            End Get
        End Property
        Public Overridable ReadOnly Property TypeName As String Implements IGH_ModelData.TypeName
            Get
                ' Reads the TypeName attribute from the runtime type, so a subclass shows its own
                ' attribute's name rather than the one declared on this base.
                Return Me.GetType().GetCustomAttribute(Of TypeNameAttribute)().TypeName
            End Get
        End Property
        Protected ReadOnly Property TypeDescription As String
            Get
                Return Me.GetType().GetCustomAttribute(Of TypeDescriptionAttribute)().TypeDescription
            End Get
        End Property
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
        ''' <summary>
        ''' Hashes the attribute object, which matches Equals below. Two wrappers sharing one
        ''' Attribs therefore hash alike.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return Attribs.GetHashCode()
        End Function

        Public Overrides Function Equals(other As Object) As Boolean
            Return Equals(TryCast(other, GH_ModelData))
        End Function

        Public Overloads Function Equals(other As GH_ModelData) As Boolean Implements IEquatable(Of GH_ModelData).Equals
            If other Is Nothing Then Return False
            ' Shortcut for wrappers that share one attribute object, such as a clone and its
            ' source.
            If ReferenceEquals(Attribs, other.Attribs) Then Return True

            ' This is the shared Object.Equals(a, b), which delegates to the attributes' own
            ' Equals override. Without such an override it reduces to reference equality.
            Return Equals(Attribs, other.Attribs)
        End Function

        ''' <summary>
        ''' Sorting rule: Nothing first, then ordinal display name, then 0 for Equal instances, then
        ''' creation serial. For example, "Layer" sorts before "layer" because 'L' (76) is less than
        ''' 'l' (108).
        ''' </summary>
        Private Function IComparable_CompareTo(other As Object) As Integer Implements IComparable.CompareTo
            If other Is Nothing Then Return 1
            ' Comparing with an object that is not a GH_ModelData is rejected rather than given an
            ' arbitrary order.
            If TypeOf other IsNot GH_ModelData Then Throw New ArgumentException()

            Dim sampling = DirectCast(other, GH_ModelData)
            Dim compare = String.Compare(DisplayName, sampling.DisplayName, StringComparison.Ordinal)
            If compare <> 0 Then Return compare
            ' Checked before the serials so that a clone, whose serial differs but which shares
            ' attributes, still compares as 0 with its source.
            If Equals(sampling) Then Return 0

            ' Same display name but unequal attributes: the older instance (lower serial) sorts
            ' first, so distinct items never tie.
            Return Serial.CompareTo(sampling.Serial)


        End Function

        ''' <summary>
        ''' Succeeds only when T can hold the runtime attribute type, and then yields a copy of the
        ''' attributes. For example, T = Object always matches, while the wrapper type itself does
        ''' not.
        ''' </summary>
        Public Overridable Function CastTo(Of T)(<Out> ByRef target As T) As Boolean Implements IGH_Goo.CastTo
            If GetType(T).IsAssignableFrom(Attribs.GetType()) Then

                target = DirectCast(DirectCast(Attribs.Clone(), Object), T)
                Return True
            End If

            target = Nothing
            Return False
        End Function


        ''' <summary>
        ''' This always returns False. Conversion into model data goes through PreferredCast
        ''' instead.
        ''' </summary>
        <Obsolete("Please use PreferredCast method.")>
        Protected Function CastFrom(source As Object) As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Routes IGH_Goo.CastFrom to the protected method above, so this interface path never
        ''' converts anything.
        ''' </summary>
        Private Function IGH_CastTo_CastFrom(source As Object) As Boolean Implements IGH_Goo.CastFrom
            Return CastFrom(source)
        End Function

        ''' <summary>
        ''' Accepts either an attribute instance of type A or a GH_ObjectWrapper holding one, and
        ''' builds the model data through ToModelData. Anything else, including Nothing, yields
        ''' Nothing. ToModelData must return a T, otherwise the DirectCast throws.
        ''' </summary>
        Protected Shared Function PreferredCast(Of A As GH_ModelData.Attributes, T As GH_ModelData)(source As Object) As T
            Dim G As A = TryCast(source, A)
            If G IsNot Nothing Then Return DirectCast(CType(G.ToModelData, GH_ModelData), T)
            ' source?.GetType() is Nothing when source is Nothing, and IsAssignableFrom(Nothing)
            ' is False, so a null source reaches the final Return Nothing.
            If GetType(GH_ObjectWrapper).IsAssignableFrom(source?.GetType()) Then
                Return DirectCast(CType(TryCast(DirectCast(source, GH_ObjectWrapper).Value, A)?.ToModelData, GH_ModelData), T)
            End If
            Return Nothing
        End Function

#Region "IO"
        ''' <summary>
        ''' All serialized content comes from the attributes. The wrapper itself adds nothing to the
        ''' chunk.
        ''' </summary>
        Protected Overridable Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
            Return Attribs.Write(writer)
        End Function

        ''' <param name="reader">Chunk to read data from</param>
        Protected Overridable Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
            ' Replaces the current attributes before reading, so leftovers from an earlier state
            ' never mix with the loaded data.
            Attribs = DefaultAttributes.Clone()
            Return Attribs.Read(reader)
        End Function

        ''' <summary>
        ''' Writes nothing for Nothing. The matching Read then finds no item and leaves the caller's
        ''' variable unchanged.
        ''' </summary>
        Protected Friend Shared Sub Write(writer As GH_IO.Serialization.GH_IWriter, name As String, ByRef serializable As String)
            If serializable IsNot Nothing Then
                writer.SetString(name, serializable)
            End If
        End Sub

        Protected Friend Shared Sub Read(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As String)
            reader.TryGetString(name, serializable)
        End Sub

        Protected Friend Shared Sub Write(writer As GH_IO.Serialization.GH_IWriter, name As String, ByRef serializable As Char?)
            If serializable.HasValue Then
                ' U+0000 is written as an empty string, and any other character as a one-character
                ' string.
                writer.SetString(name, If(serializable.Value = ControlChars.NullChar, String.Empty, serializable.ToString()))
            End If
        End Sub

        Protected Friend Shared Sub Read(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As Char?)
            Dim result = DirectCast(Nothing, String)
            ' An empty string reads back as U+0000 and one character reads back as itself. A
            ' missing string or one of two or more characters gives Char.MinValue, which is also
            ' U+0000, so all three cases look alike to the caller.
            serializable = If(reader.TryGetString(name, result) AndAlso result.Count <= 1, If(result.Count = 0, ControlChars.NullChar, result(0)), Char.MinValue)
        End Sub

        Protected Friend Shared Sub Write(writer As GH_IO.Serialization.GH_IWriter, name As String, ByRef serializable As Boolean?)
            If serializable.HasValue Then
                writer.SetBoolean(name, serializable.Value)
            End If
        End Sub

        Protected Friend Shared Sub Read(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As Boolean?)
            Dim result As Boolean
            ' A missing item yields False with HasValue set. A value left unset by Write therefore
            ' reads back as False, not Nothing. The Byte, Integer, Long, Single and Double readers
            ' below do the same with 0.
            serializable = If(reader.TryGetBoolean(name, result), result, False)
        End Sub

        Protected Friend Shared Sub Write(writer As GH_IO.Serialization.GH_IWriter, name As String, ByRef serializable As Byte?)
            If serializable.HasValue Then
                writer.SetByte(name, serializable.Value)
            End If
        End Sub

        Protected Friend Shared Sub Read(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As Byte?)
            Dim result As Byte
            serializable = If(reader.TryGetByte(name, result), result, CByte(0))
        End Sub

        Protected Friend Shared Sub Write(writer As GH_IO.Serialization.GH_IWriter, name As String, ByRef serializable As Integer?)
            If serializable.HasValue Then
                writer.SetInt32(name, serializable.Value)
            End If
        End Sub

        Protected Friend Shared Sub Read(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As Integer?)
            Dim result As Integer
            serializable = If(reader.TryGetInt32(name, result), result, 0)
        End Sub

        Protected Friend Shared Sub Write(writer As GH_IO.Serialization.GH_IWriter, name As String, ByRef serializable As Long?)
            If serializable.HasValue Then
                writer.SetInt64(name, serializable.Value)
            End If
        End Sub

        Protected Friend Shared Sub Read(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As Long?)
            Dim result As Long
            serializable = If(reader.TryGetInt64(name, result), result, 0L)
        End Sub

        Protected Friend Shared Sub Write(writer As GH_IO.Serialization.GH_IWriter, name As String, ByRef serializable As Single?)
            If serializable.HasValue Then
                writer.SetSingle(name, serializable.Value)
            End If
        End Sub

        Protected Friend Shared Sub Read(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As Single?)
            Dim result As Single
            serializable = If(reader.TryGetSingle(name, result), result, 0F)
        End Sub

        Protected Friend Shared Sub Write(writer As GH_IO.Serialization.GH_IWriter, name As String, ByRef serializable As Double?)
            If serializable.HasValue Then
                writer.SetDouble(name, serializable.Value)
            End If
        End Sub

        Protected Friend Shared Sub Read(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As Double?)
            Dim result As Double
            serializable = If(reader.TryGetDouble(name, result), result, 0R)
        End Sub

        Protected Friend Shared Sub Write(writer As GH_IO.Serialization.GH_IWriter, name As String, ByRef serializable As Guid?)
            If serializable.HasValue Then
                writer.SetGuid(name, serializable.Value)
            End If
        End Sub

        Protected Friend Shared Sub Read(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As Guid?)
            Dim result As Guid
            serializable = If(reader.TryGetGuid(name, result), result, Nothing)
        End Sub

        Protected Friend Shared Sub Write(Of TEnum As {Structure, IComparable, IFormattable, IConvertible})(writer As GH_IO.Serialization.GH_IWriter, name As String, <[In]> ByRef serializable As TEnum?)
            If serializable.HasValue Then
                ' The storage width follows the enum's underlying type. Sizes 1, 2, 4 and 8 bytes
                ' map to Byte, Int32, Int32 and Int64. Any other size writes nothing.
                Select Case Runtime.InteropServices.Marshal.SizeOf([Enum].GetUnderlyingType(GetType(TEnum)))
                    Case 1
                        writer.SetByte(name, CByte(serializable.Value))
                    Case 2
                        ' Two-byte enums (Short or UShort) are widened and stored as Int32. Read
                        ' uses the same mapping for size 2.
                        writer.SetInt32(name, CType(serializable.Value, Integer))
                    Case 4
                        writer.SetInt32(name, CType(serializable.Value, Integer))
                    Case 8
                        writer.SetInt64(name, CType(serializable.Value, Long))
                End Select
            End If
        End Sub

        Protected Friend Shared Sub Read(Of TEnum As {Structure, IComparable, IFormattable, IConvertible})(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As TEnum?)
            Dim result8 As Byte
            Dim result32 As Integer
            Dim result64 As Long

            ' Starts as an empty nullable, so a missing item or an unmatched underlying size
            ' leaves the result as Nothing.
            serializable = New TEnum?

            Select Case Runtime.InteropServices.Marshal.SizeOf([Enum].GetUnderlyingType(GetType(TEnum)))
                Case 1
                    ' Enum.ToObject turns the raw number into TEnum even when no named member has
                    ' that value.
                    If reader.TryGetByte(name, result8) Then serializable = New TEnum?(CType([Enum].ToObject(GetType(TEnum), result8), TEnum))
                Case 2
                    If reader.TryGetInt32(name, result32) Then serializable = New TEnum?(CType([Enum].ToObject(GetType(TEnum), result32), TEnum))
                Case 4
                    If reader.TryGetInt32(name, result32) Then serializable = New TEnum?(CType([Enum].ToObject(GetType(TEnum), result32), TEnum))
                Case 8
                    If reader.TryGetInt64(name, result64) Then serializable = New TEnum?(CType([Enum].ToObject(GetType(TEnum), result64), TEnum))
            End Select
        End Sub

        Protected Friend Shared Sub Write(writer As GH_IO.Serialization.GH_IWriter, name As String, ByRef serializable As Drawing.Color?)
            If serializable.HasValue Then
                writer.SetDrawingColor(name, serializable.Value)
            End If
        End Sub

        Protected Friend Shared Sub Read(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As Drawing.Color?)
            Dim result As Drawing.Color
            ' Unlike the numeric readers, a missing color gives an empty nullable. The point,
            ' vector and plane readers below behave the same way.
            If reader.TryGetDrawingColor(name, result) Then
                serializable = result
            Else
                serializable = New Drawing.Color?
            End If
        End Sub

        Protected Friend Shared Sub Write(writer As GH_IO.Serialization.GH_IWriter, name As String, ByRef serializable As Geometry.Point2d?)
            If serializable.HasValue Then
                ' Point2d and Vector2d share the GH_Point2D item format, so a value written as one
                ' type can be read back as the other. The same holds for the 3D types with
                ' GH_Point3D.
                writer.SetPoint2D(name, New GH_IO.Types.GH_Point2D(serializable.Value.X, serializable.Value.Y))
            End If
        End Sub

        Protected Friend Shared Sub Read(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As Geometry.Point2d?)
            Dim result As GH_IO.Types.GH_Point2D
            If reader.TryGetPoint2D(name, result) Then
                serializable = New Geometry.Point2d(result.x, result.y)
            Else
                serializable = New Geometry.Point2d?
            End If
        End Sub

        Protected Friend Shared Sub Write(writer As GH_IO.Serialization.GH_IWriter, name As String, ByRef serializable As Geometry.Point3d?)
            If serializable.HasValue Then
                writer.SetPoint3D(name, New GH_IO.Types.GH_Point3D(serializable.Value.X, serializable.Value.Y, serializable.Value.Z))
            End If
        End Sub

        Protected Friend Shared Sub Read(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As Geometry.Point3d?)
            Dim result As GH_IO.Types.GH_Point3D
            If reader.TryGetPoint3D(name, result) Then
                serializable = New Geometry.Point3d(result.x, result.y, result.z)
            Else
                serializable = New Geometry.Point3d?
            End If
        End Sub

        Protected Friend Shared Sub Write(writer As GH_IO.Serialization.GH_IWriter, name As String, ByRef serializable As Geometry.Vector2d?)
            If serializable.HasValue Then
                writer.SetPoint2D(name, New GH_IO.Types.GH_Point2D(serializable.Value.X, serializable.Value.Y))
            End If
        End Sub

        Protected Friend Shared Sub Read(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As Geometry.Vector2d?)
            Dim result As GH_IO.Types.GH_Point2D
            If reader.TryGetPoint2D(name, result) Then
                serializable = New Geometry.Vector2d(result.x, result.y)
            Else
                serializable = New Geometry.Vector2d?
            End If
        End Sub

        Protected Friend Shared Sub Write(writer As GH_IO.Serialization.GH_IWriter, name As String, ByRef serializable As Geometry.Vector3d?)
            If serializable.HasValue Then
                writer.SetPoint3D(name, New GH_IO.Types.GH_Point3D(serializable.Value.X, serializable.Value.Y, serializable.Value.Z))
            End If
        End Sub

        Protected Friend Shared Sub Read(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As Geometry.Vector3d?)
            Dim result As GH_IO.Types.GH_Point3D
            If reader.TryGetPoint3D(name, result) Then
                serializable = New Geometry.Vector3d(result.x, result.y, result.z)
            Else
                serializable = New Geometry.Vector3d?
            End If
        End Sub

        Protected Friend Shared Sub Write(writer As GH_IO.Serialization.GH_IWriter, name As String, ByRef serializable As Geometry.Plane?)
            If serializable.HasValue Then
                ' Only the origin, X axis and Y axis are stored. On read, the Plane constructor
                ' rebuilds the plane from these, including its Z axis.
                writer.SetPlane(
                    name,
                    New GH_IO.Types.GH_Plane(
                        serializable.Value.OriginX, serializable.Value.OriginY, serializable.Value.OriginZ,
                        serializable.Value.XAxis.X, serializable.Value.XAxis.Y, serializable.Value.XAxis.Z,
                        serializable.Value.YAxis.X, serializable.Value.YAxis.Y, serializable.Value.YAxis.Z))
            End If
        End Sub

        Protected Friend Shared Sub Read(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As Geometry.Plane?)
            Dim result As GH_IO.Types.GH_Plane
            If reader.TryGetPlane(name, result) Then
                serializable = New Geometry.Plane(
                    New Geometry.Point3d(result.Origin.x, result.Origin.y, result.Origin.z),
                    New Geometry.Vector3d(result.XAxis.x, result.XAxis.y, result.XAxis.z),
                    New Geometry.Vector3d(result.YAxis.x, result.YAxis.y, result.YAxis.z))
            Else
                serializable = New Geometry.Plane?
            End If
        End Sub

        Protected Friend Shared Sub Write(writer As GH_IO.Serialization.GH_IWriter, name As String, ByRef serializable As Geometry.Transform?)
            If serializable.HasValue Then writer.SetDoubleArray(name, serializable.Value.ToDoubleArray(True))
        End Sub

        Protected Friend Shared Sub Read(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As Geometry.Transform?)
            Dim items = reader.FindItem(name)?._doublearray
            Dim xform As Geometry.Transform
            ' Anything other than exactly 16 doubles, or a missing item, gives Nothing.
            If items IsNot Nothing AndAlso items.Length = 16 Then
                For i As Integer = 0 To 3
                    For j As Integer = 0 To 3
                        ' Row-major unpacking: for example, items(7) goes to row 1, column 3,
                        ' because 1 * 4 + 3 = 7.
                        xform(i, j) = items(i * 4 + j)
                    Next
                Next

                serializable = xform
            Else
                serializable = Nothing
            End If
        End Sub

        Protected Friend Shared Function WriteGeometry(Of T As Geometry.GeometryBase)(writer As GH_IO.Serialization.GH_IWriter, name As String, ByRef serializable As T) As Boolean
            ' Nothing is a valid state that writes no chunk and still counts as success.
            ' ReadGeometry treats the absent chunk the same way.
            If serializable Is Nothing Then Return True
            Try
                ' The Rhino version and user-data flag reach Rhino's serializer through the
                ' StreamingContext. Both are also stored in the chunk so that ReadGeometry can
                ' recreate the same options.
                Dim options As New Rhino.FileIO.SerializationOptions With {.RhinoVersion = 7, .WriteUserData = False}
                Dim stream_context As New Runtime.Serialization.StreamingContext(Runtime.Serialization.StreamingContextStates.All, options)
                Dim memory_stream As New IO.MemoryStream()
                Dim binary_formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter(Nothing, stream_context)

                ' The geometry is serialized with the Rhino options, and the resulting bytes are
                ' compressed below.
                binary_formatter.Serialize(memory_stream, serializable)
                memory_stream.Close()

                ' Compression returning Nothing, or any exception, ends in False with no chunk
                ' created.
                Dim data = GH_IO.Serialization.GH_Compression.Compress(memory_stream.GetBuffer())
                If data IsNot Nothing Then
                    Dim _chunk = writer.CreateChunk(name)

                    _chunk.SetInt32("Version", options.RhinoVersion)
                    _chunk.SetBoolean("UserData", options.WriteUserData)
                    _chunk.SetByteArray("Data", data)
                    Return True
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        Protected Friend Shared Function ReadGeometry(Of T As Geometry.GeometryBase)(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As T) As Boolean
            Dim _chunk = reader.FindChunk(name)
            ' A missing chunk is success and leaves serializable as the caller passed it. This
            ' matches WriteGeometry writing no chunk for Nothing.
            If _chunk Is Nothing Then Return True
            Dim version As Integer = Nothing
            ' Chunks without both the version and the user-data flag are rejected before any bytes
            ' are decoded.
            If Not _chunk.TryGetInt32("Version", version) Then Return False
            Dim userData As Boolean = Nothing
            If Not _chunk.TryGetBoolean("UserData", userData) Then Return False

            Dim data = _chunk.GetByteArray("Data")
            ' Empty data is checked both before and after decompression, so an empty payload is
            ' never deserialized.
            If data Is Nothing OrElse data.Length = 0 Then Return False

            data = GH_IO.Serialization.GH_Compression.Decompress(data)
            If data Is Nothing OrElse data.Length = 0 Then Return False

            Dim options As New Rhino.FileIO.SerializationOptions With {.RhinoVersion = version, .WriteUserData = userData}
            Dim stream_context As New Runtime.Serialization.StreamingContext(Runtime.Serialization.StreamingContextStates.All, options)
            Dim memory_stream As New IO.MemoryStream(data)
            ' The binder limits which types the formatter may create to T, its subtypes, and the
            ' plain values they are built from. Any other type in the stream aborts
            ' deserialization.
            Dim binary_formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter(Nothing, stream_context) With {.Binder = New StoredTypeBinder(GetType(T))}
            ' Deserialize exceptions are not caught here and pass to the caller. A successful
            ' object that is not a T becomes Nothing while the method still returns True.
            serializable = TryCast(binary_formatter.Deserialize(memory_stream), T)

            memory_stream.Close()
            Return True
        End Function

        ''' <summary>
        ''' Same scheme as WriteGeometry, but without a stored user-data flag.
        ''' </summary>
        Protected Shared Function WriteFont(writer As GH_IO.Serialization.GH_IWriter, name As String, ByRef serializable As Rhino.DocObjects.Font) As Boolean
            If serializable Is Nothing Then Return True
            Try
                Dim options As New Rhino.FileIO.SerializationOptions With {.RhinoVersion = 7, .WriteUserData = False}

                Dim stream_context As New Runtime.Serialization.StreamingContext(Runtime.Serialization.StreamingContextStates.All, options)
                Dim memory_stream As New IO.MemoryStream()
                Dim binary_formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter(Nothing, stream_context)

                binary_formatter.Serialize(memory_stream, serializable)
                memory_stream.Close()

                Dim data = GH_IO.Serialization.GH_Compression.Compress(memory_stream.GetBuffer())
                If data IsNot Nothing Then
                    Dim _chunk = writer.CreateChunk(name)

                    _chunk.SetInt32("Version", options.RhinoVersion)
                    _chunk.SetByteArray("Data", data)
                    Return True
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        Protected Shared Function ReadFont(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As Rhino.DocObjects.Font) As Boolean
            Dim _chunk = reader.FindChunk(name)
            If _chunk Is Nothing Then Return True
            Dim version As Integer = Nothing
            If Not _chunk.TryGetInt32("Version", version) Then Return False
            Dim userData As Boolean = Nothing
            Dim data = _chunk.GetByteArray("Data")
            If data Is Nothing OrElse data.Length = 0 Then Return False

            data = GH_IO.Serialization.GH_Compression.Decompress(data)
            If data Is Nothing OrElse data.Length = 0 Then Return False

            ' The chunk holds no user-data flag, so userData keeps its default of False when the
            ' options are rebuilt.
            Dim options As New Rhino.FileIO.SerializationOptions With {.RhinoVersion = version, .WriteUserData = userData}

            Dim stream_context As New Runtime.Serialization.StreamingContext(Runtime.Serialization.StreamingContextStates.All, options)
            Dim memory_stream As New IO.MemoryStream(data)
            ' Only Font, its subtypes and plain values are admitted by the binder during
            ' deserialization.
            Dim binary_formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter(Nothing, stream_context) With {.Binder = New StoredTypeBinder(GetType(Rhino.DocObjects.Font))}
            serializable = TryCast(binary_formatter.Deserialize(memory_stream), Rhino.DocObjects.Font)
            memory_stream.Close()
            Return True
        End Function

        '''<summary>Admits only the type that is read, types derived from it, and the plain values they are written as.</summary>
        Private NotInheritable Class StoredTypeBinder
            Inherits Runtime.Serialization.SerializationBinder

            ''' <summary>
            ''' Type the formatter is allowed to produce at the top level. Subtypes of it are
            ''' admitted too.
            ''' </summary>
            Private ReadOnly m_type As Type

            Public Sub New(admitted As Type)
                m_type = admitted
            End Sub

            Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
                ' The name is resolved first in the admitted type's assembly, and then as an
                ' assembly-qualified name. Unresolvable names leave t as Nothing and fall through
                ' to the exception.
                Dim t As Type = If(m_type.Assembly.GetType(typeName, False), Type.GetType(typeName & ", " & assemblyName, False))
                If t IsNot Nothing AndAlso m_type.IsAssignableFrom(t) Then Return t
                ' For array types, the element type is tested, so that Double() or String() pass
                ' while an array of some other class does not.
                Dim e As Type = If(t IsNot Nothing AndAlso t.IsArray, t.GetElementType(), t)
                ' Primitive, enum and string values, or arrays of them, are admitted because the
                ' admitted types' serialized data may contain them.
                If e IsNot Nothing AndAlso (e.IsPrimitive OrElse e.IsEnum OrElse e Is GetType(String)) Then Return t
                Throw New Runtime.Serialization.SerializationException(String.Format("Type {0} is not permitted.", typeName))
            End Function
        End Class


#End Region
#Region "IReadOnlyList"
        Protected Friend Shared Sub Write(writer As GH_IO.Serialization.GH_IWriter, name As String, ByRef serializable As IReadOnlyList(Of Byte))
            If serializable IsNot Nothing Then
                ' An existing Byte() is written directly. Any other list is first copied into an
                ' array with ToArray.
                writer.SetByteArray(name, If(TryCast(serializable, Byte()), serializable.ToArray()))
            End If
        End Sub

        Protected Friend Shared Sub Read(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As IReadOnlyList(Of Byte))
            ' The item is read raw through FindItem. If it is missing or holds no byte array, the
            ' result is Nothing.
            Dim ChunkItem = reader.FindItem(name)
            Dim array = ChunkItem?._bytearray
            If array IsNot Nothing Then
                serializable = array
            Else
                serializable = Nothing
            End If
        End Sub

        Protected Friend Shared Sub Write(writer As GH_IO.Serialization.GH_IWriter, name As String, <[In]> ByRef serializable As IReadOnlyList(Of Double))
            If serializable IsNot Nothing Then
                writer.SetDoubleArray(name, If(TryCast(serializable, Double()), serializable.ToArray()))
            End If
        End Sub

        Protected Friend Shared Sub Read(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As IReadOnlyList(Of Double))
            Dim ChunkItem = reader.FindItem(name)
            Dim array = ChunkItem?._doublearray
            If array IsNot Nothing Then
                serializable = array
            Else
                serializable = Nothing
            End If
        End Sub

        Protected Friend Shared Sub Write(writer As GH_IO.Serialization.GH_IWriter, name As String, <[In]> ByRef serializable As IReadOnlyList(Of String))
            If serializable IsNot Nothing Then
                ' The count goes under name & "_Count" and the elements under name with an index.
                ' For example, "Tags" with two entries writes "Tags_Count" = 2, ("Tags", 0) and
                ' ("Tags", 1).
                writer.SetInt32(name & "_Count", serializable.Count)

                For i As Integer = 0 To serializable.Count - 1
                    writer.SetString(name, i, serializable(i))
                Next
            End If
        End Sub

        Protected Friend Shared Sub Read(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As IReadOnlyList(Of String))
            Dim result = -1
            If reader.TryGetInt32(name & "_Count", result) Then
                ' A stored count of 0 gives String(-1), an empty array, so an empty list
                ' round-trips as empty rather than as Nothing.
                Dim array As String() = New String(result - 1) {}

                For i = 0 To result - 1
                    array(i) = reader.GetString(name, i)
                Next

                serializable = array
            Else
                serializable = Nothing
            End If
        End Sub

        '''<summary>Writes a list of Point2d to this writer.</summary>
        Protected Friend Shared Sub Write(writer As GH_IO.Serialization.GH_IWriter, name As String, <[In]> ByRef serializable As IReadOnlyList(Of Geometry.Point2d))
            If serializable IsNot Nothing Then
                Dim count = serializable.Count

                ' Coordinates are stored as separate arrays, X at index 0 and Y at index 1. An
                ' empty list writes two empty arrays.
                Dim xs(count - 1) As Double
                For i = 0 To count - 1
                    xs(i) = serializable(i).X
                Next
                writer.SetDoubleArray(name, 0, xs)

                Dim ys(count - 1) As Double
                For i = 0 To count - 1
                    ys(i) = serializable(i).Y
                Next
                writer.SetDoubleArray(name, 1, ys)
            End If
        End Sub

        Protected Friend Shared Sub Read(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As IReadOnlyList(Of Geometry.Point2d))
            Dim xArray = TryCast(reader.FindItem(name, 0)?.InternalData, Double())
            Dim yArray = TryCast(reader.FindItem(name, 1)?.InternalData, Double())
            If xArray Is Nothing OrElse yArray Is Nothing Then serializable = Nothing : Return

            ' Extra entries in the longer array are ignored. For example, 3 X values and 2 Y
            ' values give 2 points.
            Dim count = Math.Min(xArray.Length, yArray.Length)
            Dim pts(count - 1) As Geometry.Point2d
            For i = 0 To count - 1
                pts(i) = New Geometry.Point2d(xArray(i), yArray(i))
            Next
            serializable = pts
        End Sub

        '''<summary>Writes a list of Point3d to this writer.</summary>
        Protected Friend Shared Sub Write(writer As GH_IO.Serialization.GH_IWriter, name As String, <[In]> ByRef serializable As IReadOnlyList(Of Geometry.Point3d))
            If serializable IsNot Nothing Then
                Dim count = serializable.Count

                Dim xs(count - 1) As Double
                For i = 0 To count - 1
                    xs(i) = serializable(i).X
                Next
                writer.SetDoubleArray(name, 0, xs)

                Dim ys(count - 1) As Double
                For i = 0 To count - 1
                    ys(i) = serializable(i).Y
                Next
                writer.SetDoubleArray(name, 1, ys)

                Dim zs(count - 1) As Double
                For i = 0 To count - 1
                    zs(i) = serializable(i).Z
                Next
                writer.SetDoubleArray(name, 2, zs)
            End If
        End Sub

        Protected Friend Shared Sub Read(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As IReadOnlyList(Of Geometry.Point3d))
            Dim xArray = TryCast(reader.FindItem(name, 0)?.InternalData, Double())
            Dim yArray = TryCast(reader.FindItem(name, 1)?.InternalData, Double())
            Dim zArray = TryCast(reader.FindItem(name, 2)?.InternalData, Double())
            If xArray Is Nothing OrElse yArray Is Nothing OrElse zArray Is Nothing Then serializable = Nothing : Return

            ' The shortest of the three coordinate arrays sets the point count. If any array is
            ' missing, the result is Nothing.
            Dim count = Math.Min(Math.Min(xArray.Length, yArray.Length), zArray.Length)
            Dim pts(count - 1) As Geometry.Point3d
            For i = 0 To count - 1
                pts(i) = New Geometry.Point3d(xArray(i), yArray(i), zArray(i))
            Next
            serializable = pts
        End Sub
#End Region
#Region "GH_ISerializable"
        ''' <summary>
        ''' Writes a (struct) serializable to the current chunk (not nullable)
        ''' </summary>
        Protected Friend Shared Sub WriteValue(Of T As {Structure, GH_IO.GH_ISerializable})(writer As GH_IO.Serialization.GH_IWriter, name As String, <[In]> ByRef serializable As T)
            ' A struct equal to its default value is not written at all. ReadValue then finds no
            ' chunk and gives back the default, so the round trip still matches.
            If Not Object.Equals(serializable, DirectCast(Nothing, T)) Then Write(Of T)(writer, name, -1, serializable)
        End Sub

        Protected Friend Shared Sub WriteValue(Of T As {Structure, GH_IO.GH_ISerializable})(writer As GH_IO.Serialization.GH_IWriter, name As String, <[In]> ByRef serializable As T?)
            ' The nullable form writes whenever HasValue is set, even when the value equals the
            ' default.
            If serializable.HasValue Then Write(writer, name, -1, serializable.Value)
        End Sub

        ''' <summary>
        ''' Writes a (class) serializable to the current chunk
        ''' </summary>
        Protected Friend Shared Sub Write(Of T As {Class, GH_IO.GH_ISerializable})(writer As GH_IO.Serialization.GH_IWriter, name As String, <[In]> ByRef serializable As T)
            ' Index -1 selects the unindexed chunk name. The list overload below passes real
            ' indices instead.
            Write(writer, name, -1, serializable)
        End Sub

        Private Shared Function Write(Of T As GH_IO.GH_ISerializable)(writer As GH_IO.Serialization.GH_IWriter, name As String, index As Integer, <[In]> ByRef serializable As T) As Boolean
            ' Nothing writes no chunk and reports False. A boxed struct is never Nothing here.
            If serializable Is Nothing Then Return False
            Try
                Dim _chunk = If(index < 0, writer.CreateChunk(name), writer.CreateChunk(name, index))

                ' For interface or unsealed types, the concrete type cannot be known from T alone.
                ' The runtime type's full name is stored next to the chunk so that Read can
                ' recreate it, and only IGH_Goo types are allowed this path.
                If GetType(T).IsInterface OrElse Not GetType(T).IsSealed Then
                    If Not GetType(Grasshopper.Kernel.Types.IGH_Goo).IsAssignableFrom(GetType(T)) Then
                        Throw New ArgumentException(String.Format("{0} is not a sealed type and does not implement {1} interface", GetType(T), NameOf(IGH_Goo)), NameOf(serializable))
                    Else
                        If index < 0 Then
                            writer.SetString(name, serializable.GetType().FullName)
                        Else
                            writer.SetString(name, index, serializable.GetType().FullName)
                        End If
                    End If
                End If

                ' A False from the object's own Write falls through to the cleanup below, just
                ' like an exception.
                If serializable.Write(_chunk) Then Return True
            Catch ex As Exception
                ' Errors are logged as messages on the writer, not rethrown, so one bad object
                ' does not stop the rest of the file.
                DirectCast(writer, GH_IO.Serialization.GH_IChunk).AddMessage(ex.Message, GH_IO.Serialization.GH_Message_Type.[error])
            End Try
            ' Removes the partly written chunk, so a failed object leaves nothing that Read could
            ' misinterpret.
            If index < 0 Then writer.RemoveChunk(name) Else writer.RemoveChunk(name, index)
            Return False
        End Function

        ''' <summary>
        ''' Reads a (struct) serializable from the current chunk (not nullable)
        ''' </summary>
        Protected Friend Shared Sub ReadValue(Of T As {Structure, GH_IO.GH_ISerializable})(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As T)
            Read(reader, name, -1, serializable)
        End Sub

        Protected Friend Shared Sub ReadValue(Of T As {Structure, GH_IO.GH_ISerializable})(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As T?)
            Dim value As T = Nothing
            ' A failed or missing read gives an empty nullable. A successful one wraps the value
            ' read.
            Dim result = If(Read(reader, name, -1, value), New T?(value), New T?())
            serializable = result
        End Sub

        ''' <summary>
        ''' Reads a (class) serializable from the current chunk
        ''' </summary>
        Protected Friend Shared Sub Read(Of T As {Class, GH_IO.GH_ISerializable})(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializable As T)
            Read(reader, name, -1, serializable)
        End Sub

        Private Shared Function Read(Of T As GH_IO.GH_ISerializable)(reader As GH_IO.Serialization.GH_IReader, name As String, index As Integer, <Out> ByRef serializable As T) As Boolean
            ' Index -1 finds the plain chunk, and other values find the indexed chunk written by
            ' the list overload.
            Dim _chunk = If(index < 0, reader.FindChunk(name), reader.FindChunk(name, index))
            If _chunk IsNot Nothing Then
                Try
                    Dim _type = GetType(T)

                    If GetType(T).IsInterface OrElse Not GetType(T).IsSealed Then
                        If Not GetType(Grasshopper.Kernel.Types.IGH_Goo).IsAssignableFrom(GetType(T)) Then
                            Throw New ArgumentException(String.Format("{0} is not a sealed type and does not implement {1} interface", GetType(T), NameOf(IGH_Goo)), NameOf(serializable))
                        Else
                            Dim _class = String.Empty
                            ' Uses the type name Write stored, looked up through GH_TypeCache. If
                            ' no name is stored, T itself is used. A name that cannot be resolved
                            ' raises the error below.
                            _type = If(If(index < 0, reader.TryGetString(name, _class), reader.TryGetString(name, index, _class)), Grasshopper.Kernel.Data.GH_TypeCache.FindGooType(_class), _type)
                            If _type Is Nothing Then Throw New ApplicationException(String.Format("Type '{0}' not found.", _class))
                        End If
                    End If

                    ' The True argument lets Activator use a non-public parameterless constructor.
                    ' Types without one fail here, and the error is caught below.
                    serializable = CType(Activator.CreateInstance(_type, True), T)
                Catch ex As Exception
                    ' Errors are logged on the reader and the result is reset to Nothing, so the
                    ' method reports False without throwing.
                    DirectCast(reader, GH_IO.Serialization.GH_IChunk).AddMessage(ex.Message, GH_IO.Serialization.GH_Message_Type.[error])
                    serializable = Nothing
                End Try

                If serializable Is Nothing Then Return False
                ' The object is created first and then fills itself from the chunk. Its own Read
                ' result becomes this method's result.
                Return serializable.Read(_chunk)
            Else
                serializable = Nothing
                Return False
            End If
        End Function
#End Region

        Protected Shared Sub Write(Of T As GH_IO.GH_ISerializable)(writer As GH_IO.Serialization.GH_IWriter, name As String, <[In]> ByRef serializables As IReadOnlyList(Of T))
            If serializables IsNot Nothing Then
                ' The count is stored as an Int32 under the plain name, and each element goes in a
                ' chunk indexed 0 to Count - 1.
                writer.SetInt32(name, serializables.Count)

                For i = 0 To serializables.Count - 1
                    ' A failed element is logged and its chunk removed while the loop continues.
                    ' The count stays unchanged, so Read leaves that slot empty.
                    Write(writer, name, i, serializables.Item(i))
                Next
            End If
        End Sub

        Protected Shared Sub Read(Of T As GH_IO.GH_ISerializable)(reader As GH_IO.Serialization.GH_IReader, name As String, <Out> ByRef serializables As IReadOnlyList(Of T))
            serializables = Nothing

            Dim count As Integer = Nothing
            If reader.TryGetInt32(name, count) Then
                ' The array is sized from the stored count, not from the chunks found, so missing
                ' or unreadable elements remain Nothing or default in their slots.
                Dim items = DirectCast(Array.CreateInstance(GetType(T), count), T())
                For i = 0 To items.Count - 1
                    Dim child As T = Nothing
                    ' Only successful reads are stored, so a failure never puts a half-read object
                    ' into the list.
                    If Read(reader, name, i, child) Then items(i) = child
                Next

                serializables = items
            End If
        End Sub

    End Class

End Namespace
