' Provides the hidden parameter for leader-settings model data, with GH_ModelDataParam holding the
' values and this class setting the id, icon, names and the type the preferred cast accepts.
Imports Grasshopper.Kernel


Namespace Grasshopper.Rhinoceros.Annotations.Params

    Public Class Param_AnnotationLeaderSettings
        Inherits Grasshopper.Rhinoceros.Params.GH_ModelDataParam(Of GH_AnnotationLeaderSettings)


        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                ' Persisted definitions refer to the parameter through this id, so keep it
                ' constant.
                Return New Guid("{9f6e7314-7a4b-4b93-ad0d-54e1375ec24a}")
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
                Return My.Resources.Res_ObjectIcons.Param_LeaderSettings_24x24
            End Get
        End Property

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Leader Settings", "Leaders", "Contains a collection of leader settings", "Params", "Annotations"))
        End Sub

        Protected Overrides Function PreferredCast(data As Object) As GH_AnnotationLeaderSettings
            ' Returns Nothing unless data is a GH_AnnotationLeaderSettings.Attributes object.
            Return TryCast(data, GH_AnnotationLeaderSettings.Attributes)
        End Function

    End Class

End Namespace
