' Carries event data for menu shortcut handling: handlers append ToolStripMenuItems, and the
' owning GH_DocumentEditor and its main menu are exposed to them. Only code in the same assembly
' can create the object and read the collected Items.
Imports System.Windows.Forms
Imports System

Namespace Grasshopper.GUI
Public Class GH_MenuShortcutEventArgs
  Inherits EventArgs

  Private ReadOnly m_items As List(Of ToolStripMenuItem)
  Private ReadOnly m_owner As GH_DocumentEditor

  Friend Sub New(owner As GH_DocumentEditor)
    m_items = New List(Of ToolStripMenuItem)
    m_owner = owner
  End Sub

  Public Sub AppendItem(item As ToolStripMenuItem)
    If (item Is Nothing) Then Return
    ' Nothing and repeated items are ignored, so each item is kept once, in the order it was first
    ' added.
    If (m_items.Contains(item)) Then Return
    m_items.Add(item)
  End Sub

  Public ReadOnly Property Owner As GH_DocumentEditor
    Get
      Return m_owner
    End Get
  End Property
  Public ReadOnly Property MainMenu As MenuStrip
    Get
      Return m_owner.MainMenu
    End Get
  End Property

  Friend ReadOnly Property Items As List(Of ToolStripMenuItem)
    Get
      Return m_items
    End Get
  End Property
End Class
End Namespace
