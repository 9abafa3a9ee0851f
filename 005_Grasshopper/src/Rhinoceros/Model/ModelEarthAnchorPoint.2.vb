' Represents a Rhino document's earth anchor point as Grasshopper model content. A nested
' Attributes class holds latitude, longitude, elevation, the elevation zero reference and the
' model compass plane, all as nullable fields changed through SetMember. A ModelEarthAnchorPoint
' is built from Attributes, or from a Rhino EarthAnchorPoint by widening conversion, and most of
' its read-only properties read straight through to those attributes. The nested
' ModelContentEnabler connects the type to the generic content machinery: pulling reads the
' document's anchor point through that conversion, while pushing is refused. Attributes persist
' through WriteData and ReadData under fixed keys in a fixed order.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Rhino
Imports Rhino.DocObjects.Tables
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Model
    '@<summary>
    '@ Represents an earth anchor point.
    '@</summary>
    <TypeName("Earth Location")>
    <TypeDescription("Rhino earth location")>
    Public NotInheritable Class ModelEarthAnchorPoint
        Inherits ModelContent
        Implements IGH_BakeAwareData

        ''' <summary>
        ''' Defines location related attributes of an anchor point. 
        ''' </summary>
        Public NotInheritable Class Attributes
            Inherits ModelContent.Attributes

            ''' <summary>
            ''' Every name is accepted, whatever the parent flag.
            ''' </summary>
            Protected Friend Overrides Function IsValidContentName(value As ModelContentName, parent As Boolean?) As Boolean
                Return True
            End Function

            Public Overrides Function ToString() As String
                ' Shows the Name inherited from ModelContent.Attributes.
                Return Me.Name.ToString()
            End Function

            ''' <summary>
            ''' Initialises a new instance of the <see cref="ModelEarthAnchorPoint.Attributes"/>.
            ''' </summary>
            Public Sub New()
            End Sub

            ''' <summary>
            ''' Each field stays Nothing until set, so an unset value is distinct from zero.
            ''' </summary>
            Private _latitude As Double?
            Private _longitude As Double?
            Private _elevation As Double?
            Private _elevation_coordinate_system As EarthCoordinateSystem?

            Public Property Latitude As Double?
                Get
                    Return Me._latitude
                End Get
                Set
                    ' Like the other setters, this goes through the base SetMember rather than
                    ' assigning the field directly.
                    Me.SetMember(Me._latitude, value)
                End Set
            End Property

            Public Property Longitude As Double?
                Get
                    Return Me._longitude
                End Get
                Set
                    Me.SetMember(Me._longitude, value)
                End Set
            End Property

            Public Property Elevation As Double?
                Get
                    Return Me._elevation
                End Get
                Set
                    Me.SetMember(Me._elevation, value)
                End Set
            End Property

            Public Property ElevationCoordinateSystem As EarthCoordinateSystem?
                Get
                    Return Me._elevation_coordinate_system
                End Get
                Set
                    Me.SetMember(Me._elevation_coordinate_system, value)
                End Set
            End Property

            Private _model_compass As Plane?

            Public Property ModelCompass As Plane?
                Get
                    Return Me._model_compass
                End Get
                Set
                    Me.SetMember(Me._model_compass, value)
                End Set
            End Property

            ''' <summary>
            ''' Wraps the result of DuplicateAttributes in a new ModelEarthAnchorPoint.
            ''' </summary>
            Public Overrides Function ToModelData() As ModelData
                Return New ModelEarthAnchorPoint(Me.DuplicateAttributes())
            End Function

            ''' <summary>
            ''' Copies the five readings of the Rhino anchor point into new attributes through
            ''' SetMember, so after this call every field holds a value.
            ''' </summary>
            Friend Shared Function From(anchorPoint As EarthAnchorPoint) As Attributes
                Dim attributes = New Attributes()
                attributes.SetMember(attributes._latitude, anchorPoint.EarthBasepointLatitude)
                attributes.SetMember(attributes._longitude, anchorPoint.EarthBasepointLongitude)
                attributes.SetMember(attributes._elevation, anchorPoint.EarthBasepointElevation)
                attributes.SetMember(attributes._elevation_coordinate_system, anchorPoint.EarthBasepointElevationZero)
                attributes.SetMember(attributes._model_compass, anchorPoint.GetModelCompass())
                Return attributes
            End Function

            ''' <summary>
            ''' Chained with AndAlso: base data first, then latitude, longitude, elevation,
            ''' elevation_coord and model_compass. If any write reports False, the remaining ones
            ''' are skipped and False is returned. The elevation system goes through SetEnumValue.
            ''' </summary>
            Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
                Return MyBase.WriteData(writer) _
                   AndAlso writer.SetValue("latitude", CType(Me._latitude, Object)) _
                   AndAlso writer.SetValue("longitude", CType(Me._longitude, Object)) _
                   AndAlso writer.SetValue("elevation", CType(Me._elevation, Object)) _
                   AndAlso writer.SetEnumValue("elevation_coord", CType(Me._elevation_coordinate_system, Object)) _
                   AndAlso writer.SetValue("model_compass", CType(Me._model_compass, Object))
            End Function

            ''' <summary>
            ''' Reads the same keys in the same order as WriteData and stops at the first failure,
            ''' so the two lists must change together.
            ''' </summary>
            Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
                Return MyBase.ReadData(reader) _
                   AndAlso reader.GetValue("latitude", Me._latitude) _
                   AndAlso reader.GetValue("longitude", Me._longitude) _
                   AndAlso reader.GetValue("elevation", Me._elevation) _
                   AndAlso reader.GetEnumValue("elevation_coord", Me._elevation_coordinate_system) _
                   AndAlso reader.GetValue("model_compass", Me._model_compass)
            End Function

        End Class

        ''' <summary>
        ''' Returns the attributes object this instance holds, not a copy.
        ''' </summary>
        Public Function ToAttributes() As Attributes
            Return Me.Attribs
        End Function

        Friend Shared Property [Default] As ModelEarthAnchorPoint

        ''' <summary>
        ''' Holds the attributes this content wraps; the private constructor sets it.
        ''' </summary>
        Protected Property Attribs As Attributes

        ''' <summary>
        ''' Returns a new Attributes with every field Nothing each time it is read.
        ''' </summary>
        Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
            Get
                Return New Attributes()
            End Get
        End Property

        ''' <summary>
        ''' Private: instances come from the two widening conversions and from
        ''' Attributes.ToModelData.
        ''' </summary>
        Private Sub New(attributes As Attributes)
            Me.Attribs = attributes
        End Sub

        ''' <summary>
        ''' This property and the four after it read straight from Attribs, so they reflect any
        ''' later change to that object.
        ''' </summary>
        Public ReadOnly Property ModelCompass As Plane?
            Get
                Return Me.Attribs.ModelCompass
            End Get
        End Property

        Public ReadOnly Property Latitude As Double?
            Get
                Return Me.Attribs.Latitude
            End Get
        End Property

        Public ReadOnly Property Longitude As Double?
            Get
                Return Me.Attribs.Longitude
            End Get
        End Property

        Public ReadOnly Property Elevation As Double?
            Get
                Return Me.Attribs.Elevation
            End Get
        End Property

        Public ReadOnly Property ElevationCoordinateSystem As EarthCoordinateSystem?
            Get
                Return Me.Attribs.ElevationCoordinateSystem
            End Get
        End Property

        ''' <summary>
        ''' Hidden from editors and debuggers. It returns Nothing, as does SphereVParameter.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Never)>
        <DebuggerBrowsable(DebuggerBrowsableState.Never)>
        Public ReadOnly Property SphereUParameter As Double?
            Get
                Return Nothing
            End Get
        End Property

        <EditorBrowsable(EditorBrowsableState.Never)>
        <DebuggerBrowsable(DebuggerBrowsableState.Never)>
        Public ReadOnly Property SphereVParameter As Double?
            Get
                Return Nothing
            End Get
        End Property


        ''' <summary>
        ''' Sign, two-digit whole degrees, then minutes truncated (not rounded) to four decimals.
        ''' For example, -12.5 gives sign "-", degrees "12" and minutes 0.5 × 60 = 30, so "-12°
        ''' 30.0000'"; a value of exactly 0 gets a space instead of a sign.
        ''' </summary>
        Friend Shared Function FormatDegreesLatitude(value As Double) As String
            Dim y = value
            Dim m = Math.Abs(y)
            Return String.Concat(
                             If(y < 0.0#, "-", If(y > 0.0#, "+", " ")),
                             Math.Truncate(m).ToString("00"), ChrW(&HB0), Space(1),
                             (Math.Truncate((m - Math.Truncate(m)) * 60.0# * 10000.0#) / 10000.0#).ToString("00.0000"), "'"
                            )
        End Function

        ''' <summary>
        ''' Same layout as the latitude format but with three-digit degrees. For example, 8.25 gives
        ''' "+008° 15.0000'", since 0.25 × 60 = 15.
        ''' </summary>
        Friend Shared Function FormatDegreesLongitude(value As Double) As String
            Dim x = value
            Dim m = Math.Abs(x)
            Return String.Concat(
                             If(x < 0.0#, "-", If(x > 0.0#, "+", " ")),
                             Math.Truncate(m).ToString("000"), ChrW(&HB0), Space(1),
                             (Math.Truncate((m - Math.Truncate(m)) * 60.0# * 10000.0#) / 10000.0#).ToString("00.0000"), "'"
                            )
        End Function

        ''' <summary>
        ''' Wraps the given attributes object itself, so changes to it show through the new
        ''' instance.
        ''' </summary>
        Public Shared Widening Operator CType(attributes As Attributes) As ModelEarthAnchorPoint
            Return New ModelEarthAnchorPoint(attributes)
        End Operator

        Public Shared Widening Operator CType(
                                anchorPoint As EarthAnchorPoint
                             ) As ModelEarthAnchorPoint

            ' Copies the Rhino values through Attributes.From. SubPullContent relies on this
            ' conversion to return a document anchor point.
            Return New ModelEarthAnchorPoint(Attributes.From(anchorPoint))
        End Operator


        ''' <summary>
        ''' Casts to type of T.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Function CastTo(Of T)(<Out> ByRef target As T) As Boolean
            ' CastToInternal gets the first try; base ModelContent casting runs only if it fails.
            If Me.CastToInternal(target) Then Return True
            Return MyBase.CastTo(target)
        End Function

        ''' <summary>
        ''' Casts from a type source
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Function Cast(source As Object) As ModelEarthAnchorPoint
            ' Delegates to the generic ModelContent.DataCast.
            Return ModelContent.DataCast(Of ModelEarthAnchorPoint)(source)
        End Function

        Private Function BakeGeometry(doc As RhinoDoc,
                                      att As ObjectAttributes,
                                      <Out> ByRef obj_guid As Guid _
                                      ) As Boolean Implements IGH_BakeAwareData.BakeGeometry
            ' Explicit interface implementation that forwards to BakeInternal.
            Return Me.BakeInternal(doc, att, obj_guid)
        End Function

        Public Overrides Function TooltipString() As String
            ' Named points use the base tooltip, and unnamed ones get a fixed label.
            Return If(Me.Name.HasValue,
                      MyBase.TooltipString(),
                      String.Concat("Model Earth location")
                     )
        End Function

        Public Overrides Function ToString() As String
            Return Me.Name.ToString()
        End Function

        ''' <summary>
        ''' Adds nothing beyond the base class's references.
        ''' </summary>
        Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
            MyBase.GetReferences(references)

        End Sub

        Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
            Get
                ' One shared enabler serves every instance.
                Return _enabler
            End Get
        End Property

        Private Shared ReadOnly _enabler As New ModelContentEnabler

        Friend NotInheritable Class ModelContentEnabler
            Inherits ModelContent.ModelContentEnabler(Of ModelEarthAnchorPoint, EarthAnchorPoint)

            Public Overrides ReadOnly Property ContentType As ContentType
                Get
                    Return ContentType.EarthAnchorPoint
                End Get
            End Property

            ''' <summary>
            ''' Content identity is the anchor point's Id.
            ''' </summary>
            Protected Overrides Function SubId(content As EarthAnchorPoint) As Guid
                Return content.Id
            End Function

            ''' <summary>
            ''' Only the reference's Document is used. The document's anchor point is returned
            ''' through the widening conversion from EarthAnchorPoint defined above.
            ''' </summary>
            Protected Overrides Function SubPullContent(reference As ModelContentId) As ModelEarthAnchorPoint
                Dim document = reference.Document
                Return document.EarthAnchorPoint
            End Function

            Protected Overrides Function SubPushContent(modelContent As ModelEarthAnchorPoint,
                                               context As PushContentContext,
                                               <Out> ByRef externalId As String
                                               ) As Boolean

                ' Pushing is refused: the function returns False without assigning externalId.
                Return False
            End Function
        End Class
    End Class
End Namespace
