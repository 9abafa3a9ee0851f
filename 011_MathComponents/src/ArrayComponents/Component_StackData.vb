' Repeats each input item a number of times taken from a stacking pattern, cycling the pattern
' when it is shorter than the data. SolveInstance reads the data and then the pattern. It returns
' without output if either is missing or empty, and otherwise writes the stacked items as one
' list.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Namespace ArrayComponents
Public Class Component_StackData
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Stack Data", "Stack", _
                  "Duplicate individual items in a list of data", _
                   "Sets", "Sequence")
    End Sub

    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        pManager.Register_GenericParam("Data", "D", "Data to stack", GH_ParamAccess.list)
        pManager.Register_IntegerParam("Stack", "S", "Stacking pattern", GH_ParamAccess.list)

        Dim input0 As Param_GenericObject = DirectCast(pManager.Param(0), Param_GenericObject)
        Dim input1 As Param_Integer = DirectCast(pManager.Param(1), Param_Integer)

        ' With nothing connected, the defaults A to D and counts 1 to 4 give A, B, B, C, C, C, D,
        ' D, D, D.
        input0.AddPersistentData(New GH_String("A"))
        input0.AddPersistentData(New GH_String("B"))
        input0.AddPersistentData(New GH_String("C"))
        input0.AddPersistentData(New GH_String("D"))

        input1.AddPersistentData(New GH_Integer(1))
        input1.AddPersistentData(New GH_Integer(2))
        input1.AddPersistentData(New GH_Integer(3))
        input1.AddPersistentData(New GH_Integer(4))

    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Data", "D", "Stacked data")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
        Dim G_in As New List(Of IGH_Goo)
        If Not DA.GetDataList(0, G_in) Then Return

        If G_in.Count = 0 Then Return

        Dim G_pattern As New List(Of Integer)
        If Not DA.GetDataList(1, G_pattern) Then Return

        If G_pattern.Count = 0 Then Return

        Dim G_out As New List(Of IGH_Goo)

        ' P starts at -1 so the first increment selects pattern index 0, and it wraps to 0 after
        ' the last entry. For data {A, B, C} with pattern {2, 0}, A is added twice, B is skipped
        ' and C is added twice.
        Dim P As Int32 = -1

        For i As Int32 = 0 To G_in.Count - 1
            P += 1
            If P >= G_pattern.Count Then P = 0
            ' A count of zero or less makes this loop run no times, which drops that item from the
            ' output.
            For k As Int32 = 1 To G_pattern(P)
                G_out.Add(G_in(i))
            Next
        Next

        DA.SetDataList(0, G_out)

    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            ' The two exposure flags are combined by adding their values and casting the sum back
            ' to GH_Exposure.
            Return CType(GH_Exposure.secondary + GH_Exposure.obscure, GH_Exposure)
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get
            Return My.Resources.Default_24x24_StackData
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{5FA4E736-0D82-4af0-97FB-30A79F4CBF41}")
        End Get
    End Property
End Class
End Namespace
