' Wraps four Rhino object drafting settings (print colour, linetype, print width and section
' style) as Grasshopper data types. Each is a sealed ModelValue class that holds one nested Value
' structure. A Value pairs a source enum (by layer, by parent, by object and others) with a
' payload that matters only when the source is the object-level member. Equality, hashing,
' ordering and serialization all look at the source first. The outer class forwards display text,
' script values, conversions and GH_IO serialization to its Value, and Cast turns arbitrary input
' into the type through a GH_Convert routine. Read boxes the Value, lets GH_ISerializable.Read
' fill the boxed copy, then unboxes it back into the field.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Model
Imports GH_IO
Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.DocObjects
Imports System.Runtime.InteropServices

Namespace Grasshopper.Rhinoceros.Drafting
    '@<summary>
    '@ Represents an obect draft attributes.
    '@</summary>
    <TypeName("Print Colour")>
    <TypeDescription("Rhino object print colour")>
    Public NotInheritable Class ObjectDraftingColor
        Inherits ModelValue

        ''' <summary>
        ''' The wrapped setting. The parameterless constructor leaves it as the Value structure's
        ''' default, with every field zeroed, until a constructor argument, conversion or Read
        ''' replaces it.
        ''' </summary>
        Private _value As Value

        ''' <summary> Represents the object print colour Value type </summary>
        Public Structure Value
            Implements GH_ISerializable, IComparable

            ''' <summary>
            ''' Where the print colour comes from. Only PlotColorFromObject (contingent_On) makes
            ''' _color count in ordering and survive Read.
            ''' </summary>
            Private _source As ObjectPlotColorSource
            ''' <summary>
            ''' Decides whether Write emits the Color item. It is set per constructor and restored
            ''' by Read, so it does not always agree with whether _color is Empty.
            ''' </summary>
            Private _hasColor As Boolean
            Private _color As ModelColor

            ''' <summary>
            ''' Each access builds a new source-only value with an Empty colour and _hasColor False,
            ''' so callers never share an instance.
            ''' </summary>
            Public Shared ReadOnly Property ByLayer As Value
                Get
                    Return New Value(ObjectPlotColorSource.PlotColorFromLayer)
                End Get
            End Property

            Public Shared ReadOnly Property ByParent As Value
                Get
                    Return New Value(ObjectPlotColorSource.PlotColorFromParent)
                End Get
            End Property

            Public Shared ReadOnly Property ByDisplay As Value
                Get
                    Return New Value(ObjectPlotColorSource.PlotColorFromDisplay)
                End Get
            End Property

            ''' <summary>
            ''' Layer, parent and display sources print fixed text. Every other source, including
            ''' PlotColorFromObject, falls through to the colour's own ToString.
            ''' </summary>
            Public Overrides Function ToString() As String
                Select Case Me._source
                    Case ObjectPlotColorSource.PlotColorFromLayer
                        Return "by layer"

                    Case ObjectPlotColorSource.PlotColorFromParent
                        Return "by parent"

                    Case ObjectPlotColorSource.PlotColorFromDisplay
                        Return "by display"

                    Case Else
                        Dim color = Me._color
                        Return color.ToString()
                End Select
            End Function


            ''' <summary>
            ''' Source-only constructor: the colour is cleared to Empty and is not serialized,
            ''' whatever the source.
            ''' </summary>
            Public Sub New(source As ObjectPlotColorSource)
                Me._source = source
                Me._hasColor = False
                Me._color = ModelColor.Empty
            End Sub

            ''' <summary>
            ''' Always yields an object-sourced value and marks the colour as present, so Write
            ''' emits it even when the argument is ModelColor.Empty.
            ''' </summary>
            Public Sub New(color As ModelColor)
                Me._source = ObjectPlotColorSource.PlotColorFromObject
                Me._hasColor = True
                Me._color = color
            End Sub

            ''' <summary>
            ''' Here _hasColor depends only on the colour being non-Empty, not on the source. A
            ''' by-layer value given a real colour still writes it, but Read keeps a colour only for
            ''' PlotColorFromObject, so after a round trip it comes back Empty.
            ''' </summary>
            Public Sub New(source As ObjectPlotColorSource, color As ModelColor)
                Me._source = source
                Me._hasColor = color <> ModelColor.Empty
                Me._color = color
            End Sub

            ''' <summary>
            ''' Hands out both parts exactly as stored. Color is returned even when the source makes
            ''' it irrelevant.
            ''' </summary>
            Public Sub Deconstruct(<Out> ByRef source As ObjectPlotColorSource,
                                   <Out> ByRef value As ModelColor)
                source = Me.Source
                value = Me.Color
            End Sub

            Public ReadOnly Property Source As ObjectPlotColorSource
                Get
                    Return Me._source
                End Get
            End Property

            Public ReadOnly Property Color As ModelColor
                Get
                    Return Me._color
                End Get
            End Property

            ''' <summary>
            ''' Implicit conversion from a bare source, with the same result as New(source).
            ''' </summary>
            Public Shared Widening Operator CType(
                                source As ObjectPlotColorSource
                             ) As Value

                Return New Value(source)
            End Operator

            ''' <summary>
            ''' Keeps only the source and drops the colour.
            ''' </summary>
            Public Shared Widening Operator CType(data As Value) As ObjectPlotColorSource
                Return data.Source
            End Operator

            ''' <summary>
            ''' Goes through the two-argument constructor. Converting ModelColor.Empty therefore
            ''' gives an object-sourced value with _hasColor False, unlike New(color), which would
            ''' mark it present.
            ''' </summary>
            Public Shared Widening Operator CType(
                                color As ModelColor
                             ) As Value

                Return New Value(ObjectPlotColorSource.PlotColorFromObject, color)
            End Operator

            ''' <summary>
            ''' Returns the stored colour whatever the source.
            ''' </summary>
            Public Shared Widening Operator CType(data As Value) As ModelColor
                Return data.Color
            End Operator

            ''' <summary>
            ''' Layer and parent hash to the enum's numeric value. Every other source hashes only
            ''' the colour, so a by-display value and a by-object value with equal colours share a
            ''' hash, and Equals then tells them apart by source.
            ''' </summary>
            Public Overrides Function GetHashCode() As Integer
                Select Case Me._source
                    Case ObjectPlotColorSource.PlotColorFromLayer
                        Return ObjectPlotColorSource.PlotColorFromLayer

                    Case ObjectPlotColorSource.PlotColorFromParent
                        Return ObjectPlotColorSource.PlotColorFromParent

                    Case Else
                        Return Me.Color.GetHashCode()

                End Select
            End Function

            ''' <summary>
            ''' Anything that is not a Value, Nothing included, is unequal.
            ''' </summary>
            Public Overrides Function Equals(other As Object) As Boolean
                Return TypeOf other Is Value AndAlso Me.Equals(CType(other, Value))
            End Function

            ''' <summary>
            ''' Layer and parent values are equal on source alone. For any other source, display
            ''' included, the stored colours must also match, so two by-display values carrying
            ''' different leftover colours are unequal.
            ''' </summary>
            Public Overloads Function Equals(other As Value) As Boolean
                Dim mine = Me.Source
                Select Case mine
                    Case ObjectPlotColorSource.PlotColorFromLayer,
                         ObjectPlotColorSource.PlotColorFromParent
                        Return mine = other._source

                    Case Else
                        Return mine = other._source AndAlso Me._color.Equals(other._color)
                End Select
            End Function

            ''' <summary>
            ''' A non-Value argument, Nothing included, yields 1, so this value sorts after it.
            ''' </summary>
            Public Overloads Function CompareTo(
                                other As Object
                             ) As Integer Implements IComparable.CompareTo

                Return If(TypeOf other Is Value,
                          Me.CompareTo(CType(other, Value)),
                          1
                         )
            End Function

            ''' <summary>
            ''' Orders first by the numeric order of the source enum. Colours are compared through
            ''' their IComparable implementation only when both values are PlotColorFromObject;
            ''' every other tie returns 0. For example, two by-layer values compare as 0 even if
            ''' their stored colours differ.
            ''' </summary>
            Public Overloads Function CompareTo(other As Value) As Integer
                Dim mine, theirs As ObjectPlotColorSource
                mine = Me.Source
                theirs = other.Source
                Return If(mine <> theirs,
                          mine.CompareTo(theirs),
                          If(mine <> contingent_On,
                             0,
                             CType(Me.Color, IComparable).CompareTo(other.Color)
                            )
                         )
            End Function

            ''' <summary>
            ''' The one source whose colour is compared in CompareTo and restored by Read.
            ''' </summary>
            Private Const contingent_On As ObjectPlotColorSource = ObjectPlotColorSource.PlotColorFromObject

            ''' <summary>
            ''' Writes Source as an Int32 item and writes Color only when _hasColor is set. Read
            ''' looks up exactly these two item names.
            ''' </summary>
            Private Function Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
                writer.SetInt32("Source", CInt(Me.Source))

                If Me._hasColor Then
                    writer.SetModelColor("Color", Me.Color)
                End If

                Return True
            End Function

            ''' <summary>
            ''' Overwrites this structure in place, so the change lasts only on a boxed copy, which
            ''' the outer Read arranges. A colour is restored only for an object-sourced record that
            ''' has a Color item; any other record gets Empty and _hasColor False.
            ''' </summary>
            Private Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
                Me._source = CType(reader.GetInt32("Source"), ObjectPlotColorSource)
                If Me._source = Value.contingent_On AndAlso
                   reader.ItemExists("Color") Then

                    Me._hasColor = True
                    Me._color = reader.GetModelColor("Color")
                Else
                    Me._hasColor = False
                    Me._color = ModelColor.Empty
                End If

                Return True
            End Function

        End Structure

        ''' <summary>
        ''' Delegates to the wrapped Value, to match Equals below.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return Me._value.GetHashCode()
        End Function

        ''' <summary>
        ''' Boxing _value routes the call to Value.Equals(Object), which checks the type and then
        ''' applies the source-dependent comparison.
        ''' </summary>
        Public Overrides Function Equals(other As Object) As Boolean
            Return TypeOf other Is ObjectDraftingColor AndAlso
                   CType(Me._value, Object).Equals(
                                           CType(other, ObjectDraftingColor)._value
                                           )
        End Function

        ''' <summary>
        ''' Overloads the function ToAttributes
        ''' </summary>
        ''' <remarks></remarks>
        Public Overloads Function ToAttributes() As Value

            ' Value is a structure, so the caller gets an independent copy.
            Return Me._value
        End Function

        ''' <summary>
        ''' Overloads the default constructor
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Overloads the constructor with source value arguement
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New(value As Value)
            ' The structure is copied in, so later changes to the caller's variable do not reach
            ' this instance.
            Me._value = value
        End Sub

        ''' <summary>
        ''' Overrides the function ScriptVariable
        ''' </summary>
        ''' <remarks></remarks>
        Protected Friend Overrides Function ScriptVariable() As Object
            ' Scripts receive the boxed Value structure rather than this wrapper.
            Return Me._value
        End Function

        ''' <summary>
        ''' Overrides the readonly property DisplayName
        ''' </summary>
        ''' <remarks></remarks>
        <System.ComponentModel.Browsable(False)>
        Public Overrides ReadOnly Property DisplayName As String
            Get
                ' Uses the Value's text, such as "by layer", "by display" or the colour itself.
                Return Me._value.ToString()
            End Get
        End Property

        Public ReadOnly Property Source As ObjectPlotColorSource
            Get
                Return Me._value.Source
            End Get
        End Property

        Public ReadOnly Property Color As ModelColor?
            Get
                ' Nothing unless the source is PlotColorFromObject. A by-display value whose
                ' structure still holds a colour therefore reports no colour here.
                Return If(Me._value.Source = ObjectPlotColorSource.PlotColorFromObject,
                          CType(Me._value.Color, ModelColor?),
                          Nothing
                          )
            End Get
        End Property

        ''' <summary>
        ''' Each of these Friend shortcuts creates a fresh wrapper around the matching Value
        ''' shortcut.
        ''' </summary>
        Friend Shared ReadOnly Property ByLayer As ObjectDraftingColor
            Get
                Return New ObjectDraftingColor(Value.ByLayer)
            End Get
        End Property

        Friend Shared ReadOnly Property ByParent As ObjectDraftingColor
            Get
                Return New ObjectDraftingColor(Value.ByParent)
            End Get
        End Property

        Friend Shared ReadOnly Property ByDisplay As ObjectDraftingColor
            Get
                Return New ObjectDraftingColor(Value.ByDisplay)
            End Get
        End Property


        ''' <summary>
        ''' Convert to base value type
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Widening Operator CType(
                                    data As ObjectDraftingColor
                                 ) As Value

            ' Returns the wrapped structure by value. data must not be Nothing, because reading
            ' its field would then throw.
            Return data._value

        End Operator

        ''' <summary>
        ''' Convert from base value type
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Widening Operator CType(data As Value) As ObjectDraftingColor
            ' Wraps a copy of the structure in a new instance.
            Return New ObjectDraftingColor(data)
        End Operator

        ''' <summary>
        ''' Casts to type of T.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Function CastTo(Of T)(<Out> ByRef target As T) As Boolean

            ' If T is this runtime type, or a type it derives from or implements, the instance
            ' itself is returned as T by way of an Object variable, which lets the generic
            ' assignment compile. Any other T goes to the base ModelValue logic.
            If GetType(T).IsAssignableFrom(MyBase.GetType) Then
                Dim lhs As Object = Me
                target = CType(lhs, T)
                Return True
            End If

            Return MyBase.CastTo(target)

        End Function

        ''' <summary>
        ''' Casts from a type source
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Function Cast(source As Object) As ObjectDraftingColor

            ' Nothing gives Nothing without consulting the converter. Otherwise
            ' GH_Convert.ToModelObjectPrintColour is tried with the Both, Primary and Secondary
            ' flags combined, and a failed conversion also returns Nothing, so callers must test
            ' the result.
            If source IsNot Nothing Then

                Dim value As Value

                If GH_Convert.ToModelObjectPrintColour(source, value,
                                                       GH_Conversion.Both Or
                                                       GH_Conversion.Primary Or
                                                       GH_Conversion.Secondary) Then

                    Return New ObjectDraftingColor(value)

                End If

            End If

            Return Nothing

        End Function

        ''' <summary>
        ''' Write to writer
        ''' </summary>
        ''' <remarks></remarks>
        Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean

            ' Write only reads the structure, so calling it on the boxed copy made by the cast is
            ' enough.
            Return CType(Me._value, GH_ISerializable).Write(writer)
        End Function

        ''' <summary>
        ''' Read from reader
        ''' </summary>
        ''' <remarks></remarks>
        Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean

            ' Read mutates the structure, and the interface call acts on this boxed copy rather
            ' than on the field.
            Dim serializable As GH_ISerializable = Me._value
            Dim result = serializable.Read(reader)
            ' Unboxing copies the filled-in result back. Without this line the field would keep
            ' its old contents.
            Me._value = CType(serializable, Value)
            ' Passes on Read's own result; Value.Read returns True on every path shown.
            Return result
        End Function

    End Class

    ''' <summary>
    ''' Represents a Rhino linetype in Grasshopper using this component
    ''' </summary>
    '''
    <TypeName("Linetype")>
    <TypeDescription("Rhino object linetype")>
    Public NotInheritable Class ObjectDraftingLinetype
        Inherits ModelValue

        ''' <summary>
        ''' The wrapped linetype setting. It stays zeroed until a constructor, conversion or Read
        ''' sets it.
        ''' </summary>
        Private _value As Value

        ''' <summary> Represents the object object_linetype Value type </summary>
        Public Structure Value
            Implements GH_ISerializable, IComparable
            Implements IStructuralEquatable
            Implements Equivalence.IEquivatable(Of Value)

            ''' <summary>
            ''' Where the linetype comes from. Only LinetypeFromObject (contingent_On) makes _value
            ''' count in ordering and survive Read.
            ''' </summary>
            Private _source As ObjectLinetypeSource
            ''' <summary>
            ''' Decides whether Write emits the Linetype item.
            ''' </summary>
            Private _hasValue As Boolean
            Private _value As ModelLinetype


            Public Shared ReadOnly Property ByLayer As Value
                Get
                    Return New Value(ObjectLinetypeSource.LinetypeFromLayer)
                End Get
            End Property

            Public Shared ReadOnly Property ByParent As Value
                Get
                    Return New Value(ObjectLinetypeSource.LinetypeFromParent)
                End Get
            End Property

            Public Shared ReadOnly Property Continuous As Value
                Get
                    ' Unlike ByLayer and ByParent, this value is object-sourced and carries a real
                    ' linetype built from ModelLinetypeIndex.Continuous. The three-argument
                    ' constructor marks it present as long as that linetype differs from Empty.
                    Return New Value(ObjectLinetypeSource.LinetypeFromObject, New ModelLinetype(ModelLinetypeIndex.Continuous))
                End Get
            End Property

            ''' <summary>
            ''' Object-sourced values print the linetype's name. Any source other than layer, parent
            ''' and object prints None.
            ''' </summary>
            Public Overrides Function ToString() As String

                Select Case Me._source
                    Case ObjectLinetypeSource.LinetypeFromLayer
                        Return "by layer"
                    Case ObjectLinetypeSource.LinetypeFromParent
                        Return "by parent"
                    Case contingent_On
                        Dim lt = Me._value
                        Return lt.Name.ToString()
                    Case Else
                        Return "None"
                End Select

            End Function


            Public Sub New(source As ObjectLinetypeSource)
                Me._source = source
                Me._hasValue = False
                Me._value = ModelLinetype.Empty
            End Sub

            ''' <summary>
            ''' Forces the object source and marks the linetype present even if it is Empty.
            ''' </summary>
            Public Sub New(value As ModelLinetype)
                Me._source = ObjectLinetypeSource.LinetypeFromObject
                Me._hasValue = True
                Me._value = value
            End Sub

            ''' <summary>
            ''' Presence depends only on the linetype differing from Empty, independent of the
            ''' source, as in the print colour type.
            ''' </summary>
            Public Sub New(source As ObjectLinetypeSource, value As ModelLinetype)
                Me._source = source
                Me._hasValue = value <> ModelLinetype.Empty
                Me._value = value
            End Sub

            Public Sub Deconstruct(<Out> ByRef source As ObjectLinetypeSource,
                                   <Out> ByRef value As ModelLinetype)
                source = Me.Source
                value = Me.Linetype
            End Sub

            Public ReadOnly Property Source As ObjectLinetypeSource
                Get
                    Return Me._source
                End Get
            End Property

            Public ReadOnly Property Linetype As ModelLinetype
                Get
                    Return Me._value
                End Get
            End Property

            Public Shared Widening Operator CType(
                                source As ObjectLinetypeSource
                             ) As Value

                Return New Value(source)
            End Operator

            Public Shared Widening Operator CType(data As Value) As ObjectLinetypeSource
                Return data.Source
            End Operator

            ''' <summary>
            ''' Although the parameter is named color, this converts a linetype. An Empty linetype
            ''' yields an object-sourced value that Write does not serialize.
            ''' </summary>
            Public Shared Widening Operator CType(
                                color As ModelLinetype
                             ) As Value

                Return New Value(ObjectLinetypeSource.LinetypeFromObject, color)
            End Operator

            Public Shared Widening Operator CType(data As Value) As ModelLinetype
                Return data.Linetype
            End Operator


            ''' <summary>
            ''' Routes to the structural overload with the default comparer.
            ''' </summary>
            Public Overrides Function GetHashCode() As Integer
                Return Me.GetHashCode(EqualityComparer(Of Object).Default)
            End Function

            ''' <summary>
            ''' Layer and parent hash to their boxed enum's hash. Every other source hashes only the
            ''' linetype, in step with Equals, which compares linetypes for those sources.
            ''' </summary>
            Public Overloads Function GetHashCode(comparer As IEqualityComparer) As Integer Implements IStructuralEquatable.GetHashCode
                Select Case Me._source
                    Case ObjectLinetypeSource.LinetypeFromLayer
                        Return CType(ObjectLinetypeSource.LinetypeFromLayer, Object).GetHashCode()
                    Case ObjectLinetypeSource.LinetypeFromParent
                        Return CType(ObjectLinetypeSource.LinetypeFromParent, Object).GetHashCode()
                    Case Else
                        Return Me.Linetype.GetHashCode()
                End Select
            End Function

            Public Overrides Function Equals(other As Object) As Boolean
                Return TypeOf other Is Value AndAlso Me.Equals(CType(other, Value))
            End Function

            ''' <summary>
            ''' Layer and parent compare on source alone. Other sources also need equal linetypes,
            ''' compared through Object.Equals.
            ''' </summary>
            Public Overloads Function Equals(other As Value) As Boolean
                Dim mine = Me.Source
                Select Case mine
                    Case ObjectLinetypeSource.LinetypeFromLayer,
                         ObjectLinetypeSource.LinetypeFromParent
                        Return mine = other._source

                    Case Else
                        Return mine = other._source AndAlso Object.Equals(Me._value, other._value)
                End Select
            End Function

            ''' <summary>
            ''' Structural form: only the two linetypes are handed to the comparer, so the source
            ''' takes no part here.
            ''' </summary>
            Public Overloads Function Equals(
                        other As Object,
                        comparer As IEqualityComparer
                        ) As Boolean Implements IStructuralEquatable.Equals
                Return TypeOf other Is Value AndAlso
                       comparer.Equals(Me._value, CType(other, Value)._value)
            End Function

            ''' <summary>
            ''' Uses the ordinary source-aware Equals; the supplied equivalence comparer is not
            ''' consulted.
            ''' </summary>
            Friend Overloads Function Equivalents(
                        other As Value,
                        comparer As Equivalence.IEquivalenceComparer
                        ) As Boolean Implements Equivalence.IEquivatable(Of Value).Equivalents
                Return Me.Equals(other)
            End Function

            Public Overloads Function CompareTo(
                                other As Object
                             ) As Integer Implements IComparable.CompareTo

                Return If(TypeOf other Is Value,
                          Me.CompareTo(CType(other, Value)),
                          1
                         )
            End Function

            ''' <summary>
            ''' Orders by the source enum first. Linetypes are compared only when both values are
            ''' LinetypeFromObject; any other tie is 0.
            ''' </summary>
            Public Overloads Function CompareTo(other As Value) As Integer
                Dim mine, theirs As ObjectLinetypeSource
                mine = Me.Source
                theirs = other.Source
                Return If(mine <> theirs,
                          mine.CompareTo(theirs),
                          If(mine <> contingent_On,
                             0,
                             CType(Me.Linetype, IComparable).CompareTo(other.Linetype)
                            )
                         )
            End Function

            Private Const contingent_On As ObjectLinetypeSource = ObjectLinetypeSource.LinetypeFromObject

            ''' <summary>
            ''' Source goes out as an Int32 item, and the Linetype item is written only when
            ''' _hasValue is set.
            ''' </summary>
            Private Function Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
                writer.SetInt32("Source", CInt(Me.Source))

                If Me._hasValue Then
                    writer.SetModelLinetype("Linetype", Me.Linetype)
                End If

                Return True
            End Function

            ''' <summary>
            ''' Mutates this structure, so it takes effect only through a boxed copy. The linetype
            ''' is restored only for an object-sourced record with a Linetype item; otherwise it is
            ''' reset to Empty.
            ''' </summary>
            Private Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
                Me._source = CType(reader.GetInt32("Source"), ObjectLinetypeSource)
                If Me._source = Value.contingent_On AndAlso
                   reader.ItemExists("Linetype") Then
                    Me._hasValue = True
                    Me._value = reader.GetModelLinetype("Linetype")
                Else
                    Me._hasValue = False
                    Me._value = ModelLinetype.Empty
                End If

                Return True
            End Function

            ''' <summary>
            ''' Because Value is a value type, this returns a separate copy of the structure.
            ''' </summary>
            Friend Function AsFrozen() As Value
                Return CType(Me, Value)
            End Function

        End Structure

        ''' <summary>
        ''' Delegates to the wrapped Value, to match Equals below.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return Me._value.GetHashCode()
        End Function

        Public Overrides Function Equals(other As Object) As Boolean
            ' Boxing routes the call to Value.Equals(Object), which does the type check and the
            ' source-aware comparison.
            Return TypeOf other Is ObjectDraftingLinetype AndAlso
                   CType(Me._value, Object).Equals(
                                           CType(other, ObjectDraftingLinetype)._value
                                           )
        End Function

        ''' <summary>
        ''' Overloads the default constructor
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Overloads the constructor with source value arguement
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New(value As Value)
            Me._value = value
        End Sub

        ''' <summary>
        ''' Overrides the function ScriptVariable
        ''' </summary>
        ''' <remarks></remarks>
        Protected Friend Overrides Function ScriptVariable() As Object
            ' Scripts receive the boxed Value structure.
            Return Me._value
        End Function

        ''' <summary>
        ''' Overrides the readonly property DisplayName
        ''' </summary>
        ''' <remarks></remarks>
        <System.ComponentModel.Browsable(False)>
        Public Overrides ReadOnly Property DisplayName As String
            Get
                Return Me._value.ToString()
            End Get
        End Property

        Public ReadOnly Property Source As ObjectLinetypeSource
            Get
                Return Me._value.Source
            End Get
        End Property

        Public ReadOnly Property Linetype As ModelLinetype
            Get
                ' Nothing unless the value is object-sourced, so by-layer and by-parent settings
                ' never expose their stored Empty linetype.
                Return If(Me._value.Source = ObjectLinetypeSource.LinetypeFromObject,
                          Me._value.Linetype,
                          Nothing
                          )
            End Get
        End Property

        ''' <summary>
        ''' Each of these Friend shortcuts builds a new wrapper around the matching Value shortcut.
        ''' </summary>
        Friend Shared ReadOnly Property ByLayer As ObjectDraftingLinetype
            Get
                Return New ObjectDraftingLinetype(Value.ByLayer)
            End Get
        End Property

        Friend Shared ReadOnly Property ByParent As ObjectDraftingLinetype
            Get
                Return New ObjectDraftingLinetype(Value.ByParent)
            End Get
        End Property

        Friend Shared ReadOnly Property Continuous As ObjectDraftingLinetype
            Get
                Return New ObjectDraftingLinetype(Value.Continuous)
            End Get
        End Property


        ''' <summary>
        ''' Convert to base value type
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Widening Operator CType(
                                    data As ObjectDraftingLinetype
                                 ) As Value

            ' Returns the structure by value; data must not be Nothing.
            Return data._value

        End Operator

        ''' <summary>
        ''' Convert from base value type
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Widening Operator CType(data As Value) As ObjectDraftingLinetype
            Return New ObjectDraftingLinetype(data)
        End Operator

        ''' <summary>
        ''' Casts to type of T.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Function CastTo(Of T)(<Out> ByRef target As T) As Boolean

            ' Returns this instance when T can hold it, and otherwise defers to ModelValue.
            If GetType(T).IsAssignableFrom(MyBase.GetType) Then
                Dim lhs As Object = Me
                target = CType(lhs, T)
                Return True
            End If

            Return MyBase.CastTo(target)

        End Function

        ''' <summary>
        ''' Casts from a type source
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Function Cast(source As Object) As ObjectDraftingLinetype

            ' Same pattern as the print colour Cast, but using GH_Convert.ToModelObjectLinetype.
            ' Both a Nothing source and a failed conversion return Nothing.
            If source IsNot Nothing Then

                Dim value As Value

                If GH_Convert.ToModelObjectLinetype(source, value,
                                                    GH_Conversion.Both Or
                                                    GH_Conversion.Primary Or
                                                    GH_Conversion.Secondary) Then

                    Return New ObjectDraftingLinetype(value)

                End If

            End If

            Return Nothing

        End Function

        ''' <summary>
        ''' Write to writer
        ''' </summary>
        ''' <remarks></remarks>
        Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean

            ' Write only reads the structure, so the boxed copy is enough.
            Return CType(Me._value, GH_ISerializable).Write(writer)
        End Function

        ''' <summary>
        ''' Read from reader
        ''' </summary>
        ''' <remarks></remarks>
        Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean

            ' Boxing lets Read fill a copy that outlives the interface call.
            Dim serializable As GH_ISerializable = Me._value
            Dim result = serializable.Read(reader)
            ' Copies the filled-in copy back into the field.
            Me._value = CType(serializable, Value)
            Return result
        End Function

    End Class

    ''' <summary>
    ''' Represents a Rhino object object-draft-attributes-Width  in Grasshopper using this component
    ''' </summary>
    '''
    <TypeName("Print Width")>
    <TypeDescription("Rhino object print width")>
    Public NotInheritable Class ObjectDraftingLineWidth
        Inherits ModelValue

        ''' <summary>
        ''' The wrapped width setting. It stays zeroed until set.
        ''' </summary>
        Private _value As Value

        ''' <summary> Represents the object print width Value type </summary>
        Public Structure Value
            Implements GH_ISerializable, IComparable

            ''' <summary>
            ''' Marker widths stored for source-only values: -1 by ByLayer and -2 by ByParent. They
            ''' show only through Width and Deconstruct, because Equals, CompareTo and Write ignore
            ''' the width for those sources.
            ''' </summary>
            Private Shared ReadOnly _nb_FromLayer As Double = -1
            Private Shared ReadOnly _nb_FromParent As Double = -2
            ''' <summary>
            ''' -3 marks an object-sourced width with no explicit value. The constructors treat only
            ''' widths above it as present.
            ''' </summary>
            Private Shared ReadOnly _nb_Default As Double = -3  '@Value.Default
            ''' <summary>
            ''' The hairline and no-print markers are taken from Rhino's ObjectAttributes constants,
            ''' and ToString recognizes them by exact equality.
            ''' </summary>
            Private Shared ReadOnly _nb_Hairline As Double = ObjectAttributes.HairlineThickness '@Value.Hairline
            Private Shared ReadOnly _nb_NoPrint As Double = ObjectAttributes.NoPrintThickness '@Value.NoPrint
            ''' <summary>
            ''' The object-level source. It is the only one whose width counts in equality,
            ''' ordering, conversion to Double and serialization.
            ''' </summary>
            Private Shared ReadOnly _contingent_On As ObjectPlotWeightSource = ObjectPlotWeightSource.PlotWeightFromObject

            Private _source As ObjectPlotWeightSource
            ''' <summary>
            ''' Set by the constructors and by Read. Write decides on the source, not on this flag.
            ''' </summary>
            Private _hasWidth As Boolean
            Private _width As Double

            ''' <summary>
            ''' Stores -1 as the width, although the source already says by layer and no width is
            ''' written.
            ''' </summary>
            Public Shared ReadOnly Property ByLayer As Value
                Get
                    Return New Value(ObjectPlotWeightSource.PlotWeightFromLayer, _nb_FromLayer)
                End Get
            End Property

            Public Shared ReadOnly Property ByParent As Value
                Get
                    Return New Value(ObjectPlotWeightSource.PlotWeightFromParent, _nb_FromParent)
                End Get
            End Property

            ''' <summary>
            ''' Object-sourced with -3, so _hasWidth is False, yet Write still stores the -3 because
            ''' it checks only the source.
            ''' </summary>
            Friend Shared ReadOnly Property [Default] As Value
                Get
                    Return New Value(_contingent_On, _nb_Default)
                End Get
            End Property

            Friend Shared ReadOnly Property Hairline As Value
                Get
                    Return New Value(_contingent_On, _nb_Hairline)
                End Get
            End Property

            Friend Shared ReadOnly Property NoPrint As Value
                Get
                    Return New Value(_contingent_On, _nb_NoPrint)
                End Get
            End Property


            ''' <summary>
            ''' Layer and parent print fixed text. Otherwise the width is tested against Default,
            ''' Hairline and NoPrint in that order by exact equality before falling back to the
            ''' number; a width of 0.35, for instance, prints as its Double text.
            ''' </summary>
            Public Overrides Function ToString() As String
                Select Case Me.Source
                    Case ObjectPlotWeightSource.PlotWeightFromLayer
                        Return "by layer"
                    Case ObjectPlotWeightSource.PlotWeightFromParent
                        Return "by parent"
                    Case Else
                        Dim w = Me.Width
                        If (w = _nb_Default) Then
                            Return "Default"
                        ElseIf (w = _nb_Hairline) Then
                            Return "Hairline"
                        ElseIf (w = _nb_NoPrint) Then
                            Return "No print"
                        Else
                            Dim weight As Double = w
                            Return weight.ToString()
                        End If
                End Select
            End Function


            ''' <summary>
            ''' Source-only constructor that sets the width to -3 for every source. So
            ''' CType(PlotWeightFromLayer) stores -3 while ByLayer stores -1, and Equals treats both
            ''' alike.
            ''' </summary>
            Public Sub New(source As ObjectPlotWeightSource)
                Me._source = source
                Me._hasWidth = False
                Me._width = _nb_Default
            End Sub

            ''' <summary>
            ''' Always object-sourced. A width counts as present only above -3, so 0.0 and 0.5 do
            ''' and -3 does not.
            ''' </summary>
            Public Sub New(value As Double)
                Me._source = _contingent_On
                Me._hasWidth = (value > _nb_Default)
                Me._width = value
            End Sub

            ''' <summary>
            ''' Presence needs both the object source and a width above -3. For example,
            ''' (PlotWeightFromLayer, 0.5) keeps 0.5 in the field but does not mark it present.
            ''' </summary>
            Public Sub New(source As ObjectPlotWeightSource, value As Double)
                Me._source = source
                Me._hasWidth = (source = _contingent_On AndAlso value > _nb_Default)
                Me._width = value
            End Sub

            Public Sub Deconstruct(<Out> ByRef source As ObjectPlotWeightSource,
                                   <Out> ByRef value As Double)
                source = Me.Source
                value = Me.Width
            End Sub

            Public ReadOnly Property Source As ObjectPlotWeightSource
                Get
                    Return Me._source
                End Get
            End Property

            Public ReadOnly Property Width As Double
                Get
                    Return Me._width
                End Get
            End Property

            Public Shared Widening Operator CType(
                                source As ObjectPlotWeightSource
                             ) As Value

                Return New Value(source)
            End Operator

            Public Shared Widening Operator CType(data As Value) As ObjectPlotWeightSource
                Return data.Source
            End Operator

            ''' <summary>
            ''' A bare Double becomes an object-sourced width.
            ''' </summary>
            Public Shared Widening Operator CType(value As Double) As Value
                Return New Value(_contingent_On, value)
            End Operator

            ''' <summary>
            ''' Non-object sources convert to -3 rather than to their stored marker, so converting
            ''' ByLayer to Double gives -3, not -1.
            ''' </summary>
            Public Shared Widening Operator CType(data As Value) As Double
                Return If(data.Source <> _contingent_On,
                          _nb_Default,
                          data.Width
                         )
            End Operator

            ''' <summary>
            ''' Layer and parent hash to the enum's numeric value. Every other source shares one
            ''' constant hash, which stays consistent with Equals because equal values always land
            ''' in that same bucket.
            ''' </summary>
            Public Overrides Function GetHashCode() As Integer
                Select Case Me._source
                    Case ObjectPlotWeightSource.PlotWeightFromLayer
                        Return ObjectPlotWeightSource.PlotWeightFromLayer
                    Case ObjectPlotWeightSource.PlotWeightFromParent
                        Return ObjectPlotWeightSource.PlotWeightFromParent
                    Case Else
                        Return _nb_Default.GetHashCode()
                End Select
            End Function

            Public Overrides Function Equals(other As Object) As Boolean
                Return TypeOf other Is Value AndAlso Me.Equals(CType(other, Value))
            End Function

            ''' <summary>
            ''' For any source other than layer and parent, both the source and the width must
            ''' match, and widths are compared as exact Doubles. So Default (-3) and 0.0 are
            ''' unequal.
            ''' </summary>
            Public Overloads Function Equals(other As Value) As Boolean
                Dim mine = Me.Source
                Select Case mine
                    Case ObjectPlotWeightSource.PlotWeightFromLayer,
                         ObjectPlotWeightSource.PlotWeightFromParent
                        Return mine = other._source

                    Case Else
                        Return mine = other._source AndAlso Me._width = other._width
                End Select
            End Function

            Public Overloads Function CompareTo(
                                other As Object
                             ) As Integer Implements IComparable.CompareTo

                Return If(TypeOf other Is Value,
                          Me.CompareTo(CType(other, Value)),
                          1
                         )
            End Function

            ''' <summary>
            ''' Sorts by the source enum, then by Double order for object-sourced widths only, so
            ''' Default (-3) sorts before any positive width.
            ''' </summary>
            Public Overloads Function CompareTo(other As Value) As Integer
                Dim mine, theirs As ObjectPlotWeightSource
                mine = Me.Source
                theirs = other.Source
                Return If(mine <> theirs,
                          mine.CompareTo(theirs),
                          If(mine <> _contingent_On,
                             0,
                             Me.Width.CompareTo(other.Width)
                            )
                         )
            End Function

            ''' <summary>
            ''' Unlike the other drafting types, Source is stored as a Double item, and Read uses
            ''' GetDouble to match, so the two sides must change together. Width is written for
            ''' every object-sourced value, including Default.
            ''' </summary>
            Private Function Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
                Dim t As Double
                t = CInt(Me.Source)
                writer.SetDouble("Source", t)
                If Me._source = _contingent_On Then
                    writer.SetDouble("Width", Me._width)
                End If
                Return True
            End Function


            ''' <summary>
            ''' Presence comes from the source alone. An object-sourced record without a Width item
            ''' reads back as -3, and every other source also gets -3. A saved ByLayer (-1)
            ''' therefore returns holding -3, which Equals still treats as ByLayer.
            ''' </summary>
            Private Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
                Me._source = CType(reader.GetDouble("Source"), ObjectPlotWeightSource)
                Me._hasWidth = (Me._source = _contingent_On)
                Me._width = If(Me._hasWidth AndAlso reader.ItemExists("Width"),
                               reader.GetDouble("Width"),
                               _nb_Default
                              )
                Return True
            End Function

        End Structure

        ''' <summary>
        ''' Delegates to the wrapped Value, to match Equals below.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return Me._value.GetHashCode()
        End Function

        Public Overrides Function Equals(other As Object) As Boolean
            ' Boxing routes the call to Value.Equals(Object), which does the type check and the
            ' source-aware comparison.
            Return TypeOf other Is ObjectDraftingLineWidth AndAlso
                   CType(Me._value, Object).Equals(
                                           CType(other, ObjectDraftingLineWidth)._value
                                          )
        End Function

        ''' <summary>
        ''' Overloads the function ToAttributes
        ''' </summary>
        ''' <remarks></remarks>
        Public Overloads Function ToAttributes() As Value

            ' Returns a copy of the structure.
            Return Me._value
        End Function

        ''' <summary>
        ''' Overloads the default constructor
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Overloads the constructor with source value arguement
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New(value As Value)
            Me._value = value
        End Sub

        ''' <summary>
        ''' Overrides the function ScriptVariable
        ''' </summary>
        ''' <remarks></remarks>
        Protected Friend Overrides Function ScriptVariable() As Object
            ' Scripts receive the boxed Value structure.
            Return Me._value
        End Function

        ''' <summary>
        ''' Overrides the readonly property DisplayName
        ''' </summary>
        ''' <remarks></remarks>
        <System.ComponentModel.Browsable(False)>
        Public Overrides ReadOnly Property DisplayName As String
            Get
                Return Me._value.ToString()
            End Get
        End Property

        Public ReadOnly Property Source As ObjectPlotWeightSource
            Get
                Return Me._value.Source
            End Get
        End Property

        Public ReadOnly Property Width As Double?
            Get
                ' Nothing for layer and parent. For object-sourced values the markers come through
                ' as numbers, so Default gives -3.
                Return If(Me._value.Source = ObjectPlotWeightSource.PlotWeightFromObject,
                          CType(Me._value.Width, Double?),
                          Nothing
                         )
            End Get
        End Property

        ''' <summary>
        ''' Each of these Friend shortcuts builds a new wrapper around the matching Value shortcut.
        ''' Default, Hairline and NoPrint are all object-sourced.
        ''' </summary>
        Friend Shared ReadOnly Property ByLayer As ObjectDraftingLineWidth
            Get
                Return New ObjectDraftingLineWidth(Value.ByLayer)
            End Get
        End Property

        Friend Shared ReadOnly Property ByParent As ObjectDraftingLineWidth
            Get
                Return New ObjectDraftingLineWidth(Value.ByParent)
            End Get
        End Property

        Friend Shared ReadOnly Property [Default] As ObjectDraftingLineWidth
            Get
                Return New ObjectDraftingLineWidth(Value.Default)
            End Get
        End Property

        Friend Shared ReadOnly Property Hairline As ObjectDraftingLineWidth
            Get
                Return New ObjectDraftingLineWidth(Value.Hairline)
            End Get
        End Property

        Friend Shared ReadOnly Property NoPrint As ObjectDraftingLineWidth
            Get
                Return New ObjectDraftingLineWidth(Value.NoPrint)
            End Get
        End Property


        ''' <summary>
        ''' Convert to base value type
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Widening Operator CType(
                                    data As ObjectDraftingLineWidth
                                 ) As Value

            Return data._value

        End Operator

        ''' <summary>
        ''' Convert from base value type
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Widening Operator CType(data As Value) As ObjectDraftingLineWidth
            Return New ObjectDraftingLineWidth(data)
        End Operator

        ''' <summary>
        ''' Casts to type of T.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Function CastTo(Of T)(<Out> ByRef target As T) As Boolean

            ' Returns this instance when T can hold it, and otherwise defers to ModelValue.
            If GetType(T).IsAssignableFrom(MyBase.GetType) Then
                Dim lhs As Object = Me
                target = CType(lhs, T)
                Return True
            End If

            Return MyBase.CastTo(target)

        End Function

        ''' <summary>
        ''' Casts from a type source
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Function Cast(source As Object) As ObjectDraftingLineWidth

            ' Same pattern as the other Cast methods, using GH_Convert.ToModelObjectPrintWidth.
            ' Both Nothing and a failed conversion return Nothing.
            If source IsNot Nothing Then

                Dim value As Value

                If GH_Convert.ToModelObjectPrintWidth(source, value,
                                                      GH_Conversion.Both Or
                                                      GH_Conversion.Primary Or
                                                      GH_Conversion.Secondary) Then

                    Return New ObjectDraftingLineWidth(value)

                End If

            End If

            Return Nothing

        End Function

        ''' <summary>
        ''' Write to writer
        ''' </summary>
        ''' <remarks></remarks>
        Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean

            Return CType(Me._value, GH_ISerializable).Write(writer)
        End Function

        ''' <summary>
        ''' Read from reader
        ''' </summary>
        ''' <remarks></remarks>
        Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean

            ' Boxing lets Read fill a copy that survives the interface call.
            Dim serializable As GH_ISerializable = Me._value
            Dim result = serializable.Read(reader)
            ' Copies the filled-in copy back into the field.
            Me._value = CType(serializable, Value)
            Return result
        End Function

    End Class

    ''' <summary>
    ''' Represents a Rhino section style in Grasshopper using this component
    ''' </summary>
    '''
    <TypeName("Section Style")>
    <TypeDescription("Rhino object section style")>
    Public NotInheritable Class ObjectSectionStyle
        Inherits ModelValue

        ''' <summary>
        ''' The wrapped section style setting. It stays zeroed until set.
        ''' </summary>
        Private _value As Value

        ''' <summary> Represents the object section style Value type </summary>
        Public Structure Value
            Implements GH_ISerializable, IComparable
            Implements IStructuralEquatable
            Implements Equivalence.IEquivatable(Of Value)

            ''' <summary>
            ''' FromObject (contingent_On) is the only source whose style counts in ordering and
            ''' survives Read.
            ''' </summary>
            Private _source As ObjectSectionAttributesSource
            ''' <summary>
            ''' Decides whether Write emits the SectionStyle item.
            ''' </summary>
            Private _hasValue As Boolean
            Private _value As ModelSectionStyle


            ''' <summary>
            ''' Object-sourced but with an Empty style, so Write stores only the source.
            ''' </summary>
            Public Shared ReadOnly Property ByObject As Value
                Get
                    Return New Value(ObjectSectionAttributesSource.FromObject)
                End Get
            End Property

            Public Shared ReadOnly Property ByLayer As Value
                Get
                    Return New Value(ObjectSectionAttributesSource.FromLayer)
                End Get
            End Property

            Public Shared ReadOnly Property ByParent As Value
                Get
                    Return New Value(ObjectSectionAttributesSource.FromParent)
                End Get
            End Property

            Public Shared ReadOnly Property BySectioner As Value
                Get
                    Return New Value(ObjectSectionAttributesSource.FromSectioner)
                End Get
            End Property

            ''' <summary>
            ''' The text depends only on the source, and the style itself is never printed. Any
            ''' source other than object, layer and parent reads "by sectioner".
            ''' </summary>
            Public Overrides Function ToString() As String

                Select Case Me._source
                    Case ObjectSectionAttributesSource.FromObject
                        Return "by object"
                    Case ObjectSectionAttributesSource.FromLayer
                        Return "by layer"
                    Case ObjectSectionAttributesSource.FromParent
                        Return "by parent"
                    Case Else
                        Return "by sectioner"
                End Select

            End Function

            Public Sub New(source As ObjectSectionAttributesSource)
                Me._source = source
                Me._hasValue = False
                Me._value = ModelSectionStyle.Empty
            End Sub

            ''' <summary>
            ''' Forces FromObject and marks the style present even when it is Empty.
            ''' </summary>
            Public Sub New(value As ModelSectionStyle)
                Me._source = ObjectSectionAttributesSource.FromObject
                Me._hasValue = True
                Me._value = value
            End Sub

            ''' <summary>
            ''' Unlike the colour and linetype types, presence here needs both the object source and
            ''' a non-Empty style.
            ''' </summary>
            Public Sub New(source As ObjectSectionAttributesSource, value As ModelSectionStyle)
                Me._source = source
                Me._hasValue = (source = contingent_On AndAlso value <> ModelSectionStyle.Empty)
                Me._value = value
            End Sub

            Public Sub Deconstruct(<Out> ByRef source As ObjectSectionAttributesSource,
                                   <Out> ByRef value As ModelSectionStyle)
                source = Me.Source
                value = Me.SectionStyle
            End Sub

            Public ReadOnly Property Source As ObjectSectionAttributesSource
                Get
                    Return Me._source
                End Get
            End Property

            Public ReadOnly Property SectionStyle As ModelSectionStyle
                Get
                    Return Me._value
                End Get
            End Property

            Public Shared Widening Operator CType(
                                source As ObjectSectionAttributesSource
                             ) As Value

                Return New Value(source)
            End Operator

            Public Shared Widening Operator CType(data As Value) As ObjectSectionAttributesSource
                Return data.Source
            End Operator

            Public Shared Widening Operator CType(
                                value As ModelSectionStyle
                             ) As Value

                Return New Value(ObjectSectionAttributesSource.FromObject, value)
            End Operator

            Public Shared Widening Operator CType(data As Value) As ModelSectionStyle
                Return data.SectionStyle
            End Operator


            Public Overrides Function GetHashCode() As Integer
                Return Me.GetHashCode(EqualityComparer(Of Object).Default)
            End Function

            ''' <summary>
            ''' The four named sources each hash to their own integer, so all FromObject values
            ''' share one hash whatever their style; only unlisted enum values hash the style.
            ''' Equals still separates FromObject values by style.
            ''' </summary>
            Public Overloads Function GetHashCode(comparer As IEqualityComparer) As Integer Implements IStructuralEquatable.GetHashCode
                Select Case Me._source
                    Case ObjectSectionAttributesSource.FromObject
                        Return CInt(ObjectSectionAttributesSource.FromObject)
                    Case ObjectSectionAttributesSource.FromLayer
                        Return CInt(ObjectSectionAttributesSource.FromLayer)
                    Case ObjectSectionAttributesSource.FromParent
                        Return CInt(ObjectSectionAttributesSource.FromParent)
                    Case ObjectSectionAttributesSource.FromSectioner
                        Return CInt(ObjectSectionAttributesSource.FromSectioner)
                    Case Else
                        Return Me.SectionStyle.GetHashCode()
                End Select
            End Function


            Public Overrides Function Equals(other As Object) As Boolean
                Return TypeOf other Is Value AndAlso Me.Equals(CType(other, Value))
            End Function

            ''' <summary>
            ''' Layer, parent and sectioner compare on source alone. FromObject, and any other
            ''' source, must also have equal styles, compared through Object.Equals.
            ''' </summary>
            Public Overloads Function Equals(other As Value) As Boolean
                Dim mine = Me.Source
                Select Case mine
                    Case ObjectSectionAttributesSource.FromLayer,
                         ObjectSectionAttributesSource.FromParent,
                         ObjectSectionAttributesSource.FromSectioner
                        Return mine = other._source

                    Case Else
                        Return mine = other._source AndAlso Object.Equals(Me._value, other._value)
                End Select
            End Function

            Public Overloads Function Equals(
                        other As Object,
                        comparer As IEqualityComparer
                        ) As Boolean Implements IStructuralEquatable.Equals
                ' Structural form: only the two styles are handed to the comparer, and the source
                ' is not compared.
                Return TypeOf other Is Value AndAlso
                       comparer.Equals(Me._value, CType(other, Value)._value)
            End Function

            Friend Overloads Function Equivalents(
                        other As Value,
                        comparer As Equivalence.IEquivalenceComparer
                        ) As Boolean Implements Equivalence.IEquivatable(Of Value).Equivalents
                ' Uses the ordinary source-aware Equals; the equivalence comparer is not
                ' consulted.
                Return Me.Equals(other)
            End Function

            Public Overloads Function CompareTo(
                                other As Object
                             ) As Integer Implements IComparable.CompareTo

                Return If(TypeOf other Is Value,
                          Me.CompareTo(CType(other, Value)),
                          1
                         )
            End Function

            ''' <summary>
            ''' Orders by the source enum, and styles are compared only when both values are
            ''' FromObject.
            ''' </summary>
            Public Overloads Function CompareTo(other As Value) As Integer
                Dim mine, theirs As ObjectSectionAttributesSource
                mine = Me.Source
                theirs = other.Source
                Return If(mine <> theirs,
                          mine.CompareTo(theirs),
                          If(mine <> contingent_On,
                             0,
                             CType(Me.SectionStyle, IComparable).CompareTo(other.SectionStyle)
                            )
                         )
            End Function

            Private Const contingent_On As ObjectSectionAttributesSource = ObjectSectionAttributesSource.FromObject

            ''' <summary>
            ''' Source goes out as an Int32 item, and SectionStyle is written only when _hasValue is
            ''' set.
            ''' </summary>
            Private Function Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
                writer.SetInt32("Source", CInt(Me.Source))

                If Me._hasValue Then
                    writer.SetModelSectionStyle("SectionStyle", Me.SectionStyle)
                End If

                Return True
            End Function

            ''' <summary>
            ''' Mutates this structure, so it takes effect only through a boxed copy. A style is
            ''' restored only for a FromObject record with a SectionStyle item; otherwise it is
            ''' reset to Empty.
            ''' </summary>
            Private Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
                Me._source = CType(reader.GetInt32("Source"), ObjectSectionAttributesSource)
                If Me._source = Value.contingent_On AndAlso
                   reader.ItemExists("SectionStyle") Then
                    Me._hasValue = True
                    Me._value = reader.GetModelSectionStyle("SectionStyle")
                Else
                    Me._hasValue = False
                    Me._value = ModelSectionStyle.Empty
                End If

                Return True
            End Function

            ''' <summary>
            ''' Because Value is a value type, this returns a separate copy.
            ''' </summary>
            Friend Function AsFrozen() As Value
                Return CType(Me, Value)
            End Function

        End Structure

        ''' <summary>
        ''' Overloads the default constructor
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Overloads the constructor with source value arguement
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New(value As Value)
            Me._value = value
        End Sub

        ''' <summary>
        ''' Overrides the function ScriptVariable
        ''' </summary>
        ''' <remarks></remarks>
        Protected Friend Overrides Function ScriptVariable() As Object
            ' Scripts receive the boxed Value structure.
            Return Me._value
        End Function

        ''' <summary>
        ''' Overrides the readonly property DisplayName
        ''' </summary>
        ''' <remarks></remarks>
        <System.ComponentModel.Browsable(False)>
        Public Overrides ReadOnly Property DisplayName As String
            Get
                Return Me._value.ToString()
            End Get
        End Property

        Public ReadOnly Property Source As ObjectSectionAttributesSource
            Get
                Return Me._value.Source
            End Get
        End Property

        Public ReadOnly Property SectionStyle As ModelSectionStyle
            Get
                ' Nothing unless the source is FromObject.
                Return If(Me._value.Source = ObjectSectionAttributesSource.FromObject,
                          Me._value.SectionStyle,
                          Nothing
                          )
            End Get
        End Property

        ''' <summary>
        ''' Each of these Friend shortcuts wraps the matching source-only Value; ByObject carries an
        ''' Empty style.
        ''' </summary>
        Friend Shared ReadOnly Property ByLayer As ObjectSectionStyle
            Get
                Return New ObjectSectionStyle(Value.ByLayer)
            End Get
        End Property

        Friend Shared ReadOnly Property ByObject As ObjectSectionStyle
            Get
                Return New ObjectSectionStyle(Value.ByObject)
            End Get
        End Property

        Friend Shared ReadOnly Property ByParent As ObjectSectionStyle
            Get
                Return New ObjectSectionStyle(Value.ByParent)
            End Get
        End Property

        Friend Shared ReadOnly Property BySectioner As ObjectSectionStyle
            Get
                Return New ObjectSectionStyle(Value.BySectioner)
            End Get
        End Property


        ''' <summary>
        ''' Convert to base value type
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Widening Operator CType(
                                    data As ObjectSectionStyle
                                 ) As Value

            ' Returns the structure by value; data must not be Nothing.
            Return data._value

        End Operator

        ''' <summary>
        ''' Convert from base value type
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Widening Operator CType(data As Value) As ObjectSectionStyle
            Return New ObjectSectionStyle(data)
        End Operator

        ''' <summary>
        ''' Casts to type of T.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Function CastTo(Of T)(<Out> ByRef target As T) As Boolean

            ' Returns this instance when T can hold it, and otherwise defers to ModelValue.
            If GetType(T).IsAssignableFrom(MyBase.GetType) Then
                Dim lhs As Object = Me
                target = CType(lhs, T)
                Return True
            End If

            Return MyBase.CastTo(target)

        End Function

        ''' <summary>
        ''' Casts from a type source
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Function Cast(source As Object) As ObjectSectionStyle

            If source IsNot Nothing Then

                Dim value As Value

                ' Same Cast pattern, using GH_Convert.ToModelObjectSectionStyle. Nothing and a
                ' failed conversion both give Nothing.
                If GH_Convert.ToModelObjectSectionStyle(source, value,
                                                        GH_Conversion.Both Or
                                                        GH_Conversion.Primary Or
                                                        GH_Conversion.Secondary) Then

                    Return New ObjectSectionStyle(value)

                End If

            End If

            Return Nothing

        End Function

        ''' <summary>
        ''' Gives a source-only Value for every source except FromObject. For FromObject it returns
        ''' Nothing, because the style is not read from the attributes here.
        ''' </summary>
        Friend Shared Function ExtractFrom(
                                  attributes As ObjectAttributes,
                                  document As RhinoDoc
                               ) As Value?

            Dim source = attributes.SectionAttributesSource
            If source = ObjectSectionAttributesSource.FromObject Then
                Return Nothing
            Else
                Return New Value(source)
            End If
        End Function

        ''' <summary>
        ''' Write to writer
        ''' </summary>
        ''' <remarks></remarks>
        Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean

            Return CType(Me._value, GH_ISerializable).Write(writer)
        End Function

        ''' <summary>
        ''' Read from reader
        ''' </summary>
        ''' <remarks></remarks>
        Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean

            ' Boxing lets Read fill a copy that survives the interface call.
            Dim serializable As GH_ISerializable = Me._value
            Dim result = serializable.Read(reader)
            ' Copies the filled-in copy back into the field.
            Me._value = CType(serializable, Value)
            Return result
        End Function

    End Class
End Namespace
