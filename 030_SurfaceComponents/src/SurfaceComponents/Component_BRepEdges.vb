' A Grasshopper component that takes one Brep and sorts copies of its edge curves into three lists
' by how the faces meet at each edge: naked, interior or non-manifold. SolveInstance reads input 0
' and walks the edge list once. It then writes the three lists to outputs 0, 1 and 2, in the order
' RegisterOutputParams declares them.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace SurfaceComponents.SurfaceComponents
  Public Class Component_BRepEdges
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Brep Edges", "Edges", "Extract the edge curves of a Brep object.", "Surface", "Analysis")
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.AddBrepParameter("Brep", "B", "Base Brep", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.AddCurveParameter("Naked", "En", "Naked edge curves", GH_ParamAccess.list)
      pManager.AddCurveParameter("Interior", "Ei", "Interior edge curves", GH_ParamAccess.list)
      pManager.AddCurveParameter("Non-Manifold", "Em", "Non-Manifold edge curves", GH_ParamAccess.list)
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      Dim iBrep As Brep = Nothing

      ' Without a Brep the method returns early and all three outputs stay empty.
      If (Not DA.GetData(0, iBrep)) Then
        Return
      End If

      Dim nEdg As List(Of GH_Curve) = New List(Of GH_Curve)
      Dim iEdg As List(Of GH_Curve) = New List(Of GH_Curve)
      Dim mEdg As List(Of GH_Curve) = New List(Of GH_Curve)

      ' Each edge lands in at most one list; an edge whose Valence matches none of the three cases
      ' is skipped silently.
      For i As Integer = 0 To iBrep.Edges.Count - 1
        Dim curEdge As BrepEdge = iBrep.Edges(i)
        Select Case curEdge.Valence
          ' DuplicateCurve hands out a copy, so downstream changes cannot alter the input Brep's
          ' edges.
          Case EdgeAdjacency.Naked : nEdg.Add(New GH_Curve(curEdge.DuplicateCurve))
          Case EdgeAdjacency.Interior : iEdg.Add(New GH_Curve(curEdge.DuplicateCurve))
          Case EdgeAdjacency.NonManifold : mEdg.Add(New GH_Curve(curEdge.DuplicateCurve))
        End Select
      Next

      ' Output indices must follow the registration order: Naked, Interior, Non-Manifold.
      DA.SetDataList(0, nEdg)
      DA.SetDataList(1, iEdg)
      DA.SetDataList(2, mEdg)
    End Sub

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Grasshopper stores this GUID in saved definitions to find the component again, so it
        ' must stay fixed.
        Return New Guid("{0148A65D-6F42-414a-9DB7-9A9B2EB78437}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_BRepEdges
      End Get
    End Property
  End Class
End Namespace
