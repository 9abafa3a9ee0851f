' Serialisable undo step applied to a document in either direction; it reports its state and
' whether it expires the display or the solution.
Imports GH_IO
Imports GH_IO.Serialization
Namespace Grasshopper.Kernel.Undo
  Public Enum GH_UndoState
    undo = 0
    redo = 1
  End Enum

  Public Interface IGH_UndoAction
    Inherits GH_ISerializable

    Sub Undo(doc As GH_Document)
    Sub Redo(doc As GH_Document)

    ReadOnly Property State() As GH_UndoState
    ReadOnly Property ExpiresDisplay() As Boolean
    ReadOnly Property ExpiresSolution() As Boolean
  End Interface
End Namespace
