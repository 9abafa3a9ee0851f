Imports System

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
''' Splits a box into the plane and three intervals, the same four values Box 2Pt hands to the Box
''' constructor.
''' </summary>
Public Class Component_BoxComponents
    Inherits Grasshopper.Kernel.GH_Component

    ''' <summary>
    ''' Do not use obsolete constructor or the next available GH_ComponentGuid number.
    ''' </summary>
    Sub New()
        MyBase.New("Box Components", "Box", "Decompose a Box object into its component parts.", "Surface", "Analysis")
    End Sub

    ''' <summary>
    ''' Registers all the input parameters for your component.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        pManager.AddBoxParameter("Box", "B", "Base box", GH_ParamAccess.item)
    End Sub

    ''' <summary>
    ''' Registers all the output parameters for your component.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.AddPlaneParameter("Plane", "P", "Box plane", GH_ParamAccess.item)
        pManager.AddIntervalParameter("X", "X", "{x} dimension of box", GH_ParamAccess.item)
        pManager.AddIntervalParameter("Y", "Y", "{y} dimension of box", GH_ParamAccess.item)
        pManager.AddIntervalParameter("Z", "Z", "{z} dimension of box", GH_ParamAccess.item)
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">The DA object can be used to retrieve data from input parameters and 
    ''' to store data in output parameters.</param>
    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
        Dim box As Box = Rhino.Geometry.Box.Unset
        If Not DA.GetData(0, box) Then Exit Sub
        ' An unset or invalid box gives no outputs at all rather than a partial set.
        If Not box.IsValid Then Exit Sub

        DA.SetData(0, box.Plane)
        ' These intervals are measured along the box plane axes from its origin, not in world
        ' coordinates, so they only locate the box together with the plane output.
        DA.SetData(1, box.X)
        DA.SetData(2, box.Y)
        DA.SetData(3, box.Z)
    End Sub

    ''' <summary>
    ''' Provides an Icon for every component that will be visible in the User Interface.
    ''' Icons need to be 24x24 pixels.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_DecomposeBox
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
        Get
            ' Combined flags place the component in the primary section and also mark it obscure.
            Return GH_Exposure.primary Or GH_Exposure.obscure
        End Get
    End Property

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{DB7D83B1-2898-4ef9-9BE5-4E94B4E2048D}")
        End Get
    End Property
End Class
End Namespace
