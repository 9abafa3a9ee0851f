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
''' <summary>
''' Turns a list of edge curves into planar surfaces; the output list comes straight from the
''' routine, so its length is not tied to the number of curves.
''' </summary>
Public Class Component_PlanarSurfaces
    Inherits Grasshopper.Kernel.GH_Component

    ''' <summary>
    ''' Do not use obsolete constructor or the next available GH_ComponentGuid number.
    ''' </summary>
    Sub New()
        MyBase.New("Planar Srf", "Planar", "Create planar surfaces from a collection of edge curves.", "Surface", "Freeform")
    End Sub

    ''' <summary>
    ''' Registers all the input parameters for your component.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        pManager.AddCurveParameter("Edges", "E", "Edge curves", GH_ParamAccess.list)
    End Sub

    ''' <summary>
    ''' Registers all the output parameters for your component.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.AddSurfaceParameter("Surfaces", "S", "Resulting planar surfaces", GH_ParamAccess.list)
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">The DA object can be used to retrieve data from input parameters and 
    ''' to store data in output parameters.</param>
    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
        Dim goos As New List(Of GH_Curve)
        If Not DA.GetDataList(0, goos) Then Exit Sub
        ' A missing or empty list stops the solve silently.
        If goos Is Nothing Then Exit Sub
        If goos.Count = 0 Then Exit Sub

        Dim ccl As New CurveList
        ' Null entries are skipped so one bad item does not stop the others.
        For Each goo As GH_Curve In goos
            If goo Is Nothing Then

            Else
                ccl.Add(goo.Value)
            End If
        Next
        ' The warning fires only when every entry was null; partial loss is silent.
        If ccl.Count = 0 Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "All curves failed to load")
            Exit Sub
        End If

        ' All curves go in one call rather than one at a time, so the routine sees them together.
        Dim breps() As Brep = Brep.CreatePlanarBreps(ccl)
        ' Nothing from the routine gives a warning and no output; any array returned is passed on
        ' whole.
        If breps Is Nothing Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Planar surface routine returned no results")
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
            Return My.Resources.Default_24x24_PlanarSrf
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
        Get
            Return GH_Exposure.primary
        End Get
    End Property

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{D51E9B65-AA4E-4fd6-976C-CEF35D421D05}")
        End Get
    End Property
End Class
End Namespace
