' Declares a hidden Grasshopper parameter for arrow-settings model data; the generic
' GH_ModelDataParam base supplies its storage and behaviour, while this class fixes its id, icon,
' description and preferred cast.
Imports Grasshopper.Kernel

Namespace Grasshopper.Rhinoceros.Annotations.Params

    Public Class Param_AnnotationArrowSettings
        Inherits Grasshopper.Rhinoceros.Params.GH_ModelDataParam(Of GH_AnnotationArrowSettings)


        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                ' Saved definitions locate this parameter by this id, so it must not change.
                Return New Guid("{1a3cc1fa-9f8b-4537-b0ac-74f1688cd6fd}")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_ArrowSettings_24x24
            End Get
        End Property

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Arrow Settings", "Arrows", "Contains a collection of arrows and their properties", "Params", "Annotations"))
        End Sub

        Protected Overrides Function PreferredCast(data As Object) As GH_AnnotationArrowSettings
            ' TryCast gives Nothing for any input that is not a
            ' GH_AnnotationArrowSettings.Attributes object, so no preferred cast applies to it.
            Return TryCast(data, GH_AnnotationArrowSettings.Attributes)
        End Function

    End Class

End Namespace
