' Defines the Box and Brep parameters, plus the attributes that let the user edit persistent boxes
' in the Rhino viewport with a gumball. Param_Box.CreateAttributes installs Param_BoxAttributes.
' Its GetGumballItems builds one gumball for each non-null persistent box, placed on that box's
' own plane. BoxGumball.OnMouseMove then rebuilds the box from the gumball frame and its scale
' grips on every mouse move, and writes the result straight into the stored GH_Box. Both parameter
' classes follow the same pattern: a casting hook for raw geometry, getters where null or empty
' means cancel, preview forwarded to base helpers, and baking through GH_BakeUtility. The Brep
' parameter also converts referenced extrusions and SubDs while keeping their reference ids.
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
    ''' Supplies gumball items for a Param_Box to the floating-geometry attribute base class. Each
    ''' item is tied to one persistent GH_Box.
    ''' </summary>
    Friend Class Param_BoxAttributes
        Inherits GH_FloatingGeometryParamAttributes(Of GH_Box)

        Sub New(param As Param_Box)
            MyBase.New(param)
        End Sub

        ''' <summary>
        ''' An iterator, so the gumballs are created lazily as the caller enumerates them. Only
        ''' PersistentData is used, and null entries are skipped.
        ''' </summary>
        Protected Overrides Iterator Function GetGumballItems() As IEnumerable(Of ItemGumball)
            ' If the owner is not a Param_Box, the method returns at once and the sequence is
            ' empty.
            Dim param = TryCast(Owner, Param_Box)
            If param Is Nothing Then Return

            For Each boxGoo In param.PersistentData.NonNulls
                ' The box's own plane becomes the gumball frame, so the gumball axes follow the
                ' box orientation rather than the world axes.
                Dim frame = boxGoo.Value.Plane
                ' Mapping the box from its frame to WorldXY gives a bounding box in local
                ' coordinates. For example, a box whose plane origin is (5,0,0) with an X domain
                ' of [-1,1] gives a bbox X range of [-1,1], not [4,6].
                Dim bbox = boxGoo.GetBoundingBox(Transform.PlaneToPlane(frame, Plane.WorldXY))
                Dim gbObj = New Rhino.UI.Gumball.GumballObject()
                ' The gumball is placed on the box frame and sized from those local extents, which
                ' OnMouseMove later reads back through the frame and its scale grips.
                gbObj.SetFromBoundingBox(frame, bbox)
                ' Each gumball wraps the stored goo itself rather than a copy, so edits change the
                ' persistent data in place.
                Yield New BoxGumball(boxGoo, gbObj)
            Next
        End Function

        ''' <summary>
        ''' A gumball bound to one GH_Box; OnMouseMove overwrites that goo's Value.
        ''' </summary>
        Protected Class BoxGumball
            Inherits ItemGumball

            ''' <summary>
            ''' Sets Settings when the type is first used: rotation about all three axes, scaling on
            ''' all three axes, planar translation only in XY, and no menu or relocation. Radius is
            ''' set to 50.
            ''' </summary>
            Shared Sub New()
                Settings = New Rhino.UI.Gumball.GumballAppearanceSettings With {
                    .MenuEnabled = False,
                    .RotateXEnabled = True,
                    .RotateYEnabled = True,
                    .RotateZEnabled = True,
                    .ScaleXEnabled = True,
                    .ScaleYEnabled = True,
                    .ScaleZEnabled = True,
                    .TranslateXYEnabled = True,
                    .TranslateYZEnabled = False,
                    .TranslateZXEnabled = False,
                    .RelocateEnabled = False,
                    .Radius = 50}
            End Sub

            Public Sub New(value As GH_Box, gumball As Rhino.UI.Gumball.GumballObject)
                MyBase.New(value, gumball, Settings)
            End Sub

            ''' <summary>
            ''' Rebuilds the whole box from the current gumball state on each move, instead of
            ''' applying an incremental transform.
            ''' </summary>
            Public Overrides Function OnMouseMove(e As Rhino.UI.MouseCallbackEventArgs) As Boolean
                ' The reference id is cleared before the box is replaced, so an edited box is no
                ' longer tied to the id of a referenced object.
                Value.ReferenceID = Guid.Empty

                Dim frame = Conduit.Gumball.Frame.Plane
                ' Each domain is symmetric about the frame origin and uses the scale grip distance
                ' on that axis as its half-width. For example, a grip distance of 3 on X gives
                ' [-3,3].
                Dim x = New Interval(-Conduit.Gumball.Frame.ScaleGripDistance.X, Conduit.Gumball.Frame.ScaleGripDistance.X)
                Dim y = New Interval(-Conduit.Gumball.Frame.ScaleGripDistance.Y, Conduit.Gumball.Frame.ScaleGripDistance.Y)
                Dim z = New Interval(-Conduit.Gumball.Frame.ScaleGripDistance.Z, Conduit.Gumball.Frame.ScaleGripDistance.Z)

                ' A negative grip distance gives a decreasing interval. For example, X = -2 gives
                ' [2,-2], which is made [-2,2], and the frame X axis is negated; the Plane
                ' constructor then computes a reversed normal from the new axes.
                If x.IsDecreasing Then
                    x.MakeIncreasing()
                    frame = New Plane(frame.Origin, -frame.XAxis, frame.YAxis)
                End If
                ' The checks run one after another, so this Y flip acts on a frame that the X
                ' check may already have changed. Negating Y also reverses the computed normal.
                If y.IsDecreasing Then
                    y.MakeIncreasing()
                    frame = New Plane(frame.Origin, frame.XAxis, -frame.YAxis)
                End If
                ' Both in-plane axes are negated here, which turns the frame half a turn about its
                ' normal while leaving the normal itself unchanged.
                If z.IsDecreasing Then
                    z.MakeIncreasing()
                    frame = New Plane(frame.Origin, -frame.XAxis, -frame.YAxis)
                End If


                ' Assigning Value.Value replaces the stored box with one built from the adjusted
                ' frame and the three increasing domains.
                Value.Value = New Box(frame, x, y, z)
                Return True
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Provides a Grasshopper Parameter to hold collections of Box primitives.
    ''' Also check out <see cref="GH_Box"/>.
    ''' </summary>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{79AA7F47-397C-4d3f-9761-AAF421BB7F5F}")>
    <ParameterAutocomplete(GH_ParameterSide.Output, "{DB7D83B1-2898-4ef9-9BE5-4E94B4E2048D}")>
    Public Class Param_Box
        Inherits GH_PersistentGeometryParam(Of GH_Box)
        Implements IGH_PreviewObject
        Implements IGH_BakeAwareObject
        Implements IGH_RenderAwareObject
        ''' <summary>
        ''' Backing field for Hidden; the constructor sets it to False, so preview starts enabled.
        ''' </summary>
        Private m_hidden As Boolean

        ''' <summary>
        ''' Initializes a new instance of the <see cref="Param_Box"/> class.
        ''' </summary>
        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Box", "Box", "Contains a collection of boxes", "Params", "Geometry"))
            m_hidden = False
        End Sub

        ''' <summary>
        ''' Installs Param_BoxAttributes in place of the default attributes, which gives this
        ''' parameter per-box gumball editing.
        ''' </summary>
        Public Overloads Overrides Sub CreateAttributes()
            m_attributes = New Param_BoxAttributes(Me)
        End Sub

        ''' <summary>
        ''' Gets an empty instance of the <see cref="GH_Box"/> class.
        ''' </summary>
        ''' <returns>A new instance of <see cref="GH_Box"/> class.</returns>
        Protected Overrides Function InstantiateT() As GH_Box
            Return New GH_Box()
        End Function

        ''' <summary>
        ''' Attempts to convert the entry to a Grasshopper Box primitive.
        ''' </summary>
        Protected Overrides Function PreferredCast(data As Object) As GH_Box
            ' Wraps a raw Rhino Box; every other type gets Nothing from this override.
            If TypeOf data Is Box Then
                Return New GH_Box(DirectCast(data, Box))
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' A Nothing result from the single-box getter is reported as cancel, and anything else as
        ''' success.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As GH_Box) As GH_GetterResult
            value = Getters.GH_BoxGetter.GetBox
            If value Is Nothing Then Return GH_GetterResult.cancel
            Return GH_GetterResult.success
        End Function

        Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Box)) As GH_GetterResult
            values = Getters.GH_BoxGetter.GetBoxes
            ' A null list and an empty list both count as cancel, so success always carries at
            ' least one box.
            If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
            Return GH_GetterResult.success
        End Function

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                ' Places the parameter in the tertiary exposure group.
                Return GH_Exposure.tertiary
            End Get
        End Property

        ''' <summary>
        ''' Gets the icon used to represent this component. Clients may call this, do not override.
        ''' </summary>
        Protected Overrides ReadOnly Property Icon As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Box_24x24
            End Get
        End Property

        ''' <summary>
        ''' Builds the help page from a title, a description and three remarks, each drawn in black
        ''' on white, and returns the formatted HTML.
        ''' </summary>
        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim html As GH_HtmlFormatter = New GH_HtmlFormatter(Me) With {
                .Title = "Box parameter",
                .Description = "Represents a collection of oriented Box geometry. Box parameters are capable of storing persistent data. You can " &
                    "set the persistent records through the parameter menu.",
                .ContactURI = "https://forum.example/"
            }

            html.AddRemark(
                "Box geometry is a primitive 3D data type. Unlike the ON_BoundingBox class in OpenNurbs, box primitives can have any orientation in " &
                "world space. A Box is defined by a Plane and three numeric domains.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

            html.AddRemark(
                "Box parameters accept data in multiple formats. When confronted with any kind of non-box geometry, the world boundingbox of that " &
                "geometry will be used to instantiate a new Box", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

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

        ''' <summary>
        ''' Always True, so the parameter always takes part in viewport preview.
        ''' </summary>
        Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
            Get
                ' Computed from the current data on every read, with no caching here.
                Return Preview_ComputeClippingBox()
            End Get
        End Property
        Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
            ' Mesh and wire drawing both forward the preview arguments unchanged to the base class
            ' helpers.
            Preview_DrawMeshes(args)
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
            ' Passes Nothing for the attributes, so all baking goes through the three-argument
            ' overload.
            BakeGeometry(doc, Nothing, obj_ids)
        End Sub
        ''' <summary>
        ''' GH_BakeUtility is bound to the owning document and bakes m_data into doc with att. Its
        ''' BakedIds are appended to obj_ids rather than replacing the list.
        ''' </summary>
        Public Sub BakeGeometry(doc As RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            Dim bo As New Grasshopper.Kernel.GH_BakeUtility(OnPingDocument())
            bo.BakeObjects(Me.m_data, att, doc)
            obj_ids.AddRange(bo.BakedIds)
        End Sub
#End Region

#Region "render"

        ''' <summary>
        ''' The interface member has an empty body and is hidden and marked obsolete, so it
        ''' contributes no render geometry.
        ''' </summary>
        <Obsolete()>
        <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
        Public Sub AppendRenderGeometry(args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry
        End Sub

#End Region

#Region "properties"
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                ' A fixed identifier for this parameter type, rebuilt from the same literal on
                ' every read; it must not change.
                Return New Guid("{C9482DB6-BEA9-448d-98FF-FED6D69A8EFC}")
            End Get
        End Property
#End Region
    End Class

    ''' <summary>
    ''' Provides a Grasshopper Parameter to hold a collection of Brep geometries.
    ''' Also refer to <see cref="GH_Brep"/>.
    ''' </summary>
    Public Class Param_Brep
        Inherits GH_PersistentGeometryParam(Of GH_Brep)
        Implements IGH_PreviewObject
        Implements IGH_BakeAwareObject
        Implements IGH_RenderAwareObject
        ''' <summary>
        ''' Backing field for Hidden; the constructor sets it to False, so Brep preview starts
        ''' enabled.
        ''' </summary>
        Private m_hidden As Boolean

        ''' <summary>
        ''' Initializes a new instance of the <see cref="Param_Brep"/> class.
        ''' </summary>
        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Brep", "Brep", "Contains a collection of Breps (Boundary REPresentations)", "Params", "Geometry"))
            m_hidden = False
        End Sub

        ''' <summary>
        ''' Gets an empty instance of the <see cref="GH_Brep"/> class.
        ''' </summary>
        ''' <returns>A new instance of <see cref="GH_Brep"/> class.</returns>
        Protected Overrides Function InstantiateT() As GH_Brep
            ' Produces an empty GH_Brep for the base class to fill.
            Return New GH_Brep()
        End Function

        ''' <summary>
        ''' Attempts to convert the entry to a Grasshopper Brep primitive.
        ''' </summary>
        Protected Overrides Function PreferredCast(data As Object) As GH_Brep
            ' Cases are tried in order. A raw Brep is wrapped directly. A GH_Extrusion or GH_SubD
            ' is converted only when it references a Rhino object. Extrusions and SubDs that are
            ' not referenced, and every other type, fall through to the final Nothing.
            If TypeOf data Is Brep Then
                Return New GH_Brep(DirectCast(data, Brep))
            End If

            If TypeOf data Is GH_Extrusion Then
                Dim extrusion = DirectCast(data, GH_Extrusion)
                If extrusion.IsReferencedGeometry Then
                    Dim ghBrep As GH_Brep = Nothing
                    ' The conversion uses the secondary level, and the source's ReferenceID is
                    ' copied only when it succeeds. ghBrep is returned either way, so a failed
                    ' conversion gives back whatever the call left in it.
                    If GH_Convert.ToGHBrep(data, GH_Conversion.Secondary, ghBrep) Then
                        ghBrep.ReferenceID = extrusion.ReferenceID
                    End If
                    Return ghBrep
                End If
            End If

            If TypeOf data Is GH_SubD Then
                Dim subD = DirectCast(data, GH_SubD)
                If subD.IsReferencedGeometry Then
                    Dim ghBrep As GH_Brep = Nothing
                    ' Same handling as for extrusions: a successful conversion keeps the SubD's
                    ' reference id, so the brep still points at the same document object.
                    If GH_Convert.ToGHBrep(data, GH_Conversion.Secondary, ghBrep) Then
                        ghBrep.ReferenceID = subD.ReferenceID
                    End If
                    Return ghBrep
                End If
            End If

            Return Nothing
        End Function

        Protected Overrides Function Prompt_Singular(ByRef value As GH_Brep) As GH_GetterResult
            value = Getters.GH_BrepGetter.GetBrep
            ' Nothing from the Brep getter means cancel.
            If value Is Nothing Then Return GH_GetterResult.cancel
            Return GH_GetterResult.success
        End Function

        Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Brep)) As GH_GetterResult
            values = Getters.GH_BrepGetter.GetBreps
            ' A null list and an empty list both count as cancel.
            If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
            Return GH_GetterResult.success
        End Function
        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.tertiary
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Brep_24x24
            End Get
        End Property

        ''' <summary>
        ''' The description embeds an HTML anchor, and three remarks follow in black on white.
        ''' </summary>
        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim html As GH_HtmlFormatter = New GH_HtmlFormatter(Me) With {
                .Title = "Brep parameter",
                .Description = "Represents a collection of <a/ href=""http://en.wikipedia.org/wiki/Boundary_representation"" target=""_blank"">Brep geometry</a>. Brep stands for 'Boundary REPresentation' and " &
                    "all surfaces and polysurfaces in Rhino are Breps. If a Brep has only one face, it is considered a surface in Grasshopper.",
                .ContactURI = "https://forum.example/"
            }

            html.AddRemark(
                "Brep data can either be inherited from other components inside the Grasshopper Network, or they can be referenced objects in the " &
                "Rhino model. If you reference an existing (Poly)Surface, this Grasshopper Network becomes dependent to your current Rhino model.",
                GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

            html.AddRemark(
                "Brep geometry can instantiate itself from other Breps, Surfaces, Spheres and Boxes.",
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
                ' Recomputed from the current Brep data on every read.
                Return Preview_ComputeClippingBox()
            End Get
        End Property
        Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
            Preview_DrawMeshes(args)
        End Sub
        Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
            Preview_DrawWires(args)
        End Sub

        <Obsolete()>
        <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)>
        Public Sub AppendRenderGeometry(args As GH_RenderArgs) Implements IGH_RenderAwareObject.AppendRenderGeometry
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
            ' Bakes m_data into doc through a helper bound to the owning document, then appends
            ' its ids to obj_ids.
            bo.BakeObjects(Me.m_data, att, doc)
            obj_ids.AddRange(bo.BakedIds)
        End Sub
#End Region

#Region "properties"
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                ' A fixed type identifier, returned fresh on each read; it must stay constant.
                Return New Guid("{919E146F-30AE-4aae-BE34-4D72F555E7DA}")
            End Get
        End Property
#End Region
    End Class
End Namespace
