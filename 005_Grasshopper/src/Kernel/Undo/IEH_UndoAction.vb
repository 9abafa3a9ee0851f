Imports GH_IO
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Undo

  ''' <summary>
  ''' A single undo record. PerformUndo and PerformRedo both receive the owning definition, and
  ''' SolutionExpired tells the document whether a new solution is needed.
  ''' </summary>
  Public Interface IEH_UndoAction

    ''' <summary>Holds a descriptive label for this undo record.</summary>
    Property Name() As String

    ''' <summary>Indicates the action needs a new solution.</summary>
    ReadOnly Property SolutionExpired() As Boolean

    ''' <summary>This method is called by the owner document.</summary>
    ''' <returns>True if any action was taken, false otherwise.</returns>
    Function PerformUndo(ByVal doc As EH_Definition) As Boolean

    ''' <summary>This method is called by the owner document.</summary>
    ''' <returns>True if any action was taken, false otherwise.</returns>
    Function PerformRedo(ByVal doc As EH_Definition) As Boolean

  End Interface

End Namespace
