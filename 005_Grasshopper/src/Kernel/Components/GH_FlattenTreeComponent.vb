Option Explicit On
Option Strict On
Option Infer Off

Imports System
Imports System.Linq

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters

Namespace Grasshopper.Kernel.Components

  ''' <summary>
  ''' Represents the GH_FlattenTreeComponent object.
  ''' </summary>
  Public Class GH_FlattenTreeComponent_OBSOLETE
    Inherits GH_Component

    Public Sub New()
      ' This is the hidden predecessor of GH_FlattenTreeComponent, replaced through
      ' GH_FlattenComponentUpgrader by GUID.
      MyBase.New("Flatten Tree", "Flatten", "Removes all branching information from a data tree.", "Sets", "Tree")
    End Sub
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.hidden
      End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("Data", "D", "Data stream to flatten", GH_ParamAccess.tree)
      pManager(0).Access = GH_ParamAccess.tree
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("Data", "D", "Squished data", GH_ParamAccess.tree)
    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
      Dim A As GH_Structure(Of IGH_Goo) = DirectCast(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
      Dim B As GH_Structure(Of IGH_Goo) = DirectCast(Params.Output(0).VolatileData, GH_Structure(Of IGH_Goo))

      DA.DisableGapLogic()

      ' Clear first so that nothing left in the output tree mixes with the merged input.
      B.Clear()
      B.MergeStructure(A)
      B.Flatten(Nothing)
    End Sub


    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        'You can add image files to your project resources and access them like this:
        Return My.Resources.Res_ObjectIcons.Obj_FlattenStructure_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{A13FCD5D-81AF-4337-A32E-28DD7E23AE4C}")
      End Get
    End Property
  End Class

  Public Class GH_FlattenTreeComponent
    Inherits GH_Component

    ''' <summary>
    ''' Initializes a new instance of the GH_FlattenTreeComponent class.
    ''' </summary>
    Public Sub New()
      MyBase.New("Flatten Tree", "Flatten", "Flatten a data tree by removing all branching information.", "Sets", "Tree")
    End Sub

    ''' <summary>
    ''' Registers all the input parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Data tree to flatten", GH_ParamAccess.tree)
      pManager.AddPathParameter("Path", "P", "Path of flattened tree", GH_ParamAccess.item)
      ' The default target path is {0}, the same value the upgrader gives upgraded components.
      DirectCast(pManager(1), Grasshopper.Kernel.Parameters.Param_StructurePath).SetPersistentData(New Types.GH_StructurePath(New GH_Path(0)))
    End Sub

    ''' <summary>
    ''' Registers all the output parameters for this component.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
      pManager.AddGenericParameter("Tree", "T", "Flattened data tree", GH_ParamAccess.tree)
    End Sub

    ''' <summary>
    ''' This is the method that actually does the work.
    ''' </summary>
    ''' <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
      Dim Location As GH_StructurePath = Nothing
      ' The path is read before anything else. Without a valid path the rest of the method is
      ' skipped and B is not touched in this solution.
      If DA.GetData(Of GH_StructurePath)(1, Location) AndAlso Location.IsValid Then

        DA.DisableGapLogic()

        Dim A As GH_Structure(Of IGH_Goo) = DirectCast(Params.Input(0).VolatileData, GH_Structure(Of IGH_Goo))
        Dim B As GH_Structure(Of IGH_Goo) = DirectCast(Params.Output(0).VolatileData, GH_Structure(Of IGH_Goo))

        B.Clear()
        ' Flatten runs on the output tree B, never on the input A.
        B.MergeStructure(A)
        B.Flatten(Location.Value)

      End If

    End Sub
    ''' <summary>
    ''' Exposure, determines where on the toolbar this component should sit.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    ''' <summary>
    ''' Provides an Icon for every component that will be visible in the User Interface.
    ''' Icons need to be 24x24 pixels.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        'You can add image files to your project resources and access them like this:
        Return My.Resources.Res_ObjectIcons.Obj_FlattenStructure_24x24
      End Get
    End Property

    ''' <summary>
    ''' Gets the GUID of this component.  Each component must have a unique GUID.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{F80CFE18-9510-4b89-8301-8E58FAF423BB}")
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Upgrader from GH_FlattenTreeComponent_OBSOLETE to GH_FlattenTreeComponent. Its two GUIDs must
  ''' equal the ComponentGuid values of those classes.
  ''' </summary>
  Public Class GH_FlattenComponentUpgrader
    Implements IGH_UpgradeObject

    Public ReadOnly Property UpgradeFrom As Guid Implements IGH_UpgradeObject.UpgradeFrom
      Get
        Return New Guid("{A13FCD5D-81AF-4337-A32E-28DD7E23AE4C}")
      End Get
    End Property

    Public ReadOnly Property UpgradeTo As Guid Implements IGH_UpgradeObject.UpgradeTo
      Get
        Return New Guid("{F80CFE18-9510-4b89-8301-8E58FAF423BB}")
      End Get
    End Property

    Public ReadOnly Property Version As Date Implements IGH_UpgradeObject.Version
      Get
        Return New Date(2011, 12, 5, 20, 58, 0)
      End Get
    End Property

    Public Function Upgrade(target As IGH_DocumentObject, document As GH_Document) As IGH_DocumentObject Implements IGH_UpgradeObject.Upgrade
      ' Anything that is not a component, or a swap that fails, returns Nothing and nothing is
      ' upgraded.
      Dim tar As IGH_Component = TryCast(target, IGH_Component)
      If (tar Is Nothing) Then
        Return Nothing
      End If
      Dim newComp As IGH_Component = GH_UpgradeUtil.SwapComponents(tar, UpgradeTo)
      If (newComp Is Nothing) Then
        Return Nothing
      End If
      ' The obsolete component had no Path input. One is added with the same name, nickname,
      ' description and {0} default as in RegisterInputParams of the new class.
      Dim newParamPath As New Param_StructurePath
      newParamPath.Name = "Path"
      newParamPath.NickName = "P"
      newParamPath.Description = "Path of flattened tree"
      newParamPath.SetPersistentData(New GH_StructurePath(New GH_Path(0)))
      newComp.Params.RegisterInputParam(newParamPath)
      Return newComp
    End Function
  End Class

End Namespace
