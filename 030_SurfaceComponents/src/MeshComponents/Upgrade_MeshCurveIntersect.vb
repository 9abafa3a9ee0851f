' Implements Grasshopper's upgrade interface. It maps the component whose ComponentGuid appears in
' UpgradeFrom to the component identified by UpgradeTo. When Upgrade runs, the target is swapped
' for the new component, and a remark is added telling the user how the meaning of an output has
' changed.
Imports Grasshopper.Kernel
Imports Rhino.Geometry

Namespace SurfaceComponents.MeshComponents
    Public Class Upgrade_MeshCurveIntersect
        Implements IGH_UpgradeObject

        Public ReadOnly Property UpgradeFrom As Guid Implements IGH_UpgradeObject.UpgradeFrom
            Get
                'NOTE: Return the ComponentGuid of the obsolete component.
                Return New Guid("{19632848-4B95-4e5e-9E86-B79B47987A46}")
            End Get
        End Property

        Public ReadOnly Property UpgradeTo As Guid Implements IGH_UpgradeObject.UpgradeTo
            Get
                'NOTE: Return the ComponentGuid of the replacement component.
                Return New Guid("{0DB45028-8E18-4F3B-9B11-3D5CA90E81F4}")
            End Get
        End Property

        ''' <summary>
        ''' Grasshopper uses this timestamp to identify and order this upgrade.
        ''' </summary>
        Public ReadOnly Property Version As Date Implements IGH_UpgradeObject.Version
            Get
                Return New Date(2026, 5, 25, 12, 0, 0)
            End Get
        End Property

        Public Function Upgrade(target As IGH_DocumentObject, document As GH_Document) As IGH_DocumentObject Implements IGH_UpgradeObject.Upgrade
            Dim obsolete = TryCast(target, IGH_Component)
            ' Only components can be swapped. Any other document object yields Nothing and is left
            ' untouched.
            If obsolete Is Nothing Then Return Nothing
            ' Replaces the target in its document with a new instance of the UpgradeTo component.
            Dim replacement As IGH_Component = GH_UpgradeUtil.SwapComponents(obsolete, UpgradeTo)
            Dim act = TryCast(replacement, IGH_ActiveObject)
            ' The remark is attached only when the replacement supports runtime messages. It
            ' explains that output 'T' now holds incidence type rather than face index.
            If act IsNot Nothing Then
                act.AddRuntimeMessage(GH_RuntimeMessageLevel.Remark,
                    "Output 'T' now reports incidence type (0 = Face interior, 1 = Edge, 2 = Vertex), not face index. Use output 'A' (Adjacent Faces) for face indices.")
            End If
            Return replacement
        End Function

    End Class
End Namespace
