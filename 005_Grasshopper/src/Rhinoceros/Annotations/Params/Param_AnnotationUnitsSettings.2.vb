' Declares the hidden parameter for units-settings model data, relying on GH_ModelDataParam for
' storage and setting only the id, icon, names and preferred cast.
Imports Grasshopper.Kernel


Namespace Grasshopper.Rhinoceros.Annotations.Params

    Public Class Param_AnnotationUnitsSettings
        Inherits Grasshopper.Rhinoceros.Params.GH_ModelDataParam(Of GH_AnnotationUnitsSettings)


        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                ' Definitions on disk reference the parameter by this id; it must stay stable.
                Return New Guid("{d16a6a70-bfb7-41fd-90c6-62734d1dd016}")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                ' Hidden exposure keeps the parameter off the toolbar panels.
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_UnitsSettings_24x24
            End Get
        End Property

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Units Settings", "Units", "Contains a collection of units settings", "Params", "Annotations"))
        End Sub

        Protected Overrides Function PreferredCast(data As Object) As GH_AnnotationUnitsSettings
            ' Input other than a GH_AnnotationUnitsSettings.Attributes object yields Nothing.
            Return TryCast(data, GH_AnnotationUnitsSettings.Attributes)
        End Function

    End Class

End Namespace
