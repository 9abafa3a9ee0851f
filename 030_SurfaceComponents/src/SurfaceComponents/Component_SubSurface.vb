Imports System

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
''' Trims a surface to a parameter subdomain, clamped to the surface's own domain.
''' </summary>
Public Class Component_SubSurface
    Inherits Grasshopper.Kernel.GH_Component

    ''' <summary>
    ''' Do not use obsolete constructor or the next available GH_ComponentGuid number.
    ''' </summary>
    Sub New()
        MyBase.New("Isotrim", "SubSrf", "Extract an isoparametric subset of a surface.", "Surface", "Util")
    End Sub

    ''' <summary>
    ''' Registers all the input parameters for your component.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        pManager.AddSurfaceParameter("Surface", "S", "Base surface", GH_ParamAccess.item)
        pManager.AddInterval2DParameter("Domain", "D", "Domain of subset", GH_ParamAccess.item)
    End Sub

    ''' <summary>
    ''' Registers all the output parameters for your component.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.AddSurfaceParameter("Surface", "S", "Subset of base surface", GH_ParamAccess.item)
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">The DA object can be used to retrieve data from input parameters and 
    ''' to store data in output parameters.</param>
    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
        Dim ghs As GH_Surface = Nothing
        Dim uvi As New UVInterval(Interval.Unset, Interval.Unset)
        If Not DA.GetData(0, ghs) Then Exit Sub
        If Not DA.GetData(1, uvi) Then Exit Sub
        ' An invalid domain stops the solve with no message.
        If Not uvi.IsValid Then Exit Sub

        Dim s As Surface = ghs.Face
        Dim us0 As Double = s.Domain(0).Min
        Dim us1 As Double = s.Domain(0).Max
        Dim vs0 As Double = s.Domain(1).Min
        Dim vs1 As Double = s.Domain(1).Max

        Dim u0 As Double = uvi.U.Min
        Dim u1 As Double = uvi.U.Max
        Dim v0 As Double = uvi.V.Min
        Dim v1 As Double = uvi.V.Max

        ' Clamping first keeps the trim inside the surface: domain 0 to 10 with request -2 to 4
        ' gives 0 to 4. A request wholly outside collapses to one value and is caught below.
        Limit(u0, us0, us1)
        Limit(u1, us0, us1)
        Limit(v0, vs0, vs1)
        Limit(v1, vs0, vs1)

        ' This is an absolute parameter-space tolerance, not the document tolerance.
        Dim tol As Double = 0.00000001
        ' A zero-width or reversed span after clamping gives a remark and no output.
        If u1 - u0 < tol Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, "Subsurface is invalid because the trimming U-domain is singular.")
            Exit Sub
        End If
        If v1 - v0 < tol Then
            AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, "Subsurface is invalid because the trimming V-domain is singular.")
            Exit Sub
        End If

        If u0 > us1 + tol Then Exit Sub
        If u1 < us0 - tol Then Exit Sub
        If v0 > vs1 + tol Then Exit Sub
        If v1 < vs0 - tol Then Exit Sub

        Dim r As Surface = ghs.Face.Trim(New Interval(u0, u1), New Interval(v0, v1))
        DA.SetData(0, r)
    End Sub

    ''' <summary>
    ''' Clamps v into min to max; Max runs last, so if min exceeds max the result is min.
    ''' </summary>
    Protected Sub Limit(ByRef v As Double, ByVal min As Double, ByVal max As Double)
        v = Math.Min(v, max)
        v = Math.Max(v, min)
    End Sub

    ''' <summary>
    ''' Provides an Icon for every component that will be visible in the User Interface.
    ''' Icons need to be 24x24 pixels.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_SubSurface
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
        Get
            Return GH_Exposure.primary Or GH_Exposure.obscure
        End Get
    End Property

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{6A9CCAAB-1B03-484e-BBDA-BE9C81584A66}")
        End Get
    End Property
End Class
End Namespace
