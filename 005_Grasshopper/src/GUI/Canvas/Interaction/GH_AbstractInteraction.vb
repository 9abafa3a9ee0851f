Imports System.Drawing

Namespace Grasshopper.GUI.Canvas.Interaction
''' <summary>
''' Provides an Abstract implemntation of the <see cref="IGH_MouseInteraction"/> interface.
''' Use this class as a basis for any custom interactions.
''' </summary>
''' <remarks>To correctly intercept interaction events, the canvas owner of this object should use a Push/Pop model.</remarks>
Public MustInherit Class GH_AbstractInteraction
  Implements IGH_MouseInteraction

#Region "Members"
  Protected m_Owner As GH_Canvas
  Protected m_CanvasMouseDown As Drawing.PointF
  Protected m_ControlMouseDown As Drawing.Point
  Protected m_IsActive As Boolean
#End Region

#Region "Constructor"
  ''' <param name="nOwner">May not be null (Nothing)</param>
  ''' <param name="mEvent">Initial mouse location of mouse event</param>
  ''' <param name="mActivateOnMotion">If <b>True</b> the interaction will become active the first time the target MOVES.
  ''' This value helps trap canvas clicks that do no really denote a drag action.
  ''' </param>
  Protected Sub New(ByVal nOwner As GH_Canvas, ByVal mEvent As GH_CanvasMouseEvent, Optional ByVal mActivateOnMotion As Boolean = True)
    ' The owner is required. A null owner is reported through ASSERT_Util, and the assignment
    ' below still runs.
    If (nOwner Is Nothing) Then ASSERT_Util.ASSERT(New Guid("{3E03356A-ECA5-45e3-85CB-C8B02E2347AD}"), "IMouseInteraction must be linked to a Canvas object")
    m_Owner = nOwner
    m_ControlMouseDown = mEvent.ControlLocation
    m_CanvasMouseDown = mEvent.CanvasLocation
    ' With activate-on-motion the interaction starts inactive and only becomes active once the
    ' pointer has moved. Passing False makes it active at once.
    m_IsActive = Not (mActivateOnMotion)
  End Sub
#End Region

#Region "Properties"
  ''' <summary>
  ''' Canvas location of initial mouse click, expressed in world units.
  ''' </summary>
  Public ReadOnly Property CanvasPointDown() As Drawing.PointF Implements IGH_MouseInteraction.CanvasPointDown
    Get
      Return m_CanvasMouseDown
    End Get
  End Property
  ''' <summary>
  ''' Control location of initial mouse click, expressed in pixels.
  ''' </summary>
  Public ReadOnly Property ControlPointDown() As Drawing.Point Implements IGH_MouseInteraction.ControlPointDown
    Get
      Return m_ControlMouseDown
    End Get
  End Property
  ''' <summary>
  ''' This property returns the Canvas (viewport ) that owns this mouse interaction
  ''' </summary>
  Public ReadOnly Property Owner() As GH_Canvas Implements IGH_MouseInteraction.Owner
    Get
      Return m_Owner
    End Get
  End Property
  Public ReadOnly Property IsActive() As Boolean Implements IGH_MouseInteraction.IsActive
    Get
      Return m_IsActive
    End Get
  End Property
#End Region

#Region "Methods"
  ''' <summary>
  ''' After Destroy the owner reference is Nothing and IsActive is False, so nothing that reads
  ''' m_Owner should run afterwards.
  ''' </summary>
  Public Overridable Sub Destroy() Implements IGH_MouseInteraction.Destroy
    m_IsActive = False
    m_Owner = Nothing
  End Sub
  ''' <summary>
  ''' Every default handler returns Ignore, so a subclass only overrides the events it handles.
  ''' </summary>
  Public Overridable Function RespondToKeyDown(ByVal sender As GH_Canvas, ByVal e As System.Windows.Forms.KeyEventArgs) As GH_ObjectResponse Implements IGH_MouseInteraction.RespondToKeyDown
    Return GH_ObjectResponse.Ignore
  End Function
  Public Overridable Function RespondToKeyUp(ByVal sender As GH_Canvas, ByVal e As System.Windows.Forms.KeyEventArgs) As GH_ObjectResponse Implements IGH_MouseInteraction.RespondToKeyUp
    Return GH_ObjectResponse.Ignore
  End Function
  Public Overridable Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse Implements IGH_MouseInteraction.RespondToMouseDown
    Return GH_ObjectResponse.Ignore
  End Function
  Public Overridable Function RespondToMouseMove(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse Implements IGH_MouseInteraction.RespondToMouseMove

    'Test whether this interaction should be activated based on mouse motion
    If Not (m_IsActive) Then
      ' The threshold is measured in control pixels, so it does not depend on zoom. Example:
      ' pressed at (100,100), a move to (102,101) stays inactive and a move to (103,100)
      ' activates. Once set, the flag stays True until Destroy.
      m_IsActive = (Math.Abs(e.ControlX - m_ControlMouseDown.X) > 2 Or Math.Abs(e.ControlY - m_ControlMouseDown.Y) > 2)
    End If
    Return GH_ObjectResponse.Ignore

  End Function
  Public Overridable Function RespondToMouseUp(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse Implements IGH_MouseInteraction.RespondToMouseUp
    Return GH_ObjectResponse.Ignore
  End Function
  Public Overridable Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse Implements IGH_MouseInteraction.RespondToMouseDoubleClick
    Return GH_ObjectResponse.Ignore
  End Function
#End Region

End Class
End Namespace
