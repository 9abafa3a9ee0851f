' A hidden Grasshopper parameter carrying object render attributes as GH_ObjectRender values. Its
' fixed GUID identifies it in saved files.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Render.Params
  Public Class Param_ObjectRender
    Inherits GH_ModelDataParam(Of GH_ObjectRender)

    Public Overrides ReadOnly Property ComponentGuid As Guid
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
    ''' Incoming data of any type is converted by GH_ObjectRender.PreferredCast, so this parameter
    ''' and that type accept the same conversions.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_ObjectRender
      Return GH_ObjectRender.PreferredCast(data)
    End Function
  End Class
End Namespace
