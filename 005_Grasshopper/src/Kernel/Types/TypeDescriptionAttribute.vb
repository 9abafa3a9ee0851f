' Defines an internal attribute for classes and interfaces, inherited by subclasses, that only
' stores the description string given to its constructor and exposes it read-only.
Namespace Grasshopper.Kernel.Types
  <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Interface, Inherited:=True)>
  Friend NotInheritable Class TypeDescriptionAttribute
    Inherits Attribute

    Private _TypeDescription As String

    Public Sub New(typeDescription As String)
      _TypeDescription = typeDescription
    End Sub

    Public ReadOnly Property TypeDescription As String
      Get
        Return _TypeDescription
      End Get
    End Property
  End Class
End Namespace
