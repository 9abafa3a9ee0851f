Imports Grasshopper
Imports Grasshopper.Kernel
Imports Rhino.Geometry
Imports System.Drawing

Namespace SurfaceComponents.MeshComponents

    ''' <summary>
    ''' Splits a mesh face into its four vertex indices.
    ''' </summary>
    Public Class Component_MeshFaceComponents
        Inherits GH_Component

        ''' <summary>
        ''' Registers the component under the Mesh tab and its Analysis panel, with Vertices as the
        ''' short name shown on the canvas.
        ''' </summary>
        Public Sub New()
            MyBase.New("Face Vertices", "Vertices", _
                       "Get the corner vertices of a mesh face.", _
                       "Mesh", "Analysis")
        End Sub

        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
            ' Item access makes SolveInstance run once per incoming face, so a list of faces
            ' yields parallel lists of corner indices.
            pManager.AddMeshFaceParameter("Face", "F", "Base mesh face", GH_ParamAccess.item)
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
            ' SolveInstance writes to outputs by position 0 to 3, so reordering these
            ' registrations would change which corner goes to which output.
            pManager.AddIntegerParameter("Corner A", "A", "Index of first face vertex", GH_ParamAccess.item)
            pManager.AddIntegerParameter("Corner B", "B", "Index of second face vertex", GH_ParamAccess.item)
            pManager.AddIntegerParameter("Corner C", "C", "Index of third face vertex", GH_ParamAccess.item)
            pManager.AddIntegerParameter("Corner D", "D", "Index of fourth face vertex (identical to C if face is a triangle)", GH_ParamAccess.item)
        End Sub

        ''' <summary>
        ''' If the input is missing or cannot be converted, GetData returns False and nothing is set
        ''' for this iteration. A face that fails IsValid is handled the same way.
        ''' </summary>
        Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
            ' input data
            Dim face As New MeshFace
            ' An invalid face produces no outputs at all.
            If Not DA.GetData(0, face) Then Return

            ' validity check
            If Not face.IsValid Then Return

            ' compute stuff
            DA.SetData(0, face.A)
            ' These are indices into the parent mesh's vertex list, not points, since a face
            ' carries no coordinates.
            DA.SetData(1, face.B)
            DA.SetData(2, face.C)
            ' For a triangle, D equals C, so four outputs are always set.
            DA.SetData(3, face.D)
        End Sub


        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                ' Saved definitions find this component by its GUID, so changing it stops existing
                ' files from loading it.
                Return New Guid("{AAB142B1-B870-46de-8E86-654C9A554D90}")
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Default_24x24_MeshFaceCorners
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                ' Primary exposure places the component in the first section of its panel.
                Return GH_Exposure.primary
            End Get
        End Property
    End Class

End Namespace
