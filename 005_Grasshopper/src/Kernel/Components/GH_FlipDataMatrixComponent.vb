' Transposes a tree treated as a matrix, so that output branch t holds item t of every input
' branch, in input branch order. It first checks that all input paths have the same length and
' differ from the first path at one position only. That position is the locus. Each output path is
' a copy of the first input path with the locus replaced by t. Branches shorter than the longest
' one are padded with Nothing.
Imports System
Imports System.Collections.Generic
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Summary of GH_FlipDataMatrixComponent
  ''' </summary>
  Public Class GH_FlipDataMatrixComponent
    Inherits GH_Component

    ''' <summary>
    ''' Initializes a new instance of the GH_FlipDataMatrixComponent class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Flip Matrix", "Flip", "Flip a matrix-like data tree by swapping rows and columns.", "Sets", "Tree")
      Hidden = True

    End Sub

    ''' <summary>
    ''' Registers all the input parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(pManager As GH_InputParamManager)
      pManager.AddGenericParameter("Data", "D", "Data matrix to flip", GH_ParamAccess.tree)
    End Sub


    ''' <summary>
    ''' Registers all the output parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(pManager As GH_OutputParamManager)
      pManager.AddGenericParameter("Data", "D", "Flipped data matrix", GH_ParamAccess.tree)
    End Sub


    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      DA.DisableGapLogic()

      Dim input As GH_Structure(Of IGH_Goo) = Params.Input(0).VolatileData
      ' An empty input sets no output.
      If input.IsEmpty Then Return    'Input is gap

      'Test #1, all paths have the same length
      Dim loc As Integer = input.Path(0).Length
      For i = 1 To input.PathCount - 1
        If input.Path(i).Length <> loc Then
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "All paths in the input tree must have the same length")
          Return
        End If
      Next

      'Test #2, all paths must differ at a single locus.
      Dim match_locus As Integer = -1
      ' A single path uses its last position as the locus: input {0;2} gives outputs {0;0}, {0;1},
      ' and so on.
      If input.PathCount = 1 Then
        match_locus = loc - 1
      Else
        For h = 1 To input.PathCount - 1
          For i = 0 To loc - 1
            ' Each path is compared with the first: {0;0;1} and {0;1;1} fix the locus at 1, and a
            ' later path that differs at position 2 is an error.
            If input.Path(0)(i) <> input.Path(h)(i) Then
              If match_locus < 0 OrElse match_locus = i Then
                match_locus = i
              Else
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "All paths may only differ at a single locus")
                Return
              End If
            End If
          Next
        Next
      End If

      Dim output As New GH_Structure(Of IGH_Goo)
      Dim t As Integer = 0
      Do
        Dim branch As New List(Of IGH_Goo)
        ' Copying the first path keeps every position except the locus unchanged.
        Dim path As New GH_Path(input.Path(0))
        path(match_locus) = t

        Dim has_data = False
        For i = 0 To input.PathCount - 1
          ' With branches of 3 items and 1 item: t=0 gives {a0,b0}, t=1 gives {a1,Nothing}, t=2
          ' gives {a2,Nothing}, and t=3 finds no data and stops.
          If t < input.Branches(i).Count Then
            branch.Add(input.Branches(i)(t))
            has_data = True
          Else
            branch.Add(Nothing)
          End If
        Next

        ' The loop ends at the first t for which no input branch has an item.
        If Not has_data Then Exit Do
        output.AppendRange(branch, path)
        t += 1
      Loop While t <= Integer.MaxValue

      DA.SetDataTree(0, output)
    End Sub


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


    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{41AA4112-9C9B-42f4-847E-503B9D90E4C7}")
      End Get
    End Property

  End Class
End Namespace
