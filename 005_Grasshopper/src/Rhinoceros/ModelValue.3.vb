Imports System
Imports System.Reflection

Imports Rhino.Geometry

Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Params

Imports GH_IO
Imports GH_IO.Serialization

Namespace Grasshopper.Rhinoceros
  ''' <summary>
  ''' <para>Provides a base class to define Rhino model values.</para>
  ''' <para>Model values are data that aggregates a Rhino model to a Grasshopper stream.</para>
  ''' </summary>
  <TypeName("Model Value")>
  <TypeDescription("A Rhino model value")>
  Public MustInherit Class ModelValue
    Implements IGH_ModelData, ICloneable

    ''' <summary>
    ''' Protected constructor to avoid accidental inheritance.
    ''' </summary>
    Protected Friend Sub New()
    End Sub

    ''' <summary>
    ''' Clones the <see cref="ModelValue">model value</see>.
    ''' </summary>
    ''' <returns>A copy of this <see cref="ModelValue">model value</see>.</returns>
    Protected Overridable Function Clone() As Object
      ' MemberwiseClone copies fields shallowly, so reference-type fields stay shared between the
      ' copy and the original until a derived Clone replaces them.
      Return Me.MemberwiseClone()
    End Function

    ''' <inheritdoc/>
    Private Function Clone1() As Object Implements ICloneable.Clone
      ' Routes through the overridable Clone so that a derived override also decides what
      ' ICloneable callers receive.
      Return Me.Clone()
    End Function

    ''' <inheritdoc/>
    Public Overridable Function TooltipString() As String
      ' For example, a type named "Model Value" with DisplayName "Wall" gives "Model Value :
      ' Wall". A blank or Nothing DisplayName gives the type name alone.
      Dim text As String = Me.TypeName
      If (Not String.IsNullOrWhiteSpace(Me.DisplayName)) Then
        text += (String.Format(" : {0}", Me.DisplayName))
      End If

      Return text
    End Function

    ''' <inheritdoc/>
    Private Function ToString1() As String Implements IGH_Goo.ToString
      ' The IGH_Goo form carries the type name, while Object.ToString returns only DisplayName.
      Return Me.TooltipString()
    End Function

    ''' <inheritdoc/>
    Public Overrides Function ToString() As String
      Return Me.DisplayName
    End Function

    ''' <inheritdoc/>
    Private Overloads Function Duplicate() As IGH_Goo Implements IGH_Goo.Duplicate
      ' Any override of Clone must return a ModelValue, or this conversion fails.
      Return CType(Me.Clone(), ModelValue)
    End Function

    ''' <inheritdoc/>
    Private Function EmitProxy() As IGH_GooProxy Implements IGH_Goo.EmitProxy
      Return Nothing
    End Function

    ''' <inheritdoc/>
    Private Overloads Function Equals(ByVal other As IGH_ModelData) As Boolean Implements IEquatable(Of IGH_ModelData).Equals
      ' If other is not a ModelValue, right is Nothing and the final Equals returns False.
      Dim right As ModelValue = TryCast(other, ModelValue)
      If (other Is Nothing) Then
        Return False
      End If

      If (Object.ReferenceEquals(Me, other)) Then
        Return True
      End If

      Return Me.Equals(right)
    End Function

    ''' <inheritdoc/>
    Private Overloads Function CompareTo(ByVal other As IGH_ModelData) As Integer Implements IComparable(Of IGH_ModelData).CompareTo
      ' Anything that is not a ModelData, including Nothing, makes this value sort after it.
      Dim modelDatum As ModelData = TryCast(other, ModelData)
      If (modelDatum Is Nothing) Then
        Return 1
      End If

      ' Ordinal comparison is case-sensitive and culture-independent, so "B" sorts before "a".
      Return String.Compare(Me.DisplayName, modelDatum.DisplayName, StringComparison.Ordinal)
    End Function

    ''' <inheritdoc/>
    Public Overridable ReadOnly Property TypeName As String Implements IGH_Goo.TypeName
      Get
        ' The attribute is looked up on the runtime type. A derived type must resolve a TypeName
        ' attribute, or customAttribute is Nothing here.
        Dim [type] As Type = Me.[GetType]()
        Dim customAttribute As TypeNameAttribute = [type].GetCustomAttribute(Of TypeNameAttribute)()
        Return customAttribute.TypeName
      End Get
    End Property

    ''' <inheritdoc/>
    Protected ReadOnly Property TypeDescription As String Implements IGH_Goo.TypeDescription
      Get
        ' The same rule applies as for TypeName: the runtime type must resolve a TypeDescription
        ' attribute.
        Dim [type] As Type = Me.[GetType]()
        Dim customAttribute As TypeDescriptionAttribute = [type].GetCustomAttribute(Of TypeDescriptionAttribute)()
        Return customAttribute.TypeDescription
      End Get
    End Property

    ''' <inheritdoc/>
    Public Overridable ReadOnly Property IsValid As Boolean Implements IGH_Goo.IsValid
      Get
        Return True
      End Get
    End Property

    ''' <inheritdoc/>
    Protected Overridable ReadOnly Property IsValidWhyNot As String Implements IGH_Goo.IsValidWhyNot
      Get
        Return Nothing
      End Get
    End Property

    ''' <inheritdoc/>
    Public Overrides Function GetHashCode() As Integer
      ' The hash uses DisplayName, matching Equals, so equal values hash alike. A Nothing
      ' DisplayName hashes as an empty string.
      Return If(Me.DisplayName, String.Empty).GetHashCode()
    End Function

    ''' <inheritdoc/>
    Public Overrides Function Equals(ByVal other As Object) As Boolean
      ' A non-ModelValue argument becomes Nothing and yields False.
      Return Me.Equals(TryCast(other, ModelValue))
    End Function

    ''' <summary>
    ''' Implementers should provide an implementation for this method that checks
    ''' if this <see cref="ModelValue">model value</see> is equivalent to <paramref name="other"/>.
    ''' </summary>
    ''' <param name="other">The <see cref="ModelValue"/> value to test against.</param>
    ''' <returns>True if this object is equivalent to <paramref name="other"/>, False otherwise.</returns>
    Public Overloads Function Equals(ByVal other As ModelValue) As Boolean
      If (other Is Nothing) Then
        Return False
      End If

      ' Object.Equals treats two Nothing names as equal and needs no null check.
      Return Object.Equals(Me.DisplayName, other.DisplayName)
    End Function

    ''' <inheritdoc/>
    Public Overridable Function CastTo(Of T)(ByRef target As T) As Boolean Implements IGH_Goo.CastTo
      Return False
    End Function

    ''' <summary>
    ''' <para>Must attempt to cast from a source type to the current <see cref="ModelValue">model value</see> type.</para>
    ''' </summary>
    ''' <param name="source">Source type. This method should be prepared to deal with
    ''' a null reference (Nothing in VB.NET) as well as source types that inherit from
    ''' IGH_Goo, or any of the other basic scalar types.</param>
    ''' <returns>True on success, False on failure.</returns>
    <Obsolete("Please use PreferredCast method.")>
    Protected Function CastFrom(ByVal source As Object) As Boolean
      Return False
    End Function

    ''' <inheritdoc/>
    Private Function CastFrom1(ByVal source As Object) As Boolean Implements IGH_Goo.CastFrom
      ' Always False, so no source converts into a model value through this path.
      Return Me.CastFrom(source)
    End Function

    ''' <summary>
    ''' Convenience method to write <see cref="GH_ISerializable"/> <see cref="ValueType">values</see>.
    ''' </summary>
    ''' <typeparam name="T">A <see cref="GH_ISerializable"/> <see cref="ValueType">value type</see>.</typeparam>
    ''' <param name="writer">A <see cref="GH_IWriter"/> instance.</param>
    ''' <returns>True on success, False on failure.</returns>
    Protected Friend Shared Function WriteValue(Of T As {GH_ISerializable, Structure})(ByVal writer As GH_IWriter, ByRef serializable As T) As Boolean
      ' ByRef lets the structure's own method run on the caller's variable rather than on a copy.
      Return serializable.Write(writer)
    End Function

    ''' <summary>
    ''' Convenience method to read <see cref="GH_ISerializable"/> <see cref="ValueType">values</see>.
    ''' </summary>
    ''' <typeparam name="T">A <see cref="GH_ISerializable"/> <see cref="ValueType">value type</see>.</typeparam>
    ''' <param name="reader">A <see cref="GH_IReader"/> instance.</param>
    ''' <returns>A <see cref="Boolean"/>.</returns>
    Protected Friend Shared Function ReadValue(Of T As {GH_ISerializable, Structure})(ByVal reader As GH_IReader, ByRef serializable As T) As Boolean
      ' ByRef is required here: Read fills the caller's structure, and a ByVal copy would discard
      ' what was read.
      Return serializable.Read(reader)
    End Function
  End Class
End Namespace
