' Grasshopper parameter for object visibility values, converting input through
' ObjectVisibility.Cast and offering itself for autocomplete on inputs of one other parameter and
' on both sides for its own id.
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Display.Params

  ''' <summary>Object visibility parameter</summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{2E78987B-9DFB-42a2-8B76-3923AC8BD91A}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{e5b96cc1-4843-4ef2-9a5f-f7eba9146d81}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{e5b96cc1-4843-4ef2-9a5f-f7eba9146d81}")>
  Public NotInheritable Class Param_ObjectVisibility
    Inherits ModelDataParam(Of ObjectVisibility)

    ''' <summary>Gets a unique ID for this component. Do not change this ID after release.</summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' Same id as the last two ParameterAutocomplete attributes; they must change together.
        Return New Guid("e5b96cc1-4843-4ef2-9a5f-f7eba9146d81")
      End Get
    End Property

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Tertiary section with the obscure flag.
        Return GH_Exposure.tertiary Or GH_Exposure.obscure
      End Get
    End Property

    ''' <inheritdoc/>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Param_Document
      End Get
    End Property

    ''' <inheritdoc/>
    Protected Overrides Function PreferredCast(data As Object) As ObjectVisibility
      ' Conversion is delegated entirely to ObjectVisibility.Cast.
      Return ObjectVisibility.Cast(data)
    End Function

  End Class

End Namespace
