' Declares the GH_ModelDataParam-based parameter for GH_ObjectVisibility values, giving it an
' identity, an obscure exposure, an icon and a PreferredCast that builds the goo from raw data;
' all other behaviour comes from the base class.
Imports System.ComponentModel

Imports GH_IO.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Display.Params
  Public Class Param_ObjectVisibility
    Inherits Rhinoceros.Params.GH_ModelDataParam(Of GH_ObjectVisibility)

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Stored definitions find this parameter by this identifier, so it must stay fixed.
        Return New Guid("{309794f6-6136-486a-aa87-21896ebd8553}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return MyBase.Exposure Or GH_Exposure.obscure
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Param_LayerState
      End Get
    End Property

    Protected Overrides Function PreferredCast(data As Object) As GH_ObjectVisibility
      Return New GH_ObjectVisibility(data)
    End Function
  End Class
End Namespace
