' Declares a hidden Grasshopper parameter for units settings values, with a fixed identity, icon
' and names, and a cast restricted to nested Attributes instances.
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Annotations.Params

  ''' <summary>
  ''' Represents a parameter that takes <see cref="AnnotationUnitsSettings"/> objects.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{2eccca8b-b190-4eef-9ead-0659ac1ef900}"),
  ParameterAutocomplete(GH_ParameterSide.Output, "{2eccca8b-b190-4eef-9ead-0659ac1ef900}")>
  Public NotInheritable Class Param_AnnotationUnitsSettings
    Inherits ModelDataParam(Of AnnotationUnitsSettings)
    ''' <summary>
    ''' Saved definitions find this parameter by this identity, so it must not change if existing
    ''' files are to load.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{d16a6a70-bfb7-41fd-90c6-62734d1dd016}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_UnitsSettings_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Units Settings", "Units", "Contains a collection of units settings", "Params", "Rhino" ))
    End Sub

    ''' <summary>
    ''' The cast succeeds only for an AnnotationUnitsSettings.Attributes instance; any other input,
    ''' including Nothing, yields Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As AnnotationUnitsSettings
      Return TryCast(data, AnnotationUnitsSettings.Attributes)
    End Function
  End Class

End Namespace
