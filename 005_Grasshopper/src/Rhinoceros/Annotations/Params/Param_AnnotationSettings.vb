' Declares three Grasshopper parameters that carry annotation settings data: font settings,
' tolerance settings and units settings. Each class passes its name, nickname, description, tab
' and panel to GH_ModelDataParam through its constructor. Beyond that, each supplies only a fixed
' identifier, a hidden exposure, an icon and a preferred cast. The classes share no state and can
' be changed independently of each other.
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Params

Namespace Grasshopper.Rhinoceros.Annotations.Params
  Public Class Param_AnnotationTextSettings
    Inherits GH_ModelDataParam(Of GH_AnnotationTextSettings)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Font Settings", "Font", "Contains a collection of fonts and their properties", "Rhino", "Annotations"))
    End Sub

    ''' <summary>
    ''' Fixed identifier of this parameter type; saved documents refer to it, so changing it stops
    ''' existing files from resolving to this class.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{608E1D69-2B19-4A59-A752-871686EC29B4}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        ' Hidden exposure keeps this parameter out of the component panels.
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_TextSettings_24x24
      End Get
    End Property

    ''' <summary>
    ''' This cast takes only objects of the nested Attributes type; TryCast yields Nothing for
    ''' everything else, including Nothing input.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_AnnotationTextSettings
      Return TryCast(data, GH_AnnotationTextSettings.Attributes)
    End Function
  End Class

  Public Class Param_AnnotationToleranceSettings
    Inherits GH_ModelDataParam(Of GH_AnnotationToleranceSettings)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Tolerance Settings", "Tolerances", "Contains a collection of tolerance settings", "Rhino", "Annotations"))
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{345fd8f8-5fb0-4907-99fd-f21f3963e9b3}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_TolerancesSettings_24x24
      End Get
    End Property

    ''' <summary>
    ''' Same rule as the font settings cast, tested against the tolerance settings' nested
    ''' Attributes type.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_AnnotationToleranceSettings
      Return TryCast(data, GH_AnnotationToleranceSettings.Attributes)
    End Function
  End Class

  Public Class Param_AnnotationUnitsSettings
    Inherits GH_ModelDataParam(Of GH_AnnotationUnitsSettings)

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Units Settings", "Units", "Contains a collection of units settings", "Rhino", "Annotations"))
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{d16a6a70-bfb7-41fd-90c6-62734d1dd016}")
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_UnitsSettings_24x24
      End Get
    End Property

    ''' <summary>
    ''' Same rule again, against the units settings' nested Attributes type.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_AnnotationUnitsSettings
      Return TryCast(data, GH_AnnotationUnitsSettings.Attributes)
    End Function
  End Class
End Namespace
