' Declares a hidden Grasshopper parameter for tolerance settings values, with a fixed identity,
' icon and names, and a cast that admits only the nested Attributes type.
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Annotations.Params

  ''' <summary>
  ''' Represents a parameter that takes <see cref="AnnotationToleranceSettings"/> objects.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{3cfd77d3-30d0-45f6-adeb-ea8defed58d3}"),
  ParameterAutocomplete(GH_ParameterSide.Output, "{3cfd77d3-30d0-45f6-adeb-ea8defed58d3}")>
  Public NotInheritable Class Param_AnnotationToleranceSettings
    Inherits ModelDataParam(Of AnnotationToleranceSettings)
    ''' <summary>
    ''' Definitions saved with this parameter store this identity, so changing it would leave them
    ''' unable to recreate it.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{345fd8f8-5fb0-4907-99fd-f21f3963e9b3}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_TolerancesSettings_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Tolerance Settings", "Tolerances", "Contains a collection of tolerance settings", "Params", "Rhino" ))
    End Sub

    ''' <summary>
    ''' Inputs of any type other than AnnotationToleranceSettings.Attributes make this cast return
    ''' Nothing instead of a settings value.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As AnnotationToleranceSettings
      Return TryCast(data, AnnotationToleranceSettings.Attributes)
    End Function
  End Class

End Namespace
