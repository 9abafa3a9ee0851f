' Flattens a data tree like the newer flatten component, but it has only the tree input and no
' path input. It copies the input tree to the output and calls Flatten with Nothing as the target.
' It is hidden from the UI, and its own ComponentGuid keeps it distinct from the newer component
' that carries the same names.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components

    Public Class EH_FlattenTreeComponent_OBSOLETE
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

        ''' <summary>
        ''' Returning False keeps this component off the UI while the class remains usable.
        ''' </summary>
        Public Overrides ReadOnly Property ExposeInUI() As Boolean
            Get
                Return False
            End Get
        End Property

        Protected Overrides Sub RegisterInputParams(ByVal pManager As EH_Component.EH_InputParamManager)
            pManager.Register_GenericParam("Data", "D", "Data stream to flatten", False)
            pManager(0).Access = EH_ParamAccess.tree
        End Sub

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As EH_Component.EH_OutputParamManager)
            pManager.Register_GenericParam("Data", "D", "Squished data")
        End Sub

        Protected Overrides Sub SolveInstance(ByVal DA As IEH_DataAccess)
            ' Both trees are the parameters' own volatile data, so the output is filled in place
            ' rather than assigned through DA.
            Dim tree As EH_Structure(Of IEH_Goo) = Params.Input(0).VolatileData
            Dim output As EH_Structure(Of IEH_Goo) = Params.Output(0).VolatileData

            DA.DisableGapLogic()

            ' Clearing before the merge means the output holds only this run's copy of the input.
            output.Clear()
            output.MergeStructure(tree)
            ' No target path is supplied here, so the resulting branch path depends entirely on
            ' how Flatten treats Nothing.
            output.Flatten(Nothing)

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
                Return New Guid("{A13FCD5D-81AF-4337-A32E-28DD7E23AE4C}")
            End Get
        End Property


#End Region

    End Class

End Namespace
