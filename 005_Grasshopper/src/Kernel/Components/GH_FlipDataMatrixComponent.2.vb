Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Provides a component to flip tree matrices.
  ''' </summary>
  Public Class GH_FlipDataMatrixComponent
    Inherits GH_Component

    ''' <summary>
    ''' Initializes a new instance of the GH_FlipDataMatrixComponent component class.
    ''' </summary>
    Public Sub New()
      MyBase.New("翻转矩阵", "翻转矩阵", "通过交换行和列来翻转类似矩阵的数据树.", "集合", "树")
      MyBase.Hidden = True 'Hide by default
    End Sub

    ''' <summary>
    ''' Registers all the input parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(pManager As Kernel.GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("要翻转的数据矩阵", "D", "要翻转的数据矩阵", GH_ParamAccess.tree)
    End Sub

    ''' <summary>
    ''' Registers all the output parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(pManager As Kernel.GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("翻转后的数据矩阵", "D", "翻转后的数据矩阵", GH_ParamAccess.tree)
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      DA.DisableGapLogic()

      Dim _in = DirectCast(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
      If _in.IsEmpty Then Return

      ' Path(0) always exists here because an empty tree returned above.
      Dim path_len = _in.Path(0).Length

      For i = 1 To _in.PathCount - 1
        If _in.Path(i).Length <> path_len Then
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "All paths in the input tree must have the same length")
          Return
        End If
      Next

      ' The locus is the single index where the paths differ. With one path, the last index is
      ' used. For {0;0},{0;1},{0;2} the locus is 1.
      Dim divergence_locus = -1
      If _in.PathCount = 1 Then
        divergence_locus = path_len - 1
      Else
        For i = 1 To _in.PathCount - 1
          'Only allow a single difference item
          For j = 0 To path_len - 1
            ' Every path is compared with the first path only.
            If _in.Path(0)(j) = _in.Path(i)(j) Then
              Continue For
            End If

            If divergence_locus < 0 OrElse divergence_locus = j Then
              divergence_locus = j
            Else
              AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "All paths may only differ at a single locus")
              Return
            End If
          Next
        Next
      End If

      Dim _out = New GH_Structure(Of IGH_Goo)()
      Dim k = 0
      Dim more = 0
      ' Output row k collects item k of every input branch, and shorter branches add Nothing to
      ' keep columns aligned. For example, {0;0}=[a,b,c] and {0;1}=[d,e] give {0;0}=[a,d],
      ' {0;1}=[b,e], {0;2}=[c,Nothing].
      While k <= Integer.MaxValue
        Dim branch = New List(Of IGH_Goo)()
        Dim path = New GH_Path(_in.Path(0))
        ' The output path is a copy of the first input path with the locus set to k.
        path(divergence_locus) = k
        more = 0

        For i = 0 To _in.PathCount - 1
          If k < _in.Branches(i).Count Then
            branch.Add(_in.Branches(i)(k))
            more += 1
          Else
            branch.Add(Nothing)
          End If
        Next

        ' The loop ends at the first k that no branch reaches, so the row count equals the longest
        ' branch length.
        If more = 0 Then
          'All branches were too short
          Exit While
        End If

        _out.AppendRange(branch, path)
        k += 1
      End While

      DA.SetDataTree(0, _out)
    End Sub

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{41AA4112-9C9B-42f4-847E-503B9D90E4C7}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_MatrixFlip_24x24
      End Get
    End Property
  End Class
End Namespace
