' Holds object display attributes in a hidden parameter. It takes only values of the nested
' Attributes type directly and offers no extra prompts or menu items.
Imports System.Drawing
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params
Imports Grasshopper.Rhinoceros.Display.Types


Namespace Grasshopper.Rhinoceros.Display.Params
Public Class Param_ObjectDisplay
  Inherits GH_ModelDataParam(Of GH_ObjectDisplay)

#Region "Parameter setup"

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

  Protected Overrides ReadOnly Property Icon() As Bitmap
    Get
      Return My.Resources.Res_ObjectIcons.Param_Generic_24x24
    End Get
  End Property

  Public Sub New()
    MyBase.New(New GH_InstanceDescription("Object Display", "Display", "Contains a collection of object display attributes", "Params", "Objects"))
  End Sub

#End Region

#Region "User Interfaces"
  Protected Overrides Function PreferredCast(data As Object) As GH_ObjectDisplay
    ' Input that is not the nested Attributes type makes TryCast return Nothing.
    Return TryCast(data, GH_ObjectDisplay.Attributes)
  End Function
#End Region
End Class
End Namespace
