Imports GH = Grasshopper
Imports Rhino.Geometry
Imports System.Windows.Forms
Imports System.Drawing

Namespace SurfaceComponents.SurfaceComponents

    ''' <summary>
    ''' Builds a sphere surface from a base plane and a radius. The plane origin becomes the centre.
    ''' </summary>
    Public Class Component_Sphere
        Inherits GH.Kernel.GH_Component
        Implements GH.Kernel.IGH_InitCodeAware


        '''<summary>
        ''' Initializes a new instance of the Component_Sphere class.
        '''</summary>
        Public Sub New()
            MyBase.New("Sphere", "Sph", _
                       "Create a spherical surface.", _
                       "Surface", "Primitive")
        End Sub


        '''<summary>
        ''' Enable Init Code information. Code gets set only when user "Sets Input" on a user-specified list or dictionary.
        '''</summary>
        Public Sub SetInitCode(ByVal code As String) Implements GH.Kernel.IGH_InitCodeAware.SetInitCode
            ' Index 1 is the Radius input, so init code typed by the user goes to the radius, not
            ' to the base plane.
            AssignInitCodeToInputParameter(1, code)
        End Sub


        '''<summary>
        ''' Registers all the input parameters for this component.
        '''</summary>
        Protected Overrides Sub RegisterInputParams(ByVal pManager As GH.Kernel.GH_Component.GH_InputParamManager)
            pManager.AddPlaneParameter("Base", "B", "Base plane", GH.Kernel.GH_ParamAccess.item, Plane.WorldXY)
            pManager.AddNumberParameter("Radius", "R", "Sphere radius", GH.Kernel.GH_ParamAccess.item, 1)
        End Sub

        '''<summary>
        ''' Registers all the output parameters for this component.
        '''</summary>
        Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH.Kernel.GH_Component.GH_OutputParamManager)
            pManager.AddSurfaceParameter("Sphere", "S", "Resulting sphere", GH.Kernel.GH_ParamAccess.item)
        End Sub


        ''' <summary>
        ''' Any missing or invalid input ends the solve with no output and no runtime message.
        ''' </summary>
        Protected Overrides Sub SolveInstance(ByVal DA As GH.Kernel.IGH_DataAccess)

            Dim _plane As Plane = Plane.Unset
            Dim _radius As Double = Double.NaN

            'TRY TO GET DATA
            If Not DA.GetData(0, _plane) Then Return
            If Not DA.GetData(1, _radius) Then Return

            'VALIDITY CHECK
            If Not _plane.IsValid Then Return
            If Not Rhino.RhinoMath.IsValidDouble(_radius) Then Return
            ' Zero or negative radii are raised to this tiny positive value instead of being
            ' rejected, e.g. a radius of -2 gives a sphere of radius 4.94E-322.
            Dim radius As Double = Math.Max(_radius, 4.94E-322) ' min allowed radius
            DA.SetData(0, New Sphere(_plane, radius))
        End Sub

        Public Overrides ReadOnly Property Exposure() As GH.Kernel.GH_Exposure
            Get
                Return GH.Kernel.GH_Exposure.secondary
            End Get
        End Property
        ''' <summary>
        ''' Saved definitions find this component by this Guid, so changing it stops existing files
        ''' from loading it.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{DABC854D-F50E-408a-B001-D043C7DE151D}")
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return My.Resources.Default_24x24_SphereCR
            End Get
        End Property
    End Class

End Namespace
