' Grasshopper components that build boxes: bounding boxes around geometry, a box centred on a
' plane, a box from three domains on a plane, and a box from two corner points. Each class
' registers its inputs and outputs. SolveInstance then reads the inputs through IGH_DataAccess,
' returns with no output when a value is missing or invalid, and writes the boxes back. The
' bounding-box classes differ in input shape: a single item, a list with a Union input, a list
' with Union plus an orientation plane, and a list plus plane whose union mode is a stored menu
' flag. Four of the classes report hidden exposure and stay reachable only through their GUIDs.
Imports System
Imports System.Drawing
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports System.Windows.Forms
Imports System.Linq

Namespace SurfaceComponents.SurfaceComponents

    ''' <summary>
    ''' Outputs the world-aligned bounding box of one geometry item per solution.
    ''' </summary>
    Public Class Component_BoundingBox_OBSOLETE : Inherits GH_Component

        Public Sub New()
            MyBase.New("Bounding Box [OBSOLETE]", "BBox", "Solve world oriented geometry bounding boxes.", "Surface", "Primitive")
        End Sub

        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                ' Hidden exposure keeps the component off the toolbar panels, while documents that
                ' reference its GUID can still create it.
                Return Grasshopper.Kernel.GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides Sub RegisterInputParams(ByVal pManager As Kernel.GH_Component.GH_InputParamManager)
            pManager.AddGeometryParameter("Content", "C", "Geometry to contain", GH_ParamAccess.item)

        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As Kernel.GH_Component.GH_OutputParamManager)
            pManager.AddBoxParameter("Box", "B", "World aligned bounding box", GH_ParamAccess.item)
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As Kernel.IGH_DataAccess)
            Dim goo As IGH_GeometricGoo = Nothing
            ' A missing or invalid input ends the solution silently; only a bounding box that
            ' cannot be computed raises a warning.
            If (Not DA.GetData(0, goo)) Then Return
            If (Not goo.IsValid) Then Return
            Dim bbox = goo.Boundingbox
            If (bbox.IsValid) Then
                Dim ghBox As New GH_Box(bbox)
                DA.SetData(0, ghBox)
            Else
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Bounding box for GH_Geometry could not be calculated")
                Exit Sub
            End If
        End Sub

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                ' The GUID identifies this component in saved documents, so changing it would
                ' break existing files.
                Return New Guid("{9D375779-649D-49f1-BAAF-04560A51CD3D}")
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_BoundingBox
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Takes a whole list of geometry and either boxes each item or merges them all into one
    ''' world-aligned box, depending on the Union input.
    ''' </summary>
    Public Class Component_BoundingBox_OBSOLETEASWELL : Inherits GH_Component

        Public Sub New()
            MyBase.New("Bounding Box", "BBox", "Solve world oriented geometry bounding boxes.", "Surface", "Primitive")
        End Sub

        Protected Overrides Sub RegisterInputParams(ByVal pManager As Kernel.GH_Component.GH_InputParamManager)
            pManager.AddGeometryParameter("Content", "C", "Geometry to contain", GH_ParamAccess.list)
            pManager.AddBooleanParameter("Union", "U", "Create a single unified box for all objects", GH_ParamAccess.item, False)
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As Kernel.GH_Component.GH_OutputParamManager)
            pManager.AddBoxParameter("Box", "B", "World aligned bounding box", GH_ParamAccess.list)
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As Kernel.IGH_DataAccess)
            Dim list As New List(Of IGH_GeometricGoo)
            If (Not DA.GetDataList(0, list)) Then Return
            ' An empty list produces no output at all.
            If (list.Count = 0) Then Return

            Dim union = False
            If Not DA.GetData(1, union) Then Return

            If (union) Then

                Dim bbox = New Rhino.Geometry.BoundingBox()
                ' Starting from Empty lets the first valid item set the extents, and later items
                ' only grow them; the value assigned by New is replaced at once.
                bbox = BoundingBox.Empty

                For Each goo In list
                    ' Null items are skipped without a message, while items with an invalid box
                    ' warn once each and the loop carries on.
                    If (goo Is Nothing) Then Continue For
                    Dim subbbox = goo.Boundingbox
                    If (Not subbbox.IsValid) Then
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Bounding box for GH_Geometry could not be calculated")
                        Continue For
                    End If
                    ' Union grows bbox to contain subbbox, for example (0,0,0)-(1,1,1) joined with
                    ' (2,-1,0)-(3,0,1) gives (0,-1,0)-(3,1,1).
                    bbox.Union(subbbox)
                Next
                ' The merged box is wrapped in a one-element array because the output has list
                ' access.
                DA.SetDataList(0, {bbox})

            Else
                ' In per-object mode, null and invalid items are dropped, so an output index need
                ' not match the input index it came from.
                Dim ghBoxes As New List(Of GH_Box)
                For Each goo In list
                    If (goo Is Nothing) Then Continue For
                    Dim bbox = goo.Boundingbox
                    If (Not bbox.IsValid) Then
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Bounding box for GH_Geometry could not be calculated")
                        Continue For
                    End If
                    ghBoxes.Add(New GH_Box(bbox))
                Next
                DA.SetDataList(0, ghBoxes)
            End If
        End Sub

        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                Return Grasshopper.Kernel.GH_Exposure.hidden
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{6AA8DA2E-6F25-4585-8B37-AA44609BEB46}")
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_BoundingBox
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Adds an orientation plane: boxes are measured along the plane's axes and output both placed
    ''' in the world and in plane coordinates.
    ''' </summary>
    Public Class Component_BoundingBox_OBSOLETETOOCANTGETTHISONERIGHT : Inherits GH_Component

        Public Sub New()
            MyBase.New("Bounding Box", "BBox", "Solve oriented geometry bounding boxes.", "Surface", "Primitive")
        End Sub

        Protected Overrides Sub RegisterInputParams(ByVal pManager As Kernel.GH_Component.GH_InputParamManager)
            pManager.AddGeometryParameter("Content", "C", "Geometry to contain", GH_ParamAccess.list)
            pManager.AddBooleanParameter("Union", "U", "Create a single unified box for all objects", GH_ParamAccess.item, False)

            pManager.AddPlaneParameter("Plane", "P", "BoundingBox orientation plane", GH_ParamAccess.item, Plane.WorldXY)
            ' Hiding the plane parameter turns off its viewport preview only; the input still
            ' takes part in the solution.
            pManager.HideParameter(2)
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As Kernel.GH_Component.GH_OutputParamManager)
            pManager.AddBoxParameter("Box", "B", "Aligned bounding box in world coordinates", GH_ParamAccess.list)
            pManager.AddBoxParameter("Box", "B", "Bounding box in orientation plane coordinates", GH_ParamAccess.list)
            pManager.HideParameter(1)
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As Kernel.IGH_DataAccess)
            Dim list As New List(Of IGH_GeometricGoo)
            If (Not DA.GetDataList(0, list)) Then Return
            If (list.Count = 0) Then Return

            Dim union = False
            If Not DA.GetData(1, union) Then Return

            Dim P As Plane = Plane.WorldXY
            If (Not DA.GetData(2, P)) Then Return
            ' An invalid plane cannot define a basis change, so the solution stops before any
            ' transform is built.
            If (Not P.IsValid) Then Return

            ' X re-expresses the geometry in the coordinates of P, so an axis-aligned box of the
            ' transformed geometry measures extents along P's own axes.
            Dim X = Transform.ChangeBasis(Plane.WorldXY, P)

            Dim bboxes As New List(Of BoundingBox)
            For i = 0 To list.Count - 1
                ' A null item still adds an Unset entry, which keeps bboxes index-aligned with the
                ' input list for the per-object outputs.
                If list(i) Is Nothing Then
                    bboxes.Add(BoundingBox.Unset)
                Else
                    bboxes.Add(list(i).GetBoundingBox(X))
                End If
            Next i

            If (union) Then

                Dim bbox = New Rhino.Geometry.BoundingBox()
                bbox = BoundingBox.Empty

                For Each subbbox In bboxes
                    ' Unset entries from null items fail IsValid and so never enter the union.
                    If (subbbox.IsValid) Then bbox.Union(subbbox)
                Next

                ' The plane-local extents become intervals on P. For example, with P at origin
                ' (10,0,0) and local X from 0 to 2, the box spans 10 to 12 along P's X axis in the
                ' world.
                Dim S = New Box(P, New Interval(bbox.Min.X, bbox.Max.X), New Interval(bbox.Min.Y, bbox.Max.Y), New Interval(bbox.Min.Z, bbox.Max.Z))
                DA.SetDataList(0, {S})
                ' The second output is the same box left in plane coordinates, as a BoundingBox.
                DA.SetDataList(1, {bbox})

            Else
                Dim S As New List(Of Box)
                For i = 0 To bboxes.Count - 1
                    Dim bbox = bboxes(i)
                    If (bbox.IsValid) Then
                        Dim b = New Box(P, New Interval(bbox.Min.X, bboxes(i).Max.X), New Interval(bboxes(i).Min.Y, bboxes(i).Max.Y), New Interval(bboxes(i).Min.Z, bboxes(i).Max.Z))
                        S.Add(b)
                    Else
                        ' An Unset box stands in for each invalid entry, so both outputs keep the
                        ' same positions as the input.
                        S.Add(Box.Unset)
                    End If
                Next i

                DA.SetDataList(0, S)
                DA.SetDataList(1, bboxes)

            End If

        End Sub

        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                Return Grasshopper.Kernel.GH_Exposure.hidden
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{87DF35C8-6E1D-4e2a-821A-7C1066714409}")
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_BoundingBox
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The current bounding-box component: union mode is a persistent "UnionBox" value, toggled
    ''' from the context menu instead of being an input.
    ''' </summary>
    Public Class Component_BoundingBox : Inherits GH_Component

        Public Sub New()
            MyBase.New("Bounding Box", "BBox", "Solve oriented geometry bounding boxes.", "Surface", "Primitive")
            ' Running ValuesChanged here makes the message and output access match the stored flag
            ' from the start; the default False gives "Per Object" with list outputs.
            ValuesChanged()
        End Sub

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_BoundingBox
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                Return Grasshopper.Kernel.GH_Exposure.primary
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{0BB3D234-9097-45db-9998-621639C87D3B}")
            End Get
        End Property

        Protected Overrides Sub RegisterInputParams(ByVal pManager As Kernel.GH_Component.GH_InputParamManager)
            pManager.AddGeometryParameter("Content", "C", "Geometry to contain", GH_ParamAccess.list)
            pManager.AddPlaneParameter("Plane", "P", "BoundingBox orientation plane", GH_ParamAccess.item, Plane.WorldXY)
            ' Only the plane's preview is hidden; it still orients the boxes.
            pManager.HideParameter(1)
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As Kernel.GH_Component.GH_OutputParamManager)
            pManager.AddBoxParameter("Box", "B", "Aligned bounding box in world coordinates", GH_ParamAccess.list)
            pManager.AddBoxParameter("Box", "B", "Bounding box in orientation plane coordinates", GH_ParamAccess.list)
            pManager.HideParameter(1)
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As Kernel.IGH_DataAccess)
            Dim list As New List(Of IGH_GeometricGoo)
            If (Not DA.GetDataList(0, list)) Then Return
            If (list.Count = 0) Then Return

            Dim P As Plane = Plane.WorldXY
            If (Not DA.GetData(1, P)) Then Return
            If (Not P.IsValid) Then Return

            ' As in the earlier oriented version, this transform maps geometry into P's
            ' coordinates before it is boxed.
            Dim X = Transform.ChangeBasis(Plane.WorldXY, P)

            'If unifying, no need to hold the individual bounding boxes.
            If (Me.GetValue("UnionBox", False)) Then

                Dim bbox = BoundingBox.Empty
                For i = 0 To list.Count - 1

                    ' Null items are skipped; each remaining item's plane-local box is merged into
                    ' bbox.
                    If (list(i) Is Nothing) Then Continue For
                    Dim subbbox = list(i).GetBoundingBox(X)
                    bbox.Union(subbbox)
                Next
                ' If no item gave a valid box, the solution ends with no output.
                If (Not bbox.IsValid) Then Exit Sub
                Dim S = New Box(P, New Interval(bbox.Min.X, bbox.Max.X), New Interval(bbox.Min.Y, bbox.Max.Y), New Interval(bbox.Min.Z, bbox.Max.Z))
                ' SetData matches the item access that ValuesChanged assigns to both outputs in
                ' union mode.
                DA.SetData(0, S)
                DA.SetData(1, bbox)

            Else
                Dim S As New List(Of Box)
                Dim bboxes As New List(Of Box)
                For i = 0 To list.Count - 1
                    If (list(i) Is Nothing) Then
                        ' Null items yield an Unset pair, so both output lists stay aligned with
                        ' the input list.
                        S.Add(Box.Unset)
                        bboxes.Add(Box.Unset)
                        Continue For
                    End If
                    Dim bbox = list(i).GetBoundingBox(X)
                    ' The world output is the plane-local extents placed back on P.
                    Dim b = New Box(P, New Interval(bbox.Min.X, bbox.Max.X), New Interval(bbox.Min.Y, bbox.Max.Y), New Interval(bbox.Min.Z, bbox.Max.Z))
                    S.Add(b)
                    ' The second output wraps the plane-local BoundingBox as a Box so both lists
                    ' share one type.
                    bboxes.Add(New Box(bbox))
                Next i
                DA.SetDataList(0, S)
                DA.SetDataList(1, bboxes)
            End If
        End Sub

        Protected Overrides Sub AppendAdditionalComponentMenuItems(menu As System.Windows.Forms.ToolStripDropDown)
            ' The menu item's check mark reflects the stored flag each time the menu is built.
            Dim item = Grasshopper.Kernel.GH_DocumentObject.Menu_AppendItem(menu, "Union Box", New EventHandler(AddressOf Menu_UnionBoxClicked), True, Me.GetValue("UnionBox", False))
            item.ToolTipText = "When checked, a single box for all items in each list is returned"
        End Sub


        Private Sub Menu_UnionBoxClicked(sender As Object, e As EventArgs)
            ' Flips the stored flag; the default False is used when no value has been saved yet.
            Me.SetValue("UnionBox", Not Me.GetValue("UnionBox", False))
            ' Expiring with recompute set to True reruns SolveInstance under the new mode.
            ExpireSolution(True)
        End Sub

        ''' <summary>
        ''' Keeps the component message and the access of both outputs in step with the UnionBox
        ''' flag, so union mode gives item outputs and per-object mode gives list outputs.
        ''' </summary>
        Protected Overrides Sub ValuesChanged()

            If (Me.GetValue("UnionBox", False)) Then
                Message = "Union Box"
                Params.Output(0).Access = GH_ParamAccess.item
                Params.Output(1).Access = GH_ParamAccess.item
            Else
                Message = "Per Object"
                Params.Output(0).Access = GH_ParamAccess.list
                Params.Output(1).Access = GH_ParamAccess.list
            End If
            Exit Sub
        End Sub

    End Class

    ''' <summary>
    ''' Builds a box on a base plane whose extents run symmetrically about the plane origin along
    ''' each axis.
    ''' </summary>
    Public Class Component_CenterBox : Inherits GH_Component

        Public Sub New()
            MyBase.New("Center Box", "Box", "Create a box centered on a plane.", "Surface", "Primitive")
        End Sub

        Protected Overrides Sub RegisterInputParams(ByVal pManager As Kernel.GH_Component.GH_InputParamManager)
            pManager.AddPlaneParameter("Base", "B", "Base plane", GH_ParamAccess.item, Plane.WorldXY)
            pManager.AddNumberParameter("X", "X", "Size of box in {x} direction.", GH_ParamAccess.item, 1)
            pManager.AddNumberParameter("Y", "Y", "Size of box in {y} direction.", GH_ParamAccess.item, 1)
            pManager.AddNumberParameter("Z", "Z", "Size of box in {z} direction.", GH_ParamAccess.item, 1)
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As Kernel.GH_Component.GH_OutputParamManager)
            pManager.AddBoxParameter("Box", "B", "Resulting box", GH_ParamAccess.item)
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As Kernel.IGH_DataAccess)
            Dim p As Plane = Plane.Unset
            ' NaN starting values would fail IsValidDouble if they were ever left unchanged.
            Dim x As Double = Double.NaN
            Dim y As Double = Double.NaN
            Dim z As Double = Double.NaN

            If Not DA.GetData(0, p) Then Exit Sub
            If Not DA.GetData(1, x) Then Exit Sub
            If Not DA.GetData(2, y) Then Exit Sub
            If Not DA.GetData(3, z) Then Exit Sub

            ' Each input must pass its own check; any failure ends the solution without output.
            If Not p.IsValid Then Exit Sub
            If Not Rhino.RhinoMath.IsValidDouble(x) Then Exit Sub
            If Not Rhino.RhinoMath.IsValidDouble(y) Then Exit Sub
            If Not Rhino.RhinoMath.IsValidDouble(z) Then Exit Sub

            ' Each value is used as a half-extent, so the defaults X=Y=Z=1 give intervals from -1
            ' to 1, a cube 2 units across centred on the plane origin.
            Dim b As New Box(p, New Interval(-x, x), New Interval(-y, y), New Interval(-z, z))

            DA.SetData(0, b)
        End Sub

        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                Return Grasshopper.Kernel.GH_Exposure.primary
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{28061AAE-04FB-4cb5-AC45-16F3B66BC0A4}")
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_PlaneBox
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Builds a box from a base plane and three domains measured along the plane's axes.
    ''' </summary>
    Public Class Component_IntervalBox : Inherits GH_Component

        Public Sub New()
            MyBase.New("Domain Box", "Box", "Create a box defined by a base plane and size domains.", "Surface", "Primitive")
        End Sub

        Protected Overrides Sub RegisterInputParams(ByVal pManager As Kernel.GH_Component.GH_InputParamManager)
            pManager.AddPlaneParameter("Base", "B", "Base plane", GH_ParamAccess.item, Plane.WorldXY)
            pManager.AddIntervalParameter("X", "X", "Domain of the box in the {x} direction.", GH_ParamAccess.item, New Interval(-2, 2))
            pManager.AddIntervalParameter("Y", "Y", "Domain of the box in the {y} direction.", GH_ParamAccess.item, New Interval(-0.5, 0.5))
            ' With these defaults the box is 4 by 1 by 0.25 units, centred in X and Y, with its
            ' bottom face on the base plane.
            pManager.AddIntervalParameter("Z", "Z", "Domain of the box in the {z} direction.", GH_ParamAccess.item, New Interval(0, 0.25))
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As Kernel.GH_Component.GH_OutputParamManager)
            pManager.AddBoxParameter("Box", "B", "Resulting box", GH_ParamAccess.item)
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As Kernel.IGH_DataAccess)
            Dim p As Plane = Plane.Unset
            Dim xdom As Interval = Interval.Unset
            Dim ydom As Interval = Interval.Unset
            Dim zdom As Interval = Interval.Unset

            If Not DA.GetData(0, p) Then Exit Sub
            If Not DA.GetData(1, xdom) Then Exit Sub
            If Not DA.GetData(2, ydom) Then Exit Sub
            If Not DA.GetData(3, zdom) Then Exit Sub

            If Not p.IsValid Then Exit Sub
            ' Each domain must be valid before the box is built; one invalid domain ends the
            ' solution without output.
            If Not xdom.IsValid Then Exit Sub
            If Not ydom.IsValid Then Exit Sub
            If Not zdom.IsValid Then Exit Sub

            DA.SetData(0, New Box(p, xdom, ydom, zdom))
        End Sub

        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                ' Combining primary with obscure places the component in the primary section but
                ' only in the expanded view of the panel.
                Return Grasshopper.Kernel.GH_Exposure.primary Or Grasshopper.Kernel.GH_Exposure.obscure
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{79AA7F47-397C-4d3f-9761-AAF421BB7F5F}")
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_BoxInterval
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Makes a world-aligned box from two corner points.
    ''' </summary>
    Public Class Component_Box2Points_OBSOLETE : Inherits GH_Component

        Public Sub New()
            MyBase.New("Box 2Pt [OBSOLETE]", "Box", "Create a box defined by two points.", "Surface", "Primitive")
        End Sub

        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                Return Grasshopper.Kernel.GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides Sub RegisterInputParams(ByVal pManager As Kernel.GH_Component.GH_InputParamManager)
            pManager.AddPointParameter("Point A", "A", "First corner", GH_ParamAccess.item)
            pManager.AddPointParameter("Point B", "B", "Second corner", GH_ParamAccess.item)
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As Kernel.GH_Component.GH_OutputParamManager)
            pManager.AddBoxParameter("Box", "B", "Resulting box", GH_ParamAccess.item)
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As Kernel.IGH_DataAccess)
            Dim p0 As Point3d = Point3d.Unset
            Dim p1 As Point3d = Point3d.Unset

            If (Not DA.GetData(0, p0)) Then Return
            If (Not DA.GetData(1, p1)) Then Return
            ' Both corners must be valid points before the box is built.
            If (Not p0.IsValid) Then Exit Sub
            If (Not p1.IsValid) Then Exit Sub

            ' The box spans the per-coordinate minimum and maximum of the two points, for example
            ' A=(0,5,1) and B=(3,2,4) give (0,2,1)-(3,5,4); a BoundingBox is written to the Box
            ' output.
            DA.SetData(0, New BoundingBox(New Point3d() {p0, p1}))

        End Sub

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{9AEF6EB4-98C3-4b0e-B875-1A7CB1BB1038}")
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_Box2Pt
            End Get
        End Property

    End Class


End Namespace
