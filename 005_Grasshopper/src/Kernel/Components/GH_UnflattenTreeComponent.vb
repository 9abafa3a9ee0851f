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
  ''' Represents the GH_UnflattenTreeComponent object.
  ''' </summary>
  Public Class GH_UnflattenTreeComponent
    Inherits GH_Component

    ''' <summary>
    ''' Initializes a new instance of the GH_UnflattenTreeComponent class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Unflatten Tree", "Unflatten", "Unflatten a data tree by moving items back into branches.", "Sets", "Tree")
    End Sub

    ''' <summary>
    ''' Registers all the input parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Data tree to unflatten", GH_ParamAccess.tree)
      pManager.AddGenericParameter("Guide", "G", "Guide data tree that defines the path layout", GH_ParamAccess.tree)
    End Sub

    ''' <summary>
    ''' Registers all the output parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Unflattened data tree", GH_ParamAccess.tree)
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

      ' If either tree has no branches, the output stays empty and no message is given.
      If (D.PathCount = 0) OrElse (G.PathCount = 0) Then
        Exit Sub
      End If

      ' The items are copied into a list that is consumed from the front, so D itself is never
      ' changed.
      Dim source As New List(Of IGH_Goo)(D.AllData(False))
      ' Only the paths and item counts of the guide are used, not its values. Each guide branch
      ' takes the next run of items in order. For example, guide branches of 2 and 3 items with 5
      ' source items put items 0–1 at the first path and 2–4 at the second.
      For i As Integer = 0 To G.PathCount - 1

        Dim local As GH_Path = G.Paths(i)
        Dim count As Integer = G.Branches(i).Count

        ' When items run short, the branches already filled stay in T.
        If (source.Count < count) Then
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Flattened tree has fewer items than guide tree.")
          Exit Sub
        End If

        Dim objs As List(Of IGH_Goo) = source.GetRange(0, count)
        source.RemoveRange(0, count)

        T.AppendRange(objs, local)

      Next

      ' Leftover items are dropped. The branches already filled are still output.
      If (source.Count > 0) Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Flattened tree has more items than guide tree.")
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
        Return My.Resources.Res_ObjectIcons.Obj_UnflattenTree_24x24
      End Get
    End Property

    ''' <summary>
    ''' Gets the GUID of this component.  Each component must have a unique GUID.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{B8E2AA8F-8830-4EE1-BB59-613EA279C281}")
      End Get
    End Property
  End Class

End Namespace
