Imports System.ComponentModel

Namespace Grasshopper.Kernel.Data
  ''' <summary>
  ''' Plain numbered modes, not flags: Recursive (3) is its own mode and not SimpleReplace Or
  ''' SimpleAppend, so compare modes with = rather than testing bits.
  ''' </summary>
  Public Enum GH_ExpandMode
    None = 0
    SimpleReplace = 1
    SimpleAppend = 2
    Recursive = 3
  End Enum

  ''' <summary>
  ''' Flags enum: GraftAll is GraftNullItems combined with GraftEmptyLists (1 Or 2 = 3).
  ''' </summary>
  <Flags>
  Public Enum GH_GraftMode
    None = 0
    ''' <summary>
    ''' Being flags, a mode is tested with And; for example GraftAll And GraftEmptyLists is nonzero,
    ''' while None And either flag is 0.
    ''' </summary>
    GraftNullItems = 1
    GraftEmptyLists = 2
    GraftAll = 3
  End Enum

  ''' <summary>
  ''' Not a flags enum, so CollapseAllOverlaps (2) is a separate choice passed on its own to
  ''' Simplify.
  ''' </summary>
  Public Enum GH_SimplificationMode
    None = 0
    CollapseLeadingOverlaps = 1
    CollapseAllOverlaps = 2
  End Enum

  ''' <summary>
  ''' Grafting here takes a Boolean skip_nulls where IGH_Structure uses GH_GraftMode, and
  ''' MergeStructure accepts any IGH_Structure together with a type hint.
  ''' </summary>
  Public Interface IGH_DataTree
    Function MergeWithParameter(param As IGH_Param) As Boolean
    ReadOnly Property BranchCount() As Integer
    Sub SimplifyPaths()
    Sub RenumberPaths()
    Sub RenumberPaths(mask As String)
    Sub Flatten(Optional flatten_path As Grasshopper.Kernel.Data.GH_Path = Nothing)
    Sub Graft(path As Grasshopper.Kernel.Data.GH_Path, Optional skip_nulls As Boolean = False)
    Sub Graft(Optional skip_nulls As Boolean = False)
    Sub MergeStructure([structure] As IGH_Structure, hint As Parameters.IGH_TypeHint)
    Sub Clear()
    Sub ClearData()
    Sub TrimExcess()
  End Interface

  Public Interface IGH_Structure
    Function PathExists(path As GH_Path) As Boolean
    ''' <summary>
    ''' The location of the path is returned through the two ByRef indices rather than as a value.
    ''' </summary>
    Sub PathIndex(path As GH_Path, ByRef idx0 As Integer, ByRef idx1 As Integer)
    Function LongestPathIndex() As Integer
    Function ShortestPathIndex() As Integer

    Sub RemovePath(path As GH_Path)
    Sub ReplacePath(find As GH_Path, replace As GH_Path)
    Sub ExpandPath(path As GH_Path, element As Integer, mode As GH_ExpandMode)

    ''' <summary>
    ''' Two indexers: one by path and one by position.
    ''' </summary>
    ReadOnly Property Branch(path As GH_Path) As IList
    ''' <summary>
    ''' Positional twin of the path indexer above; both return a non-generic IList, so items come
    ''' back typed as Object.
    ''' </summary>
    ReadOnly Property Branch(index As Integer) As IList

    Function AllData(skipNulls As Boolean) As IGH_StructureEnumerator

    Sub Clear()
    Sub ClearData()
    Sub TrimExcess()
    Sub EnsureCapacity(capacity As Integer)

    ''' <summary>
    ''' Hidden from IntelliSense and marked obsolete. New code should call the GH_GraftMode
    ''' overloads instead.
    ''' </summary>
    <Obsolete("this method has been replaced by Graft(GH_GraftMode)")>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Sub Graft(clearSingleNulls As Boolean)
    ''' <summary>
    ''' Same shape as the obsolete overload above but with the path first; callers are pointed to
    ''' the overload taking a mode and a path below.
    ''' </summary>
    <Obsolete("this method has been replaced by Graft(GH_GraftMode, GH_Path)")>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Sub Graft(path As GH_Path, clearSingleNulls As Boolean)
    Sub Graft(mode As GH_GraftMode)
    Sub Graft(mode As GH_GraftMode, path As GH_Path)

    ''' <summary>
    ''' The path is optional and defaults to Nothing, so Flatten() may be called with no argument.
    ''' </summary>
    Sub Flatten(Optional path As GH_Path = Nothing)
    Sub Simplify(mode As GH_SimplificationMode)

    Function DataDescription(includeIndices As Boolean, includePaths As Boolean) As String
    ReadOnly Property IsEmpty As Boolean
    ReadOnly Property DataCount As Integer
    ReadOnly Property PathCount As Integer
    ReadOnly Property Paths As IList(Of GH_Path)
    ReadOnly Property StructureProxy As IList(Of System.Collections.IList)
    ReadOnly Property TopologyDescription As String
    ''' <summary>
    ''' As the default property, structure(i) in Visual Basic reads the same as structure.Path(i).
    ''' </summary>
    Default ReadOnly Property Path(index As Integer) As GH_Path
    Sub Reverse()
  End Interface
End Namespace
