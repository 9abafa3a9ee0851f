' Holds where an object's section style comes from: its layer, its parent, its sectioner, or the
' object itself with a specific model section style. The outer class is a Grasshopper model value
' that wraps the nested Value structure. Its widening cast reuses four shared instances for the
' plain sources, and ExtractFrom builds a Value from Rhino object attributes. The structure keeps
' a style only when the source is FromObject and reports ModelSectionStyle.None when no style is
' stored. It also defines equality, hashing, ordering and archiving, and leaves FromLayer out of
' archives as the default.
Imports GH_IO
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Drafting

  ''' <summary>
  ''' Represents a Rhino enumerated object section style.
  ''' </summary>
  <TypeName("Section Style")>
  <TypeDescription("Rhino object section style")>
  Public NotInheritable Class ObjectSectionStyle
    Inherits ModelValue

#Region " OBJECT "

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The structure is stored as given, so an undefined source or a FromObject value without a
    ''' style is kept unchanged.
    ''' </summary>
    Public Sub New(value As Value)
      Me._Value = value
    End Sub

    ''' <summary>
    ''' Scripts receive the bare structure, not the wrapper object.
    ''' </summary>
    Protected Friend Overrides Function ScriptVariable() As Object
      Return Me._Value
    End Function

#End Region

#Region " MODEL VALUE "

    <ComponentModel.Browsable(False)>
    Public Overrides ReadOnly Property DisplayName As String
      Get
        ' Delegates to Value.ToString: FromObject shows the style's display name, the other
        ' defined sources show fixed labels, and an undefined source gives Nothing.
        Return Me._Value.ToString()
      End Get
    End Property

#End Region

#Region " VALUE "

    Public ReadOnly Property Source As ObjectSectionAttributesSource
      Get
        Return Me._Value.Source
      End Get
    End Property

    Public ReadOnly Property SectionStyle As ModelSectionStyle
      Get
        Return Me._Value.SectionStyle
      End Get
    End Property

#End Region

#Region " COMMON VALUES "

    ''' <summary>
    ''' These shared wrappers are what the widening cast from Value returns on a match, so common
    ''' sources share one object instead of allocating a new one per cast.
    ''' </summary>
    Friend Shared ReadOnly Property ByLayer As ObjectSectionStyle = New ObjectSectionStyle(Value.ByLayer)
    Friend Shared ReadOnly Property ByObject As ObjectSectionStyle = New ObjectSectionStyle(Value.ByObject)
    Friend Shared ReadOnly Property ByParent As ObjectSectionStyle = New ObjectSectionStyle(Value.ByParent)
    Friend Shared ReadOnly Property BySectioner As ObjectSectionStyle = New ObjectSectionStyle(Value.BySectioner)

#End Region

#Region " CASTING "

    Public Overloads Shared Widening Operator CType(data As ObjectSectionStyle) As Value
      Return data._Value
    End Operator

    ''' <summary>
    ''' Each test goes through Value.Equals(Object), which uses the default equivalence comparer. A
    ''' FromObject value with no style, or with a None style, matches ByObject because the
    ''' constructors store None as Nothing. A FromObject value with a real style matches none of the
    ''' four and gets a new wrapper.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(data As Value) As ObjectSectionStyle
      Return If(
        data.Equals(ByLayer._Value), ByLayer,
        If(
          data.Equals(ByObject._Value), ByObject,
          If(
            data.Equals(ByParent._Value), ByParent,
            If(
              data.Equals(BySectioner._Value), BySectioner,
              New ObjectSectionStyle(data)
            )
          )
        )
      )
    End Operator

    ''' <summary>
    ''' The test is IsAssignableFrom, so a target of ModelSectionStyle or of any of its base types,
    ''' Object included, receives SectionStyle. That result is Nothing unless the source is
    ''' FromObject.
    ''' </summary>
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      Dim result As T = Nothing
      If GetType(T).IsAssignableFrom(GetType(ModelSectionStyle)) Then
        result = DirectCast(DirectCast(SectionStyle, Object), T)
        target = result
        Return True
      End If
      Return MyBase.CastTo(target)
    End Function

    Public Overloads Shared Function Cast(source As Object) As ObjectSectionStyle
      ' A value-type source is sent through the widening operator so that it lands on a shared
      ' instance when it equals one.
      If TypeOf source Is Value? Then ' Using IsA<T> does not work here. (RH-77617)
        Dim boxed? As Value = DirectCast(source, Value?)
        Return CType(If(boxed, Nothing), ObjectSectionStyle)
      End If
      ' Any other input is tried as a section style, and a match is wrapped with source
      ' FromObject; input that is neither gives Nothing.
      Dim data As ModelSectionStyle = ModelSectionStyle.Cast(source)
      If data IsNot Nothing Then Return New ObjectSectionStyle(data)
      Return Nothing
    End Function

    ''' <summary>
    ''' Maps the attributes' section source one to one. For FromObject, the custom style or the
    ''' document style at SectionStyleIndex is resolved by ModelSectionStyle.ExtractFrom. A source
    ''' outside the four handled cases yields Nothing rather than a Value.
    ''' </summary>
    Friend Overloads Shared Function ExtractFrom(attributes As ObjectAttributes, document As Rhino.RhinoDoc) As Value?
      Select Case attributes.SectionAttributesSource
        Case ObjectSectionAttributesSource.FromLayer
          Return Value.ByLayer
        Case ObjectSectionAttributesSource.FromParent
          Return Value.ByParent
        Case ObjectSectionAttributesSource.FromSectioner
          Return Value.BySectioner
        Case ObjectSectionAttributesSource.FromObject
          Return New Value(ModelSectionStyle.ExtractFrom(attributes.GetCustomSectionStyle(),
                                                         document, attributes.SectionStyleIndex))
        Case Else
          Return Nothing
      End Select
    End Function

#End Region

#Region " ARCHIVING "

    Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean
      Return ModelValue.WriteValue(writer, Me._Value)
    End Function

    Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean
      Return ModelValue.ReadValue(Of Value)(reader, Me._Value)
    End Function

#End Region

#Region " INTERNALS "

    Private _Value As Value

#End Region

#Region " CLASS VALUE "

    ''' <summary>
    ''' Immutable from outside: Source and the style are fixed by the constructors, and only Read
    ''' and AsFrozen change the private style field.
    ''' </summary>
    Public Structure Value : Implements GH_ISerializable, IComparable
      Implements Collections.IStructuralEquatable
      Implements IEquivatable(Of Value)

      ''' <summary>
      ''' Each is built through the widening operator from the enum, so ByObject carries no stored
      ''' style and reports ModelSectionStyle.None.
      ''' </summary>
      Shared ReadOnly Property ByObject As Value = ObjectSectionAttributesSource.FromObject
      Shared ReadOnly Property ByLayer As Value = ObjectSectionAttributesSource.FromLayer
      Shared ReadOnly Property ByParent As Value = ObjectSectionAttributesSource.FromParent
      Shared ReadOnly Property BySectioner As Value = ObjectSectionAttributesSource.FromSectioner

      Public Overrides Function ToString() As String
        Select Case Me.Source
          Case ObjectSectionAttributesSource.FromObject
            Return Me.SectionStyle.DisplayName
          Case ObjectSectionAttributesSource.FromLayer
            Return "By Layer"
          Case ObjectSectionAttributesSource.FromParent
            Return "By Parent"
          Case ObjectSectionAttributesSource.FromSectioner
            Return "By Clipping Plane"
          Case Else
            Return Nothing
        End Select
      End Function

      ''' <summary>
      ''' A source not defined in the enumeration is ignored, leaving the structure's default
      ''' source.
      ''' </summary>
      Public Sub New(source As ObjectSectionAttributesSource)
        If [Enum].IsDefined(GetType(ObjectSectionAttributesSource), source) Then
          Me._Source = source
          If source = ObjectSectionAttributesSource.FromObject Then Me._SectionStyle = Nothing
        End If
      End Sub

      ''' <summary>
      ''' Nothing and None are both stored as Nothing, so "no style" has one representation for
      ''' equality and for the shared ByObject instance.
      ''' </summary>
      Public Sub New(value As ModelSectionStyle)
        Me._Source = ObjectSectionAttributesSource.FromObject
        Me._SectionStyle = If(value Is Nothing OrElse value.IsNone, Nothing, value)
      End Sub

      ''' <summary>
      ''' The style is kept only for FromObject and is dropped for the other sources, so non-object
      ''' values compare on Source alone.
      ''' </summary>
      Public Sub New(source As ObjectSectionAttributesSource, value As ModelSectionStyle)
        If [Enum].IsDefined(GetType(ObjectSectionAttributesSource), source) Then
          Me._Source = source
          If source = ObjectSectionAttributesSource.FromObject Then
            Me._SectionStyle = If(value Is Nothing OrElse value.IsNone, Nothing, value)
          End If
        End If
      End Sub

      Public Sub Deconstruct(
           <Runtime.InteropServices.Out> ByRef source As ObjectSectionAttributesSource,
           <Runtime.InteropServices.Out> ByRef value As ModelSectionStyle
          )
        source = Me.Source : value = Me.SectionStyle
      End Sub

      Public ReadOnly Property Source As ObjectSectionAttributesSource

      Public ReadOnly Property SectionStyle As ModelSectionStyle
        Get
          ' Keeps an invariant that hashing and ordering rely on: for FromObject this is never
          ' Nothing (None stands in for no style), and for every other source it is always
          ' Nothing.
          Return If(Me.Source = ObjectSectionAttributesSource.FromObject, If(Me._SectionStyle, ModelSectionStyle.None), Nothing)
        End Get
      End Property

      Public Overloads Shared Widening Operator CType(source As ObjectSectionAttributesSource) As Value
        Return New Value(source)
      End Operator

      Public Overloads Shared Widening Operator CType(value As Value) As ObjectSectionAttributesSource
        Return value.Source
      End Operator

      Public Overloads Shared Widening Operator CType(sectionStyle As ModelSectionStyle) As Value
        Return New Value(sectionStyle)
      End Operator

      Public Overloads Shared Widening Operator CType(value As Value) As ModelSectionStyle
        Return value.SectionStyle
      End Operator

      Public Overrides Function Equals(other As Object) As Boolean
        Return Me.Equals(other, EquivalenceComparisons.DefaultEquality)
      End Function

      Public Overrides Function GetHashCode() As Integer
        Return Me.GetHashCode(EquivalenceComparisons.DefaultEquality)
      End Function

      ''' <summary>
      ''' With FromObject the style is always non-null and is hashed; otherwise the source is
      ''' hashed.
      ''' </summary>
      Public Overloads Function GetHashCode(comparer As Collections.IEqualityComparer) As Integer Implements Collections.IStructuralEquatable.GetHashCode
        Return If(Me.SectionStyle IsNot Nothing,
          comparer.GetHashCode(Me.SectionStyle), comparer.GetHashCode(Me.Source))
      End Function

      Public Overloads Function Equals(other As Value) As Boolean
        Return Me.Source = other.Source AndAlso Object.Equals(Me.SectionStyle, other.SectionStyle)
      End Function

      ''' <summary>
      ''' Only another Value can be equal; the framework comparer is adapted into an equivalence
      ''' comparer before comparing source and style.
      ''' </summary>
      Public Overloads Function Equals(other As Object, comparer As Collections.IEqualityComparer) As Boolean Implements Collections.IStructuralEquatable.Equals
        Return TypeOf other Is Value AndAlso
          Me.Equivalents(DirectCast(other, Value), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function

      Friend Overloads Function Equivalents(other As Value, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Value).Equivalents
        Return comparer.Equivalents(Of ObjectSectionAttributesSource)(Me.Source, other.Source) AndAlso
          comparer.Equivalents(Of ModelSectionStyle)(Me.SectionStyle, other.SectionStyle)
      End Function

      Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        If (TypeOf obj IsNot Value) Then Throw New ArgumentException()
        Return Me.CompareTo(DirectCast(obj, Value))
      End Function

      ''' <summary>
      ''' Orders first by SourceOrder, then by style path. For example, FromObject with None ranks 0
      ''' and sorts before FromLayer at 1, while FromObject with a real style ranks 4, after
      ''' FromSectioner at 3. Two styled values are ordered by ModelContentName.Comparer on their
      ''' paths, and for the other sources both paths are Nothing.
      ''' </summary>
      Public Function CompareTo(other As Value) As Integer
        Dim order As Integer = (Me.SourceOrder().CompareTo(other.SourceOrder()))
        If (order <> 0) Then Return order
        Return ModelContentName.Comparer.Compare(Me.SectionStyle?.Path, other.SectionStyle?.Path)
      End Function

      Private Function SourceOrder() As Integer
        Select Case Me._Source
          Case ObjectSectionAttributesSource.FromLayer : Return 1
          Case ObjectSectionAttributesSource.FromParent : Return 2
          Case ObjectSectionAttributesSource.FromSectioner : Return 3
          ' SectionStyle cannot be Nothing here because the source is FromObject.
          Case ObjectSectionAttributesSource.FromObject : Return If(Me.SectionStyle.IsNone, 0, 4)
          ' Undefined sources sort after everything else.
          Case Else : Return Int32.MaxValue
        End Select
      End Function

      Private Function Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write

        ' FromLayer is never written, and Read treats a missing "Source" key as FromLayer, so the
        ' two methods must keep the same default.
        If (Me._Source <> ObjectSectionAttributesSource.FromLayer) Then _
          writer.SetInt32("Source", Me._Source)

        If (Me._Source = ObjectSectionAttributesSource.FromObject) Then
          ' The style is archived only for FromObject; for other sources the key is absent.
          ModelData.Write(writer, "SectionStyle", Me._SectionStyle)
        End If

        Return True
      End Function

      Private Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read

        Dim sourceValue As Int32 = Nothing : Dim style As ModelSectionStyle = Nothing

        If Not reader.TryGetInt32("Source", sourceValue) Then sourceValue = ObjectSectionAttributesSource.FromLayer

        ' The style is read whatever the source, but it is kept only when the source is
        ' FromObject.
        ModelData.Read(reader, "SectionStyle", style)

        If sourceValue = ObjectSectionAttributesSource.FromObject Then
          Me._Source = ObjectSectionAttributesSource.FromObject
          Me._SectionStyle = style
        Else
          ' A stored integer outside the enumeration falls back to FromLayer instead of failing
          ' the read.
          Me._Source = If([Enum].IsDefined(GetType(ObjectSectionAttributesSource), sourceValue),
            CType(sourceValue, ObjectSectionAttributesSource), ObjectSectionAttributesSource.FromLayer)
          Me._SectionStyle = Nothing
        End If

        Return True
      End Function

      Friend Function AsFrozen() As Value
        ' Assigning Me copies the structure, so only the copy gets the frozen style; a missing
        ' style stays Nothing.
        Dim result As Value = Me : result._SectionStyle = DirectCast(Me._SectionStyle?.AsFrozen(True), ModelSectionStyle)
        Return result
      End Function

      Private _SectionStyle As ModelSectionStyle

    End Structure

#End Region

  End Class

End Namespace
