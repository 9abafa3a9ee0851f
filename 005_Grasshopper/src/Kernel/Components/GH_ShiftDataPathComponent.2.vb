' Shortens every branch path of a tree by removing elements from one end, while keeping each
' branch's items. A negative offset removes elements from the end of the path, a positive one
' removes them from the start, and zero leaves paths unchanged. Branches whose paths shrink to
' zero length are reported and left out.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Provides a component to shift all indices in a data tree.
  ''' </summary>
  Public Class GH_ShiftDataPathComponent
    Inherits GH_Component

    ''' <summary>
    ''' Initializes a new instance of the GH_ShiftDataPathComponent component class.
    ''' </summary>
    Public Sub New()
      MyBase.New("偏移路径", "偏移路径", "移动所有数据树路径中的索引", "集合", "树")
    End Sub

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ShiftDataPaths_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{2D61F4E0-47C5-41d6-A41D-6AFA96EE63AF}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.tertiary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("要偏移路径的树", "D", "要偏移路径的树", GH_ParamAccess.tree)
      ' The default of -1 drops the last path element, so {0;3;1} becomes {0;3}.
      pManager.AddIntegerParameter("偏移值", "O", "要偏移的分支路径的偏移值", GH_ParamAccess.item, -1)
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("偏移后的树", "D", "偏移后的树", GH_ParamAccess.tree)
    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
      Dim tree As GH_Structure(Of IGH_Goo) = Nothing
      Dim shift As Integer = 0

      If DA.GetDataTree(0, tree) AndAlso DA.GetData(1, shift) Then
        Dim r = New GH_Structure(Of IGH_Goo)()

        For i = 0 To tree.PathCount - 1
          Dim p = tree.Path(i)
          Dim b = tree.Branches(i)

          If shift <> 0 Then
            ' One element is culled per unit of offset; offset 2 turns {0;3;1} into {1} through
            ' two CullFirstElement calls.
            For j = 1 To Math.Abs(shift)
              If shift < 0 Then
                p = p.CullElement()
              Else
                p = p.CullFirstElement()
              End If
            Next

            ' A path emptied by the shift, such as {0;1} with offset -2, gets an error and its
            ' branch is skipped.
            If p.Length = 0 Then
              AddRuntimeMessage(GH_RuntimeMessageLevel.[Error], String.Format("Path {0} was shifted out of existence", tree.Path(i)))
              Continue For
            End If
          End If

          ' Branches shortened to the same path are appended into one branch.
          r.AppendRange(b, p)
        Next

        DA.SetDataTree(0, r)
      End If
    End Sub
  End Class
End Namespace
