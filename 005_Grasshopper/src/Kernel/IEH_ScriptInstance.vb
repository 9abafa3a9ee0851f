Imports Grasshopper.GUI
Namespace Grasshopper.Kernel
''' <summary>
''' Inputs arrive as a plain list of Object. Results are written through DA, and the Boolean only
''' reports success.
''' </summary>
Public Interface IEH_ScriptInstance

  ''' <summary>
  ''' Executes a script.
  ''' </summary>
  ''' <param name="in">Collected inputs.</param>
  ''' <param name="DA">DataAccess object used for ouput.</param>
  ''' <returns>True on success, false on failure.</returns>
  Function RunScript(ByVal [in] As System.Collections.Generic.List(Of Object), ByVal DA As IEH_DataAccess) As Boolean

End Interface
End Namespace
