' Copies the whole incoming data tree into the output tree and collapses all its branches into one
' branch, whose path comes from the second input. The component works on the parameters' volatile
' data directly rather than through per-item access, so it handles the full input structure in one
' step.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components

    Public Class EH_FlattenTreeComponent
        Inherits EH_Component

#Region " Constructors "

        Public Sub New()
            MyBase.New("Flatten Tree", _
                       "Flatten", _
                       "Removes all branching information from a data tree.", _
                       "Logic", _
                       "Tree")
        End Sub

#End Region

#Region " Override "

        Protected Overrides Sub RegisterInputParams(ByVal pManager As EH_Component.EH_InputParamManager)
            pManager.Register_GenericParam("Data", "D", "Data stream to flatten", False)
            pManager.Register_PathParam("Path", "P", "Path of flattened tree", False)
            ' Tree access makes the whole input structure available at once, which flattening
            ' needs.
            pManager(0).Access = EH_ParamAccess.tree
            ' The persistent value built from 0 gives an unconnected Path input a usable target,
            ' so by default all items land in that single branch.
            CType(pManager(1), Param_StructurePath).AddPersistentData(New EH_StructurePath(0))

        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As EH_Component.EH_OutputParamManager)
            pManager.Register_GenericParam("Data", "D", "Squished data")
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As IEH_DataAccess)
            '-- get other paramaters
            Dim FlatPath As EH_StructurePath = Nothing
            ' A missing or invalid path ends the solve before the output tree is touched.
            If Not DA.GetData(Of EH_StructurePath)(1, FlatPath) Then Exit Sub
            If Not FlatPath.IsValid Then Exit Sub

            DA.DisableGapLogic()
            Dim tree As EH_Structure(Of IEH_Goo) = Params.Input(0).VolatileData
            Dim output As EH_Structure(Of IEH_Goo) = Params.Output(0).VolatileData

            ' Clearing first keeps data from an earlier run out of the result. MergeStructure then
            ' copies every input branch under its own path, and Flatten collapses them into
            ' FlatPath.
            output.Clear()
            output.MergeStructure(tree)
            output.Flatten(FlatPath.Value)
        End Sub

#End Region

#Region " Properties "

        Public Overrides ReadOnly Property Icon_24x24() As System.Drawing.Bitmap
            Get
                Return My.Resources.Custom_24x24_FlattenStructure
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New Guid("{F80CFE18-9510-4b89-8301-8E58FAF423BB}")
            End Get
        End Property


#End Region

    End Class

End Namespace
