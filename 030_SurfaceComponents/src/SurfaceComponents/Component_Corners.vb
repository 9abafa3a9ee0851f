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
''' Three corners give a flat triangular Brep; a fourth valid corner switches to a ruled surface.
''' </summary>
Public Class Component_Corners
    Inherits Grasshopper.Kernel.GH_Component

    ''' <summary>
    ''' Do not use obsolete constructor or the next available GH_ComponentGuid number.
    ''' </summary>
    Sub New()
        MyBase.New("4Point Surface", "Srf4Pt", "Create a surface connecting three or four corner points.", "Surface", "Freeform")
    End Sub

    ''' <summary>
    ''' Registers all the input parameters for your component.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        pManager.AddPointParameter("Corner A", "A", "First corner", GH_ParamAccess.item)
        pManager.AddPointParameter("Corner B", "B", "Second corner", GH_ParamAccess.item)
        pManager.AddPointParameter("Corner C", "C", "Third corner", GH_ParamAccess.item)
        pManager.AddPointParameter("Corner D", "D", "Optional fourth corner", GH_ParamAccess.item)
        pManager(3).Optional = True
    End Sub

    ''' <summary>
    ''' Registers all the output parameters for your component.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.AddSurfaceParameter("Surface", "S", "Resulting surface", GH_ParamAccess.item)
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="iData">The DA object can be used to retrieve data from input parameters and 
    ''' to store data in output parameters.</param>
    Protected Overrides Sub SolveInstance(ByVal iData As Grasshopper.Kernel.IGH_DataAccess)
        ' Unset defaults let the IsValid checks catch corners that were never filled.
        Dim corner0 As Point3d = Point3d.Unset, corner1 As Point3d = [Point3d].Unset, corner2 As Point3d = [Point3d].Unset, corner3 As Point3d = [Point3d].Unset
        If Not iData.GetData(0, corner0) Then Exit Sub
        If Not iData.GetData(1, corner1) Then Exit Sub
        If Not iData.GetData(2, corner2) Then Exit Sub
        ' The result is ignored because D is optional; when it is absent corner3 stays Unset and
        ' the three-point branch runs.
        iData.GetData(3, corner3)

        If Not corner0.IsValid Then Exit Sub
        If Not corner1.IsValid Then Exit Sub
        If Not corner2.IsValid Then Exit Sub
        If corner3.IsValid Then
            ' A to B and D to C run the same way so the rulings join A with D and B with C;
            ' pairing A-B with C-D would join the diagonals and twist the surface.
            Dim line0 As LineCurve = New LineCurve(corner0, corner1)
            Dim line1 As LineCurve = New LineCurve(corner3, corner2)
            Dim rc As NurbsSurface = NurbsSurface.CreateRuledSurface(line0, line1)
            iData.SetData(0, rc)
        Else
            ' The document tolerance ties the triangle build to the model's accuracy.
            Dim brep As Brep = Brep.CreateFromCornerPoints(corner0, corner1, corner2, GH_Component.DocumentTolerance())
            iData.SetData(0, brep)
        End If
    End Sub

    ''' <summary>
    ''' Provides an Icon for every component that will be visible in the User Interface.
    ''' Icons need to be 24x24 pixels.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_SrfCorners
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
            Return New Guid("{C77A8B3B-C569-4d81-9B59-1C27299A1C45}")
        End Get
    End Property
End Class
End Namespace
