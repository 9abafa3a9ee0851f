' Event data for a change to a variable-parameter component, carrying the parameter, which side it
' is on and optionally its index.
Imports System.ComponentModel

Namespace Grasshopper.Kernel
  <EditorBrowsable(EditorBrowsableState.Never)>
  Public Class GH_VarParamEventArgs
    Inherits EventArgs

    Public Sub New(ByVal n_param As IGH_Param, ByVal n_side As GH_VarParamSide)
      m_param = n_param
      m_side = n_side
      ' -1 marks that no index was given; only the three-argument constructor sets a real one.
      m_index = -1
    End Sub

    Public Sub New(ByVal n_param As IGH_Param, ByVal n_side As GH_VarParamSide, ByVal n_index As Integer)
      Me.New(n_param, n_side)
      m_index = n_index
    End Sub

    Public ReadOnly Property Index As Integer
      Get
        Return m_index
      End Get
    End Property

    Public ReadOnly Property Side As GH_VarParamSide
      Get
        Return m_side
      End Get
    End Property

    Public ReadOnly Property Param As IGH_Param
      Get
        Return m_param
      End Get
    End Property

    Private m_param As IGH_Param
    Private m_side As GH_VarParamSide
    Private m_index As Integer
  End Class
End Namespace
