' Hidden Grasshopper component that reads one surface and outputs its parameter domain as a
' two-dimensional interval. SolveInstance takes the surface input and stops with an error message
' if its geometry cannot be loaded. Otherwise it pairs the face's u domain (index 0) with its v
' domain (index 1).
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino.Geometry

Namespace SurfaceComponents.AnalysisComponents
  Public Class Component_SurfaceDomain_OBSOLETE
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Surface domain [OBSOLETE]", "Dom", "Retrieve the surface domain in {u} and {v} directions. Note that 2D interval parameter automatically cast from surfaces already", "Surface", "Analysis")
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Hidden exposure keeps the component off the ribbon tabs, while its fixed GUID still
        ' identifies it in saved definitions.
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
      pManager.AddSurfaceParameter("Surface", "S", "Surface for domain retrieval", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
      pManager.AddInterval2DParameter("Domain", "D", "Domain in u and v directions", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub SolveInstance(ByVal iData As IGH_DataAccess)
      Dim surfaceIn As GH_Surface = Nothing
      If Not iData.GetData(Of GH_Surface)(0, surfaceIn) Then Return

      If Not surfaceIn.LoadGeometry Then
        Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Surface geometry failed to load")
        Return
      End If

      Dim _surface As Surface = surfaceIn.Face
      ' Example: a face with u domain 0 to 4 and v domain 2 to 5 gives the interval {0 to 4, 2 to
      ' 5}.
      Dim _domain As New UVInterval(_surface.Domain(0), _surface.Domain(1))
      iData.SetData(0, _domain)
    End Sub

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{304536C6-A5BE-46c3-8DFC-392382DD35D6}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return Nothing
      End Get
    End Property

  End Class
End Namespace
