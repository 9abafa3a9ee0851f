' Computes only the area and area centroid for one geometry item per solve. It uses the same
' routing as the moments component: exact wrapper types first, then brep, curve and mesh
' conversions in that order. Each helper ends silently on null input and reports an error when a
' check or AreaMassProperties.Compute fails. Otherwise it fills output 0 with the area and output
' 1 with the centroid.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino.Geometry

Namespace SurfaceComponents.AnalysisComponents
    Public Class Component_BRepAreaProperties
        Inherits GH_Component

        Public Sub New()
            MyBase.New("Area", "Area", _
                "Solve area properties for breps, meshes and planar closed curves.", "Surface", "Analysis")
        End Sub

#Region "Input and output"

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            ' One generic geometry input lets SolveInstance choose which overload of
            ' AreaMassProperties.Compute to call.
            pManager.Register_GeometryParam("Geometry", "G", "Brep, mesh or planar closed curve for area computation")
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            ' All three helpers write output indices 0 and 1, so adding outputs means updating
            ' each of them.
            pManager.Register_DoubleParam("Area", "A", "Area of geometry")
            pManager.Register_PointParam("Centroid", "C", "Area centroid of geometry")
        End Sub

#End Region

#Region "Utilities"

        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
            Dim igh_geom As IGH_GeometricGoo = Nothing
            If Not DA.GetData(Of IGH_GeometricGoo)(0, igh_geom) Then Return

            ' Known wrapper types are tested before any conversion so that their value is used
            ' directly.
            If TypeOf igh_geom Is GH_Brep Then
                BrepArea(CType(igh_geom, GH_Brep).Value, DA)
            ElseIf TypeOf igh_geom Is GH_Surface Then
                BrepArea(CType(igh_geom, GH_Surface).Value, DA)
            ElseIf TypeOf igh_geom Is GH_Mesh Then
                MeshArea(CType(igh_geom, GH_Mesh).Value, DA)
            ElseIf TypeOf igh_geom Is GH_Curve Then
                CurveArea(CType(igh_geom, GH_Curve).Value, DA)
            ElseIf TypeOf igh_geom Is GH_Circle Then
                ' The circle struct is converted to a NURBS curve so it passes through CurveArea's
                ' closed and planar checks.
                CurveArea(CType(igh_geom, GH_Circle).Value.ToNurbsCurve(), DA)
            Else
                Dim brep As Brep = Nothing
                ' A brep conversion is tried first, so an item that converts to both a brep and a
                ' curve is measured as a brep.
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
                            ' This is reached only when all three conversions fail, and no output
                            ' is set.
                            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Geometry could not be converted to a brep, a mesh or a curve")
                        End If
                    End If
                End If
            End If
        End Sub

        Private Sub BrepArea(ByVal brep As Brep, ByVal DA As IGH_DataAccess)
            If brep Is Nothing Then Return
            ' Surface wrappers also reach this overload, because their value is passed here as a
            ' brep.
            Dim AMP As AreaMassProperties = AreaMassProperties.Compute(brep)
            If AMP Is Nothing Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Brep area mass properties could not be solved.")
                Return
            Else
                DA.SetData(0, AMP.Area)
                DA.SetData(1, AMP.Centroid)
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
            End If
        End Sub

        Private Sub CurveArea(ByVal curve As Curve, ByVal DA As IGH_DataAccess)
            If curve Is Nothing Then Return
            ' An open curve is rejected before any computation since it bounds no region.
            If Not curve.IsClosed Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Curve must be closed for Area calculation")
                Return
            End If
            ' The planarity tolerance scales with the document tolerance: a document tolerance of
            ' 0.001 gives 0.01.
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
            End If
        End Sub

#End Region

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                ' Secondary exposure puts the component in the second group of its panel.
                Return GH_Exposure.secondary
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' The GUID must stay fixed so saved definitions keep finding this component.
                Return New Guid("{2E205F24-9279-47b2-B414-D06DCD0B21A7}")
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_AreaProperties
            End Get
        End Property
    End Class
End Namespace
