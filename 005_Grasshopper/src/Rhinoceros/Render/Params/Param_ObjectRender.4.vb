' Declares a hidden, icon-less model data parameter for GH_ObjectRender values, whose
' PreferredCast accepts only objects that already are GH_ObjectRender and returns Nothing for
' anything else.
Imports Grasshopper.Kernel

Imports Grasshopper.Rhinoceros

Namespace Grasshopper.Rhinoceros.Render.Params
  Public Class Param_ObjectRender
    Inherits Rhinoceros.Params.GH_ModelDataParam(Of GH_ObjectRender)

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        ' A fixed id that has to stay the same for saved documents to find this parameter type.
        Return New Guid("{830f02c0-1717-41f2-8b4a-6d2d89d5a16b}")
      End Get
    End Property


    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property


    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return Nothing
      End Get
    End Property


    Protected Overrides Function PreferredCast(data As Object) As GH_ObjectRender
      Return TryCast(data, GH_ObjectRender)
    End Function
  End Class
End Namespace
