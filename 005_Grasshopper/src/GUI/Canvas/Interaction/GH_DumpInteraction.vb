' Places components on the canvas with a left click: either the single object whose id was given
' to the constructor, or the proxies queued in an aggregate form that AppendProxy creates and
' fills. RespondToMouseDown pops queued proxies as clicks arrive and falls back to the stored id
' when none are queued. The constructor hides the MRU panels and attaches a cursor. Destroy shows
' the panels again and closes and disposes any form.
Imports System.Drawing
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Canvas.Interaction
  Public Class GH_DumpInteraction
    Inherits GH_AbstractInteraction

#Region " Private Members "
    Private m_id As Guid
    Private m_aggregator As GH_ComponentAggregateForm
#End Region

#Region " Constructors "
    Public Sub New(ByVal parent As GH_Canvas)
      MyBase.New(parent, New GH_CanvasMouseEvent, True)
      Instances.CursorServer.AttachCursor(parent, "GH_AddObject")
      Me.Owner.HideMRUPanels()
    End Sub
    Public Sub New(ByVal parent As GH_Canvas, ByVal objectId As Guid)
      Me.New(parent)
      m_id = objectId
    End Sub
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' The form is created on the first proxy, so IsAggregating stays False until then and stays
    ''' True until Destroy.
    ''' </summary>
    Public Sub AppendProxy(ByVal proxy As IGH_ObjectProxy)
      If m_aggregator Is Nothing Then
        m_aggregator = New GH_ComponentAggregateForm
        m_aggregator.Show(Me.Owner.FindForm)
      End If
      m_aggregator.PushProxy(proxy)
    End Sub
    Public ReadOnly Property IsAggregating() As Boolean
      Get
        Return m_aggregator IsNot Nothing
      End Get
    End Property
#End Region

#Region " Standard Overrides "
    Public Overrides Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      Select Case e.Button
        Case MouseButtons.Left

          If m_aggregator IsNot Nothing AndAlso m_aggregator.ProxyCount > 0 Then
            ' ModifierKeys is compared for equality, so Shift only counts when it is the sole
            ' modifier held; Shift together with Control falls to the single-placement branch.
            If Control.ModifierKeys = Keys.Shift Then
              'Instantiate all ghosted components.
              Dim dx As Integer = 0
              Do
                Dim proxy As IGH_ObjectProxy = m_aggregator.PopProxy
                If proxy Is Nothing Then Exit Do
                ' Each object is offset 30 units further along both axes, so three proxies dropped
                ' at (100, 200) land at (100, 200), (130, 230) and (160, 260); a single
                ' NewSolution call follows the loop.
                sender.InstantiateNewObject(proxy.Guid, New PointF(e.CanvasX + dx, e.CanvasY + dx), False)
                dx += 30
              Loop
              If sender.IsDocument Then sender.Document.NewSolution(False)
            Else
              'Instantiate next ghosted component.
              Dim proxy As IGH_ObjectProxy = m_aggregator.PopProxy
              If Control.ModifierKeys = Keys.Control Then
                sender.InstantiateNewObject(proxy.CreateInstance, "AutoReferenceRhinoSelection", e.CanvasLocation, True)
              Else
                sender.InstantiateNewObject(proxy.Guid, e.CanvasLocation, True)
              End If

            End If

            ' Handled is returned while proxies remain queued, and Release once the last one has
            ' been placed.
            If m_aggregator.ProxyCount = 0 Then
              Return GH_ObjectResponse.Release
            Else
              Return GH_ObjectResponse.Handled
            End If
          Else
            ' With no queued proxies this uses the id passed to the constructor and returns
            ' Release after one placement.
            If Control.ModifierKeys = Keys.Control Then
              sender.InstantiateNewObject(Instances.ComponentServer.EmitObject(m_id), "AutoReferenceRhinoSelection", e.CanvasLocation, True)
            Else
              sender.InstantiateNewObject(m_id, e.CanvasLocation, True)
            End If
            Return GH_ObjectResponse.Release
          End If

        Case Else
          Return GH_ObjectResponse.Ignore
      End Select
    End Function

    Public Overrides Function RespondToKeyDown(ByVal sender As GH_Canvas, ByVal e As KeyEventArgs) As GH_ObjectResponse
      Select Case e.KeyCode
        Case Keys.Escape, Keys.Cancel
          Return GH_ObjectResponse.Release
        Case Else
          Return GH_ObjectResponse.Ignore
      End Select
    End Function

    Public Overrides Sub Destroy()
      MyBase.Owner.ShowMRUPanels()

      If m_aggregator IsNot Nothing Then
        m_aggregator.Close()
        m_aggregator.Dispose()
        m_aggregator = Nothing
      End If

      MyBase.Destroy()
    End Sub

#End Region

  End Class
End Namespace
