Option Explicit On
Option Strict On
Option Infer Off

Imports System
Imports System.Linq
Imports System.Collections.Generic

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Represents the GH_TrimTreeComponent object.
  ''' </summary>
  Public Class GH_TrimTreeComponent
    Inherits GH_Component

    ''' <summary>
    ''' Initializes a new instance of the GH_TrimTreeComponent class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Trim Tree", "Trim", "Reduce the complexity of a tree by merging the outermost branches.", "Sets", "Tree")
    End Sub

    ''' <summary>
    ''' Registers all the input parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Data tree to flatten", GH_ParamAccess.tree)
      pManager.AddIntegerParameter("Depth", "D", "Number of outermost branches to merge", GH_ParamAccess.item, 1)
    End Sub

    ''' <summary>
    ''' Registers all the output parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Trimmed data tree", GH_ParamAccess.tree)
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
      ' Depth has item access, so several Depth values would give several iterations. Only the
      ' first is used and the rest only raise a warning.
      If (DA.Iteration > 0) Then
        Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "This component only accepts a snigle number for Depth")
        Exit Sub
      End If

      Dim Depth As Integer = 0
      If (DA.GetData(Of Integer)(1, Depth)) Then

        ' Zero is accepted and leaves every path unchanged.
        If (Depth < 0) Then
          Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Depth has to be a positive integer")
          Exit Sub
        End If

        DA.DisableGapLogic()

        Dim A As GH_Structure(Of IGH_Goo) = DirectCast(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
        Dim B As GH_Structure(Of IGH_Goo) = DirectCast(Params.Output(0).VolatileData, GH_Structure(Of IGH_Goo))
        B.Clear()

        Dim fault As Integer = 0

        For i As Integer = 0 To A.PathCount - 1

          Dim local As GH_Path = A.Paths(i)
          Dim data As List(Of IGH_Goo) = A.Branches(i)

          ' A path with no more indices than Depth would be left with none, so its branch is
          ' skipped and counted.
          If (local.Length <= Depth) Then
            fault += 1
          Else
            ' Each pass drops the last index. For example, with Depth 1, {0;1;2} and {0;1;3} both
            ' become {0;1}, and {4} is omitted.
            For j As Integer = 1 To Depth
              local = local.CullElement()
            Next

            ' Branches that end at the same path are appended into one, in input order.
            B.AppendRange(data, local)
          End If

        Next


        ' The count only chooses between the singular and plural wording.
        If (fault = 1) Then
          Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "The collapse depth is too large for one branch, it has been omitted")

        ElseIf (fault > 1) Then
          Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "The collapse depth is too large for " & fault & " branches, they were omitted")

        End If

      End If
    End Sub

    ''' <summary>
    ''' Exposure, determines where on the toolbar this component should sit.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    ''' <summary>
    ''' Provides an Icon for every component that will be visible in the User Interface.
    ''' Icons need to be 24x24 pixels.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        'You can add image files to your project resources and access them like this:
        Return My.Resources.Res_ObjectIcons.Obj_TrimTree_24x24
      End Get
    End Property

    ''' <summary>
    ''' Gets the GUID of this component.  Each component must have a unique GUID.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{1177D6EE-3993-4226-9558-52B7FD63E1E3}")
      End Get
    End Property

  End Class

End Namespace
