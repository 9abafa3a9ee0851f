' Defines the Circle parameter and the attributes that let the user edit persistent circles with a
' viewport gumball. CreateAttributes installs Param_CircleAttributes. Its GetGumballItems builds
' one gumball for each non-null persistent circle. CircleGumball.OnMouseMove rebuilds the circle
' from the gumball frame and its X scale grip, and writes it into the stored GH_Circle. The
' parameter itself wraps raw Circle values, prompts through the circle getter, draws only wires,
' bakes through GH_BakeUtility and publishes itself to the remote panel.
Imports System.Collections.Generic
Imports System.Drawing
Imports Grasshopper.GUI.Gradient
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Geometry
Imports Grasshopper.GUI.HTML

Namespace Grasshopper.Kernel.Parameters
    ''' <summary>
    ''' Supplies one gumball item for each persistent circle of a Param_Circle to the
    ''' floating-geometry attribute base class.
    ''' </summary>
    Friend Class Param_CircleAttributes
        Inherits GH_FloatingGeometryParamAttributes(Of GH_Circle)

        Sub New(param As Param_Circle)
            MyBase.New(param)
        End Sub

        ''' <summary>
        ''' Lazily yields gumballs for PersistentData only, skipping null entries. If the owner is
        ''' not a Param_Circle, the sequence is empty.
        ''' </summary>
        Protected Overrides Iterator Function GetGumballItems() As IEnumerable(Of ItemGumball)
            Dim param = TryCast(Owner, Param_Circle)
            If param Is Nothing Then Return

            For Each circleGoo In param.PersistentData.NonNulls
                Dim gbObj = New Rhino.UI.Gumball.GumballObject()
                ' The gumball is set up from the circle, which gives it the circle's plane and
                ' size.
                gbObj.SetFromCircle(circleGoo.Value)
                ' Wraps the stored goo itself, so edits made through the gumball change the
                ' persistent circle in place.
                Yield New CircleGumball(circleGoo, gbObj)
            Next
        End Function

        ''' <summary>
        ''' A gumball bound to one GH_Circle. Unlike the box gumball, it does not clear ReferenceID
        ''' before editing.
        ''' </summary>
        Protected Class CircleGumball
            Inherits ItemGumball


            ''' <summary>
            ''' Sets Settings on first use of the type. Only X scaling is enabled, because one grip
            ''' distance is enough to define a radius. Rotation about all axes and XY translation
            ''' are allowed, while the menu and relocation are off.
            ''' </summary>
            Shared Sub New()
                Settings = New Rhino.UI.Gumball.GumballAppearanceSettings With {
                    .MenuEnabled = False,
                    .RotateXEnabled = True,
                    .RotateYEnabled = True,
                    .RotateZEnabled = True,
                    .ScaleXEnabled = True,
                    .ScaleYEnabled = False,
                    .ScaleZEnabled = False,
                    .TranslateXYEnabled = True,
                    .TranslateYZEnabled = False,
                    .TranslateZXEnabled = False,
                    .RelocateEnabled = False,
                    .Radius = 50}
            End Sub

            Public Sub New(value As GH_Circle, gumball As Rhino.UI.Gumball.GumballObject)
                MyBase.New(value, gumball, Settings)
            End Sub

            ''' <summary>
            ''' Rebuilds the circle from the current frame and grip distance on every move, instead
            ''' of transforming the old circle.
            ''' </summary>
            Public Overrides Function OnMouseMove(e As Rhino.UI.MouseCallbackEventArgs) As Boolean
                Dim frame = Conduit.Gumball.Frame.Plane
                Dim radius = Conduit.Gumball.Frame.ScaleGripDistance.X
                ' A negative grip distance is made positive, and both in-plane axes are negated,
                ' which turns the frame half a turn about its normal. For example, a distance of
                ' -4 gives radius 4 on the turned frame.
                If radius < 0 Then
                    frame = New Plane(frame.Origin, -frame.XAxis, -frame.YAxis)
                    radius = -radius
                End If

                ' Replaces the stored circle in place through the goo's Value.
                Value.Value = New Circle(frame, radius)

                Return True
            End Function
        End Class

    End Class


    ''' <summary>
    ''' Provides a Grasshopper Parameter to hold collections of Circle primitives.
    ''' </summary>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{807B86E3-BE8D-4970-92B5-F8CDCB45B06B}")>
    <ParameterAutocomplete(GH_ParameterSide.Output, "{23862862-049A-40BE-B558-2418AACBD916}")>
    Public Class Param_Circle
        Inherits GH_PersistentParam(Of GH_Circle)
        Implements IGH_PreviewObject
        Implements IGH_BakeAwareObject
        Implements IRcpAwareObject
        ''' <summary>
        ''' Backing field for Hidden; the constructor sets it to False, so preview starts enabled.
        ''' </summary>
        Private m_hidden As Boolean

        ''' <summary>
        ''' Initializes a new instance of the <see cref="Param_Circle"/> class.
        ''' </summary>
        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Circle", "Circle", "Contains a collection of circles", "Params", "Geometry"))
            m_hidden = False
        End Sub

        ''' <summary>
        ''' Installs Param_CircleAttributes, which gives this parameter per-circle gumball editing.
        ''' </summary>
        Public Overloads Overrides Sub CreateAttributes()
            m_attributes = New Param_CircleAttributes(Me)
        End Sub

        ''' <summary>
        ''' Gets an empty instance of the <see cref="GH_Circle"/> class.
        ''' </summary>
        ''' <returns>A new instance of <see cref="GH_Circle"/> class.</returns>
        Protected Overrides Function InstantiateT() As GH_Circle
            Return New GH_Circle()
        End Function

        ''' <summary>
        ''' Attempts to convert a generic object to a Grasshopper Circle primitive.
        ''' </summary>
        Protected Overrides Function PreferredCast(data As Object) As GH_Circle
            ' Wraps a raw Circle; all other types get Nothing here.
            If TypeOf data Is Circle Then
                Return New GH_Circle(DirectCast(data, Circle))
            End If
            Return Nothing
        End Function

        Protected Overrides Function Prompt_Singular(ByRef value As GH_Circle) As GH_GetterResult
            value = Getters.GH_CircleGetter.GetCircle
            ' Nothing from the getter is reported as cancel.
            If value Is Nothing Then Return GH_GetterResult.cancel
            Return GH_GetterResult.success
        End Function

        Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Circle)) As GH_GetterResult
            values = Getters.GH_CircleGetter.GetCircles
            ' A null or empty list is cancel, so success always carries at least one circle.
            If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
            Return GH_GetterResult.success
        End Function

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                ' Places the parameter in the secondary exposure group.
                Return GH_Exposure.secondary
            End Get
        End Property

        ''' <summary>
        ''' Gets the icon used to represent this component. Clients may call this, do not override.
        ''' </summary>
        Protected Overrides ReadOnly Property Icon As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Circle_24x24
            End Get
        End Property

        ''' <summary>
        ''' The description includes HTML line breaks followed by Environment.NewLine, and three
        ''' remarks in black on white follow it.
        ''' </summary>
        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim html As GH_HtmlFormatter = New GH_HtmlFormatter(Me) With {
                .Title = "Circle parameter",
                .Description = "Represents a collection of Circle primitives. Circles are stored as parametric (non-nurbs) curves internally and " &
                    "can thus not be linked to circular curve objects in the Rhino model since circles in Rhino are not guaranteed to remain circles; both linear " &
                    "transforms and morphs might turn them into ellipses or nurbs curves. <BR> " &
                    "<BR> " & System.Environment.NewLine &
                    "Circle parameters are capable of storing persistent data. You can set the persistent records through the parameter menu.",
                .ContactURI = "https://forum.example/"
            }

            html.AddRemark(
                "Circles always have a domain from zero to two times pi (0.0 ~ 2.0*Pi).", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

            html.AddRemark(
                "Circles can instantiate themselves from other parametric circles and from circular curves. Although Circle parameters do not accept Rhino " &
                "object references, they are able to recognize circular nurbs curves when they are offered as input. This means you can sometimes feed circles through " &
                "components that accept and output curve geometry and still end up with valid circles on the other end.",
                GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

            html.AddRemark(
                "If confronted with uncastable data, the parameter will contain an error message for each failed conversion",
                GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

            Return html.HtmlFormat()
        End Function

#Region "preview components"
        Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
            Get
                Return m_hidden
            End Get
            Set(value As Boolean)
                m_hidden = value
            End Set
        End Property

        Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
            Get
                ' Recomputed from the current circles on every read.
                Return Preview_ComputeClippingBox()
            End Get
        End Property
        ''' <summary>
        ''' Empty because circles have no surface to shade; DrawViewportWires does all the drawing.
        ''' </summary>
        Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
        End Sub
        Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
            Preview_DrawWires(args)
        End Sub

#End Region

#Region "bake"
        Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
            Get
                ' Baking is offered only when m_data has content.
                Return Not m_data.IsEmpty
            End Get
        End Property
        Public Sub BakeGeometry(doc As RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            ' Forwards with Nothing attributes to the overload that does the work.
            BakeGeometry(doc, Nothing, obj_ids)
        End Sub
        Public Sub BakeGeometry(doc As RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            Dim bo As New Grasshopper.Kernel.GH_BakeUtility(OnPingDocument())
            ' Bakes m_data into doc with att, then appends the new ids to obj_ids without clearing
            ' the list.
            bo.BakeObjects(Me.m_data, att, doc)
            obj_ids.AddRange(bo.BakedIds)
        End Sub
#End Region

#Region "rcp"

        ''' <summary>
        ''' Returns a new GH_PersistentParamPublishProxy wrapping this parameter as its RemotePanel
        ''' item; a fresh proxy is made on each call.
        ''' </summary>
        Public Function PublishRcpItem() As Grasshopper.GUI.RemotePanel.IRcpItem Implements IRcpAwareObject.PublishRcpItem
            Return New GH_PersistentParamPublishProxy(Me)
        End Function

#End Region

#Region "properties"
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                ' The type identifier is a fixed literal and must not change.
                Return New Guid("{D1028C72-FF86-4057-9EB0-36C687A4D98C}")
            End Get
        End Property

#End Region
    End Class

End Namespace
