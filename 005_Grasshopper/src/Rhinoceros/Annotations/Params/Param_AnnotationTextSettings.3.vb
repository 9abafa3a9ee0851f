' Declares a hidden model-data parameter that holds GH_AnnotationTextSettings and takes in only
' ready-made instances of that type. It shares its icon with the text entity parameter.
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Annotations.Params
  Public Class Param_AnnotationTextSettings
    Inherits GH_ModelDataParam(Of GH_AnnotationTextSettings)

#Region "Object Identity"
    ''' <summary>
    ''' Fixed type identifier, rebuilt from one literal on each call.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        Return New Guid("{02da896b-edd6-4f62-bb3e-b56d29535c49}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.annodim_text_24
      End Get
    End Property
#End Region

#Region "Input management"
    ''' <summary>
    ''' Passes GH_AnnotationTextSettings through unchanged and turns any other input, Nothing
    ''' included, into Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_AnnotationTextSettings
      Select Case True
        Case TypeOf data Is GH_AnnotationTextSettings : Return DirectCast(data, GH_AnnotationTextSettings)
        Case Else : Return Nothing
      End Select
    End Function
#End Region

#Region "Attributes"
#End Region

  End Class
End Namespace
