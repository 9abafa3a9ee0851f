Imports Grasshopper.GUI
Namespace Grasshopper.Kernel
''' <summary>
''' Components implementing this let the variable-parameter GUI change their parameters.
''' IsVariableParam decides whether the GUI engages. ConstructVariable builds the new parameter and
''' may return Nothing. The two callbacks report setup and changes for each side.
''' </summary>
Public Interface IEH_VarParamComponent

  ''' <summary>
  ''' Tests an event to see if the variable parameter management GUI
  ''' should engage this component.
  ''' </summary>
  ''' <param name="e">Event info.</param>
  ''' <returns>True if the component is recognized as variable param aware, false otherwise.</returns>
  Function IsVariableParam(ByVal e As EH_VarParamEventArgs) As Boolean

  ''' <summary>
  ''' Creates a new parameter in response.
  ''' </summary>
  ''' <param name="e">Event info.</param>
  ''' <returns>A newly constructed parameter or Nothing on failure.</returns>
  Function ConstructVariable(ByVal e As EH_VarParamEventArgs) As IEH_Param

  ''' <summary>
  ''' Event before VariableParameterManagers are constructed on side 'side'.
  ''' </summary>
  ''' <param name="side">Side of the component that was involved.</param>
  ''' <param name="manager">VPM that is ready for further configuration.</param>
  Sub ManagerConstructed(ByVal side As EH_VarParamSide, ByVal manager As EH_VariableParameterManager)

  ''' <summary>
  ''' Event sent after the component was modified.
  ''' </summary>
  ''' <param name="side">Side that was modified.</param>
  Sub ParametersModified(ByVal side As EH_VarParamSide)

End Interface
End Namespace
