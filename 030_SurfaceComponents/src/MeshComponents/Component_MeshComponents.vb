' Splits one mesh into four separate lists for Grasshopper: vertex positions, faces, vertex
' colours and vertex normals. SolveInstance reads the mesh and fills in normals when it has none.
' It then wraps each RhinoCommon element in its Grasshopper type and writes each list to the
' output index that matches the order in which the outputs were registered. Each list is built
' from the input mesh alone, in a single pass.
Imports GH = Grasshopper
Imports GH_Kernel = Grasshopper.Kernel
Imports Rhino.Geometry
Imports System.Drawing

Namespace SurfaceComponents.MeshComponents

    Public Class Component_MeshComponents
        Inherits GH_Kernel.GH_Component

        Public Sub New()
            MyBase.New("Decompose", "mComp", _
                       "Decompose a mesh into its component parts.", _
                       "Mesh", "Analysis")
        End Sub


        ''' <summary>
        ''' Registers all the input parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Kernel.GH_Component.GH_InputParamManager)
            pManager.AddMeshParameter("Mesh", "M", "Base mesh", GH_Kernel.GH_ParamAccess.item)
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Kernel.GH_Component.GH_OutputParamManager)
            pManager.AddPointParameter("Vertices", "V", "Mesh vertices", GH_Kernel.GH_ParamAccess.list)
            pManager.AddMeshFaceParameter("Faces", "F", "Mesh faces", GH_Kernel.GH_ParamAccess.list)
            pManager.AddColourParameter("Colours", "C", "Mesh vertex colours", GH_Kernel.GH_ParamAccess.list)
            pManager.AddVectorParameter("Normals", "N", "Mesh normals", GH_Kernel.GH_ParamAccess.list)
        End Sub


        ''' <summary>
        ''' This is the method that actually does the work.
        ''' </summary>
        Protected Overrides Sub SolveInstance(ByVal DA As GH_Kernel.IGH_DataAccess)
            Dim mesh As Mesh = Nothing
            ' If reading the input fails or the mesh is invalid, the method returns early and none
            ' of the four outputs is set.
            If Not DA.GetData(0, mesh) Then Return
            If Not mesh.IsValid Then Return
            ' Computing normals here means the Normals output is filled even for a mesh that was
            ' stored without normals.
            If mesh.Normals.Count = 0 Then
                mesh.Normals.ComputeNormals()
            End If

            ' Get vertices
            Dim vertices As New List(Of GH_Kernel.Types.GH_Point)(mesh.Vertices.Count)
            ' Vertices are single-precision Point3f values; each one is widened to Point3d before
            ' wrapping, so index i in the output list is mesh vertex i.
            For i As Integer = 0 To mesh.Vertices.Count - 1
                Dim v As Point3f = mesh.Vertices(i)
                vertices.Add(New GH_Kernel.Types.GH_Point(New Point3d(v)))
            Next
            DA.SetDataList(0, vertices)

            ' Get Faces
            Dim faces As New List(Of GH_Kernel.Types.GH_MeshFace)(mesh.Faces.Count)
            ' GetFace returns the face's vertex indices, and those indices point into the Vertices
            ' output.
            For i As Integer = 0 To mesh.Faces.Count - 1
                faces.Add(New GH_Kernel.Types.GH_MeshFace(mesh.Faces.GetFace(i)))
            Next
            DA.SetDataList(1, faces)

            ' Get Colours
            If mesh.VertexColors.Count > 0 Then
                Dim colours As New List(Of GH_Kernel.Types.GH_Colour)(mesh.VertexColors.Count)
                For i As Integer = 0 To mesh.VertexColors.Count - 1
                    colours.Add(New GH_Kernel.Types.GH_Colour(mesh.VertexColors(i)))
                Next
                DA.SetDataList(2, colours)
            End If

            ' Get Normals
            Dim normals As New List(Of GH_Kernel.Types.GH_Vector)(mesh.Normals.Count)
            ' Mesh normals are stored per vertex, so after ComputeNormals they follow the vertex
            ' list in count and order; each Vector3f is widened to Vector3d.
            For i As Integer = 0 To mesh.Normals.Count - 1
                Dim nor As Vector3f = mesh.Normals(i)
                normals.Add(New GH_Kernel.Types.GH_Vector(New Vector3d(nor)))
            Next
            DA.SetDataList(3, normals)
        End Sub


        ''' <summary>
        ''' Gets the unique ID for this component. Do not change this ID after release.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{BA2D8F57-0738-42b4-B5A5-FE4D853517EB}")
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Default_24x24_MeshComponents
            End Get
        End Property
        Public Overrides ReadOnly Property Exposure() As GH_Kernel.GH_Exposure
            Get
                Return GH_Kernel.GH_Exposure.primary
            End Get
        End Property
    End Class

End Namespace
