Option Explicit On
Option Strict On
Option Infer Off

Imports System
Imports System.Linq

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters


Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Represents the GH_MatchTreeComponent object.
  ''' </summary>
  Public Class GH_MatchTreeComponent
    Inherits GH_Component

    ''' <summary>
    ''' Initializes a new instance of the GH_MatchTreeComponent class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Match Tree", "Match", "Match one data tree with another.", "Sets", "Tree")
    End Sub

    ''' <summary>
    ''' Registers all the input parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Data tree to modify", GH_ParamAccess.tree)
      pManager.AddGenericParameter("Guide", "G", "Data tree to match", GH_ParamAccess.tree)
    End Sub

    ''' <summary>
    ''' Registers all the output parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Matched data tree containing the data of T but the layout of G", GH_ParamAccess.tree)
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
      DA.DisableGapLogic()

      Dim D As GH_Structure(Of IGH_Goo) = DirectCast(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
      Dim G As GH_Structure(Of IGH_Goo) = DirectCast(Params.Input(1).VolatileData, GH_Structure(Of IGH_Goo))
      Dim T As GH_Structure(Of IGH_Goo) = DirectCast(Params.Output(0).VolatileData, GH_Structure(Of IGH_Goo))

      T.Clear()

      ' Only the number of branches must match. Branch sizes may differ, and the guide's items are
      ' never used.
      If (D.PathCount <> G.PathCount) Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Input trees must have equal number of paths")
        Exit Sub
      End If

      ' Branches are paired by position, not by path value. The i-th branch of D is placed at the
      ' i-th path of G, so each output branch keeps D's items under G's path.
      For i As Integer = 0 To D.PathCount - 1
        T.AppendRange(D.Branches(i), G.Paths(i))
      Next

    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.dropdown Or GH_Exposure.tertiary
      End Get
    End Property

    ''' <summary>
    ''' Provides an Icon for every component that will be visible in the User Interface.
    ''' Icons need to be 24x24 pixels.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        'You can add image files to your project resources and access them like this:
        Return My.Resources.Res_ObjectIcons.Obj_MatchTree_24x24
      End Get
    End Property

    ''' <summary>
    ''' Gets the GUID of this component.  Each component must have a unique GUID.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{46372D0D-82DC-4ACB-ADC3-25D1FDE04C4E}")
      End Get
    End Property
  End Class

End Namespace
