' Defines a hidden Grasshopper parameter that holds ObjectVisibility attribute values, filed under
' Params, Visibility, with a generic icon. Incoming data are converted through
' ObjectVisibility.Cast, and three autocomplete attributes tie component GUIDs to its input and
' output sides.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino.DocObjects
Imports System.Drawing
Imports Grasshopper.GUI
Imports Grasshopper.Rhinoceros.Display
Imports Grasshopper.Rhinoceros.Params
Imports System.Windows.Forms
Imports Rhino

Namespace Grasshopper.Rhinoceros.Display.Params

  ''' <summary>
  ''' Represents a Param implementation for object visibility attribute values.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{e5b96cc1-4843-4ef2-9a5f-f7eba9146d81}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{e5b96cc1-4843-4ef2-9a5f-f7eba9146d81}")>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{2E78987B-9DFB-42a2-8B76-3923AC8BD91A}")>
  Public NotInheritable Class Param_ObjectVisibility : Inherits ModelDataParam(Of ObjectVisibility)

#Region "strings"
    Friend Const ParamName As String = "Object Visibility"

    Friend Const ParamTypeName As String = "Visibility"

    Friend Const ParamDescription As String = "Contains a collection of object visibility attributes"

    Friend Const ParamCategory As String = "Params"

    Friend Const ParamSubcategory As String = "Visibility"
#End Region


    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' A fixed GUID identifies this parameter type in saved documents.
        Return New Guid("7132AA5E-DB44-4AD4-AFBC-F5D9E424D254")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Generic_24x24
      End Get
    End Property

    Public Sub New()
      MyBase.New(New GH_InstanceDescription(ParamName, ParamTypeName, ParamDescription, ParamCategory, ParamSubcategory))
    End Sub

    ''' <summary>
    ''' All conversion of incoming data is delegated to ObjectVisibility.Cast.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As ObjectVisibility
      Return ObjectVisibility.Cast(data)
    End Function

  End Class

End Namespace
