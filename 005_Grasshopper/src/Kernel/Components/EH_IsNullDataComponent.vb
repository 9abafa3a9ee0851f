' Builds a Boolean tree with the same paths and branch lengths as the input tree. Each output item
' is True where the input item at that position is Nothing and False otherwise. The component is
' hidden from the UI, reads and writes the parameters' volatile data directly, and does all of its
' work in the first iteration.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types


Namespace Grasshopper.Kernel.Components

  Public Class EH_IsNullDataComponent : Inherits EH_Component

#Region " Constructors "

    Public Sub New()
      MyBase.New("Null Check", _
                 "Null", _
                 "Test all items in a data tree for null.", _
                 "Logic", _
                 "Tree")
    End Sub

#End Region

#Region " Register "

    Public Overrides ReadOnly Property ExposeInUI As Boolean
      Get
        Return False
      End Get
    End Property

    Protected Overrides Sub RegisterInputParams(ByVal pManager As EH_Component.EH_InputParamManager)
      pManager.Register_GenericParam("Data", "D", "Data tree to test", False)
      pManager(0).Access = EH_ParamAccess.tree
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As EH_Component.EH_OutputParamManager)
      pManager.Register_BooleanParam("Null", "N", "True if corresponding item is null")
    End Sub
#End Region

#Region " Solve "
    Protected Overrides Sub SolveInstance(ByVal DA As IEH_DataAccess)
      ' The whole tree is processed in one pass, so later iterations return without redoing the
      ' work.
      If (DA.Iteration > 0) Then Return
      DA.DisableGapLogic()

      Dim old_tree As EH_Structure(Of IEH_Goo) = Params.Input(0).VolatileData
      Dim new_tree As EH_Structure(Of EH_Boolean) = Params.Output(0).VolatileData
      ' Clearing removes results from a previous solution before any branch is appended.
      new_tree.Clear()

      Dim branch As IList
      For i As Integer = 0 To old_tree.PathCount - 1
        Dim path As EH_Path = old_tree.Path(i)
        branch = old_tree.Branch(i)

        Dim new_branch As New List(Of EH_Boolean)
          For q As Integer = 0 To branch.Count - 1
            ' The check is on the item reference itself. For example, a branch {0} holding [a,
            ' Nothing, b] becomes [False, True, False] under {0}.
            If ( branch(q) Is Nothing ) Then
              New_Branch.Add( New EH_Boolean(True) )
            Else
              New_Branch.Add( New EH_Boolean(False) )
            End If
          Next

          ' Appending under the input path keeps each Boolean branch aligned, item for item, with
          ' the branch it was tested from.
          New_Tree.AppendRange(New_Branch, Path)
      Next

    End Sub
#End Region

#Region " Props "
    Public Overrides ReadOnly Property Icon_24x24() As System.Drawing.Bitmap
      Get
       Return My.Resources.Custom_24x24_IsNull
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
       Return New Guid("{E6859D1E-2B3D-4704-93EA-32714ACAE176}")
      End Get
    End Property

#End Region

  End Class
End Namespace
