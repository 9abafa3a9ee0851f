Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Canvas
  ''' <summary>
  ''' A rule set attached to a canvas that decides which edits the user may make on the documents
  ''' it applies to.
  ''' </summary>
  Public Interface IGH_CanvasValidator
    Sub AddedToCanvas(canvas As GH_Canvas)
    Sub RemovedFromCanvas(canvas As GH_Canvas)
    Function AppliesToDocument(id As Guid) As Boolean
    Function CanAcceptObject(id As Guid) As Boolean
    Function CanDeleteObject([object] As IGH_DocumentObject) As Boolean
    Function CanDragObject([object] As IGH_DocumentObject, dragFromPoint As PointF) As Boolean
    Function CanCreateObject(id As Guid, pt As PointF) As Boolean
    Function CanShowCanvasMenu(pt As PointF) As Boolean
    Function CanShowObjectMenu([object] As IGH_DocumentObject) As Boolean
    Function CanShowComponentSearchBox(pt As PointF) As Boolean
    Function CanCreateWire(source As IGH_Param, target As IGH_Param) As Boolean
    Function CanDeleteWire(source As IGH_Param, target As IGH_Param) As Boolean
    Function CanNavigateCanvas() As Boolean
  End Interface
End Namespace
