Namespace Grasshopper.GUI.RemotePanel
  ''' <summary>
  ''' This carries a layout and the kind of change. Both are fixed when the event is created and
  ''' cannot change afterwards.
  ''' </summary>
  Public Class RcpLayoutEventArgs : Inherits EventArgs
    Private ReadOnly _kind As RcpLayoutKind
    Private ReadOnly _layout As RcpLayout

    ''' <summary>
    ''' Initializes a new instance of the <see cref="RcpLayoutEventArgs" /> class.
    ''' </summary>
    ''' <param name="layout">The layout.</param>
    ''' <param name="kind">The kind.</param>
    Public Sub New(layout As RcpLayout, kind As RcpLayoutKind)
      _kind = kind
      _layout = layout
    End Sub

    ''' <summary>
    ''' Gets the layout.
    ''' </summary>
    ''' <value>
    ''' The layout.
    ''' </value>
    Public ReadOnly Property Layout() As RcpLayout
      Get
        Return _layout
      End Get
    End Property
    ''' <summary>
    ''' Gets the kind.
    ''' </summary>
    Public ReadOnly Property Kind() As RcpLayoutKind
      Get
        Return _kind
      End Get
    End Property
  End Class
End Namespace
