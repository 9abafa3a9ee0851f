' Duplicates an input list a given number of times into one output list, either repeating the list
' as a block or repeating each item in place. SolveInstance reads the count, then the order flag,
' then the list. It returns without output if any input is missing, the count is negative or the
' list is empty. The order flag chooses which of two nested loops builds the result, and both
' produce count × list length items.
Imports Grasshopper.Kernel

Imports Grasshopper.Kernel.Types

Namespace ArrayComponents
Public Class Component_DuplicateData
    Inherits GH_Component
    Implements IGH_InitCodeAware


    Public Sub New()
        MyBase.New("Duplicate Data", "Dup", _
                   "Duplicate data a predefined number of times.", _
                                "Sets", "Sequence")
    End Sub

    Public Sub SetInitCode(ByVal code As String) Implements Grasshopper.Kernel.IGH_InitCodeAware.SetInitCode
        ' Init code typed when the component is placed is assigned to input 1, the duplicate
        ' count.
        MyBase.AssignInitCodeToInputParameter(1, code)
    End Sub


    Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
        pManager.Register_GenericParam("Data", "D", "Data to duplicate", GH_ParamAccess.list)
        pManager.Register_IntegerParam("Number", "N", "Number of duplicates")
        ' Order defaults to True, so a component with this input unconnected repeats the whole
        ' list in order.
        pManager.Register_BooleanParam("Order", "O", "Retain list order", True)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Data", "D", "Duplicated data")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)

        Dim i As Int32
        Dim j As Int32

        'input number

        Dim G_num As GH_Integer = Nothing
        If Not DA.GetData(1, G_num) Then Return
        ' A negative count ends the solve silently. A count of zero passes this check and yields
        ' an empty output, because the inner loops never run.
        If G_num.Value < 0 Then Return

        Dim G_flag As GH_Boolean = Nothing
        If Not DA.GetData(2, G_flag) Then Return

        'input list
        Dim G_obj As New List(Of IGH_Goo)
        If Not DA.GetDataList(0, G_obj) Then Return

        If G_obj.Count = 0 Then Return

        'create the output array
        Dim G_branch As New List(Of IGH_Goo)

        ' When order is retained, the outer loop counts copies and the inner loop walks the list,
        ' so {A, B} with N = 3 gives A, B, A, B, A, B.
        If G_flag.Value = True Then

            For i = 1 To G_num.Value
                For Each obj As IGH_Goo In G_obj
                    G_branch.Add(obj)
                Next
            Next
        Else

            ' Otherwise each item is added N times before moving to the next, so {A, B} with N = 3
            ' gives A, A, A, B, B, B.
            For Each obj As IGH_Goo In G_obj
                For j = 1 To G_num.Value
                    G_branch.Add(obj)
                Next
            Next
        End If

        'output
        DA.SetDataList(0, G_branch)

    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.secondary
        End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
        Get

            Return My.Resources.Default_24x24_DuplicateNTimes
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{DD8134C0-109B-4012-92BE-51D843EDFFF7}")
        End Get
    End Property

    Protected Overrides ReadOnly Property HelpDescription() As String
        Get
            Return Me.Description & " Data can be duplicated in two ways, " & _
                    "either copies of the list are appended at the end until the number " & _
                    "of copies has been reached, or each item is duplicated a number of " & _
                    "times before moving on to the next item." & _
                    "<BR><BR>" & vbCrLf & _
                    "An example of a Duplicate operation which retains list order. " & _
                    "Input: <BR><BR>" & vbCrLf & _
                    "List = {<i>A, B, C</i>} <BR><BR>" & vbCrLf & _
                    "Output:<BR><BR>" & vbCrLf & _
                    "List = {<i>A, B, C, A, B, C, A, B, C</i>}<BR><BR>" & vbCrLf & _
                    "An example of a Duplicate operation which does not retain list " & _
                    "order. Input: <BR><BR>" & vbCrLf & _
                    "List = {<i>A, B, C</i>} <BR><BR>" & vbCrLf & _
                    "Output:<BR><BR>" & vbCrLf & _
                    "List = {<i>A, A, A, B, B, B, C, C, C</i>}<BR><BR>"
        End Get
    End Property
End Class
End Namespace
