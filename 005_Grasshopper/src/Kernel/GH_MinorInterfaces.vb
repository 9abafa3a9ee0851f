' Gathers small contracts that only a few objects use. One is a value proxy that reports its type,
' name and value and converts to and from user text. Two let components add and remove parameters
' at run time, one keyed by side and event arguments and the other by side and index. The last
' publishes an item to a remote panel.
Imports System.ComponentModel
Imports System.Drawing
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.RemotePanel
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports System.Resources
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base

Namespace Grasshopper.Kernel

#Region "Interfaces used by only a few objects"


  Public Interface IGH_ValueProxy
    ReadOnly Property ProxyType As System.Type
    ReadOnly Property ProxyName As String
    ReadOnly Property ProxyValue As Object

    Property UserString As String
    ReadOnly Property IsParsable As Boolean
    ReadOnly Property IsValid As Boolean

    Overloads Function ToString() As String
    ''' <summary>
    ''' FromString returns a success flag, while IsParsable and IsValid are exposed on their own, so
    ''' whether text can be parsed and whether the value is valid are reported as separate states.
    ''' </summary>
    Function FromString([in] As String) As Boolean
    Function MutateString([in] As String) As String
    Function Duplicate() As IGH_ValueProxy
  End Interface

  ''' <summary>
  ''' EditorBrowsableState.Never hides this contract from editor completion; its members take a
  ''' GH_VarParamSide or event arguments rather than a side and an index.
  ''' </summary>
  <EditorBrowsable(EditorBrowsableState.Never)>
  Public Interface IGH_VarParamComponent
    ReadOnly Property IsInputVariable As Boolean
    ReadOnly Property IsOutputVariable As Boolean
    Function IsVariableParam(e As GH_VarParamEventArgs) As Boolean
    Function ConstructVariable(e As GH_VarParamEventArgs) As IGH_Param
    Sub ManagerConstructed(side As GH_VarParamSide, manager As GUI.GH_VariableParameterManager)
    Sub ParametersModified(side As GH_VarParamSide)
  End Interface

  Public Interface IGH_VariableParameterComponent
    ''' <summary>
    ''' Each query takes a side and a position, so insertion and removal can be allowed or refused
    ''' per slot.
    ''' </summary>
    Function CanInsertParameter(side As GH_ParameterSide, index As Integer) As Boolean
    Function CanRemoveParameter(side As GH_ParameterSide, index As Integer) As Boolean
    Function CreateParameter(side As GH_ParameterSide, index As Integer) As IGH_Param
    Function DestroyParameter(side As GH_ParameterSide, index As Integer) As Boolean
    Sub VariableParameterMaintenance()
  End Interface

  Public Interface IRcpAwareObject
    Function PublishRcpItem() As IRcpItem
  End Interface

#End Region
End Namespace
