' A hidden Grasshopper parameter that holds collections of object render attributes on top of the
' shared model data parameter base. Its attributes register it for input and output autocomplete,
' and ObjectRender.Cast converts incoming data.
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Render.Params
  <ParameterAutocomplete(GH_ParameterSide.Input, "{9C53BAC0-BA66-40bd-8154-CE9829B9DB1A}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{339C0EE1-CF11-444f-8E10-65C9150EA755}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{0B0088B7-9572-4E07-8F79-BFF2DEE3978A}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{6c814c77-ec1b-44d6-bf5a-e637d4b34256}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{6c814c77-ec1b-44d6-bf5a-e637d4b34256}")>
  Public NotInheritable Class Param_ObjectRender
    Inherits ModelDataParam(Of ObjectRender)

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{3ABBDE21-9106-4846-882A-D1F8CA791CC0}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Generic_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Object Render", "Render", "Contains a collection of object render attributes", "Params", "Objects"))
    End Sub

    ''' <summary>
    ''' Every conversion of incoming data goes through ObjectRender.Cast, so what this parameter
    ''' accepts is decided there.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As ObjectRender
      Return ObjectRender.Cast(data)
    End Function

  End Class

End Namespace
