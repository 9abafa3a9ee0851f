' Rebuilds a tree's shape from a guide tree. All items from T are taken in order into one list.
' Then, for each branch of G in order, as many items as that branch holds are taken from the front
' of the list and appended under G's path. Only the paths and branch sizes of G are used, never
' its item values.
Imports System
Imports System.Collections.Generic

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Component that allows unflattening of a data tree.
  ''' </summary>
  Public Class GH_UnflattenTreeComponent
    Inherits GH_Component

    ''' <summary>
    ''' Public constructor.
    ''' </summary>
    Public Sub New()
      MyBase.New("反拍平", "反拍平", "还原被拍平过的树.", "集合", "树")
    End Sub

#Region "Inputs & Outputs"
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("被拍平过的树", "T", "被拍平过的树", GH_ParamAccess.tree)
      pManager.AddGenericParameter("拍平参数", "G", "源树被拍平的参数", GH_ParamAccess.tree)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("被还原的树", "T", "被还原的树", GH_ParamAccess.tree)
    End Sub
#End Region

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      DA.DisableGapLogic()

      Dim tflat As GH_Structure(Of IGH_Goo) = Params.Input(0).VolatileData
      Dim tguid As GH_Structure(Of IGH_Goo) = Params.Input(1).VolatileData
      Dim tfact As GH_Structure(Of IGH_Goo) = Params.Output(0).VolatileData

      tfact.Clear()

      ' If either tree has no branches, the output stays cleared.
      If tflat.PathCount = 0 OrElse tguid.PathCount = 0 Then
        ' Nothing really needs to be done...
        Return
      End If

      ' Passing False keeps null items, so the item positions line up with the counts in the guide
      ' branches.
      Dim total As New List(Of IGH_Goo)(tflat.AllData(False))

      For i As Integer = 0 To tguid.PathCount - 1
        Dim epath As GH_Path = tguid.Path(i)
        Dim esize As Integer = tguid.Branch(i).Count

        ' When items run out, the error stops the loop, and any branches already appended stay in
        ' the output. For example, guide branches of 3 and 2 items with only 4 flat items fill the
        ' first branch, then stop on the second.
        If total.Count < esize Then
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Flattened tree has fewer items than guide tree.")
          Return
        Else
          ' Taking the items from the front and then removing them keeps the flat order, so each
          ' guide branch receives the next run of items.
          Dim segment As List(Of IGH_Goo) = total.GetRange(0, esize)
          total.RemoveRange(0, esize)

          tfact.AppendRange(segment, epath)
        End If
      Next

      ' Leftover items raise an error, but the rebuilt branches are still kept in the output.
      If total.Count > 0 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Flattened tree has more items than guide tree.")
      End If
    End Sub

    ''' <summary>
    ''' Exposure.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_UnflattenTree_24x24
      End Get
    End Property

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{B8E2AA8F-8830-4EE1-BB59-613EA279C281}")
      End Get
    End Property

  End Class
End Namespace
