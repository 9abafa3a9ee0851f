' Holds Rhino planes as GH_Plane, keeps them as persistent data, previews them as wires and bakes
' them into a Rhino document. PreferredCast wraps raw Plane structures, and the prompt methods go
' through the plane getters. The wire preview walks every branch of m_data and draws each valid
' plane in the selected or the normal wire colour. It draws nothing when the tree is empty or the
' object is locked. PlaneThroughBox is a separate shared helper that turns a plane and a bounding
' box into a finite plane surface covering the box.
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports System.Drawing
Imports System.Windows.Forms
Imports Rhino.Geometry
Imports Rhino

Namespace Grasshopper.Kernel.Parameters

    ''' <summary>
    ''' Represents a Plane Parameter.
    ''' </summary>
    Public Class Param_Plane
        Inherits GH_PersistentParam(Of GH_Plane)
        Implements IGH_PreviewObject, IGH_BakeAwareObject

        ''' <summary>
        ''' Initializes a new instance of the Plane Param class.
        ''' </summary>
        Public Sub New()
            ' The five strings are passed in this order: name, nickname, description, category and
            ' subcategory.
            MyBase.New(New GH_InstanceDescription("Plane", "Pln", "Represents a collection of 3D Planes", "Params", "Geometry"))
        End Sub
        Protected Overrides Function InstantiateT() As GH_Plane
            Return New GH_Plane
        End Function
        Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Plane
            ' Only a Plane structure is wrapped here. Any other input returns Nothing from this
            ' method.
            If TypeOf data Is Plane Then Return New GH_Plane(DirectCast(data, Plane))
            Return Nothing
        End Function
        ''' <summary>
        ''' Asks the user for a single plane through the plane getter. A Nothing result becomes
        ''' cancel.
        ''' </summary>
        Protected Overrides Function Prompt_Singular(ByRef value As GH_Plane) As GH_GetterResult
            value = Getters.GH_PlaneGetter.GetPlane()
            If value Is Nothing Then Return GH_GetterResult.cancel
            Return GH_GetterResult.success
        End Function
        ''' <summary>
        ''' A list that is either Nothing or empty counts as cancel, so success always means at
        ''' least one plane.
        ''' </summary>
        Protected Overrides Function Prompt_Plural(ByRef values As Generic.List(Of GH_Plane)) As GH_GetterResult
            values = Getters.GH_PlaneGetter.GetPlanes()
            If (values Is Nothing) OrElse (values.Count = 0) Then Return GH_GetterResult.cancel
            Return GH_GetterResult.success
        End Function

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.secondary
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_Plane_24x24
            End Get
        End Property

        ''' <summary>
        ''' Fills an HTML formatter with a title, a description and remarks about preview size and
        ''' casting, then returns the page text.
        ''' </summary>
        Protected Friend Overrides Function HtmlHelp_Source() As String
            Dim H As GUI.HTML.GH_HtmlFormatter = New GUI.HTML.GH_HtmlFormatter(Me)
            H.Title = "Plane parameter"
            H.Description = "Represents a collection of Plane primitives. Planes are defined by an " & _
                            "origin point and three axis vectors. They represent local coordinate-systems " & _
                            "which are often used in transformation operations. <BR> " & Global_Proc.lf & _
                          "Plane parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
            H.ContactURI = "author@example.com"
            H.AddRemark("Planes are previewed as small C-plane grid systems. The extent of these grids is always 1.0 in each direction, " & _
                        "which could mean that the preview is far too small or way too big for your purposes. " & _
                        "At present, there is no way to adjust the size of the preview widgets.", _
                        GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            H.AddRemark("Planes can instantiate themselves from a number of different data types. Anything that can be represented " & _
                        "by a point can also be represented by a plane." & _
                        "When confronted with point data (p), a new plane parallel to the World XY plane is created " & _
                        "with the origin at (p). Planes can also be instantiated from planar curves and surfaces.", _
                        GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            H.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", _
                        GUI.HTML.GH_HtmlFormatterPalette.Black, GUI.HTML.GH_HtmlFormatterPalette.White)
            Return H.HtmlFormat
        End Function

#Region "Preview handing"
        ''' <summary>
        ''' Backing field for Hidden. It starts as False, so a new parameter is not hidden.
        ''' </summary>
        Private m_hidden As Boolean = False
        Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
            Get
                Return m_hidden
            End Get
            Set(ByVal value As Boolean)
                m_hidden = value
            End Set
        End Property
        Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
            Get
                Return True
            End Get
        End Property
        ''' <summary>
        ''' The preview bounds come from a base-class helper that works from the current data.
        ''' </summary>
        Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
            Get
                Return Preview_ComputeClippingBox()
            End Get
        End Property
        ''' <summary>
        ''' Draws nothing, so planes have no shaded preview; only the wire pass shows them.
        ''' </summary>
        Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
        End Sub
        Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
            ' Returns early when there is nothing to draw or the object is locked, so neither case
            ' draws any wires.
            If (m_data.IsEmpty = True) Then Return
            If (Me.Locked = True) Then Return
            Dim col As Color
            ' The colour follows the selection state of the top-level attributes rather than the
            ' attributes of this parameter itself.
            If (Me.Attributes.GetTopLevel.Selected = True) Then
                col = args.WireColour_Selected
            Else
                col = args.WireColour
            End If
            ' Visits every branch and every item. Null planes and invalid planes are skipped
            ' without any message.
            For Each br As List(Of GH_Plane) In m_data.Branches
                For Each item As GH_Plane In br
                    If (item Is Nothing) Then Continue For
                    If (item.IsValid = False) Then Continue For
                    item.DrawViewportWires(args.Viewport, args.Display, col, args.DefaultCurveThickness)
                Next
            Next
        End Sub
#End Region

#Region "IBakeAwareObject"
        ''' <summary>
        ''' Bakes all geometry in this object to a Rhino DocumentObject.
        ''' </summary>
        ''' <param name="doc"></param>
        ''' <param name="obj_ids">Identifiers of new objects.</param>
        Public Overloads Sub BakeGeometry(doc As RhinoDoc, obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            ' Passing Nothing for the attributes makes the full overload use the document's
            ' default attributes.
            BakeGeometry(doc, Nothing, obj_ids)
        End Sub
        ''' <summary>
        ''' Bakes the geometry to a Rhino DocumentObject.
        ''' </summary>
        ''' <param name="doc"></param>
        ''' <param name="att">Blueprint attributes to use when baking.</param>
        ''' <param name="obj_ids">Identifiers of new objects.</param>
        Public Overloads Sub BakeGeometry(doc As RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As System.Collections.Generic.List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
            ' When no blueprint attributes are given, the document's default attributes are used.
            If IsNothing(att) Then att = doc.CreateDefaultAttributes

            ' Reused for every item and only added to obj_ids after a successful bake.
            Dim rh_obj_guid As Guid
            ' Each item in m_data is treated as IGH_BakeAwareData. Null items are skipped, and
            ' only successful bakes add an id.
            For Each obj As IGH_BakeAwareData In m_data
                If obj Is Nothing Then Continue For
                If (obj.BakeGeometry(doc, att, rh_obj_guid)) Then
                    obj_ids.Add(rh_obj_guid)
                End If
            Next
        End Sub
        ''' <summary>
        ''' Gets a value indicating whether the geometry in this Parameter can be baked to a Rhino model.
        ''' </summary>
        Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
            Get
                ' The answer depends only on whether the data tree is empty; the items themselves
                ' are not checked.
                If (m_data.IsEmpty = True) Then Return False

                Return True
            End Get
        End Property
#End Region

        ''' <summary>
        ''' A fixed identifier for this parameter type. Anything keyed on it depends on it staying
        ''' the same.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{4F8984C4-7C7A-4d69-B0A2-183CBB330D20}")
            End Get
        End Property

        ''' <summary>
        ''' Projects the eight corners of the box onto the plane and takes the lowest and highest
        ''' plane coordinates among them. It then pads those ranges by 1.0 on each side to size the
        ''' surface. If either the plane or the box is invalid, it returns Nothing.
        ''' </summary>
        Public Shared Function PlaneThroughBox(ByVal P As Plane, ByVal B As BoundingBox) As PlaneSurface
            If Not P.IsValid Then Return Nothing
            If Not B.IsValid Then Return Nothing

            ' With an upper bound of 7, each array has 8 slots, one for each box corner. tt holds
            ' the first plane coordinate of each corner and uu holds the second.
            Dim tt(7) As Double
            Dim uu(7) As Double
            ' PointAt takes normalized parameters, so each combination of 0 and 1 on the three
            ' axes gives one corner of the box.
            P.ClosestParameter(B.PointAt(0.0, 0.0, 0.0), tt(0), uu(0))
            P.ClosestParameter(B.PointAt(1.0, 0.0, 0.0), tt(1), uu(1))
            P.ClosestParameter(B.PointAt(1.0, 1.0, 0.0), tt(2), uu(2))
            P.ClosestParameter(B.PointAt(0.0, 1.0, 0.0), tt(3), uu(3))
            P.ClosestParameter(B.PointAt(0.0, 0.0, 1.0), tt(4), uu(4))
            P.ClosestParameter(B.PointAt(1.0, 0.0, 1.0), tt(5), uu(5))
            P.ClosestParameter(B.PointAt(1.0, 1.0, 1.0), tt(6), uu(6))
            P.ClosestParameter(B.PointAt(0.0, 1.0, 1.0), tt(7), uu(7))
            ' The minimum starts at MaxValue and the maximum starts at MinValue, the most negative
            ' double, so the first corner sets both ends of each range.
            Dim tparam(1) As Double : tparam(0) = Double.MaxValue : tparam(1) = Double.MinValue
            Dim uparam(1) As Double : uparam(0) = Double.MaxValue : uparam(1) = Double.MinValue
            For i As Integer = 0 To 7
                tparam(0) = Math.Min(tparam(0), tt(i))
                tparam(1) = Math.Max(tparam(1), tt(i))
                uparam(0) = Math.Min(uparam(0), uu(i))
                uparam(1) = Math.Max(uparam(1), uu(i))
            Next

            ' Worked example: the World XY plane with a box from (0,0,0) to (2,3,5). The corners
            ' project to first coordinates 0 and 2 and second coordinates 0 and 3, so the surface
            ' gets the intervals [-1,3] and [-1,4].
            Dim surf As New PlaneSurface(P, New Interval(tparam(0) - 1.0, tparam(1) + 1.0), New Interval(uparam(0) - 1.0, uparam(1) + 1.0))
            Return surf
        End Function

    End Class
End Namespace
