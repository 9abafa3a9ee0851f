' Moves every selected object in the document together while the mouse is dragged. The constructor
' collects the selected attributes and their pivots into two lists that share indexes. Each move
' sets every pivot to its press-time pivot plus the pointer's canvas offset. Releasing the mouse
' marks the document modified, and Escape puts every pivot back.
Imports System.Drawing
Imports Grasshopper.Kernel
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D

Namespace Grasshopper.GUI.Canvas.Interaction
''' <summary>
''' Provides management over the moving of multiple objects simultaneously
''' </summary>
Public Class GH_DragInteraction
  Inherits GH_AbstractInteraction

#Region "Members"
  Protected m_Attributes As List(Of IGH_Attributes)
  Protected m_OriginalPivots As List(Of PointF)
#End Region

#Region "Constructor"
  Public Sub New(ByVal iParent As GH_Canvas, ByVal mEvent As GH_CanvasMouseEvent)
    MyBase.New(iParent, mEvent, True)
    m_Attributes = New List(Of IGH_Attributes)
    m_OriginalPivots = New List(Of PointF)

    'Sort though all objects in the definition and add all the selected ones in m_Attributes list.
    If (m_Owner.Document Is Nothing) Then Exit Sub
    For Each activeObject As IGH_DocumentObject In m_Owner.Document.Objects
      If activeObject.Attributes.Selected Then
        Me.AddAttribute(activeObject.Attributes)
      End If
    Next activeObject

  End Sub
#End Region

#Region "Properties"
  ''' <summary>
  ''' Adds to both lists together, so index i of m_OriginalPivots holds the starting pivot of
  ''' m_Attributes(i).
  ''' </summary>
  Public Sub AddAttribute(ByVal Attribute As IGH_Attributes)
    m_Attributes.Add(Attribute)
    m_OriginalPivots.Add(Attribute.Pivot)
  End Sub
  ReadOnly Property AttributeCount() As Integer
    Get
      Return m_Attributes.Count()
    End Get
  End Property
#End Region

#Region "Methods"
  Public Overrides Function RespondToMouseMove(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
    MyBase.RespondToMouseMove(sender, e)
    If m_IsActive = False Then Return GH_ObjectResponse.Ignore

    Dim dX As Single = e.CanvasX - m_CanvasMouseDown.X
    Dim dY As Single = e.CanvasY - m_CanvasMouseDown.Y
    ' Only Shift held alone locks the move to its larger axis: an offset of (30, -10) becomes (30,
    ' 0), and equal magnitudes keep the horizontal part.
    If Control.ModifierKeys = Keys.Shift Then
      If Math.Abs(dX) < Math.Abs(dY) Then dX = 0 Else dY = 0
    End If
    For i As Integer = 0 To m_Attributes.Count - 1
      Dim current As IGH_Attributes = m_Attributes(i)
      current.Pivot = New PointF(m_OriginalPivots(i).X + dX, m_OriginalPivots.Item(i).Y + dY)
      ' Layout is expired and rebuilt so each object's drawn bounds follow its new pivot.
      m_Attributes(i).ExpireLayout()
      m_Attributes(i).PerformLayout()
    Next i
    sender.Regen()
    Return GH_ObjectResponse.Ignore
  End Function
  Public Overrides Function RespondToMouseUp(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
    m_Owner.Document.Modified()
    Return GH_ObjectResponse.Release
  End Function
  Public Overrides Function RespondToKeyDown(ByVal sender As GH_Canvas, ByVal e As System.Windows.Forms.KeyEventArgs) As GH_ObjectResponse
    Select Case e.KeyCode
      Case Keys.Escape, Keys.Cancel
        For i As Integer = 0 To m_Attributes.Count - 1
          m_Attributes(i).Pivot = m_OriginalPivots(i)
        Next i
        Return GH_ObjectResponse.Release
      Case Else
        Return GH_ObjectResponse.Ignore
    End Select
  End Function
#End Region

End Class
End Namespace
