' Fits a sphere to four input points and outputs its center, radius and surface. SolveInstance
' rejects any point that is missing or unset, passes all four to Sphere.FitSphereToPoints, and
' sets the three outputs only when the fitted sphere is valid. Otherwise it raises a runtime error
' and outputs nothing.
Imports GH = Grasshopper
Imports Rhino.Geometry
Imports System.Windows.Forms
Imports System.Drawing

Namespace SurfaceComponents.SurfaceComponents

    Public Class Component_Sphere4Pt
        Inherits GH.Kernel.GH_Component


        ''' <summary>
        ''' Initializes a new instance of the Component_Sphere4Pt class.
        ''' </summary>
        Public Sub New()
            MyBase.New("Sphere 4Pt", "Sph4Pt", _
                       "Create a spherical surface from 4 points.", _
                       "Surface", "Primitive")
        End Sub


        ''' <summary>
        ''' Registers all the input parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH.Kernel.GH_Component.GH_InputParamManager)
            pManager.AddPointParameter("Point 1", "P1", "First point", GH.Kernel.GH_ParamAccess.item)
            pManager.AddPointParameter("Point 2", "P2", "Second point (cannot be coincident with P1)", GH.Kernel.GH_ParamAccess.item)
            pManager.AddPointParameter("Point 3", "P3", "Third point (cannot be colinear with P1 & P2)", GH.Kernel.GH_ParamAccess.item)
            pManager.AddPointParameter("Point 4", "P4", "Fourth point (cannot be coplanar with P1, P2 & P3)", GH.Kernel.GH_ParamAccess.item)
        End Sub

        ''' <summary>
        ''' Registers all the output parameters for this component.
        ''' </summary>
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH.Kernel.GH_Component.GH_OutputParamManager)
            pManager.AddPointParameter("Center", "C", "Center of sphere", GH.Kernel.GH_ParamAccess.item)
            pManager.AddNumberParameter("Radius", "R", "Radius of sphere", GH.Kernel.GH_ParamAccess.item)
            pManager.AddSurfaceParameter("Sphere", "S", "Sphere fitted to P1~P4", GH.Kernel.GH_ParamAccess.item)
        End Sub


        Protected Overrides Sub SolveInstance(ByVal DA As GH.Kernel.IGH_DataAccess)

            ' Unset starting values fail the IsValid checks below, and so does an unset point
            ' coming from the input.
            Dim _P1 As Point3d = Point3d.Unset
            Dim _P2 As Point3d = Point3d.Unset
            Dim _P3 As Point3d = Point3d.Unset
            Dim _P4 As Point3d = Point3d.Unset

            'TRY TO GET DATA
            If Not DA.GetData(0, _P1) Then Return
            If Not DA.GetData(1, _P2) Then Return
            If Not DA.GetData(2, _P3) Then Return
            If Not DA.GetData(3, _P4) Then Return

            'VALIDITY CHECK
            If Not _P1.IsValid Then Return
            If Not _P2.IsValid Then Return
            If Not _P3.IsValid Then Return
            If Not _P4.IsValid Then Return

            'DO STUFF
            Dim sphere As Sphere = Sphere.FitSphereToPoints({_P1, _P2, _P3, _P4})
            ' Center, radius and sphere are all set together or not at all, so the three outputs
            ' always describe the same fit.
            If sphere.IsValid Then
                DA.SetData(0, sphere.Center)
                DA.SetData(1, sphere.Radius)
                DA.SetData(2, sphere)
            Else
                AddRuntimeMessage(GH.Kernel.GH_RuntimeMessageLevel.Error, "Sphere could not be fitted to points")
            End If
        End Sub


        Public Overrides ReadOnly Property Exposure() As GH.Kernel.GH_Exposure
            Get
                ' Listed in the secondary group and also marked obscure.
                Return GH.Kernel.GH_Exposure.secondary Or GH.Kernel.GH_Exposure.obscure
            End Get
        End Property
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{B083C06D-9A71-4f40-B354-1D80BBA1E858}")
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Default_24x24_Sphere4Pt
            End Get
        End Property
    End Class

End Namespace
