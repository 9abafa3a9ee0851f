Imports System

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Represents attribute that faciliates the configuration of assemby interdependency and so on.
  ''' </summary>
  <System.AttributeUsage(System.AttributeTargets.Assembly)>
  Public Class GH_LoadingAttribute
    Inherits System.Attribute
    ''' <summary>
    ''' Applies only once per assembly, since AttributeUsage leaves AllowMultiple at its default of
    ''' False.
    ''' </summary>
    Public Sub New(ByVal demand As GH_LoadingDemand)

    End Sub
  End Class

End Namespace
