' Declares a hidden Grasshopper parameter that carries arrow settings values. It supplies a fixed
' identity, an icon and display strings, and a cast that accepts only values already of the nested
' Attributes type.
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Annotations.Params

  ''' <summary>
  ''' Represents a parameter that takes <see cref="AnnotationArrowSettings"/> objects.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{169fee80-074f-4b6a-9e60-cde26129d10b}"),
  ParameterAutocomplete(GH_ParameterSide.Output, "{169fee80-074f-4b6a-9e60-cde26129d10b}")>
  Public NotInheritable Class Param_AnnotationArrowSettings
    Inherits ModelDataParam(Of AnnotationArrowSettings)
    ''' <summary>
    ''' Saved definitions use this fixed identity to find the parameter again, so changing it breaks
    ''' loading of existing files.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{1a3cc1fa-9f8b-4537-b0ac-74f1688cd6fd}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_ArrowSettings_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Arrow Settings", "Arrows", "Contains a collection of arrows and their properties", "Params", "Rhino" ))
    End Sub

    ''' <summary>
    ''' TryCast yields Nothing for any input that is not an AnnotationArrowSettings.Attributes
    ''' instance, so only such instances pass through this path.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As AnnotationArrowSettings
      Return TryCast(data, AnnotationArrowSettings.Attributes)
    End Function
  End Class

End Namespace
