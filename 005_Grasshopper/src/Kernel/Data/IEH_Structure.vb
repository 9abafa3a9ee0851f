Imports System
Imports System.Collections.Generic

Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Data


    ''' <summary>
    ''' Clear removes paths as well as data, so IsEmpty reads True afterwards. ClearData is
    ''' described as clearing only the data items.
    ''' </summary>
    Public Interface IEH_Structure

    ''' <summary>
    ''' Indicates how many paths exist in this tree.
    ''' </summary>
    ReadOnly Property PathCount() As Integer

    ''' <summary>
    ''' Gets the number of data items.
    ''' </summary>
    ReadOnly Property DataCount() As Integer

    ''' <summary>
    ''' Gets the list of paths currently in this DataTree.
    ''' </summary>
    ReadOnly Property Paths() As IList(Of EH_Path)

    ''' <summary>
    ''' Exposes the branches as a list of IList values, the same type that Branch returns.
    ''' </summary>
    ReadOnly Property StructureProxy() As IList(Of IList)

    ''' <summary>
    ''' Gets a summary of the current topology.
    ''' </summary>
    ReadOnly Property TopologyDescription() As String

    ''' <summary>
    ''' Tests if there are any paths at all.
    ''' </summary>
    ReadOnly Property IsEmpty() As Boolean

    ''' <summary>
    ''' Tests whether or not a path exists.
    ''' </summary>
    Function PathExists(ByVal path As EH_Path) As Boolean

    ''' <summary>
    ''' Removes a whole path, with its branch, from the tree.
    ''' </summary>
    Sub RemovePath(ByVal path As EH_Path)

    ''' <summary>
    ''' Gets a branch using a specific path.
    ''' </summary>
    ReadOnly Property Branch(ByVal path As EH_Path) As IList

    ''' <summary> 
    ''' Gets a branch using a path index.
    ''' </summary>
    ReadOnly Property Branch(ByVal index As Integer) As IList

    ''' <summary>
    ''' Clear the list and leave the structure empty.
    ''' </summary>
    Sub Clear()

    ''' <summary>
    ''' Clears all data from the structure.
    ''' </summary>
    Sub ClearData()

    ''' <summary>
    ''' Trims the excess space 
    ''' </summary>
    Sub TrimExcess()

    ''' <summary>
    ''' Ensures the capacity of the underlying data structures.
    ''' </summary>
    Sub EnsureCapacity(ByVal capacity As Integer)

    ''' <param name="path">Base path to use in extrusion.</param>
    ''' <param name="clear_single_nulls">If true, any null data trees with only one branch will be cleared.</param>
    Sub ExtrudePath(ByVal path As EH_Path, ByVal clear_single_nulls As Boolean)

    ''' <param name="flat_path">Path used to flatten the structure.</param>
    Sub Flatten(Optional ByVal flat_path As EH_Path = Nothing)

  End Interface

End Namespace
