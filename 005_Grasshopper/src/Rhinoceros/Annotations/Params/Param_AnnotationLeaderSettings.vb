' Declares a hidden Grasshopper parameter for leader settings values, giving it a fixed identity,
' icon and names, and a cast limited to the nested Attributes type.
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Annotations.Params

  ''' <summary>
  ''' Represents a parameter that takes <see cref="AnnotationLeaderSettings"/> objects.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{ba19c081-5242-47f7-9555-caea0467a3e6}"),
  ParameterAutocomplete(GH_ParameterSide.Output, "{ba19c081-5242-47f7-9555-caea0467a3e6}")>
  Public NotInheritable Class Param_AnnotationLeaderSettings
    Inherits ModelDataParam(Of AnnotationLeaderSettings)
    ''' <summary>
    ''' This identity ties saved definitions to this parameter type, so altering it stops existing
    ''' files from resolving it.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{9f6e7314-7a4b-4b93-ad0d-54e1375ec24a}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_LeaderSettings_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Leader Settings", "Leaders", "Contains a collection of leader settings", "Params", "Rhino" ))
    End Sub

    ''' <summary>
    ''' Only an AnnotationLeaderSettings.Attributes instance comes back from this cast; every other
    ''' input, such as a plain string, returns Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As AnnotationLeaderSettings
      Return TryCast(data, AnnotationLeaderSettings.Attributes)
    End Function
  End Class

End Namespace
