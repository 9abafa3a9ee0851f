' Declares a hidden Grasshopper parameter for text settings values, with a fixed identity, icon
' and names, and a cast that passes only nested Attributes instances.
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Annotations.Params

  ''' <summary>
  ''' Represents a parameter that takes <see cref="AnnotationTextSettings"/> objects.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{67f33fe0-84aa-4c2d-869b-bcd9506d1174}"),
  ParameterAutocomplete(GH_ParameterSide.Output, "{67f33fe0-84aa-4c2d-869b-bcd9506d1174}")>
  Public NotInheritable Class Param_AnnotationTextSettings
    Inherits ModelDataParam(Of AnnotationTextSettings)
    ''' <summary>
    ''' Saved files refer to the parameter through this identity, so it has to remain the same
    ''' across builds.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{608E1D69-2B19-4A59-A752-871686EC29B4}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_TextSettings_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Text Settings", "Texts", "Contains a collection of text settings", "Params", "Rhino" ))
    End Sub

    ''' <summary>
    ''' TryCast returns the input only when it is an AnnotationTextSettings.Attributes instance and
    ''' returns Nothing for everything else.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As AnnotationTextSettings
      Return TryCast(data, AnnotationTextSettings.Attributes)
    End Function
  End Class

End Namespace
