' Defines the dimension-settings parameter as a hidden GH_ModelDataParam whose base class carries
' the data, with this class supplying only identity, icon, naming and the preferred cast.
Imports Grasshopper.Kernel


Namespace Grasshopper.Rhinoceros.Annotations.Params

    Public Class Param_AnnotationDimensionSettings
        Inherits Grasshopper.Rhinoceros.Params.GH_ModelDataParam(Of GH_AnnotationDimensionSettings)


        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                ' Saved files record this id for the parameter; changing it would stop existing
                ' definitions from loading it.
                Return New Guid("{5de23a52-b490-4d85-9c87-fbc0e353ecaf}")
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
                Return My.Resources.Res_ObjectIcons.Param_DimensionSettings_24x24
            End Get
        End Property

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Dimension Settings", "Dimension", "Contains a collection of dimension settings", "Params", "Annotations"))
        End Sub

        Protected Overrides Function PreferredCast(data As Object) As GH_AnnotationDimensionSettings
            ' Anything that is not a GH_AnnotationDimensionSettings.Attributes instance makes
            ' TryCast return Nothing.
            Return TryCast(data, GH_AnnotationDimensionSettings.Attributes)
        End Function

    End Class

End Namespace
