' Holds small undo actions, each for one property change on a document object. Every action
' records the property value when it is constructed. Object_Undo swaps that recorded value with
' the object's current one, so Redo just calls Undo again and the two keep alternating. The
' actions that change layout or icon state rebuild the top-level layout. Lock and data matching
' changes report that they expire the solution, and hidden changes report that they expire the
' display.
Imports System
Imports System.Drawing


Imports RMA.OpenNURBS
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports System.Windows.Forms

Namespace Grasshopper.Kernel.Undo
  ''' <summary>
  ''' Captures pivot, outer bounds and content box together, so all three return to one consistent
  ''' layout.
  ''' </summary>
  Public Class GH_UndoAction_LayoutEvent : Inherits GH_ObjectUndoAction

#Region " Members "
    Private m_pivot As PointF
    Private m_boundingbox As RectangleF
    Private m_contentbox As RectangleF
#End Region

    Public Sub New(ByVal obj As IGH_DocumentObject)
      MyBase.New(obj.InstanceGuid)
      m_pivot = obj.Attributes.Pivot
      m_boundingbox = obj.Attributes.Bounds
      m_contentbox = obj.Attributes.ContentBox
    End Sub

    Protected Overrides Sub Object_Undo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
      ' The current values are read before anything is assigned. After the swap, they become the
      ' stored state that the next call restores.
      Dim a As PointF = obj.Attributes.Pivot
      Dim b As RectangleF = obj.Attributes.Bounds
      Dim c As RectangleF = obj.Attributes.ContentBox

      obj.Attributes.Pivot = m_pivot
      obj.Attributes.Bounds = m_boundingbox
      obj.Attributes.ContentBox = m_contentbox
      ' ExpireLayout comes before PerformLayout, so the layout is rebuilt from the restored
      ' values.
      obj.Attributes.GetTopLevel.ExpireLayout()
      obj.Attributes.GetTopLevel.PerformLayout()

      m_pivot = a
      m_boundingbox = b
      m_contentbox = c
    End Sub
    Protected Overrides Sub Object_Redo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
      Object_Undo(doc, obj)
    End Sub

  End Class
  ''' <summary>
  ''' Restores the nickname and the icon display mode together as one step.
  ''' </summary>
  Public Class GH_UndoAction_NickNameChanged : Inherits GH_ObjectUndoAction

#Region " Members "
    Private m_nickname As String
    Private m_iconmode As GH_IconDisplayMode
#End Region

    Public Sub New(ByVal obj As IGH_DocumentObject)
      MyBase.New(obj.InstanceGuid)
      m_nickname = obj.NickName
      m_iconmode = obj.IconDisplayMode
    End Sub

    Protected Overrides Sub Object_Undo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
      Dim a As String = obj.NickName
      Dim b As GH_IconDisplayMode = obj.IconDisplayMode

      obj.NickName = m_nickname
      obj.IconDisplayMode = m_iconmode
      obj.Attributes.GetTopLevel.ExpireLayout()
      obj.Attributes.GetTopLevel.PerformLayout()

      m_nickname = a
      m_iconmode = b
    End Sub
    Protected Overrides Sub Object_Redo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
      Object_Undo(doc, obj)
    End Sub

  End Class

  Public Class GH_UndoAction_LockedChanged : Inherits GH_ObjectUndoAction


    Private m_locked As Boolean
    Public Sub New(ByVal obj As IGH_ActiveObject)
      MyBase.New(obj.InstanceGuid)
      m_locked = obj.Locked
    End Sub
    Public Overrides ReadOnly Property ExpiresSolution() As Boolean
      Get
        Return True
      End Get
    End Property
    Protected Overrides Sub Object_Undo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
      ' The constructor only accepts IGH_ActiveObject, but the object found at undo time is
      ' checked again. A mismatch throws GH_UndoException.
      If Not TypeOf obj Is IGH_ActiveObject Then Throw New GH_UndoException("Object is not of type IGH_ActiveObject")

      Dim a As IGH_ActiveObject = DirectCast(obj, IGH_ActiveObject)
      Dim ll As Boolean = a.Locked

      a.Locked = m_locked
      a.Attributes.GetTopLevel.ExpireLayout()

      m_locked = ll
    End Sub
    Protected Overrides Sub Object_Redo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
      Object_Undo(doc, obj)
    End Sub

  End Class
  Public Class GH_UndoAction_HiddenChanged : Inherits GH_ObjectUndoAction

#Region " Members "
    Private m_hidden As Boolean
#End Region

    Public Sub New(ByVal obj As IGH_ActiveObject)
      MyBase.New(obj.InstanceGuid)
      ' The constructor requires the object to also be an IGH_PreviewObject; otherwise the
      ' DirectCast throws.
      m_hidden = DirectCast(obj, IGH_PreviewObject).Hidden
    End Sub
    Public Overrides ReadOnly Property ExpiresDisplay() As Boolean
      Get
        Return True
      End Get
    End Property
    Protected Overrides Sub Object_Undo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
      If Not TypeOf obj Is IGH_PreviewObject Then Throw New GH_UndoException("Object is not of type IGH_PreviewObject")

      Dim a As IGH_PreviewObject = DirectCast(obj, IGH_PreviewObject)
      Dim h As Boolean = a.Hidden

      a.Hidden = m_hidden
      obj.Attributes.GetTopLevel.ExpireLayout()

      m_hidden = h
    End Sub
    Protected Overrides Sub Object_Redo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
      Object_Undo(doc, obj)
    End Sub

  End Class
  Public Class GH_UndoAction_IconDisplayChanged : Inherits GH_ObjectUndoAction

#Region " Members "
    Private m_display As GH_IconDisplayMode
#End Region

    Public Sub New(ByVal obj As IGH_DocumentObject)
      MyBase.New(obj.InstanceGuid)
      m_display = obj.IconDisplayMode
    End Sub

    Protected Overrides Sub Object_Undo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
      Dim d As GH_IconDisplayMode = obj.IconDisplayMode
      obj.IconDisplayMode = m_display
      obj.Attributes.GetTopLevel.ExpireLayout()
      obj.Attributes.GetTopLevel.PerformLayout()
      m_display = d
    End Sub
    Protected Overrides Sub Object_Redo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
      Object_Undo(doc, obj)
    End Sub

  End Class
  Public Class GH_UndoAction_DataMatchingChanged : Inherits GH_ObjectUndoAction

#Region " Members "
    Private m_match As GH_DataComparison
#End Region

    Public Sub New(ByVal obj As IGH_Component)
      MyBase.New(obj.InstanceGuid)
      m_match = obj.DataComparison
    End Sub
    Public Overrides ReadOnly Property ExpiresSolution() As Boolean
      Get
        Return True
      End Get
    End Property
    Protected Overrides Sub Object_Undo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
      If Not TypeOf obj Is IGH_Component Then Throw (New InvalidCastException("Undo object must be of type IGH_Component"))

      ' The component's comparison mode is swapped before its solution is expired, so the restored
      ' mode applies to the next solve.
      Dim c As IGH_Component = obj
      Dim match As GH_DataComparison = c.DataComparison

      c.DataComparison = m_match
      m_match = match
      c.ExpireSolution(False)
    End Sub
    Protected Overrides Sub Object_Redo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
      Object_Undo(doc, obj)
    End Sub
  End Class
End Namespace
