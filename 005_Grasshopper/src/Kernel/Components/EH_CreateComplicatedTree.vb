' Defines a component that takes no inputs and has one Boolean tree output. Solving it always
' writes an empty DataTree of EH_Boolean to that output, and ExposeInUI returns False for it.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Components


    Public Class EH_CreateComplicatedTree
        Inherits EH_Component


        Protected Overrides Sub RegisterInputParams(ByVal pManager As EH_Component.EH_InputParamManager)

        End Sub
#Region "Constructor"
        Public Sub New()
            MyBase.New("Complicated Tree", "Complex", "Create a complicated tree, useful for debugging", "Params", "Special")
        End Sub
#End Region
        Public Overrides ReadOnly Property ExposeInUI() As Boolean
            Get
                Return False
            End Get
        End Property

        Protected Overrides Sub RegisterOutputParams(ByVal pManager As EH_Component.EH_OutputParamManager)
            pManager.Register_BooleanParam("Tree", "T", "Complicated tree")
        End Sub
        Protected Overloads Overrides Sub SolveInstance(ByVal DA As IEH_DataAccess)
            Dim tree As New DataTree(Of EH_Boolean)

            ' Index 0 is the only output registered in RegisterOutputParams, and the tree gets no
            ' branches before it is set.
            DA.SetDataTree(0, tree)
        End Sub

#Region "Component Properties"
        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                ' The Guid is built from a literal, so every call returns an equal value for this
                ' component type.
                Return New Guid("{461EA877-D514-4591-8453-93ECB0BC3F24}")
            End Get
        End Property
#End Region
    End Class
End Namespace
