' Grasshopper component that reads one mesh and one curve, turns the curve into a polyline and
' intersects that polyline with the mesh. It outputs the intersection points together with a face
' index for each point. Hidden exposure keeps it off the toolbar. Its ComponentGuid equals the
' UpgradeFrom value in Upgrade_MeshCurveIntersect, so placed copies can be swapped for the
' replacement component.
Imports Grasshopper.Kernel
Imports Rhino.Geometry
Imports Rhino.Geometry.Intersect

Namespace SurfaceComponents.MeshComponents
    Public Class Component_MeshCurveIntersect_OBSOLETE
        Inherits GH_Component

        Public Sub New()
            MyBase.New("Mesh | Curve", "MCX", "Mesh Curve intersection", "Intersect", "Physical")
        End Sub

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{19632848-4B95-4e5e-9E86-B79B47987A46}")
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
            Get
                Return My.Resources.MeshCurveIntersect_24x24
            End Get
        End Property
        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
            pManager.AddMeshParameter("Mesh", "M", "Mesh to intersect", GH_ParamAccess.item)
            pManager.AddCurveParameter("Curve", "C", "Curve to intersect with", GH_ParamAccess.item)
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
            pManager.AddPointParameter("Points", "X", "Intersection points", GH_ParamAccess.list)
            pManager.AddIntegerParameter("Faces", "F", "Intersection face index for each point", GH_ParamAccess.list)
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

            Dim mesh As Mesh = Nothing
            Dim curve As Curve = Nothing
            DA.GetData(0, mesh)
            DA.GetData(1, curve)

            ' If either input is missing, the method returns without setting any output, so both
            ' outputs stay empty.
            If mesh IsNot Nothing AndAlso curve IsNot Nothing Then
                Dim tempCurve As PolylineCurve
                Dim polyline As Polyline = Nothing

                ' A curve that already is an exact polyline is wrapped as it is. Other curves are
                ' approximated.
                If curve.TryGetPolyline(polyline) Then
                    tempCurve = New PolylineCurve(polyline)
                Else
                    ' The approximation uses one main segment per span and up to 100 sub-segments.
                    ' The document angle tolerance and absolute tolerance bound how far it may
                    ' deviate from the curve, and the start point is kept.
                    tempCurve = curve.ToPolyline(curve.SpanCount, 100, DocumentAngleTolerance(), DocumentTolerance(), 0, DocumentTolerance(), 0, 0, True)
                End If

                ' ToPolyline can fail and return Nothing, and the intersection call needs a real
                ' polyline.
                If tempCurve Is Nothing Then
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Curve could not be converted to a polyline")
                    Return
                End If

                Dim faceIndicesA As Integer() = Nothing
                ' faceIndicesA is filled by reference with one face index per returned point.
                Dim intersectionPts As Point3d() = Intersection.MeshPolyline(mesh, tempCurve, faceIndicesA)

                DA.SetDataList(0, intersectionPts)
                ' Both outputs are parallel lists, so item i of Faces belongs to item i of Points.
                DA.SetDataList(1, faceIndicesA)
            End If
        End Sub

    End Class
End Namespace
