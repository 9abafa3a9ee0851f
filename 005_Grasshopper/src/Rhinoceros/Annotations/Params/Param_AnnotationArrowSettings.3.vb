' Declares a hidden model-data parameter that holds GH_AnnotationArrowSettings and takes in only
' ready-made instances of that type. It shares its icon with the arrow parameter.
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Annotations.Params
  Public Class Param_AnnotationArrowSettings
    Inherits GH_ModelDataParam(Of GH_AnnotationArrowSettings)

#Region "Object Identity"
    ''' <summary>
    ''' Fixed type identifier, rebuilt from one literal on each call.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        Return New Guid("{BB6FD07A-85A7-4304-9AEA-E7611B3CB7D0}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.annodim_arrow_24
      End Get
    End Property
#End Region

#Region "Input management"
    ''' <summary>
    ''' Passes GH_AnnotationArrowSettings through unchanged and turns any other input, Nothing
    ''' included, into Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_AnnotationArrowSettings
      Select Case True
        Case TypeOf data Is GH_AnnotationArrowSettings : Return DirectCast(data, GH_AnnotationArrowSettings)
        Case Else : Return Nothing
      End Select
    End Function
#End Region

#Region "Attributes"
#End Region

  End Class
End Namespace
