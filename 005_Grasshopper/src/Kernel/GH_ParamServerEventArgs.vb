' Event data for one parameter of a component parameter server, carrying the original
' object-changed arguments. It works out at construction whether the parameter is on the input or
' the output side and where it sits in that list.
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Parameters

Namespace Grasshopper.Kernel
Public Class GH_ParamServerEventArgs : Inherits EventArgs
  Private m_owner As GH_ComponentParamServer
  Private m_param As IGH_Param
  Private m_side As GH_ParameterSide
  Private m_index As Integer
  Private m_original As GH_ObjectChangedEventArgs

  ''' <summary>
  ''' Side and index are fixed here: any parameter the server does not report as an input is treated
  ''' as an output, and the index reflects the server's lists at this moment, not after later
  ''' changes.
  ''' </summary>
  Friend Sub New(ByVal owner As GH_ComponentParamServer, ByVal param As IGH_Param, ByVal original As GH_ObjectChangedEventArgs)
    m_owner = owner
    m_param = param
    m_original = original

    If owner.IsInputParam(param) Then
      m_side = GH_ParameterSide.Input
      m_index = owner.IndexOfInputParam(param.InstanceGuid)
    Else
      m_side = GH_ParameterSide.Output
      m_index = owner.IndexOfOutputParam(param.InstanceGuid)
    End If
  End Sub

  Public ReadOnly Property Server As GH_ComponentParamServer
    Get
      Return m_owner
    End Get
  End Property

  Public ReadOnly Property Parameter As IGH_Param
    Get
      Return m_param
    End Get
  End Property

  Public ReadOnly Property ParameterSide As GH_ParameterSide
    Get
      Return m_side
    End Get
  End Property

  Public ReadOnly Property ParameterIndex As Integer
    Get
      Return m_index
    End Get
  End Property

  Public ReadOnly Property OriginalArguments As GH_ObjectChangedEventArgs
    Get
      Return m_original
    End Get
  End Property
End Class
End Namespace
