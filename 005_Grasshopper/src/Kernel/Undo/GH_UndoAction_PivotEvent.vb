' Records an object's canvas pivot so that undo and redo can swap it back. Undo swaps the stored
' pivot with the current one, which is why Redo can simply call Undo.
Imports System
Imports System.Drawing

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Attributes

Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports System.Windows.Forms

Namespace Grasshopper.Kernel.Undo
  ''' <summary>
  ''' Undo/Redo objects can be forcefully moved on the archive. This action helps the undo server deal with such events.
  ''' </summary>
  Public Class GH_UndoAction_PivotEvent : Inherits GH_ObjectUndoAction

#Region " Members "
    Private m_pivot As PointF
#End Region

    Public Sub New(ByVal obj As IGH_DocumentObject)
      MyBase.New(obj.InstanceGuid)
      m_pivot = obj.Attributes.Pivot
    End Sub

    ''' <summary>
    ''' Reads the current pivot before overwriting it, so the stored value becomes the redo target.
    ''' The top-level attributes are expired and laid out again so the new position takes effect.
    ''' </summary>
    Protected Overrides Sub Object_Undo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
      Dim a As PointF = obj.Attributes.Pivot
      obj.Attributes.Pivot = m_pivot
      obj.Attributes.GetTopLevel.ExpireLayout()
      obj.Attributes.GetTopLevel.PerformLayout()
      m_pivot = a
    End Sub
    Protected Overrides Sub Object_Redo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
      Object_Undo(doc, obj)
    End Sub

  End Class
End Namespace
