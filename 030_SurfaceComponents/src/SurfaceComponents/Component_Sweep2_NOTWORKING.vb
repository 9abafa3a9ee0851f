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

Namespace SurfaceComponents.SurfaceComponents
''' <summary>
''' The Obsolete attribute makes the compiler warn wherever this class is referenced.
''' </summary>
<Obsolete()> _
Public Class Component_Sweep2_NOTWORKING
    Inherits Grasshopper.Kernel.GH_Component

    ''' <summary>
    ''' Do not use obsolete constructor or the next available GH_ComponentGuid number.
    ''' </summary>
    Sub New()
        MyBase.New("Sweep2", "Swp2", "Create a sweep surface with one rail curve.", "Surface", "Freeform")
    End Sub

    ''' <summary>
    ''' Registers all the input parameters for your component.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        pManager.AddCurveParameter("Rail 1", "R¹", "First rail curve", GH_ParamAccess.item)
        pManager.AddCurveParameter("Rail 2", "R²", "Second rail curve", GH_ParamAccess.item)
        pManager.AddCurveParameter("Sections", "S", "Section curves", GH_ParamAccess.list)
        pManager.AddBooleanParameter("Same Height", "H", "Create a sweep with same-height properties.", GH_ParamAccess.item, False)
    End Sub

    ''' <summary>
    ''' Registers all the output parameters for your component.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.AddBrepParameter("Brep", "S", "Resulting Brep", GH_ParamAccess.list)
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">The DA object can be used to retrieve data from input parameters and 
    ''' to store data in output parameters.</param>
    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
        Dim rail1 As Curve = Nothing
        Dim rail2 As Curve = Nothing
        Dim secs As New List(Of Curve)
        Dim sameheight As Boolean = False
        If Not DA.GetData(0, rail1) Then Exit Sub
        If Not DA.GetData(1, rail2) Then Exit Sub
        If Not DA.GetDataList(2, secs) Then Exit Sub
        If Not DA.GetData(3, sameheight) Then Exit Sub

        ' An empty section list stops the solve silently.
        If secs.Count = 0 Then Exit Sub
        ' One ClosedSweep flag covers both rails, so they have to agree on being closed.
        If rail1.IsClosed <> rail2.IsClosed Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Rails must both be open or both be closed")
            Exit Sub
        End If

        Dim sweep As New SweepTwoRail
        ' Reading rail1 alone is enough because the check above forces both rails to match.
        sweep.ClosedSweep = rail1.IsClosed
        sweep.SweepTolerance = GH_Component.DocumentTolerance()
        sweep.AngleToleranceRadians = GH_Component.DocumentAngleTolerance()
        sweep.MaintainHeight = sameheight
        Dim breps() As Brep = sweep.PerformSweep(rail1, rail2, secs)

        ' Three attempts run in order, each only when the previous gave nothing: a plain sweep, a
        ' refit at twice the document tolerance, then a rebuild.
        If breps Is Nothing OrElse breps.Length = 0 Then
            breps = sweep.PerformSweepRefit(rail1, rail2, secs, 2.0 * GH_Component.DocumentTolerance())
        End If

        If breps Is Nothing OrElse breps.Length = 0 Then
            ' The rebuild count is the sum of the rails' span counts; rails with 3 and 5 spans ask
            ' for 8.
            breps = sweep.PerformSweepRebuild(rail1, rail2, secs, rail1.SpanCount + rail2.SpanCount)
        End If

        ' An error only when all three attempts return nothing.
        If breps Is Nothing OrElse breps.Length = 0 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Sweep could not be created")
            Exit Sub
        End If

        DA.SetDataList(0, breps)
    End Sub

    ''' <summary>
    ''' Provides an Icon for every component that will be visible in the User Interface.
    ''' Icons need to be 24x24 pixels.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_Sweep2
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
        Get
            ' Hidden exposure keeps it off the toolbar while the fixed GUID still identifies it.
            Return GH_Exposure.hidden
        End Get
    End Property

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{75164624-395A-4d24-B60B-6BF91CAB0194}")
        End Get
    End Property
End Class
End Namespace
