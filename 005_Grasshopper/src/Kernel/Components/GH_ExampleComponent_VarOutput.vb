' Implements a hidden component that sends each path of an input data tree to its own output, one
' path per output, in order. It starts with one output. The Synch outputs menu item adds or
' removes outputs to match the current path count, records an undo and re-solves. Write and Read
' persist the parameter set, so a saved output layout is restored.
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  Public Class GH_ExampleComponent_VarOutput
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Extract Paths", "ExPath", "Extract all the paths from a tree", "Sets", "Tree")
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return Kernel.GH_Exposure.hidden
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{065361F4-B482-4a8a-A872-A33AB373AFC2}")
      End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.Register_GenericParam("Tree", "T", "Data tree to examine", GH_ParamAccess.tree)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.Register_PathParam("Path 1", "1", "1st path in tree")
    End Sub

    ''' <summary>
    ''' Paths are read from the input's volatile data and assigned to outputs in order. With 3 paths
    ''' and 2 outputs, the first two paths go out and a warning reports fewer outputs than paths.
    ''' </summary>
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      Dim branches As IList(Of GH_Path) = Params.Input(0).VolatileData.Paths
      ' An empty tree sets no outputs and raises no warning.
      If (branches.Count = 0) Then Return

      If (branches.Count < Params.Output.Count) Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "There are more outputs than paths in the tree.")
      ElseIf (branches.Count > Params.Output.Count) Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "There are fewer outputs than paths in the tree.")
      End If

      For i As Integer = 0 To Math.Min(Params.Output.Count, branches.Count) - 1
        DA.SetData(i, branches.Item(i))
      Next
    End Sub

    Protected Overrides Sub AppendAdditionalComponentMenuItems(ByVal menu As System.Windows.Forms.ToolStripDropDown)
      GH_DocumentObject.Menu_AppendGenericMenuItem(menu, "Synch outputs", AddressOf Menu_SynchOutputClicked, Nothing, Nothing, True, False)
    End Sub
    ''' <summary>
    ''' Matches the output count to the path count of the current input data. Equal counts return
    ''' before any undo record is made.
    ''' </summary>
    Private Sub Menu_SynchOutputClicked(ByVal sender As Object, ByVal e As EventArgs)
      Dim branches As IList(Of GH_Path) = Params.Input(0).VolatileData.Paths
      If (branches.Count = Params.Output.Count) Then Return

      RecordUndoEvent("Synch output")

      If (branches.Count > Params.Output.Count) Then
        ' New outputs are numbered from the current count + 1. With 1 output and 3 paths, this
        ' adds Path 2 (2nd) and Path 3 (3rd).
        For i As Integer = Params.Output.Count + 1 To branches.Count
          Dim param As New Param_GenericObject
          param.Name = "Path " + i.ToString
          param.NickName = i.ToString

          If (i.ToString.EndsWith("1")) Then
            param.Description = i.ToString + "st path in tree"
          ElseIf (i.ToString.EndsWith("2")) Then
            param.Description = i.ToString + "nd path in tree"
          ElseIf (i.ToString.EndsWith("3")) Then
            param.Description = i.ToString + "rd path in tree"
          Else
            param.Description = i.ToString + "th path in tree"
          End If

          Params.RegisterOutputParam(param)
        Next
      Else
        ' Surplus outputs are removed from the end, so the lowest-numbered ones stay.
        While Params.Output.Count > branches.Count
          Dim param As IGH_Param = Params.Output(Params.Output.Count - 1)
          Params.UnregisterOutputParameter(param)
        End While
      End If

      ' Announces the changed parameter layout, then expires the solution so the outputs are
      ' filled again.
      Params.OnParametersChanged()
      Me.ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Writes all parameter data, including the current outputs, ahead of the base component data.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Me.Params.WriteAllParameterData(writer)
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Clearing first makes the stored parameters replace the default output from the constructor
      ' instead of being added to it.
      Me.Params.Clear()
      Me.Params.ReadAllParameterData(reader)
      Return MyBase.Read(reader)
    End Function

  End Class

End Namespace
