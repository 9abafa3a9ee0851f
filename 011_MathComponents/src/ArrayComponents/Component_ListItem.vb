' Retrieves data from Grasshopper lists and trees by position: single items by index, whole
' branches by path, and pairs of items related by an offset mask. The two single-item components
' share one flow: read the index and wrap flag, optionally remap the index with
' GH_MathUtil.WrapInteger, then reject any index still outside 0 to Count-1 with a warning before
' writing the item. The tree-based components first confirm that the requested path exists and
' report an error if it does not. A failed input read ends a solve with no output and no message.
Imports System.Linq
Imports System.Collections.Generic
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.Geometry

Namespace ArrayComponents
  ''' <summary>
  ''' The List input uses list access while Index and Wrap use item access, so each solve sees the
  ''' whole list together with one index and one wrap flag.
  ''' </summary>
  Public Class Component_ListItem
    Inherits GH_Component
    Implements IGH_InitCodeAware

    Public Sub New()
      MyBase.New("List Item", "Item", "Retrieve a specific item from a list.", "Sets", "List")
    End Sub

    ''' <summary>
    ''' Text typed when the component is created is handed to input 1, the Index parameter.
    ''' </summary>
    Public Sub SetInitCode(ByVal code As String) Implements IGH_InitCodeAware.SetInitCode
      AssignInitCodeToInputParameter(1, code)
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
      pManager.Register_GenericParam("List", "L", "Base list", GH_ParamAccess.list)
      ' Defaults to 0, the first item, when nothing is connected.
      pManager.Register_IntegerParam("Index", "i", "Item index", 0)
      ' Off by default, so an out-of-range index produces a warning instead of being remapped.
      pManager.Register_BooleanParam("Wrap", "W", "Wrap index to list bounds", False)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
      pManager.Register_GenericParam("Element", "E", "Item at {i'}")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
      Dim index As GH_Integer = Nothing
      Dim wrap As GH_Boolean = Nothing
      ' Index and Wrap are read before the list; if either read fails, the solve ends with no
      ' output and no message.
      If Not DA.GetData(1, index) Then Return
      If Not DA.GetData(2, wrap) Then Return

      Dim L As New List(Of IGH_Goo)
      If Not DA.GetDataList(0, L) Then Return
      ' An empty list ends the solve silently. Because this check comes before wrapping, the wrap
      ' call never sees a count of zero.
      If L.Count = 0 Then Return

      ' Wrap replaces index with a new GH_Integer holding the remapped value. The range checks
      ' below still run afterwards, so they guard both the wrapped and the unwrapped case.
      If wrap.Value Then index = New GH_Integer(GH_MathUtil.WrapInteger(index.Value, L.Count))

      ' Without Wrap, for a three-item list an index of -1 stops here and an index of 3 stops at
      ' the next check; only 0, 1 and 2 reach the output.
      If index.Value < 0 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Supplied index too low, no possible solution")
        Return
      End If

      If index.Value >= L.Count Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Supplied index too high, no possible solution")
        Return
      End If

      ' The item is written out as the IGH_Goo read from the list, with no conversion.
      DA.SetData(0, L(index.Value))
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_ArrayIndex
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{285DDD8A-5398-4a3e-B3C2-361025711A51}")
      End Get
    End Property

    Protected Overrides ReadOnly Property HelpDescription() As String
      Get
        Return MyBase.Description & " Elements in a list are identified by their index. The first element is stored at index zero, the second element " & _
               "is stored at index one and so on and so forth. This component allows you to extract a single item from a list by index. " & _
               "<BR><BR> " & _
               "If Wrap equals true, then the index is always remapped (tiled) to be within the valid range of indices."
      End Get
    End Property

  End Class

  ''' <summary>
  ''' Unlike the list version, the whole tree arrives at once and the branch is chosen by the Path
  ''' input before the same index handling is applied.
  ''' </summary>
  Public Class Component_TreeItem
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Tree Item", "Item", "Retrieve a specific item from a data tree.", "Sets", "Tree")
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
      pManager.Register_GenericParam("Tree", "T", "Data Tree")
      pManager.Register_PathParam("Path", "P", "Data tree branch path")
      pManager.Register_IntegerParam("Index", "i", "Item index")
      pManager.Register_BooleanParam("Wrap", "W", "Wrap index to list bounds", False)

      ' Switching input 0 to tree access after registration makes GetDataTree receive the full
      ' structure in one call instead of item by item.
      pManager.Param(0).Access = GH_ParamAccess.tree
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
      pManager.Register_GenericParam("Element", "E", "Item at {P:i'}")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
      Dim tree As GH_Structure(Of IGH_Goo) = Nothing
      If Not DA.GetDataTree(0, tree) Then Return

      Dim path As GH_StructurePath = Nothing
      Dim index As GH_Integer = Nothing
      Dim wrap As GH_Boolean = Nothing
      If Not DA.GetData(1, path) Then Return
      If Not DA.GetData(2, index) Then Return
      If Not DA.GetData(3, wrap) Then Return

      ' A path missing from the tree is an error rather than a warning, and the solve stops before
      ' DataList is touched.
      If Not tree.PathExists(path.Value) Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Path {0} does not exist within this tree", path.Value))
        Return
      End If

      Dim L As List(Of IGH_Goo) = tree.DataList(path.Value)

      If wrap.Value Then index = New GH_Integer(GH_MathUtil.WrapInteger(index.Value, L.Count))

      If index.Value < 0 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Supplied index too low, no possible solution")
        Return
      End If

      ' For an empty branch without Wrap, every index fails: negative values at the check above,
      ' and zero or higher here.
      If index.Value >= L.Count Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Supplied index too high, no possible solution")
        Return
      End If

      DA.SetData(0, L(index.Value))
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_TreeItem
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{C1EC65A3-BDA4-4fad-87D0-EDF86ED9D81C}")
      End Get
    End Property

    Protected Overrides ReadOnly Property HelpDescription() As String
      Get
        Return MyBase.Description & " Elements in a list are identified by their index. The first element is stored at index zero, the second element " & _
               "is stored at index one and so on and so forth. This component allows you to extract a single item from a list by index. " & _
               "<BR><BR> " & _
               "If Wrap equals true, then the index is always remapped (tiled) to be within the valid range of indices."
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Uses the same path lookup as Tree Item but returns the entire branch as a list, with no Index
  ''' or Wrap inputs.
  ''' </summary>
  Public Class Component_TreeBranch
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Tree Branch", "Branch", "Retrieve a specific branch from a data tree.", "Sets", "Tree")
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
      pManager.Register_GenericParam("Tree", "T", "Data Tree")
      pManager.Register_PathParam("Path", "P", "Data tree branch path")
      pManager.Param(0).Access = GH_ParamAccess.tree
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
      pManager.Register_GenericParam("Branch", "B", "Branch at {P}")
    End Sub
    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
      Dim tree As GH_Structure(Of IGH_Goo) = Nothing
      If Not DA.GetDataTree(0, tree) Then Return

      Dim path As GH_StructurePath = Nothing
      If Not DA.GetData(1, path) Then Return

      If Not tree.PathExists(path.Value) Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, String.Format("Path {0} does not exist within this tree", path.Value))
        Return
      End If

      Dim L As List(Of IGH_Goo) = tree.DataList(path.Value)

      ' SetDataList writes every item of the branch to output 0; an existing but empty branch
      ' yields an empty output.
      DA.SetDataList(0, L)
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_TreeBranch
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{3A710C1E-1809-4e19-8C15-82ADCE31CD62}")
      End Get
    End Property

    Protected Overrides ReadOnly Property HelpDescription() As String
      Get
        Return MyBase.Description & " Elements in a list are identified by their index. The first element is stored at index zero, the second element " & _
               "is stored at index one and so on and so forth. This component allows you to extract a single item from a list by index. " & _
               "<BR><BR> " & _
               "If Wrap equals true, then the index is always remapped (tiled) to be within the valid range of indices."
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Outputs A and B are built as parallel trees, with each item of A at the same path and position
  ''' as its partner in B.
  ''' </summary>
  Public Class Component_RelativeItem
    Inherits GH_Component

    Public Sub New()
      MyBase.New("Relative Item", "RelItem", "Retrieve a relative item combo from a data tree", "Sets", "Tree")
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
      pManager.Register_GenericParam("Tree", "T", "Tree to operate on", GH_ParamAccess.tree)
      pManager.Register_StringParam("Offset", "O", "Relative offset for item combo")
      pManager.Register_BooleanParam("Wrap Paths", "Wp", "Wrap paths when the shift is out of bounds", False)
      pManager.Register_BooleanParam("Wrap Items", "Wi", "Wrap items when the shift is out of bounds", False)
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
      pManager.Register_GenericParam("Item A", "A", "Tree item")
      pManager.Register_GenericParam("Item B", "B", "Tree item relative to A")
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.obscure
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{FAC0D5BE-E3FF-4bbb-9742-EC9A54900D41}")
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_RelativeTreeItem
      End Get
    End Property

    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
      Dim tree As GH_Structure(Of IGH_Goo) = Nothing
      Dim pathMask As String = Nothing
      Dim pathWrap As Boolean = False
      Dim itemWrap As Boolean = False

      If Not DA.GetDataTree(0, tree) Then Return
      If Not DA.GetData(1, pathMask) Then Return
      If Not DA.GetData(2, pathWrap) Then Return
      If Not DA.GetData(3, itemWrap) Then Return

      ' ParseString turns the mask text into a GH_PathOffset and returns Nothing when the text
      ' cannot be parsed, which is reported as an error.
      Dim pathOffs As GH_PathOffset = GH_PathOffset.ParseString(pathMask)
      If pathOffs Is Nothing Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Offset mask is not valid")
        Return
      End If

      ' Both wrap flags are set on the offset object before any OffsetPath call, so every call in
      ' the loop sees the same settings.
      pathOffs.PathWrap = pathWrap
      pathOffs.ItemWrap = itemWrap


      Dim pathA As GH_Path, pathB As GH_Path, indexB As Integer
      Dim A As IGH_Goo, B As IGH_Goo
      Dim L As List(Of IGH_Goo)

      ' Fresh output trees are built, so the input tree is never edited.
      Dim outA As New GH_Structure(Of IGH_Goo)
      Dim outB As New GH_Structure(Of IGH_Goo)

      ' pi indexes Paths and Branches together, so pathA and L always refer to the same branch;
      ' every item of every branch is visited in order.
      For pi As Integer = 0 To tree.PathCount - 1
        pathA = tree.Paths(pi)
        L = tree.Branches(pi)
        For ii As Integer = 0 To L.Count - 1
          ' pathB is cleared before each call so no value from an earlier item carries into this
          ' one.
          pathB = Nothing
          ' When OffsetPath returns False, the item has no partner under the mask and wrap
          ' settings, and it is left out of both outputs.
          If Not pathOffs.OffsetPath(pathA, ii, tree, pathB, indexB) Then Continue For

          A = tree.DataList(pathA)(ii)
          B = tree.DataList(pathB)(indexB)

          ' B is appended under pathA, not pathB, which keeps the two outputs structurally
          ' identical; a skipped item shortens the matching branch of both outputs by one.
          outA.Append(A, pathA)
          outB.Append(B, pathA)
        Next
      Next

      DA.SetDataTree(0, outA)
      DA.SetDataTree(1, outB)
    End Sub
  End Class
End Namespace
