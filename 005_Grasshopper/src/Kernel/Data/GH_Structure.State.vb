Imports Grasshopper.Kernel
Imports System.Runtime.CompilerServices

Namespace Grasshopper.Kernel.Data
Partial Public Class GH_Structure(Of T As IGH_Goo)

  ''' <summary>
  ''' Mutable state of a structure. This state is typically used for serialization.
  ''' Grasshopper allocates a single state object every time it needs to write a structure to disk.
  ''' </summary>
  ''' <remarks>This is part of a larger optimisation where Grasshopper attempts to push large structures off-RAM.</remarks>
  Public NotInheritable Class State
    ''' <summary>
    ''' Private, so only GH_Structure code can create a state.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "FIELDS"
    ''' <summary>
    ''' _paths and _branches are parallel lists: path i labels branch i, and both must have the same
    ''' count.
    ''' </summary>
    Friend _paths As List(Of GH_Path)
    Friend _branches As List(Of List(Of T))
#End Region

#Region "API"
    ''' <summary>
    ''' Gets the exact number of branches in this state.
    ''' </summary>
    Public ReadOnly Property BranchCount() As Integer
      Get
        ' Counts paths, which relies on the two lists staying equal in length.
        Return _paths.Count
      End Get
    End Property
    ''' <summary>
    ''' Obtain the path located at index.
    ''' </summary>
    ''' <param name="index">Index of path.</param>
    ''' <returns>Path at index.</returns>
    Public Function Path(ByVal index As Integer) As GH_Path
      Return _paths(index)
    End Function
    ''' <summary>
    ''' Obtain the branch located at index.
    ''' </summary>
    ''' <param name="index">Index of branch.</param>
    ''' <returns>Branch at index.</returns>
    Public Function Branch(ByVal index As Integer) As List(Of T)
      ' Returns the stored list itself, so changes to it alter this state.
      Return _branches(index)
    End Function
#End Region

  End Class

End Class
End Namespace
