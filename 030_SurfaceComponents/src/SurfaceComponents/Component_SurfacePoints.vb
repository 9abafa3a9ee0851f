' Grasshopper component that converts an input surface to its NURBS form and reports that form's
' control grid. The constructor sets its name and menu category, and the two Register methods
' declare one surface input and five outputs. SolveInstance walks the control-point grid once and
' fills three parallel lists (locations, weights, Greville parameter points), then outputs the
' grid's U and V counts so downstream code can rebuild the grid from the flat lists.
Imports System
Imports System.Collections.Generic

Imports Grasshopper
Imports Grasshopper.Kernel
Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Collections
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special

Imports Grasshopper.Kernel.Types

Namespace SurfaceComponents.SurfaceComponents
Public Class Component_SurfacePoints
    Inherits Grasshopper.Kernel.GH_Component

    Public Sub New()
        MyBase.New("Surface Points", "SrfPt", "Get the control-points of a Nurbs Surface", "Surface", "Analysis")
    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            Return GH_Exposure.primary Or GH_Exposure.obscure
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            Return New Guid("{15128198-399D-4d6c-9586-1F65DB3CE7BF}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_SurfacePoints
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
        pManager.AddSurfaceParameter("Surface", "S", "Surface for control-point extraction", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
        pManager.AddPointParameter("Points", "P", "Control point locations", GH_ParamAccess.list)
        pManager.AddNumberParameter("Weights", "W", "Control point weights", GH_ParamAccess.list)
        pManager.AddPointParameter("Greville", "G", "Greville uv points", GH_ParamAccess.list)
        pManager.AddIntegerParameter("U Count", "U", "Number of points along U direction", GH_ParamAccess.item)
        pManager.AddIntegerParameter("V Count", "V", "Number of points along V direction", GH_ParamAccess.item)

        ' Hides the viewport preview of the Greville output, whose points hold u,v surface
        ' parameters with z set to 0 rather than positions in model space.
        pManager.HideParameter(2)
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        Dim face As Surface = Nothing
        If Not DA.GetData(0, face) OrElse face Is Nothing Then Exit Sub
        ' ToNurbsSurface can return Nothing, so the null check that follows reports an error
        ' instead of letting the loop fail.
        Dim nurbs As NurbsSurface = face.ToNurbsSurface
        If nurbs Is Nothing Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Surface does not have a Nurbs representation")
            Exit Sub
        End If

        Dim points As List(Of GH_Point) = New List(Of GH_Point)
        Dim weights As List(Of GH_Number) = New List(Of GH_Number)
        Dim grevilles As List(Of GH_Point) = New List(Of GH_Point)
        Dim nu As Integer = nurbs.Points.CountU
        Dim nv As Integer = nurbs.Points.CountV
        ' U is the outer loop and V the inner one, so control point (i, j) lands at flat index
        ' i*nv + j. For example, with nu = 3 and nv = 4, point (2, 1) is at index 9. The same
        ' index refers to the same control point in all three lists.
        For i As Integer = 0 To nu - 1
            For j As Integer = 0 To nv - 1
                Dim cpt As ControlPoint = nurbs.Points.GetControlPoint(i, j)
                Dim uvp As Point2d = nurbs.Points.GetGrevillePoint(i, j)
                points.Add(New GH_Point(cpt.Location))
                weights.Add(New GH_Number(cpt.Weight))
                ' The Greville parameter pair is wrapped as a 3D point with z = 0 because the
                ' output parameter holds points.
                grevilles.Add(New GH_Point(New Point3d(uvp.X, uvp.Y, 0.0)))
            Next
        Next

        DA.SetDataList(0, points)
        DA.SetDataList(1, weights)
        DA.SetDataList(2, grevilles)
        DA.SetData(3, nu)
        DA.SetData(4, nv)
    End Sub
End Class
End Namespace
