' A Grasshopper component that splits one Brep into three outputs: its faces, its edges and its
' vertices. Each face is copied as its own single-face Brep. Edges and vertices are copied in bulk
' by the Brep's own duplicate methods.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace SurfaceComponents.SurfaceComponents
  Public Class Component_BRepExplode
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Brep Components", "Explode", "Decompose a Brep into its component parts.", "Surface", "Analysis")
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.AddBrepParameter("Brep", "B", "Base Brep", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.AddSurfaceParameter("Faces", "F", "Faces of Brep", GH_ParamAccess.list)
      pManager.AddCurveParameter("Edges", "E", "Edges of Brep", GH_ParamAccess.list)
      pManager.AddPointParameter("Vertices", "V", "Vertices of Brep", GH_ParamAccess.list)
    End Sub

    Protected Overrides Sub SolveInstance(ByVal iData As IGH_DataAccess)
      Dim iBrep As Brep = Nothing
      ' With no Brep, nothing is written to any output.
      If (Not iData.GetData(0, iBrep)) Then
        Return
      End If

      Dim srfs As List(Of GH_Brep) = New List(Of GH_Brep)
      For i As Integer = 0 To iBrep.Faces.Count - 1
        ' DuplicateFace(False) gives a standalone one-face Brep without the face's meshes; the
        ' list follows the Brep's face order.
        srfs.Add(New GH_Brep(iBrep.Faces(i).DuplicateFace(False)))
      Next

      iData.SetDataList(0, srfs)

      ' One curve per entry in the Brep's edge list, so shared edges appear once.
      Dim crvs As Curve() = iBrep.DuplicateEdgeCurves()
      iData.SetDataList(1, crvs)

      ' The vertex positions are returned as plain points; no topology comes with them.
      Dim pts As Point3d() = iBrep.DuplicateVertices()
      iData.SetDataList(2, pts)
    End Sub

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{8D372BDC-9800-45e9-8A26-6E33C5253E21}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_BRepExplode
      End Get
    End Property
  End Class
End Namespace
