Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports System.Collections.Generic

Namespace Grasshopper
Public Class SortPts
    Inherits GH_Component
    ''' <summary>
    ''' Each implementation of GH_Component must provide a public 
    ''' constructor without any arguments.
    ''' Category represents the Tab in which the component will appear, 
    ''' Subcategory the panel. If you use non-existing tab or panel names, 
    ''' new tabs/panels will automatically be created.
    ''' </summary>
    Public Sub New()
        MyBase.New("Seg_Sort Pt", "Sort Pt", "将点输入的点列表按照坐标系排列" & Environment.NewLine & "(Sort the points by the coordinate assigned)", "SEG", "Points")
    End Sub
    ''' <summary>
    ''' Hide the component
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            Return GH_Exposure.hidden
        End Get
    End Property


    ''' <summary>
    ''' Registers all the input parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.AddPointParameter("Seg_Points", "P", "输入的点列表" & Environment.NewLine & "(The input point list)", GH_ParamAccess.list)
        ' When nothing is connected, the plane defaults to world XY.
        pManager.AddPlaneParameter("Seg_Plane", "P", "输入的坐标系平面" & Environment.NewLine & "(The input plane)", GH_ParamAccess.item, Plane.WorldXY)

    End Sub

    ''' <summary>
    ''' Registers all the output parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.AddPointParameter("Seg_Points", "P", "排序后的点" & Environment.NewLine & "(Points sorted)", GH_ParamAccess.list)
    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        'Input
        Dim Ppts As New List(Of GH_Point)
        If Not DA.GetDataList(0, Ppts) Then Return
        ' An empty list returns before anything is set, so the output stays empty.
        If Ppts.Count = 0 Then Return

        Dim basePlane As Plane
        If Not DA.GetData(1, basePlane) Then Return

        ' Points are sorted by their X, then Y, then Z coordinates in the input plane.
        Dim sortedPts As New List(Of GH_Point)(Ppts)
        ' Null entries are kept and placed at the end of the list.
        sortedPts.Sort(Function(a, b) ComparePts(a, b, basePlane))

        DA.SetDataList(0, sortedPts)
    End Sub

    Private Shared Function ComparePts(a As GH_Point, b As GH_Point, pl As Plane) As Integer
        If a Is Nothing Then Return If(b Is Nothing, 0, 1)
        If b Is Nothing Then Return -1
        Dim la As Point3d
        Dim lb As Point3d
        pl.RemapToPlaneSpace(a.Value, la)
        pl.RemapToPlaneSpace(b.Value, lb)
        Dim c As Integer = la.X.CompareTo(lb.X)
        If c <> 0 Then Return c
        c = la.Y.CompareTo(lb.Y)
        If c <> 0 Then Return c
        Return la.Z.CompareTo(lb.Z)
    End Function

    ''' <summary>
    ''' Each component must have a unique Guid to identify it. 
    ''' It is vital this Guid doesn't change otherwise old ghx files 
    ''' that use the old ID will partially fail during loading.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            Return New Guid("3DBDDFD6-9D6C-4754-B106-610BDDA51A40")
        End Get
    End Property
End Class
End Namespace
