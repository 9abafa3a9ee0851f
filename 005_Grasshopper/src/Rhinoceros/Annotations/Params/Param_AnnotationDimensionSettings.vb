' Declares a hidden Grasshopper parameter for dimension settings values, with its own identity,
' icon and names, and a cast that lets through only instances of the nested Attributes type.
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Annotations.Params

  ''' <summary>
  ''' Represents a parameter that takes <see cref="AnnotationDimensionSettings"/> objects.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{28f6d54b-68cf-4044-a1ff-6949aae1921b}"),
  ParameterAutocomplete(GH_ParameterSide.Output, "{28f6d54b-68cf-4044-a1ff-6949aae1921b}")>
  Public NotInheritable Class Param_AnnotationDimensionSettings
    Inherits ModelDataParam(Of AnnotationDimensionSettings)
    ''' <summary>
    ''' Existing definitions locate this parameter by this identity, so it must stay unchanged for
    ''' saved files to load.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{5de23a52-b490-4d85-9c87-fbc0e353ecaf}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_DimensionSettings_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Dimension Settings", "Dimension", "Contains a collection of dimension settings", "Params", "Rhino" ))
    End Sub

    ''' <summary>
    ''' Any input that is not an AnnotationDimensionSettings.Attributes instance makes TryCast
    ''' return Nothing here, so no conversion from other types happens in this method.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As AnnotationDimensionSettings
      Return TryCast(data, AnnotationDimensionSettings.Attributes)
    End Function
  End Class

End Namespace
