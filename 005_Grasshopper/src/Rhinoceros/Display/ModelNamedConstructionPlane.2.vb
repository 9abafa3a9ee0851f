Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Display

  ''' <summary>Named construction plane</summary>
  <TypeName("Named CPlane")>
  <TypeDescription("Named Construction Plane")>
  Partial Public NotInheritable Class ModelNamedConstructionPlane
    Inherits ModelContent
    Implements IGH_BakeAwareData

#Region "NESTED"

    ''' <summary>Constant model reference data</summary>
    Partial Public Class Attributes
      Inherits ModelContent.Attributes

    End Class

    ''' <summary>Constant enabler for <see cref="ModelNamedConstructionPlane"/> class</summary>
    Partial Friend NotInheritable Class ModelContentEnabler
      Inherits ModelContent.ModelContentEnabler(Of ModelNamedConstructionPlane, ConstructionPlane)

    End Class

#End Region

  End Class

End Namespace
