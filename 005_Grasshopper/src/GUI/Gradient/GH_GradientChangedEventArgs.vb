Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Gradient
  ''' <summary>
  ''' Event arguments to use for the GradientChanged event
  ''' </summary>
  Public Class GH_GradientChangedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Both values are fixed at construction and exposed read-only, so handlers cannot change what
    ''' later handlers see.
    ''' </summary>
    Private m_gradient As GH_Gradient
    Private m_intermediate As Boolean

    ''' <summary>
    ''' Creates a new instance of this container
    ''' </summary>
    ''' <param name="gradient">Gradient object</param>
    ''' <param name="intermediate">intermediate edit</param>
    Public Sub New(gradient As GH_Gradient, intermediate As Boolean)
      ' The gradient is stored without a null check, so Gradient may return Nothing.
      m_gradient = gradient
      m_intermediate = intermediate
    End Sub
    ''' <summary>
    ''' The Gradient object responsible for this EventArgs container
    ''' </summary>
    Public ReadOnly Property Gradient As GH_Gradient
      Get
        Return m_gradient
      End Get
    End Property
    ''' <summary>
    ''' Indicates whether the action causing the event is
    ''' intermediate in nature and should not be concluded yet.
    ''' </summary>
    Public ReadOnly Property Intermediate As Boolean
      Get
        ' True means the edit is still in progress and a later event will conclude it.
        Return m_intermediate
      End Get
    End Property
  End Class

End Namespace
