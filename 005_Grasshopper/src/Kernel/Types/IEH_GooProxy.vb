Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' ProxyOwner is the goo being edited. FromString turns text back into a value and reports
  ''' whether the text was accepted.
  ''' </summary>
  Public Interface IEH_GooProxy

    ReadOnly Property ProxyOwner() As IEH_Goo

    'Return Valid Status
    ReadOnly Property Valid() As Boolean

    'User to Constrained String Instance
    Property UserString() As String
    ReadOnly Property IsParsable() As Boolean

    'Constrained to String
    Function FormatInstance() As String

    Function FromString(ByVal [in] As String) As Boolean

    Function MutateString(ByVal [in] As String) As String

  End Interface

End Namespace
