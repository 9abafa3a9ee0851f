' Declares a hidden Grasshopper parameter for object drafting attributes; its only own behaviour
' is converting incoming data through ObjectDrafting.Cast, with no prompts or menus beyond the
' base class.
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Drafting.Params
  ''' <summary>
  ''' Represents a parameter that holds a collection of <see cref="ObjectDrafting"/> values.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{9C53BAC0-BA66-40bd-8154-CE9829B9DB1A}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{339C0EE1-CF11-444f-8E10-65C9150EA755}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{C2C85A16-98F4-4F29-B1E4-9EA45744F80E}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{3ec83758-5dcf-4f26-9400-f8232f471b88}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{3ec83758-5dcf-4f26-9400-f8232f471b88}")>
  Public NotInheritable Class Param_ObjectDrafting
    Inherits ModelDataParam(Of ObjectDrafting)

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{AE26C08C-3CA4-4FD5-AF73-497DBCD626A3}")
      End Get
    End Property

#Region "Exposure"

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Hidden exposure keeps the parameter off the component toolbar.
        Return GH_Exposure.hidden
      End Get
    End Property

#End Region

#Region "Icons"

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        ' A generic parameter icon is used.
        Return My.Resources.Res_ObjectIcons.Param_Generic_24x24
      End Get
    End Property

#End Region

#Region "Constructors"

    Public Sub New()
      ' The name, nickname and description shown in the UI, followed by the category and
      ' subcategory.
      MyBase.New(New GH_InstanceDescription("Object Drafting", "Drafting", "Contains a collection of object drafting attributes", "Params", "Objects"))
    End Sub

#End Region

#Region "Casting"

    ''' <summary>
    ''' Incoming data of other types goes through ObjectDrafting.Cast.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As ObjectDrafting
      Return ObjectDrafting.Cast(data)
    End Function

#End Region

  End Class
End Namespace
