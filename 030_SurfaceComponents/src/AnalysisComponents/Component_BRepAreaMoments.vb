' Reports area, area centroid and second-order area moments for one geometry item per solve.
' SolveInstance reads the single geometry input and routes it by wrapper type to one of three
' helpers. When the wrapper is none of the known types, it falls back to Grasshopper conversions.
' Each helper checks its input, asks RhinoCommon's AreaMassProperties for the results and writes
' them to the seven outputs by index, so the registered output order and the SetData indices in
' the helpers must match. A failure leaves the outputs unset and adds a runtime error.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino.Geometry

Namespace SurfaceComponents.AnalysisComponents
    Public Class Component_BRepAreaMoments
        Inherits GH_Component

        Public Sub New()
            ' Registers the component under the Surface tab, in the Analysis panel; the second
            ' argument is the nickname shown on the canvas.
            MyBase.New("Area Moments", "AMoments", _
                "Solve area moments for breps, meshes and planar closed curves.", "Surface", "Analysis")
        End Sub

#Region "Input and output"

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            ' A generic geometry parameter lets breps, surfaces, meshes and curves all arrive
            ' through one input, and SolveInstance sorts them out.
            pManager.Register_GeometryParam("Geometry", "G", "Brep, mesh or planar closed curve for area computation")
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            pManager.Register_DoubleParam("Area", "A", "Area of geometry")
            pManager.Register_PointParam("Centroid", "C", "Area centroid of geometry")
            ' Each moment output is a vector whose X, Y and Z components are the values for axes
            ' through the centroid; outputs 2 to 6 are what each helper writes.
            pManager.Register_VectorParam("Inertia", "I", "Moments of inertia around the centroid")
            pManager.Register_VectorParam("Inertia (error)", "I±", "Errors on Moments of inertia")
            pManager.Register_VectorParam("Secondary", "S", "Secondary moments of inertia around the centroid")
            pManager.Register_VectorParam("Secondary (error)", "S±", "Errors on Secondary moments")
            pManager.Register_VectorParam("Gyration", "G", "Radii of gyration")
        End Sub

#End Region

#Region "Utilities"

        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
            Dim igh_geom As IGH_GeometricGoo = Nothing
            ' GetData returns False when the input holds no usable item, and then no output is set
            ' for this iteration.
            If Not DA.GetData(Of IGH_GeometricGoo)(0, igh_geom) Then Return

            If TypeOf igh_geom Is GH_Brep Then
                BrepArea(CType(igh_geom, GH_Brep).Value, DA)
            ElseIf TypeOf igh_geom Is GH_Surface Then
                BrepArea(CType(igh_geom, GH_Surface).Value, DA)
            ElseIf TypeOf igh_geom Is GH_Mesh Then
                MeshArea(CType(igh_geom, GH_Mesh).Value, DA)
            ElseIf TypeOf igh_geom Is GH_Curve Then
                CurveArea(CType(igh_geom, GH_Curve).Value, DA)
            ElseIf TypeOf igh_geom Is GH_Circle Then
                ' A circle value is a struct rather than a Curve object, so it is turned into a
                ' NURBS curve to reuse the curve path.
                CurveArea(CType(igh_geom, GH_Circle).Value.ToNurbsCurve(), DA)
            Else
                ' The fallback conversions run in the order brep, curve, mesh, and
                ' GH_Conversion.Both allows secondary conversions too. An item that converts to
                ' both a brep and a curve is therefore measured as a brep.
                Dim brep As Brep = Nothing
                If GH_Convert.ToBrep(igh_geom, brep, GH_Conversion.Both) Then
                    BrepArea(brep, DA)
                Else
                    Dim crv As Curve = Nothing
                    If GH_Convert.ToCurve(igh_geom, crv, GH_Conversion.Both) Then
                        CurveArea(crv, DA)
                    Else
                        Dim msh As Mesh = Nothing
                        If GH_Convert.ToMesh(igh_geom, msh, GH_Conversion.Both) Then
                            MeshArea(msh, DA)
                        Else
                            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Geometry could not be converted to a brep, a mesh or a curve")
                        End If
                    End If
                End If
            End If
        End Sub

        Private Sub BrepArea(ByVal brep As Brep, ByVal DA As IGH_DataAccess)
            ' A null value, such as an empty wrapper, ends the call silently with no message and
            ' no outputs.
            If brep Is Nothing Then Return
            Dim AMP As AreaMassProperties = AreaMassProperties.Compute(brep)
            ' Compute returns Nothing when RhinoCommon cannot solve the properties; the outputs
            ' then stay unset and only the error is reported.
            If AMP Is Nothing Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Brep area mass properties could not be solved.")
                Return
            Else
                DA.SetData(0, AMP.Area)
                DA.SetData(1, AMP.Centroid)
                DA.SetData(2, AMP.CentroidCoordinatesMomentsOfInertia)
                DA.SetData(3, AMP.CentroidCoordinatesMomentsOfInertiaError)
                DA.SetData(4, AMP.CentroidCoordinatesSecondMoments)
                DA.SetData(5, AMP.CentroidCoordinatesSecondMomentsError)
                DA.SetData(6, AMP.CentroidCoordinatesRadiiOfGyration)
            End If
        End Sub

        Private Sub MeshArea(ByVal mesh As Mesh, ByVal DA As IGH_DataAccess)
            If mesh Is Nothing Then Return
            Dim AMP As AreaMassProperties = AreaMassProperties.Compute(mesh)
            If AMP Is Nothing Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Mesh area mass properties could not be solved.")
                Return
            Else
                DA.SetData(0, AMP.Area)
                DA.SetData(1, AMP.Centroid)
                DA.SetData(2, AMP.CentroidCoordinatesMomentsOfInertia)
                DA.SetData(3, AMP.CentroidCoordinatesMomentsOfInertiaError)
                DA.SetData(4, AMP.CentroidCoordinatesSecondMoments)
                DA.SetData(5, AMP.CentroidCoordinatesSecondMomentsError)
                DA.SetData(6, AMP.CentroidCoordinatesRadiiOfGyration)
            End If
        End Sub

        Private Sub CurveArea(ByVal curve As Curve, ByVal DA As IGH_DataAccess)
            If curve Is Nothing Then Return
            ' Closure is checked first because an open curve encloses no area, however flat it is.
            If Not curve.IsClosed Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Curve must be closed for Area calculation")
                Return
            End If
            ' Planarity uses ten times the document tolerance, so a document tolerance of 0.01
            ' gives a planarity tolerance of 0.1.
            If Not curve.IsPlanar(10 * GH_Component.DocumentTolerance()) Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Curve must be planar for Area calculation")
                Return
            End If
            Dim AMP As AreaMassProperties = AreaMassProperties.Compute(curve)
            If AMP Is Nothing Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Curve area mass properties could not be solved.")
                Return
            Else
                DA.SetData(0, AMP.Area)
                DA.SetData(1, AMP.Centroid)
                DA.SetData(2, AMP.CentroidCoordinatesMomentsOfInertia)
                DA.SetData(3, AMP.CentroidCoordinatesMomentsOfInertiaError)
                DA.SetData(4, AMP.CentroidCoordinatesSecondMoments)
                DA.SetData(5, AMP.CentroidCoordinatesSecondMomentsError)
                DA.SetData(6, AMP.CentroidCoordinatesRadiiOfGyration)
            End If
        End Sub

#End Region

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                ' Secondary exposure places the component in the second group of its panel.
                Return GH_Exposure.secondary
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' This GUID identifies the component in saved definitions, and changing it stops
                ' existing files from finding it.
                Return New Guid("{C98C1666-5F29-4bb8-AAFD-BB5A708E8A95}")
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_AreaMoments
            End Get
        End Property
    End Class
End Namespace
