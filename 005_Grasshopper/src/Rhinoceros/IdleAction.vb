' Work deferred to the host's next idle time.
Imports Rhino

Namespace Grasshopper.Rhinoceros
  ''' <summary>
  ''' Runs an action when the host is next idle. An action that returns False could not do its work yet
  ''' (for example while a command runs) and is tried again at the following idle time.
  ''' </summary>
  Friend NotInheritable Class IdleAction
    Private ReadOnly _action As Func(Of Boolean)

    Private Sub New(action As Func(Of Boolean))
      _action = action
    End Sub

    Friend Shared Sub InvokeAsync(action As Func(Of Boolean))
      If action Is Nothing Then Return
      Dim pending As New IdleAction(action)
      AddHandler RhinoApp.Idle, AddressOf pending.OnIdle
    End Sub

    Private Sub OnIdle(sender As Object, e As EventArgs)
      RemoveHandler RhinoApp.Idle, AddressOf OnIdle
      If Not _action() Then AddHandler RhinoApp.Idle, AddressOf OnIdle
    End Sub
  End Class
End Namespace
