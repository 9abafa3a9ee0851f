' Supplies the hidden parameter that carries tolerance-settings model data; the GH_ModelDataParam
' base provides the behaviour, and this class gives the id, icon, description and preferred cast
' target.
Imports Grasshopper.Kernel


Namespace Grasshopper.Rhinoceros.Annotations.Params

    Public Class Param_AnnotationToleranceSettings
        Inherits Grasshopper.Rhinoceros.Params.GH_ModelDataParam(Of GH_AnnotationToleranceSettings)


        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                ' Saved documents identify this parameter by this id, so it is fixed.
                Return New Guid("{345fd8f8-5fb0-4907-99fd-f21f3963e9b3}")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                ' Hidden, so it does not show on the toolbar.
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_TolerancesSettings_24x24
            End Get
        End Property

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Tolerance Settings", "Tolerances", "Contains a collection of tolerance settings", "Params", "Annotations"))
        End Sub

        Protected Overrides Function PreferredCast(data As Object) As GH_AnnotationToleranceSettings
            ' TryCast returns Nothing for anything other than a
            ' GH_AnnotationToleranceSettings.Attributes.
            Return TryCast(data, GH_AnnotationToleranceSettings.Attributes)
        End Function

    End Class

End Namespace
