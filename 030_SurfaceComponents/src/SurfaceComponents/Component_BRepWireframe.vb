' A Grasshopper component that returns the isocurve wireframe of a Brep at a chosen density. The
' density input is clamped before use. A warning replaces the output when nothing can be
' extracted.
Imports Grasshopper.Kernel
Imports Rhino.Geometry

Namespace SurfaceComponents.SurfaceComponents
  Public Class Component_BRepWireframe
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Brep Wireframe", "Wires", "Extract the wireframe curves of a Brep object.", "Surface", "Analysis")
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.AddBrepParameter("Brep", "B", "Base Brep", GH_ParamAccess.item)
      ' The default of -1 is also the lowest value the clamp below allows.
      pManager.AddIntegerParameter("Density", "D", "Wireframe isocurve density", GH_ParamAccess.item, -1I)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.AddCurveParameter("Wireframe", "W", "Wireframe curves", GH_ParamAccess.list)
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      Dim srf As Brep = Nothing
      Dim dns As Integer = -1

      If (Not DA.GetData(0, srf)) Then
        Return
      End If
      ' A missing density stops the solve, though the default makes this rare.
      If (Not DA.GetData(1, dns)) Then
        Return
      End If

      ' Clamps the density to the range -1 to 99; for example, 150 becomes 99 and -5 becomes -1.
      dns = System.Math.Max(dns, -1)
      dns = System.Math.Min(dns, 99)

      'Extract wireframe
      Dim wires As Curve() = srf.GetWireframe(dns)

      ' Covers both a null result and an empty array, so the output is never set to nothing
      ' useful.
      If (wires Is Nothing) OrElse (wires.Length = 0) Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "No wireframe curves could be extracted from the object")
        Return
      End If

      DA.SetDataList(0, wires)
    End Sub

    Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
      Get
        ' Combining the flags with Or applies both the primary and obscure exposure to this
        ' component.
        Return GH_Exposure.primary Or GH_Exposure.obscure
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{AC750E41-2450-4f98-9658-98FEF97B01B2}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_BRepWireframe
      End Get
    End Property
  End Class
End Namespace
