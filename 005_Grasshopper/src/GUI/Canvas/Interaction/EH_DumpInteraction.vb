' Waits for a left click, then creates a new object of the type identified by m_UUID at the
' clicked canvas location, showing the add-object cursor from construction onwards. Escape or
' Cancel ends the interaction without placing anything.
Imports Grasshopper.Plugin.EH_InstanceServer
Imports Grasshopper.Kernel

Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Imports RMA.OpenNURBS
Namespace Grasshopper.GUI.Canvas.Interaction
Public Class EH_DumpInteraction
  Inherits EH_AbstractInteraction

  Protected m_UUID As Guid

  Public Sub New(ByVal iParent As EH_Canvas, ByVal ObjUUID As Guid)
    MyBase.New(iParent, New EH_CanvasMouseEvent, True)
    m_UUID = ObjUUID
    CursorServer.AttachCursor(iParent, "EH_AddObject")
  End Sub

  Public Overrides Function RespondToMouseDown(ByVal sender As EH_Canvas, ByVal e As EH_CanvasMouseEvent) As EH_ObjectResponse
    Select Case e.Button
      Case MouseButtons.Left
        ' Releasing right after the placement means each interaction adds one object.
        sender.InstantiateNewObject(m_UUID, e.CanvasLocation, True)
        Return EH_ObjectResponse.Release
      Case MouseButtons.Right
        Exit Select
    End Select
  End Function

  Public Overrides Function RespondToKeyDown(ByVal sender As EH_Canvas, ByVal e As System.Windows.Forms.KeyEventArgs) As EH_ObjectResponse
    Select Case e.KeyCode
      Case Keys.Escape, Keys.Cancel
        Return EH_ObjectResponse.Release
      Case Else
        Return EH_ObjectResponse.Ignore
    End Select
  End Function
End Class
End Namespace
