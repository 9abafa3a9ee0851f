Imports System.Reflection
Imports Grasshopper.Kernel.Data

Namespace Grasshopper.Rhinoceros
  ''' <summary>
  ''' Represents a model value.
  ''' </summary>
  ''' <remarks>
  ''' Implementers can order by display name with a default Comparer&lt;IGH_ModelData&gt;.
  ''' </remarks>
  <Kernel.Types.TypeName("Model Value")>
  <Kernel.Types.TypeDescription("A Rhino model value")>
  Public MustInherit Class GH_ModelValue : Implements Params.IGH_ModelData, ICloneable

    Protected Friend Sub New()
    End Sub

    ''' <summary>
    ''' Shallow copy. Subclasses holding reference-type fields share them with the clone.
    ''' </summary>
    Protected Overridable Function Clone() As Object
      Return MemberwiseClone()
    End Function
    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
      Return Clone()
    End Function

    Public Overridable Function TooltipString() As String
      Dim str = TypeName
      If Not String.IsNullOrWhiteSpace(DisplayName) Then str &= $" : {DisplayName}"
      Return str
    End Function
    ''' <summary>
    ''' Grasshopper text gets the full tooltip, while Object.ToString gives only the display name.
    ''' </summary>
    Private Function IGH_Goo_ToString() As String Implements Kernel.Types.IGH_Goo.ToString
      Return TooltipString()
    End Function
    Public Overrides Function ToString() As String
      Return DisplayName
    End Function
    Private Function Duplicate() As Kernel.Types.IGH_Goo Implements Kernel.Types.IGH_Goo.Duplicate
      Return CType(Clone(), GH_ModelValue)
    End Function
    Private Function EmitProxy() As Kernel.Types.IGH_GooProxy Implements Kernel.Types.IGH_Goo.EmitProxy
      Return Nothing
    End Function

    ''' <summary>
    ''' An other that is not a GH_ModelValue leaves param Nothing, so the result is False.
    ''' </summary>
    Private Function GH_ModelData_Equals(other As Params.IGH_ModelData) As Boolean Implements IEquatable(Of Params.IGH_ModelData).Equals
      Dim param = TryCast(other, GH_ModelValue)
      If other Is Nothing Then Return False
      If ReferenceEquals(Me, other) Then Return True
      Return Equals(param)
    End Function
    ''' <summary>
    ''' Ordinal order by display name. Anything that is not a GH_ModelData orders before this
    ''' instance.
    ''' </summary>
    Private Function GH_ModelData_CompareTo(other As Params.IGH_ModelData) As Integer Implements IComparable(Of Params.IGH_ModelData).CompareTo
      Dim param = TryCast(other, GH_ModelData)
      If param Is Nothing Then Return 1
      Return String.Compare(DisplayName, param.DisplayName, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' An invariant that denotes the type name.
    ''' </summary>
    ''' <remarks>
    ''' This can be a very short description, e.g. "int", "point", "curve", etc.
    ''' </remarks>
    Public Overridable ReadOnly Property TypeName As String Implements Params.IGH_ModelData.TypeName
      Get
        ' Read from the TypeName attribute of the runtime type, for example "Unit System".
        Return Me.GetType().GetCustomAttribute(Of Kernel.Types.TypeNameAttribute)().TypeName
      End Get
    End Property
    ''' <summary>
    ''' An invariant that denotes the type description.
    ''' </summary>
    ''' <remarks>
    ''' This can be a longer description, e.g. "A location in Euclidean space",
    ''' "A line segment between two points", "An edge between nodes", etc.
    ''' </remarks>
    Protected ReadOnly Property TypeDescription As String Implements Kernel.Types.IGH_Goo.TypeDescription
      Get
        Return Me.GetType().GetCustomAttribute(Of Kernel.Types.TypeDescriptionAttribute)().TypeDescription
      End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether this instance of IGH_ModelData is valid or not.
    ''' </summary>
    ''' <remarks>The reason why data is invalid can be reported
    ''' in an optional <see cref="IsValidWhyNot"/>.</remarks>
    Public Overridable ReadOnly Property IsValid As Boolean Implements Params.IGH_ModelData.IsValid
      Get
        Return True
      End Get
    End Property
    ''' <summary>
    ''' Reports the reason why data stored in this instance is valid or invalid.
    ''' May return null, empty or whitespace if no reason is reported.
    ''' </summary>
    Protected Overridable ReadOnly Property IsValidWhyNot As String Implements Kernel.Types.IGH_Goo.IsValidWhyNot
      Get
        Return Nothing
      End Get
    End Property

    ''' <summary>
    ''' Gets a value describing the data held in this class.
    ''' </summary>
    Public MustOverride ReadOnly Property DisplayName As String Implements Params.IGH_ModelData.DisplayName

    ''' <summary>
    ''' Hash and equality rest only on DisplayName. Two values showing the same text are equal even
    ''' when their content differs, such as unit systems with the same Name but different scales.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
      Return DisplayName.GetHashCode()
    End Function
    Public Overrides Function Equals(other As Object) As Boolean
      Return Equals(TryCast(other, GH_ModelValue))
    End Function
    Public Overloads Function Equals(other As GH_ModelValue) As Boolean
      If other Is Nothing Then Return False
      Return Object.Equals(Me.DisplayName, other.DisplayName)
    End Function

    Public Overridable Function CastTo(Of T)(<Runtime.InteropServices.Out> ByRef target As T) As Boolean Implements Kernel.Types.IGH_Goo.CastTo
      Return False
    End Function
    <Obsolete("Please use PreferredCast method.")>
    Protected Function CastFrom(source As Object) As Boolean
      Return False
    End Function
    ''' <summary>
    ''' Conversions into a subclass go through its PreferredCast instead.
    ''' </summary>
    Private Function CastFrom_(source As Object) As Boolean Implements Kernel.Types.IGH_Goo.CastFrom
      Return CastFrom(source)
    End Function

    ''' <summary>
    ''' The Structure constraint together with ByRef makes the interface call act on the caller's
    ''' struct without boxing. That lets Read change the caller's variable.
    ''' </summary>
    Protected Friend Shared Function WriteValue(Of T As {Structure, GH_IO.GH_ISerializable})(writer As GH_IO.Serialization.GH_IWriter, <Runtime.InteropServices.In> ByRef serializable As T) As Boolean
      Return serializable.Write(writer)
    End Function
    Protected Friend Shared Function ReadValue(Of T As {Structure, GH_IO.GH_ISerializable})(reader As GH_IO.Serialization.GH_IReader, <Runtime.InteropServices.Out> ByRef serializable As T) As Boolean
      Return serializable.Read(reader)
    End Function

    Protected Friend MustOverride Function ScriptVariable() As Object Implements Kernel.Types.IGH_Goo.ScriptVariable

    Protected Friend MustOverride Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
    Protected Friend MustOverride Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read

  End Class
End Namespace
