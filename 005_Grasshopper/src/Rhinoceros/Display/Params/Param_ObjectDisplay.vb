' Declares a hidden parameter for collections of object display attributes. Storage and reference
' handling come from ModelDataParam, and incoming data of other types is converted through
' ObjectDisplay.Cast. The ParameterAutocomplete attributes list the component ids this parameter
' is paired with as an input or as an output.
Imports System
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Display.Params
  ''' <summary>
  ''' Display parameter class.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{9C53BAC0-BA66-40bd-8154-CE9829B9DB1A}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{339C0EE1-CF11-444f-8E10-65C9150EA755}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{e843424b-2b2e-4a3f-8528-18e3c188a474}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{e843424b-2b2e-4a3f-8528-18e3c188a474}")>
  Public NotInheritable Class Param_ObjectDisplay
    Inherits ModelDataParam(Of ObjectDisplay)

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{CE3D0672-FBED-4332-84B9-6F895DAD48FA}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Generic_24x24
      End Get
    End Property

    ''' <summary>
    ''' Initializes a new instance of the Param_ObjectDisplay class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Object Display", "Display", "Contains a collection of object display attributes", "Params", "Objects"))
    End Sub

    ''' <summary>
    ''' Any value reaching this parameter is converted with ObjectDisplay.Cast, so the rules for
    ''' which inputs are accepted live in that method.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As ObjectDisplay
      Return ObjectDisplay.Cast(data)
    End Function

  End Class

End Namespace
