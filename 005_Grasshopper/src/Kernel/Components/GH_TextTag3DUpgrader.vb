Imports System

Imports Grasshopper.Kernel

Namespace Grasshopper.Kernel.Components
  ''' <summary>
  ''' Maps the colour version of the tag component (18564C36…) to the justified one (5A41528B…).
  ''' </summary>
  Public Class GH_TextTag3DUpgrader
    Implements IGH_UpgradeObject

    Public ReadOnly Property UpgradeFrom() As System.Guid Implements IGH_UpgradeObject.UpgradeFrom
      Get
        ' GUID of OLD component
        Return New Guid("{18564C36-5652-4c63-BB6F-F0E1273666DD}")
      End Get
    End Property
    Public ReadOnly Property UpgradeTo() As System.Guid Implements IGH_UpgradeObject.UpgradeTo
      Get
        ' GUID of NEW component
        Return New Guid("{5A41528B-12B9-40DC-A3F2-842034D267C4}")
      End Get
    End Property
    Public ReadOnly Property Version() As DateTime Implements IGH_UpgradeObject.Version
      Get
        ' The DateTime of THIS upgrader (When was it written?)
        Return New DateTime(2013, 9, 23, 12, 50, 0)
      End Get
    End Property

    ''' <summary>
    ''' Targets that are not components return Nothing. The result is the component returned by
    ''' SwapComponents, with a justification parameter added as an input.
    ''' </summary>
    Public Function Upgrade(ByVal target As IGH_DocumentObject, ByVal document As GH_Document) As IGH_DocumentObject Implements IGH_UpgradeObject.Upgrade
      Dim oldInstance As IGH_Component = TryCast(target, IGH_Component)
      If oldInstance Is Nothing Then
        Return Nothing
      Else
        ' Create a new instance of the NEW component
        Dim newInstance As New GH_TextTag3DComponent()
        ' Input 4 of a fresh instance is the justification parameter, carrying its default of 7
        ' and its nine named values.
        Dim justificationParam As IGH_Param = newInstance.Params.Input(4)

        ' Unregister JUSTIFICATION parameter
        newInstance.Params.UnregisterInputParameter(justificationParam, True)

        ' Swap old component with new instance
        Dim swappedInstance As IGH_Component = GH_UpgradeUtil.SwapComponents(oldInstance, UpgradeTo)

        ' Register this parameter with NEW instance
        swappedInstance.Params.RegisterInputParam(justificationParam)

        Return swappedInstance
      End If
    End Function
  End Class
End Namespace
