' Computes only the volume and volume centroid for one brep or mesh per solve. It routes the input
' by wrapper type, then by brep and mesh conversions in that order. An open shape raises a warning
' but is still measured, and a failed VolumeMassProperties.Compute raises an error with no
' outputs. A successful one fills output 0 with the volume and output 1 with the centroid.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino.Geometry

Namespace SurfaceComponents.AnalysisComponents
    Public Class Component_BRepVolumeProperties
        Inherits GH_Component

        Public Sub New()
            MyBase.New("Volume", "Volume", "Solve volume properties for closed breps and meshes.", "Surface", "Analysis")
        End Sub

#Region "Input and output"

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
            pManager.Register_GeometryParam("Geometry", "G", "Closed brep or mesh for volume computation")
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
            ' Both helpers write indices 0 and 1, so the order here must match theirs.
            pManager.Register_DoubleParam("Volume", "V", "Volume of geometry")
            pManager.Register_PointParam("Centroid", "C", "Volume centroid of geometry")
        End Sub

#End Region

#Region "Utilities"

        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
            Dim igh_geom As IGH_GeometricGoo = Nothing
            If Not DA.GetData(Of IGH_GeometricGoo)(0, igh_geom) Then Return

            ' Surface wrappers take the brep path like brep wrappers, since their value goes
            ' straight to BrepVolume.
            If TypeOf igh_geom Is GH_Brep Then
                BrepVolume(CType(igh_geom, GH_Brep).Value, DA)
            ElseIf TypeOf igh_geom Is GH_Surface Then
                BrepVolume(CType(igh_geom, GH_Surface).Value, DA)
            ElseIf TypeOf igh_geom Is GH_Mesh Then
                MeshVolume(CType(igh_geom, GH_Mesh).Value, DA)
            Else
                Dim brep As Brep = Nothing
                ' A brep conversion is preferred over a mesh conversion when an item supports
                ' both.
                If GH_Convert.ToBrep(igh_geom, brep, GH_Conversion.Both) Then
                    BrepVolume(brep, DA)
                Else
                    Dim msh As Mesh = Nothing
                    If GH_Convert.ToMesh(igh_geom, msh, GH_Conversion.Both) Then
                        MeshVolume(msh, DA)
                    Else
                        ' An item with neither conversion ends here without any output.
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Geometry could not be converted to a brep or a mesh")
                    End If
                End If
            End If
        End Sub

        Private Sub BrepVolume(ByVal brep As Brep, ByVal DA As IGH_DataAccess)
            If brep Is Nothing Then Return
            ' A non-solid brep, such as a single open surface, gets a warning but is still passed
            ' to Compute.
            If Not brep.IsSolid Then AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, _
            "Brep is not closed, volume results are not to be trusted")
            Dim VMP As VolumeMassProperties = VolumeMassProperties.Compute(brep)
            ' A Nothing result means RhinoCommon could not solve the volume, and the outputs stay
            ' unset for this item.
            If VMP Is Nothing Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Brep volume mass properties could not be solved.")
                Return
            Else
                DA.SetData(0, VMP.Volume)
                DA.SetData(1, VMP.Centroid)
            End If
        End Sub

        Private Sub MeshVolume(ByVal mesh As Mesh, ByVal DA As IGH_DataAccess)
            If mesh Is Nothing Then Return
            ' An open mesh gets a warning but is still measured.
            If Not mesh.IsClosed Then AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, _
            "Mesh is not closed, volume results are not to be trusted")
            Dim VMP As VolumeMassProperties = VolumeMassProperties.Compute(mesh)
            If VMP Is Nothing Then
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Mesh volume mass properties could not be solved.")
                Return
            Else
                DA.SetData(0, VMP.Volume)
                DA.SetData(1, VMP.Centroid)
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
                ' This GUID must not change, because saved definitions locate the component
                ' through it.
                Return New Guid("{224F7648-5956-4b26-80D9-8D771F3DFD5D}")
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Default_24x24_VolumeProperties
            End Get
        End Property
    End Class
End Namespace
