Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Annotations.Params
  ''' <summary>
  ''' Model data parameter for GH_AnnotationToleranceSettings values.
  ''' </summary>
  Public Class Param_AnnotationToleranceSettings
    Inherits GH_ModelDataParam(Of GH_AnnotationToleranceSettings)

#Region "Object Identity"
    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        ' The GUID literal is parsed on every call but always yields the same value, and it is
        ' this parameter's identity, so editing it makes Grasshopper treat it as a different
        ' object type.
        Return New Guid("{1d5ef0e1-e210-4d58-adc6-b8d991173367}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Hidden exposure keeps this parameter off the toolbar panels.
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.annodim_tolerance_24
      End Get
    End Property
#End Region

#Region "Input management"
    ''' <summary>
    ''' Only GH_AnnotationToleranceSettings instances, including derived types, pass. Any other
    ''' input returns Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_AnnotationToleranceSettings
      Select Case True
        ' Select Case True tests the cases in order, and DirectCast cannot throw here because the
        ' TypeOf test just matched.
        Case TypeOf data Is GH_AnnotationToleranceSettings : Return DirectCast(data, GH_AnnotationToleranceSettings)
        ' A Nothing input also lands here, since TypeOf applied to Nothing is False.
        Case Else : Return Nothing
      End Select
    End Function
#End Region

#Region "Attributes"
#End Region

  End Class
End Namespace
