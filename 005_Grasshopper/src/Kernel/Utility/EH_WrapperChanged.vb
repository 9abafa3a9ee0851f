' Callback signature for change notices, passing the EH_WrapperBase sender.
Namespace Grasshopper.Kernel.Utility
Public Delegate Sub EH_WrapperChanged(ByVal sender As EH_WrapperBase)
End Namespace
