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
''' Maps normalized coordinates to a point and oriented plane in the box, and reports whether that
''' point lies in the box.
''' </summary>
Public Class Component_BoxEvaluate
    Inherits Grasshopper.Kernel.GH_Component

    ''' <summary>
    ''' Do not use obsolete constructor or the next available GH_ComponentGuid number.
    ''' </summary>
    Sub New()
        MyBase.New("Evaluate Box", "Box", "Evaluate a box in {UVW} space.", "Surface", "Analysis")
    End Sub

    ''' <summary>
    ''' Registers all the input parameters for your component.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        pManager.AddBoxParameter("Box", "B", "Base box", GH_ParamAccess.item)
        pManager.AddNumberParameter("U parameter", "U", "{u} parameter (values between 0.0 and 1.0 are inside the box)", GH_ParamAccess.item, 0.5)
        pManager.AddNumberParameter("V parameter", "V", "{v} parameter (values between 0.0 and 1.0 are inside the box)", GH_ParamAccess.item, 0.5)
        pManager.AddNumberParameter("W parameter", "W", "{w} parameter (values between 0.0 and 1.0 are inside the box)", GH_ParamAccess.item, 0.5)
    End Sub

    ''' <summary>
    ''' Registers all the output parameters for your component.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.AddPlaneParameter("Plane", "Pl", "Plane at {uvw} coordinate", GH_ParamAccess.item)
        pManager.AddPointParameter("Point", "Pt", "Point at {uvw} coordinate", GH_ParamAccess.item)
        pManager.AddBooleanParameter("Include", "I", "True if point is inside or on box", GH_ParamAccess.item)
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">The DA object can be used to retrieve data from input parameters and 
    ''' to store data in output parameters.</param>
    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
        Dim box As Box = Rhino.Geometry.Box.Unset
        Dim u As Double = Double.NaN
        Dim v As Double = Double.NaN
        Dim w As Double = Double.NaN
        If Not DA.GetData(0, box) Then Exit Sub
        If Not DA.GetData(1, u) Then Exit Sub
        If Not DA.GetData(2, v) Then Exit Sub
        If Not DA.GetData(3, w) Then Exit Sub
        ' The NaN defaults and these checks make an unset box or a non-number parameter stop the
        ' solve silently.
        If Not box.IsValid Then Exit Sub
        If Not RhinoMath.IsValidDouble(u) Then Exit Sub
        If Not RhinoMath.IsValidDouble(v) Then Exit Sub
        If Not RhinoMath.IsValidDouble(w) Then Exit Sub

        ' Inclusion is tested on the normalized values, so it has to happen before they are
        ' replaced by box parameters below.
        Dim inc As Boolean = True
        ' The bounds are inclusive: exactly 0.0 or 1.0 counts as on the box.
        If u < 0.0 OrElse u > 1.0 OrElse v < 0.0 OrElse v > 1.0 OrElse w < 0.0 OrElse w > 1.0 Then
            inc = False
        End If
        ' ParameterAt scales into the interval: for X from 2 to 6, u = 0.5 gives 4 and u = 1.5
        ' gives 8. Values outside 0 to 1 still give a point, only flagged.
        u = box.X.ParameterAt(u)
        v = box.Y.ParameterAt(v)
        w = box.Z.ParameterAt(w)
        ' Plane is a structure, so moving this copy's origin leaves the box untouched while the
        ' axes keep the box orientation.
        Dim plane As Rhino.Geometry.Plane = box.Plane
        plane.Origin = plane.PointAt(u, v, w)
        DA.SetData(0, plane)
        DA.SetData(1, plane.Origin)
        DA.SetData(2, inc)
    End Sub

    ''' <summary>
    ''' Provides an Icon for every component that will be visible in the User Interface.
    ''' Icons need to be 24x24 pixels.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_EvaluateBox
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
        Get
            Return GH_Exposure.tertiary Or GH_Exposure.obscure
        End Get
    End Property

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{13B40E9C-3AED-4669-B2E8-60BD02091421}")
        End Get
    End Property
End Class
End Namespace
