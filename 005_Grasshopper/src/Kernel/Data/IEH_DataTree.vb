Imports GH_IO.Serialization

Imports System

Namespace Grasshopper.Kernel.Data

  ''' <summary>
  ''' MergeWithParameter alters the given param in place instead of returning a new one. The Boolean
  ''' reports success.
  ''' </summary>
  Public Interface IEH_DataTree

    ''' <summary>
    ''' Finds a matching path in this data tree and appends its data to 'param'.
    ''' </summary>
    ''' <param name="param">Existing parameter whose data may be altered.</param>
    ''' <returns>True on success, false on failure.</returns>
    Function MergeWithParameter(ByVal param As IEH_Param) As Boolean

  End Interface

End Namespace
