' Wraps text-settings model data in a hidden parameter; GH_ModelDataParam does the work, and this
' class names it "Font Settings" and sets its id, icon and preferred cast.
Imports Grasshopper.Kernel


Namespace Grasshopper.Rhinoceros.Annotations.Params

    Public Class Param_AnnotationTextSettings
        Inherits Grasshopper.Rhinoceros.Params.GH_ModelDataParam(Of GH_AnnotationTextSettings)


        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                ' The id is stored in saved files to identify the parameter and must stay the
                ' same.
                Return New Guid("{608E1D69-2B19-4A59-A752-871686EC29B4}")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.hidden
            End Get
        End Property

        Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Param_TextSettings_24x24
            End Get
        End Property

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Font Settings", "Font", "Contains a collection of fonts and their properties", "Params", "Annotations"))
        End Sub

        Protected Overrides Function PreferredCast(data As Object) As GH_AnnotationTextSettings
            ' Only a GH_AnnotationTextSettings.Attributes instance passes TryCast; other inputs
            ' give Nothing.
            Return TryCast(data, GH_AnnotationTextSettings.Attributes)
        End Function

    End Class

End Namespace
