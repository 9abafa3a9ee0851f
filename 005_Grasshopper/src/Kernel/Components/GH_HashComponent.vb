' Implements a hidden component that outputs a hash of its parameters as a string. It takes a
' double item input and a string tree input and writes a single result.
Namespace Grasshopper.Kernel.Components
  Public Class GH_HashComponent
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Hash", "Hash", "Hash parameters", "Extra", "Hash")
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return Kernel.GH_Exposure.hidden
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{04E32808-5B52-461d-BA64-448967743249}")
      End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.Register_DoubleParam("Double", "D", "Double parameter", GH_ParamAccess.item)
      pManager.Register_StringParam("String", "S", "String parameter", "default", GH_ParamAccess.tree)
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.Register_StringParam("Hash", "H", "Hash of input")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      ' Only iteration 0 writes. The Guid from Params.GetHashCode over all hash fields is output
      ' in its string form.
      DA.DisableGapLogic(0)
      If (DA.Iteration = 0) Then
        Dim hash As Guid = Params.GetHashCode(GH_ParamHashFields.All)
        DA.SetData(0, hash.ToString)
      End If
    End Sub

  End Class
End Namespace
