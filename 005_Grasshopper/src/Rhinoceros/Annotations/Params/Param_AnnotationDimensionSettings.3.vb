' Declares a hidden model-data parameter that holds GH_AnnotationDimensionSettings and takes in
' only ready-made instances of that type. It reuses the linear dimension icon.
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Annotations.Params
  Public Class Param_AnnotationDimensionSettings
    Inherits GH_ModelDataParam(Of GH_AnnotationDimensionSettings)

#Region "Object Identity"
    ''' <summary>
    ''' Fixed type identifier, rebuilt from one literal on each call.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        Return New Guid("{D14D8567-DF06-4AF6-A6DC-33DE322C6DCD}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.annodim_linear_24
      End Get
    End Property
#End Region

#Region "Input management"
    ''' <summary>
    ''' Passes GH_AnnotationDimensionSettings through unchanged and turns any other input, Nothing
    ''' included, into Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_AnnotationDimensionSettings
      Select Case True
        Case TypeOf data Is GH_AnnotationDimensionSettings : Return DirectCast(data, GH_AnnotationDimensionSettings)
        Case Else : Return Nothing
      End Select
    End Function
#End Region

#Region "Attributes"
#End Region

  End Class
End Namespace
