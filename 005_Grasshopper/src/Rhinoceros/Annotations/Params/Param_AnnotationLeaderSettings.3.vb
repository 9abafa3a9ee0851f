' Declares a hidden model-data parameter that holds GH_AnnotationLeaderSettings and takes in only
' ready-made instances of that type. It shares its icon with the leader parameter.
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Annotations.Params
  Public Class Param_AnnotationLeaderSettings
    Inherits GH_ModelDataParam(Of GH_AnnotationLeaderSettings)

#Region "Object Identity"
    ''' <summary>
    ''' Fixed type identifier, rebuilt from one literal on each call.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        Return New Guid("{8f6ecd30-6430-4f6b-8ad6-0b4a82ee60b6}")
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.annodim_leader_24
      End Get
    End Property
#End Region

#Region "Input management"
    ''' <summary>
    ''' Passes GH_AnnotationLeaderSettings through unchanged and turns any other input, Nothing
    ''' included, into Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_AnnotationLeaderSettings
      Select Case True
        Case TypeOf data Is GH_AnnotationLeaderSettings : Return DirectCast(data, GH_AnnotationLeaderSettings)
        Case Else : Return Nothing
      End Select
    End Function
#End Region

#Region "Attributes"
#End Region

  End Class
End Namespace
