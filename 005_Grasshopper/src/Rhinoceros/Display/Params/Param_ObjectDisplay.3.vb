' Grasshopper parameter holding object display settings; it converts incoming data through
' ObjectDisplay.Cast and offers itself for autocomplete on inputs of two other parameters and on
' both sides for its own id.
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Display.Params

  ''' <summary>Display settings parameter</summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{9C53BAC0-BA66-40bd-8154-CE9829B9DB1A}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{339C0EE1-CF11-444f-8E10-65C9150EA755}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{e843424b-2b2e-4a3f-8528-18e3c188a474}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{e843424b-2b2e-4a3f-8528-18e3c188a474}")>
  Public NotInheritable Class Param_ObjectDisplay
    Inherits ModelDataParam(Of ObjectDisplay)

    ''' <summary>Gets a unique ID for this component. Do not change this ID after release.</summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' Equals the id used in the last two ParameterAutocomplete attributes above, so they must
        ' change together.
        Return New Guid("e843424b-2b2e-4a3f-8528-18e3c188a474")
      End Get
    End Property

    ''' <inheritdoc/>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Tertiary section, hidden as obscure.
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
    Protected Overrides Function PreferredCast(data As Object) As ObjectDisplay
      ' All conversion goes through ObjectDisplay.Cast.
      Return ObjectDisplay.Cast(data)
    End Function

  End Class

End Namespace
