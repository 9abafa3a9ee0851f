' Declares the GH_ModelDataParam-based parameter for GH_ObjectDisplay values; it sets only its
' identity, obscure exposure, icon and PreferredCast conversion, leaving prompting and menus to
' the base class.
Imports System.ComponentModel

Imports GH_IO.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino.Display

Namespace Grasshopper.Rhinoceros.Display.Params
  Public Class Param_ObjectDisplay
    Inherits Rhinoceros.Params.GH_ModelDataParam(Of GH_ObjectDisplay)

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{97accef9-3b10-4485-8c0a-3950ff63a2e5}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return MyBase.Exposure Or GH_Exposure.obscure
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As Drawing.Bitmap
      Get
        Return My.Resources.Param_ObjectDisplay
      End Get
    End Property

    Protected Overrides Function PreferredCast(data As Object) As GH_ObjectDisplay
      ' Any raw object is handed to GH_ObjectDisplay's own constructor, which decides how to read
      ' it.
      Return New GH_ObjectDisplay(data)
    End Function
  End Class
End Namespace
