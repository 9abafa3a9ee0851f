' Carries a small set of per-object drafting overrides (color, linetype, line scale, line width
' and display order) as a Grasshopper value. The nested Attributes structure holds each override
' as a nullable field. ExtractFrom sets only the fields whose Rhino object attributes depart from
' layer sources or defaults, and leaves the others Nothing. Because Attributes is a structure,
' each assignment or return of it produces an independent copy. The wrapper's equality and hashing
' defer entirely to the structure's field-by-field comparison, and serialization routes through
' the structure's GH_ISerializable implementation.
Imports System.ComponentModel

Imports Grasshopper.Kernel.Types

Imports GH_IO.Serialization

Imports Rhino
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Drafting
''' <summary>
''' Represents the drafting attributes object value.
''' </summary>
<TypeName("Drafting Attributes")>
<TypeDescription("Rhino object drafting attributes")>
Public NotInheritable Class ObjectDrafting
    Inherits ModelValue

#Region "Fields"

    ''' <summary>
    ''' Held by value; because Attributes is a structure, every assignment copies it.
    ''' </summary>
    Private _attribs As Attributes

#End Region

#Region "Methods"

    ''' <summary>
    ''' Hashing and equality defer to the structure, so two wrappers are equal exactly when all five
    ''' overrides match.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return _attribs.GetHashCode()
    End Function

    Public Overrides Function Equals(other As Object) As Boolean
        Return TypeOf other Is ObjectDrafting AndAlso _attribs.Equals(DirectCast(other, ObjectDrafting)._attribs)
    End Function

    ''' <summary>
    ''' Returns a copy of the structure, so changes the caller makes don't affect this wrapper.
    ''' </summary>
    Public Function ToAttributes() As Attributes
        Return _attribs
    End Function

    ''' <summary>
    ''' Builds a separate wrapper around a copy of the attributes, sharing nothing with this
    ''' instance.
    ''' </summary>
    Protected Friend Function AsFrozen() As ObjectDrafting
        Return New ObjectDrafting With {
            ._attribs = ToAttributes()
        }
    End Function

    ''' <summary>
    ''' Starts with every override unset.
    ''' </summary>
    Public Sub New()
        _attribs = New Attributes
    End Sub

    Public Sub New(attributes As Attributes)
        _attribs = attributes
    End Sub

    Protected Friend Overrides Function ScriptVariable() As Object
        Return Me
    End Function

    Public Function ToDetails() As String
        Return Nothing
    End Function

    <Browsable(False)>
    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return "Drafting Attributes"
        End Get
    End Property

    Public ReadOnly Property Color As ObjectDraftingColor.Value?
        Get
            Return _attribs.Color
        End Get
    End Property

    Public ReadOnly Property Linetype As ObjectDraftingLinetype.Value?
        Get
            Return _attribs.Linetype
        End Get
    End Property

    Public ReadOnly Property LineScale As Double?
        Get
            Return _attribs.LineScale
        End Get
    End Property

    Public ReadOnly Property LineWidth As ObjectDraftingLineWidth.Value?
        Get
            Return _attribs.LineWidth
        End Get
    End Property

    Public ReadOnly Property Order As Integer?
        Get
            Return _attribs.Order
        End Get
    End Property

#End Region

#Region "Methods"

    Friend Shared ReadOnly Property ByLayer As ObjectDrafting
        Get
            Return New ObjectDrafting With {
                ._attribs = New Attributes
            }
        End Get
    End Property

    Friend Shared ReadOnly Property ByParent As ObjectDrafting
        Get
            Return New ObjectDrafting With {
                ._attribs = New Attributes
            }
        End Get
    End Property

    Public Overloads Shared Widening Operator CType(attributes As Attributes) As ObjectDrafting
        Return New ObjectDrafting With {
            ._attribs = attributes
        }
    End Operator

    ''' <summary>
    ''' Tries the base conversions first, then hands out this instance when T is ObjectDrafting or
    ''' any type it derives from or implements.
    ''' </summary>
    Public Overloads Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
        If MyBase.CastTo(target) Then Return True
        If GetType(T).IsAssignableFrom(GetType(ObjectDrafting)) Then
            target = DirectCast(CObj(Me), T)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Unwraps the drafting attributes value. Implicit cast from <see cref="ObjectDrafting.Attributes"/>.
    ''' </summary>
    Public Shared Overloads Function Cast(source As Object) As ObjectDrafting
        If TypeOf source Is ObjectDrafting Then Return DirectCast(source, ObjectDrafting)
        ' Attributes are wrapped through the widening operator; any other source, Nothing
        ' included, yields Nothing.
        If TypeOf source Is Attributes Then Return DirectCast(source, Attributes)
        Return Nothing
    End Function

    ''' <summary>
    ''' Build drafting attributes from <see cref="ObjectAttributes"/> data.
    ''' </summary>
    Friend Shared Function ExtractFrom(attributes As ObjectAttributes, document As RhinoDoc) As ObjectDrafting
        ' Records each override only when it departs from the default: color, linetype and plot
        ' weight when their source is not the layer, scale when it differs from 1.0, order when it
        ' is nonzero. A pattern scale of 2.0 sets LineScale to 2.0, while 1.0 leaves it unset.
        Dim result As New Attributes

        If attributes.ColorSource <> ObjectColorSource.ColorFromLayer Then
            result.Color = attributes.ColorSource.ToUnificationColor()
        End If
        If attributes.LinetypeSource <> ObjectLinetypeSource.LinetypeFromLayer Then
            result.Linetype = attributes.LinetypeSource.ToUnificationLinetype()
        End If
        If attributes.LinetypePatternScale <> 1.0 Then
            result.LineScale = attributes.LinetypePatternScale
        End If
        If attributes.PlotWeightSource <> ObjectPlotWeightSource.PlotWeightFromLayer Then
            result.LineWidth = attributes.PlotWeightSource.ToUnificationPlotLineWidth()
        End If
        If attributes.DisplayOrder <> 0 Then
            result.Order = attributes.DisplayOrder
        End If

        Return New ObjectDrafting With {
            ._attribs = result
        }
    End Function

#End Region

#Region "Serialization"

    Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean
        ' Boxes the structure so its serializer can be called through the interface.
        Return DirectCast(_attribs, GH_IO.GH_ISerializable).Write(writer)
    End Function

    Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean
        ' Boxes the structure into an interface variable, reads into that box, then unboxes it
        ' back into the field. Without the copy-back, anything Read changed would stay in the
        ' boxed copy and be lost.
        Dim serializable As GH_IO.GH_ISerializable = _attribs
        Dim result = serializable.Read(reader)
        _attribs = DirectCast(serializable, Attributes)
        Return result
    End Function

#End Region

#Region "Nested Attributes"

    ''' <summary>
    ''' Value type holding the overrides; its default value has every field unset.
    ''' </summary>
    Public Structure Attributes
        Implements GH_IO.GH_ISerializable

#Region "Fields"

        Private _color As ObjectDraftingColor.Value?
        Private _linetype As ObjectDraftingLinetype.Value?
        Private _lineScale As Double?
        Private _lineWeight As ObjectDraftingLineWidth.Value?
        Private _order As Integer?

#End Region

#Region "Methods"

        Public Overrides Function GetHashCode() As Integer
            ' Combines the five field hashes with XOR; an unset field hashes as 0 and so
            ' contributes nothing.
            Return _color.GetHashCode() Xor _linetype.GetHashCode() Xor _lineScale.GetHashCode() Xor _lineWeight.GetHashCode() Xor _order.GetHashCode()
        End Function

        Public Overrides Function Equals(other As Object) As Boolean
            Return TypeOf other Is Attributes AndAlso Equals(DirectCast(other, Attributes))
        End Function

        Public Overloads Function Equals(other As Attributes) As Boolean
            ' Compares field by field with Nullable.Equals, so an unset field only matches another
            ' unset field.
            Return Nullable.Equals(_color, other._color) _
                AndAlso Nullable.Equals(_linetype, other._linetype) _
                AndAlso Nullable.Equals(_lineScale, other._lineScale) _
                AndAlso Nullable.Equals(_lineWeight, other._lineWeight) _
                AndAlso Nullable.Equals(_order, other._order)
        End Function

#End Region

#Region "Properties"

        Public Property Color As ObjectDraftingColor.Value?
            Get
                Return _color
            End Get
            Set(value As ObjectDraftingColor.Value?)
                _color = value
            End Set
        End Property

        Public Property Linetype As ObjectDraftingLinetype.Value?
            Get
                Return _linetype
            End Get
            Set(value As ObjectDraftingLinetype.Value?)
                _linetype = value
            End Set
        End Property

        Public Property LineScale As Double?
            Get
                Return _lineScale
            End Get
            Set(value As Double?)
                _lineScale = value
            End Set
        End Property

        Public Property LineWidth As ObjectDraftingLineWidth.Value?
            Get
                Return _lineWeight
            End Get
            Set(value As ObjectDraftingLineWidth.Value?)
                _lineWeight = value
            End Set
        End Property

        Public Property Order As Integer?
            Get
                Return _order
            End Get
            Set(value As Integer?)
                _order = value
            End Set
        End Property

#End Region

#Region "Serialization"

        Private Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write

            Return True
        End Function

        Private Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read

            Return True
        End Function

#End Region

    End Structure

#End Region

End Class
End Namespace
