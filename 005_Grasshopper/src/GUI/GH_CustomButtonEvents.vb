' Declares two empty abstract base classes in the Grasshopper.GUI namespace.
Namespace Grasshopper.GUI
Public MustInherit Class GH_CustomButtonRunCode
End Class
Public MustInherit Class GH_CustomButtonRequireFilter

End Class
End Namespace
