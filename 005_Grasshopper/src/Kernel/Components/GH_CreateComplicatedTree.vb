Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Component that outputs a data tree, useful for debugging.
  ''' </summary>
  Public Class GH_CreateComplicatedTree
    Inherits GH_Component

    ''' <summary>
    ''' Initializes a new instance of the CreateComplicatedTree class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Complicated Tree", "Complex", "Create a complicated tree, useful for debugging", "Params", "Special")
    End Sub

    ''' <summary>
    ''' Certain components may not be available in the library to the end-user.
    ''' Such components are in experimental or development stage and should be
    ''' hidden away from users.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Hidden, so it is not offered among the listed components.
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
      ' There are no inputs for the CreateComplicatedTree. 
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
      pManager.Register_BooleanParam("Tree", "T", "Complicated tree")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      Dim Bool As New DataTree(Of GH_Boolean)
      ' Index 0 is the single output registered above.
      DA.SetDataTree(0, Bool)
    End Sub

    ''' <summary>
    ''' This id must stay fixed, because saved documents refer to the component by it.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{461EA877-D514-4591-8453-93ECB0BC3F24}")
      End Get
    End Property
  End Class
End Namespace
