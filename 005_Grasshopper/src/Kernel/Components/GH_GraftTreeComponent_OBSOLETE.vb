' Grafts the input tree one input path at a time, and a single Boolean Strip input decides whether
' null items get their own branches. SolveInstance does its work only on the first iteration. If S
' holds more than one value it reports an error but carries on with the value it reads. The result
' is written straight into the output's volatile data. Exposure returns hidden, so the component
' is kept off the component tabs.
Imports System
Imports System.Linq

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Grafting has become a native feature in all Grasshopper parameters, use that instead.
  ''' </summary>
  Public Class GH_GraftTreeComponent_OBSOLETE
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Graft Tree", "Graft", "Graft a tree by adding an extra branch for every data item.", "Sets", "Tree")
    End Sub

#Region "Inputs & Outputs"
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("Data", "D", "Data to graft", GH_ParamAccess.tree)
      ' Strip defaults to False, so null items are grafted unless S is set.
      pManager.AddBooleanParameter("Strip", "S", "Do not create branches for null items", GH_ParamAccess.item, False)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      ' SolveInstance fills this output's volatile data itself rather than through DA.SetData.
      pManager.AddGenericParameter("Tree", "T", "Graft result", GH_ParamAccess.item)
    End Sub
#End Region

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      ' S has item access, so several S values lead to several iterations. Returning after the
      ' first one builds the grafted tree only once.
      If DA.Iteration > 0 Then
        Return
      End If
      ' No return follows the error, so the component still runs with the first S value that DA
      ' supplies.
      If Params.Input(1).VolatileDataCount > 1 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "This component only accepts a single value for [S].")
      End If

      Dim strip As Boolean = Nothing

      ' If S cannot be read, the output is not rebuilt.
      If DA.GetData(1, strip) Then
        DA.DisableGapLogic()

        Dim T As GH_Structure(Of IGH_Goo) = Params.Input(0).VolatileData
        Dim O As GH_Structure(Of IGH_Goo) = Params.Output(0).VolatileData

        O.Clear()
        O.MergeStructure(T)

        ' Iterates the input's paths, not O's, because grafting changes O's paths while the loop
        ' runs. Null items get their own branches unless Strip is set, so {0;1} holding 3 items
        ' becomes {0;1;0}, {0;1;1} and {0;1;2}.
        For Each Path As GH_Path In T.Paths
          ' Neither graft call includes GraftEmptyLists, the flag that GH_GraftTreeComponent adds
          ' for empty branches.
          If strip Then
            O.Graft(GH_GraftMode.None, Path)
          Else
            O.Graft(GH_GraftMode.GraftNullItems, Path)
          End If
        Next
      End If
    End Sub

    ''' <summary>
    ''' Exposure in Grasshopper interface
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        ' Hidden exposure keeps this component off the component tabs.
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_Graft_24x24
      End Get
    End Property

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{10A8674B-F4BB-4fdf-A56E-94DC606ECF33}")
      End Get
    End Property

    ''' <summary>
    ''' Gets the detailed description of this component.
    ''' </summary>
    Protected Overrides ReadOnly Property HelpDescription() As String
      Get
        ' The help text explains both flattening and grafting using the example of two 3-item
        ' branches that become six single-item branches.
        Return "Typically, data items are stored in branches at specific index values (0 for the first item, " & _
               "1 for the second item, and so on and so forth) and branches are stored in trees at specific " & _
               "branch paths, for example: {0;1}, which indicates the second sub-branch of the first main " & _
               "branch. <BR><BR>" & Environment.NewLine & "By Flattening a tree, all branching information is removed and all the Data " & _
               "items in that tree are appended to a single branch. Grafting is somewhat like the opposite of " & _
               "this operation; it creates a new branch for every single data item. For example, imagine we " & _
               "have a tree with 2 branches: <BR><BR>" & Environment.NewLine & "A = {0;0}<BR>" & Environment.NewLine & "B = {0;1}<BR><BR>" & Environment.NewLine & _
               "Each branch contains 3 data items (index from 0 to 2). <BR><BR> " & Environment.NewLine & "When we graft " & _
               "this tree, we end up with 6 branches, each of which contains only a single item: <BR><BR>" & Environment.NewLine & _
               "Aa = {0;0;0}<BR>" & Environment.NewLine & "Ab = {0;0;1}<BR>" & Environment.NewLine & "Ac = {0;0;2}<BR>" & Environment.NewLine & "Ba = {0;1;0}<BR>" & Environment.NewLine & _
               "Bb = {0;1;1}<BR>" & Environment.NewLine & "Bc = {0;1;2}"
      End Get
    End Property
  End Class
End Namespace
