' Simplifies a tree by removing path indices that are shared across its branches.
' GH_Structure.Simplify does the work on a shallow duplicate of the input, and the result is
' handed over through DA.SetDataTree. The Boolean F input chooses between collapsing all overlaps
' and collapsing only leading ones. SolveInstance works only on the first iteration. The document
' event overrides only forward to the base class.
Imports System

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Component that allows simplification of a data tree.
  ''' </summary>
  Public Class GH_SimplifyTreeComponent
    Inherits GH_Component

    ''' <summary>
    ''' Public constructor.
    ''' </summary>
    Public Sub New()
      MyBase.New("简化", "简化树", "删除树所有分支之间的重叠数据来简化数据树.", "集合", "树")
    End Sub

#Region "Custom UI"

#End Region

#Region "Inputs & Outputs"
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("要简化的树", "T", "要简化的树.", GH_ParamAccess.tree)
      ' F defaults to False, which selects CollapseAllOverlaps.
      pManager.AddBooleanParameter("是否限制", "F", "是否仅限制在路径开始处的索引简化.", GH_ParamAccess.item, False)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("简化后的树", "T", "简化后的树.", GH_ParamAccess.tree)
    End Sub
#End Region

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      ' Gap logic is switched off and later iterations return, so the simplified tree is set only
      ' once.
      DA.DisableGapLogic()
      If DA.Iteration > 0 Then
        Return
      End If

      Dim tree As GH_Structure(Of IGH_Goo) = Params.Input(0).VolatileData
      ' Simplify changes paths, so it runs on a shallow duplicate and leaves the input parameter's
      ' own structure untouched.
      tree = tree.ShallowDuplicate()
      Dim flag As Boolean = False
      ' If F cannot be read, no output tree is set.
      If DA.GetData(1, flag) Then
        Dim mode As GH_SimplificationMode = GH_SimplificationMode.CollapseAllOverlaps
        ' True selects CollapseLeadingOverlaps, which removes only indices shared at the start of
        ' every path. In the help text's example, {0;1;0} becomes {1;0}.
        If (flag) Then
          mode = GH_SimplificationMode.CollapseLeadingOverlaps
        End If
        tree.Simplify(mode)
        ' This component sets its output through DA instead of clearing and filling the output's
        ' volatile data directly.
        DA.SetDataTree(0, tree)
      End If
    End Sub

#Region "Menu Extra"

#End Region


    ''' <summary>
    ''' Exposure.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary Or GH_Exposure.dropdown
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_SimplifyTree_24x24
      End Get
    End Property

    ''' <summary>
    ''' Gets the unique ID for this component. Do not change this ID after release.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{1303DA7B-E339-4e65-A051-82C4DCE8224D}")
      End Get
    End Property

    ''' <summary>
    ''' These three overrides only forward to the base class and add nothing of their own.
    ''' </summary>
    Public Overrides Sub AddedToDocument(ByVal document As GH_Document)
      MyBase.AddedToDocument(document)
    End Sub

    Public Overrides Sub RemovedFromDocument(ByVal document As GH_Document)
      MyBase.RemovedFromDocument(document)
    End Sub

    Public Overrides Sub MovedBetweenDocuments(ByVal oldDocument As GH_Document, ByVal newDocument As GH_Document)
      MyBase.MovedBetweenDocuments(oldDocument, newDocument)
    End Sub

    ''' <summary>
    ''' Gets the detailed description of this component.
    ''' </summary>
    Protected Overrides ReadOnly Property HelpDescription() As String
      Get
        Return "Simplify a tree by removing the overlap shared amongst all branches. " & _
               "Imagine a tree with six branches: <BR><BR>" & Environment.NewLine & "A = {0;1;0}<BR>" & Environment.NewLine & "B = {0;1;1}" & _
               "<BR>" & Environment.NewLine & "C = {0;1;2}<BR>" & Environment.NewLine & "D = {0;2;0}<BR>" & Environment.NewLine & "E = {0;2;1}<BR>" & Environment.NewLine & _
               "F = {0;3;0}<BR><BR>" & Environment.NewLine & "As you can see all these branches share the same first index (0). " & _
               "Thus if you were to Simplify this tree, you'd end up with: <BR><BR>" & Environment.NewLine & "A = {1;0}<BR>" & Environment.NewLine & _
               "B = {1;1}<BR>" & Environment.NewLine & "C = {1;2}<BR>" & Environment.NewLine & "D = {2;0}<BR>" & Environment.NewLine & "E = {2;1}<BR>" & Environment.NewLine & "F = {3;0}<BR><BR>"
      End Get
    End Property

  End Class
End Namespace
