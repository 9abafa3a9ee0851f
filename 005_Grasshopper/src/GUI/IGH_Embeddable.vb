' Contract for embedded controls that must prepare before their host commits or cancels.
Namespace Grasshopper.GUI
Public Interface IGH_Embeddable

    Sub PrepareForCommit()
    Sub PrepareForCancel()

End Interface
End Namespace
