Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Drafting.Params
  ''' <summary>
  ''' Each ParameterAutocomplete attribute lists, by GUID, an object suggested for autocomplete on
  ''' the given side; the last GUID is registered for both input and output.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{9C53BAC0-BA66-40bd-8154-CE9829B9DB1A}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{339C0EE1-CF11-444f-8E10-65C9150EA755}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{C2C85A16-98F4-4F29-B1E4-9EA45744F80E}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{3ec83758-5dcf-4f26-9400-f8232f471b88}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{3ec83758-5dcf-4f26-9400-f8232f471b88}")>
  Public NotInheritable Class Param_ObjectDrafting
    Inherits ModelDataParam(Of ObjectDrafting)

    ''' <summary>
    ''' Fixed identity of this parameter type, so it has to stay constant for saved definitions to
    ''' find it again.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{AE26C08C-3CA4-4FD5-AF73-497DBCD626A3}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Hidden exposure keeps the parameter off the toolbar panels.
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        ' Reuses the generic parameter icon.
        Return My.Resources.Res_ObjectIcons.Param_Generic_24x24
      End Get
    End Property

    Public Sub New()
      ' Arguments are name, nickname, description, category and subcategory, in that order.
      MyBase.New(New GH_InstanceDescription("Object Drafting", "Drafting", "Contains a collection of object drafting attributes", "Params", "Objects"))
    End Sub

    ''' <summary>
    ''' Data of other types reaching this parameter is converted by ObjectDrafting.Cast.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As ObjectDrafting
      Return ObjectDrafting.Cast(data)
    End Function
  End Class
End Namespace
