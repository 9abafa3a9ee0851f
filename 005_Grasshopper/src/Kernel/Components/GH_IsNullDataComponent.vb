' Grasshopper component that maps a whole input data tree to a tree of booleans with the same
' paths and item counts, True wherever an item is Nothing. SolveInstance does all the work in one
' pass, reading the input parameter's volatile data and writing the output's directly rather than
' through per-item access.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Drawing
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Namespace Grasshopper.Kernel.Components


Public Class GH_IsNullDataComponent
    Inherits GH_Component
    Public Sub New()
        MyBase.New("Null Check", "Null", "Test all items in a data tree for null.", "Logic", "Tree")
    End Sub
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.hidden
        End Get
    End Property
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_GenericParam("Data", "D", "Data tree to test", False)
        pManager(0).Access = GH_ParamAccess.tree
    End Sub
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_BooleanParam("Null", "N", "True if corresponding item is null")
    End Sub
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        ' With tree access, the work is done on the first iteration; later iterations return, so
        ' the output is not filled twice.
        If DA.Iteration > 0 Then
            Return
        End If
        DA.DisableGapLogic()
        Dim source As GH_Structure(Of IGH_Goo) = Params.Input(0).VolatileData
        Dim output As GH_Structure(Of GH_Boolean) = Params.Output(0).VolatileData
        ' The output is rebuilt from scratch on every solve. Example: branch {0;1} holding [a,
        ' Nothing, c] yields [False, True, False] under {0;1}.
        output.Clear()
        For pp As Integer = 0 To source.PathCount - 1
            Dim path As GH_Path = source.Path(pp)
            Dim branch As IList = source.Branch(pp)
            Dim booleans As List(Of GH_Boolean) = New List(Of GH_Boolean)()
            For bb As Integer = 0 To branch.Count - 1
                If branch.Item(bb) Is Nothing Then
                    booleans.Add(New GH_Boolean(True))
                Else
                    booleans.Add(New GH_Boolean(False))
                End If
            Next
            ' Each result list is appended under the source path, so output branches line up with
            ' input branches one to one.
            output.AppendRange(booleans, path)
        Next
    End Sub
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As Bitmap
        Get
            Return My.Resources.Resources.Custom_24x24_IsNull
        End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As Guid
        Get
            ' Undo records store ComponentGuid and re-create objects from it, so this value must
            ' stay fixed.
            Return New Guid("{E6859D1E-2B3D-4704-93EA-32714ACAE176}")
        End Get
    End Property
End Class
End Namespace
