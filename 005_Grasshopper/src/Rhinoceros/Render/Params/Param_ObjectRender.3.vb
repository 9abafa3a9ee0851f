Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Model
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Render.Params

  ''' <summary>
  ''' Hidden parameter holding object render attributes.
  ''' </summary>
  Public Class Param_ObjectRender
    Inherits GH_ModelDataParam(Of GH_ObjectRender)

    ''' <summary>
    ''' Builds a new Guid from a fixed string on each call, so every instance reports the same type
    ''' identity; changing the string would give the parameter a different identity.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{3ABBDE21-9106-4846-882A-D1F8CA791CC0}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Hidden exposure keeps this parameter off the toolbar panels, so users do not pick it
        ' from there.
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Generic_24x24
      End Get
    End Property

    Public Sub New()
      ' The description supplies the name, nickname, tooltip text, and the "Params" category with
      ' its "Objects" subcategory.
      MyBase.New(New GH_InstanceDescription("Object Render", "Render", "Contains a collection of object render attributes", "Params", "Objects"))
    End Sub

    Protected Overrides Function PreferredCast(data As Object) As GH_ObjectRender
      ' Only Attributes instances are taken as the preferred cast. Any other data yields Nothing.
      Return TryCast(data, GH_ObjectRender.Attributes)
    End Function
  End Class
End Namespace
