' Declares a hidden parameter that holds object visibility values. It builds on ModelDataParam and
' supplies only its description, a fixed id, an icon and the conversion of incoming data.
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params
Imports My.Resources
Imports Rhino

Namespace Grasshopper.Rhinoceros.Display.Params

  Public NotInheritable Class Param_ObjectVisibility
    Inherits ModelDataParam(Of ObjectVisibility)

    Sub New()
      MyBase.New(New GH_InstanceDescription("Object Visibility", "Visibility", "Contains a collection of object visibility attributes", "Params", "Visibility"))
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{7132AA5E-DB44-4AD4-AFBC-F5D9E424D254}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Res_ObjectIcons.Param_Generic_24x24
      End Get
    End Property

    ''' <summary>
    ''' Incoming data of any type is converted through ObjectVisibility.Cast.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As ObjectVisibility
      Return ObjectVisibility.Cast(data)
    End Function

  End Class

End Namespace
