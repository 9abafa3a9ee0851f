' Shortens every path by removing its last D indices, so branches that end up with the same path
' are merged. Paths that are not longer than D are skipped and counted, and the count is reported
' in a single warning. SolveInstance works only on the first iteration and writes the output's
' volatile data directly.
Imports System
Imports System.Collections.Generic

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Component to cull a path from a data tree.
  ''' </summary>
  Public Class GH_TrimTreeComponent
    Inherits GH_Component

    ''' <summary>
    ''' Public constructor.
    ''' </summary>
    Public Sub New()
      MyBase.New("末端拍平", "末端拍平", "通过合并最外层的分支来减少树的复杂度.", "集合", "树")
    End Sub

#Region "Inputs & Outputs"
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("要拍平的树", "T", "要拍平的树", GH_ParamAccess.tree)
      ' D defaults to 1, which removes the last index from each path.
      pManager.AddIntegerParameter("深度", "D", "要拍平的深度", GH_ParamAccess.item, 1)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("被拍平的树", "T", "被拍平的树", GH_ParamAccess.tree)
    End Sub
#End Region

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      ' Later iterations only add a warning, so the tree is trimmed with the first D value.
      If DA.Iteration > 0 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "This component only accepts a snigle number for Depth")
        Return
      End If

      Dim w As Integer = 0
      If DA.GetData(1, w) Then
        ' A D of 0 passes this check. The loop below then removes nothing, so each path is kept as
        ' it is.
        If w < 0 Then
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Depth has to be a positive integer")
          Return
        End If

        DA.DisableGapLogic()

        Dim T As GH_Structure(Of IGH_Goo) = Params.Input(0).VolatileData
        Dim O As GH_Structure(Of IGH_Goo) = Params.Output(0).VolatileData

        O.Clear()
        Dim tooshort As Integer = 0

        For i As Integer = 0 To T.PathCount - 1

          Dim P As GH_Path = T.Path(i)
          Dim V As List(Of IGH_Goo) = T.Branches(i)

          ' A path must be longer than D so that at least one index remains. With D = 1, {0;2}
          ' becomes {0}, while {5} is skipped and counted.
          If Not P.Length > w Then
            tooshort += 1
          Else
            For k As Integer = 1 To w
              P = P.CullElement()
            Next
            ' AppendRange adds to any branch that already has this path. For example, with D = 1,
            ' {0;0} and {0;1} both end up in {0}, in input order.
            O.AppendRange(V, P)
          End If
        Next

        ' The singular and plural messages differ only in wording; both report the skipped
        ' branches.
        If tooshort = 1 Then
          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "The collapse depth is too large for one branch, it has been omitted")
        ElseIf tooshort > 1 Then
          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "The collapse depth is too large for " & tooshort & " branches, they were omitted")
        End If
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
        Return My.Resources.Res_ObjectIcons.Obj_TrimTree_24x24
      End Get
    End Property

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{1177D6EE-3993-4226-9558-52B7FD63E1E3}")
      End Get
    End Property
  End Class
End Namespace
